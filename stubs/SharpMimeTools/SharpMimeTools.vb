' Stand-in for SharpMimeTools, which no package registry serves: only the members that the filer
' calls. It reads a message's header block; MimeKit reads RFC 2822 dates.
Namespace anmar.SharpMimeTools

    Public Class SharpMimeMessage
        Public ReadOnly Property Header As SharpMimeHeader

        Public Sub New(ByVal message As Stream)
            Header = New SharpMimeHeader(New StreamReader(message).ReadToEnd())
        End Sub
    End Class

    Public Class SharpMimeHeader
        ''' <summary>
        ''' The header fields as they stand, each line with its own break, up to the empty line. A
        ''' leading mbox "From " line is not a header field.
        ''' </summary>
        Public ReadOnly Property RawHeaders As String
        ''' <summary>
        ''' The Date field's value, unfolded, or "" when there is none.
        ''' </summary>
        Public ReadOnly Property [Date] As String

        Friend Sub New(ByVal text As String)
            Dim raw As New StringBuilder, pos As Integer = 0, eol As Integer
            Do While pos < text.Length
                eol = text.IndexOf(vbLf, pos)
                Dim line As String = If(eol < 0, text.Substring(pos), text.Substring(pos, eol - pos + 1))
                If line.Trim(Chr(13), Chr(10)).Length = 0 Then Exit Do
                If pos > 0 OrElse Not line.StartsWith("From ") Then raw.Append(line)
                pos += line.Length
            Loop
            RawHeaders = raw.ToString

            Dim unfolded As String = Regex.Replace(RawHeaders, "\r?\n(?=[ \t])", "")
            [Date] = Regex.Match(unfolded, "^Date:(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Multiline).Groups(1).Value.Trim()
        End Sub
    End Class

    Public Class SharpMessage
        ''' <summary>
        ''' The moment of the message's Date field in local time; DateTime.MinValue when it can't be
        ''' read.
        ''' </summary>
        Public ReadOnly Property [Date] As DateTime

        Public Sub New(ByVal message As String)
            Dim value As DateTimeOffset
            If MimeKit.Utils.DateUtils.TryParse(Regex.Replace(message, "^Date:", "", RegexOptions.IgnoreCase).Trim(), value) Then [Date] = value.LocalDateTime
        End Sub
    End Class

End Namespace
