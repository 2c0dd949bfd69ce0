' Stand-in for Gmail's IMAP server (imap.gmail.com:993 over TLS), written for the filer's commands.
' As on Gmail, labels are folders (INBOX among them, names case-blind), every message stands in All
' Mail and UID COPY gives a message one more label, not a second copy. Everything is kept in memory while it runs.
' Usage: GmailImap CERT.pfx ACCOUNT PASSWORD QUOTA_LIMIT_KB ALL_MAIL_NAME [SEED.eml ...]
' The seed messages start in All Mail with no label. After each LOGOUT every label is printed with
' the Message-IDs (or subjects) of its messages.
Module GmailImap
    Private Class Message
        Public Uid As Integer
        Public Data As Byte()
        Public Received As DateTimeOffset
        Public ReadOnly Labels As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    End Class

    Private cert As X509Certificate2
    Private account, password, allMail As String
    Private quotaLimit As Long
    Private ReadOnly labels As New List(Of String) From {"INBOX"}
    Private ReadOnly messages As New List(Of Message)
    Private ReadOnly gate As New Object

    Sub Main(ByVal args() As String)
        cert = X509CertificateLoader.LoadPkcs12FromFile(args(0), "")
        account = args(1)
        password = args(2)
        quotaLimit = CLng(args(3))
        allMail = "[Gmail]/" & args(4)
        For Each seed As String In args.Skip(5)
            keep(File.ReadAllBytes(seed), DateTimeOffset.Now, Nothing, "")
        Next

        Dim listener As New TcpListener(IPAddress.Loopback, 993)
        listener.Start()
        Console.WriteLine("Gmail stand-in on 127.0.0.1:993 for " & account & ", All Mail is " & allMail)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Private Sub keep(ByVal data As Byte(), ByVal received As DateTimeOffset, ByVal label As String, ByVal flags As String)
        ' UIDs here are numbered once across the whole account, so a message keeps one UID in
        ' every label; on Gmail each mailbox numbers its own UIDs.
        Dim m As New Message With {.Uid = messages.Count + 1, .Data = data, .Received = received}
        If label IsNot Nothing AndAlso label <> allMail Then m.Labels.Add(label)
        For Each keyword As String In flags.Trim("("c, ")"c).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            m.Keywords.Add(keyword)
        Next
        messages.Add(m)
    End Sub

    Private Sub serve(ByVal client As TcpClient)
        Dim loggedIn As Boolean = False, selected As String = Nothing
        Try
            Using tls As New SslStream(client.GetStream())
                tls.AuthenticateAsServer(cert)
                Dim input As New BufferedStream(tls)
                send(tls, "* OK Gimap ready for requests")
                Do
                    Dim line As String = readLine(input)
                    If line Is Nothing Then Exit Do
                    Dim words As List(Of String) = tokens(line)
                    If words.Count < 2 Then
                        send(tls, "* BAD Unknown command")
                        Continue Do
                    End If
                    Dim tag As String = words(0), cmd As String = words(1).ToUpper
                    If cmd = "UID" AndAlso words.Count > 2 Then cmd = "UID " & words(2).ToUpper

                    SyncLock gate
                        If cmd = "LOGIN" Then
                            loggedIn = words.Count = 4 AndAlso words(2) = account AndAlso words(3) = password
                            send(tls, tag & If(loggedIn, " OK " & account & " authenticated (Success)", " NO [AUTHENTICATIONFAILED] Invalid credentials (Failure)"))
                        ElseIf cmd = "LOGOUT" Then
                            send(tls, "* BYE LOGOUT Requested")
                            send(tls, tag & " OK 73 good day (Success)")
                            report()
                            Exit Do
                        ElseIf Not loggedIn Then
                            send(tls, tag & " BAD Command not allowed in this state")
                        Else
                            answer(tls, input, tag, cmd, words, selected)
                        End If
                    End SyncLock
                Loop
            End Using
        Catch ex As Exception
            Console.WriteLine("connection ended: " & ex.Message)
        End Try
    End Sub

    Private Sub answer(ByVal tls As Stream, ByVal input As Stream, ByVal tag As String, ByVal cmd As String, ByVal words As List(Of String), ByRef selected As String)
        ' Any command with nothing after its name, CAPABILITY and NOOP among them, gets BAD
        ' Unknown command here, though Gmail supports both.
        Select Case If(words.Count > 2, cmd, "")
            Case "GETQUOTA"
                send(tls, "* QUOTA """" (STORAGE " & ((messages.Sum(Function(m) CLng(m.Data.Length)) + 1023) \ 1024).ToString & " " & quotaLimit.ToString & ")")
                send(tls, tag & " OK Success")
            Case "CREATE"
                If known(words(2)) Then
                    send(tls, tag & " NO [ALREADYEXISTS] Duplicate folder name " & words(2) & " (Failure)")
                Else
                    labels.Add(words(2))
                    send(tls, tag & " OK Success")
                End If
            Case "LIST"
                For Each label As String In labels
                    send(tls, "* LIST (\HasNoChildren) ""/"" """ & label & """")
                Next
                ' LIST ignores its reference and pattern and returns every label, where Gmail
                ' returns only the names that match, along with its other [Gmail] folders.
                send(tls, "* LIST (\All \HasNoChildren) ""/"" """ & allMail & """")
                send(tls, tag & " OK Success")
            Case "SELECT"
                If known(words(2)) Then
                    selected = words(2)
                    ' No UIDVALIDITY or UIDNEXT lines follow, though Gmail sends them on SELECT.
                    send(tls, "* FLAGS (\Answered \Flagged \Draft \Deleted \Seen)")
                    send(tls, "* " & inSelected(selected).Count.ToString & " EXISTS")
                    send(tls, tag & " OK [READ-WRITE] " & selected & " selected. (Success)")
                Else
                    send(tls, tag & " NO [NONEXISTENT] Unknown Mailbox: " & words(2) & " (Failure)")
                End If
            Case "UID SEARCH"
                Dim found As IEnumerable(Of Message) = Nothing
                If selected Is Nothing Then
                ElseIf words.Count = 6 AndAlso words(3).ToUpper = "HEADER" Then
                    found = inSelected(selected).Where(Function(m) header(m, words(4)).IndexOf(words(5), StringComparison.OrdinalIgnoreCase) >= 0)
                ElseIf words.Count = 5 AndAlso words(3).ToUpper = "KEYWORD" Then
                    found = inSelected(selected).Where(Function(m) m.Keywords.Contains(words(4)))
                End If
                If found Is Nothing Then
                    send(tls, tag & " BAD Could not parse command")
                Else
                    send(tls, "* SEARCH" & String.Concat(found.Select(Function(m) " " & m.Uid.ToString)))
                    send(tls, tag & " OK SEARCH completed (Success)")
                End If
            Case "UID COPY"
                If words.Count <> 5 OrElse Not IsNumeric(words(3)) Then
                    send(tls, tag & " BAD Could not parse command")
                ElseIf Not known(words(4)) Then
                    send(tls, tag & " NO [TRYCREATE] No folder " & words(4) & " (Failure)")
                Else
                    ' Only a single numeric UID is taken, it need not be in the selected label,
                    ' and no COPYUID code is returned; Gmail accepts UID sets and answers with
                    ' COPYUID.
                    For Each m As Message In messages.Where(Function(x) x.Uid = CInt(words(3)))
                        If words(4) <> allMail Then m.Labels.Add(words(4))
                    Next
                    send(tls, tag & " OK COPY completed (Success)")
                End If
            Case "UID STORE"
                If words.Count = 6 AndAlso IsNumeric(words(3)) AndAlso words(4).ToUpper = "-FLAGS" Then
                    For Each m As Message In messages.Where(Function(x) x.Uid = CInt(words(3)))
                        ' The whole parenthesized list is removed as one keyword, and no untagged
                        ' FETCH follows, which Gmail sends for -FLAGS without .SILENT.
                        m.Keywords.Remove(words(5).Trim("("c, ")"c))
                    Next
                    send(tls, tag & " OK Success")
                Else
                    send(tls, tag & " BAD Could not parse command")
                End If
            Case "APPEND"
                appendMessage(tls, input, tag, words)
            Case Else
                send(tls, tag & " BAD Unknown command")
        End Select
    End Sub

    ''' <summary>
    ''' APPEND "label" [(flags)] ["dd-mon-yyyy HH:mm:ss +zzzz"] {n}: a continuation, then n bytes and
    ''' the end of the line.
    ''' </summary>
    Private Sub appendMessage(ByVal tls As Stream, ByVal input As Stream, ByVal tag As String, ByVal words As List(Of String))
        Dim size As Match = Regex.Match(words.Last, "^\{(\d+)\}$")
        Dim flags As String = words.Skip(3).FirstOrDefault(Function(w) w.StartsWith("("))
        Dim dateText As String = words.Skip(3).Take(words.Count - 4).FirstOrDefault(Function(w) Not w.StartsWith("("))
        Dim received As DateTimeOffset = DateTimeOffset.Now

        If Not size.Success OrElse (dateText IsNot Nothing AndAlso Not DateTimeOffset.TryParseExact(If(dateText.Length > 2, dateText.Insert(dateText.Length - 2, ":"), dateText), "d-MMM-yyyy HH:mm:ss zzz", CultureInfo.InvariantCulture, DateTimeStyles.None, received)) Then
            send(tls, tag & " BAD Could not parse command")
        ElseIf Not known(words(2)) Then
            send(tls, tag & " NO [TRYCREATE] No folder " & words(2) & " (Failure)")
        Else
            send(tls, "+ go ahead")
            Dim data(CInt(size.Groups(1).Value) - 1) As Byte, got As Integer = 0
            Do While got < data.Length
                Dim n As Integer = input.Read(data, got, data.Length - got)
                If n = 0 Then Throw New EndOfStreamException()
                got += n
            Loop
            readLine(input)
            keep(data, received, words(2), If(flags, ""))
            ' The UIDVALIDITY in APPENDUID is always 1 here, not the label's own value as on
            ' Gmail.
            send(tls, tag & " OK [APPENDUID 1 " & messages.Count.ToString & "] (Success)")
        End If
    End Sub

    Private Function known(ByVal name As String) As Boolean
        Return name = allMail OrElse labels.Contains(name, StringComparer.OrdinalIgnoreCase)
    End Function

    Private Function inSelected(ByVal name As String) As IEnumerable(Of Message)
        Return messages.Where(Function(m) name = allMail OrElse m.Labels.Contains(name))
    End Function

    ''' <summary>
    ''' The unfolded values of every header field of that name, joined by spaces.
    ''' </summary>
    Private Function header(ByVal m As Message, ByVal name As String) As String
        Dim head As String = Regex.Split(Encoding.UTF8.GetString(m.Data), "\r?\n\r?\n")(0)
        head = Regex.Replace(head, "\r?\n(?=[ \t])", "")
        Return String.Join(" ", Regex.Matches(head, "^" & Regex.Escape(name) & ":(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Multiline).Select(Function(f) f.Groups(1).Value.Trim()))
    End Function

    Private Sub report()
        For Each label As String In labels
            Console.WriteLine(label & ": " & String.Join(" ", inSelected(label).Select(Function(m) If(header(m, "Message-ID") <> "", header(m, "Message-ID"), header(m, "Subject")))))
        Next
        Console.WriteLine(allMail & ": " & messages.Count.ToString & " messages")
    End Sub

    ''' <summary>
    ''' Splits a command line into words; quoted strings lose their quotes (\" and \\ undone) and a
    ''' parenthesized list stays one word.
    ''' </summary>
    Private Function tokens(ByVal line As String) As List(Of String)
        Dim words As New List(Of String), i As Integer = 0
        Do While i < line.Length
            Dim word As New StringBuilder
            If line(i) = " "c Then
                i += 1
                Continue Do
            ElseIf line(i) = """"c Then
                i += 1
                Do While i < line.Length AndAlso line(i) <> """"c
                    If line(i) = "\"c Then i += 1
                    If i < line.Length Then word.Append(line(i))
                    i += 1
                Loop
                i += 1
            ElseIf line(i) = "("c Then
                Dim close As Integer = line.IndexOf(")"c, i)
                If close < 0 Then close = line.Length - 1
                word.Append(line, i, close - i + 1)
                i = close + 1
            Else
                Do While i < line.Length AndAlso line(i) <> " "c
                    word.Append(line(i))
                    i += 1
                Loop
            End If
            words.Add(word.ToString)
        Loop
        Return words
    End Function

    Private Function readLine(ByVal input As Stream) As String
        Dim bytes As New List(Of Byte), b As Integer = input.ReadByte()
        If b < 0 Then Return Nothing
        Do Until b < 0 OrElse b = 10
            If b <> 13 Then bytes.Add(CByte(b))
            b = input.ReadByte()
        Loop
        Return Encoding.UTF8.GetString(bytes.ToArray)
    End Function

    Private Sub send(ByVal tls As Stream, ByVal line As String)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(line & vbCrLf)
        tls.Write(bytes, 0, bytes.Length)
        tls.Flush()
    End Sub
End Module
