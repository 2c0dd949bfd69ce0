Public Class FilingTests
    Private Const known As String = "From - Fri Mar 05 14:02:33 2010" & vbLf & "Message-ID: <known@x>" & vbLf & "Date: Fri, 5 Mar 2010 14:02:33 +0200" & vbLf & "Subject: known" & vbLf & vbLf & "online already" & vbLf
    Private Const fresh As String = "From - Sat Mar 06 10:00:00 2010" & vbLf & "Message-ID: <fresh@x>" & vbLf & "Date: Sat, 6 Mar 2010 10:00:00 +0000" & vbLf & "Subject: fresh" & vbLf & "X-Mozilla-Keys: $label1" & vbLf & vbLf & "new" & vbLf
    Private Const work As String = "From - Sun Mar 07 10:00:00 2010" & vbLf & "Message-ID: <work@x>" & vbLf & "Date: Sun, 7 Mar 2010 10:00:00 +0000" & vbLf & "Subject: work" & vbLf & vbLf & "work" & vbLf

    ''' <summary>
    ''' Fills in the account and checks every scanned file, as a user does before "Start Filing!".
    ''' </summary>
    Private Shared Function Ready(Optional ByVal password As String = Gmail.Password) As Filer
        Dim app As New Filer
        app.Scan(Filer.MailFolder(known & fresh, work))
        app("account").Text = Gmail.Account
        app("password").Text = password
        app.Run("toggleWorks")
        Return app
    End Function

    <Fact>
    Public Sub FilingCopiesKnownMessagesAndUploadsTheOthersUnderTheOverrideLabel()
        Using gmail As New Gmail(seed:=known)
            Dim app As Filer = Ready()
            app("OverrideLabelOption").Checked = True
            app("ovLabel").Text = "a/b"
            app("yesLog").Checked = True

            app.Run("mailWork")

            Assert.Equal("<known@x> <fresh@x> <work@x>", gmail.Label("a/b"))
            Assert.Equal("", gmail.Label("a"))
            Assert.Equal("3 messages", gmail.Label("[Gmail]/All Mail"))
            Assert.Contains("Ended: ", app("progress").Text)
            Dim log As String = File.ReadAllText(Path.Combine(Filer.WorkFolder, "GWFTB.log"))
            Assert.Contains("login ***", log)
            Assert.DoesNotContain(Gmail.Password, log)
            Assert.Contains("uid copy 1 ""a/b""", log)
            Assert.Contains("append ""a/b"" ""06-mar-2010 10:00:00 +0000"" {", log)

            app.Run("mailWork")
            Assert.Equal("3 messages", gmail.Label("[Gmail]/All Mail"))
        End Using
    End Sub
End Class
