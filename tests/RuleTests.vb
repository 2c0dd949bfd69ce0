''' <summary>
''' Checks the rule helpers one input at a time: label cleaning and IMAP encoding, label keys for
''' each labelling method, message identifiers, splitting of server replies, and writing a message
''' out as an .eml file. The reply cases load the tag into nPrefix and the server text into
''' streamDump, read the reply, then call imapCleaner so the next case starts empty. The last reply
''' case swaps in in-memory streams to run the whole command loop.
''' </summary>
Public Class RuleTests
    <Fact>
    Public Sub LabelsAreCleanedAndEncodedForImap()
        Dim app As New Filer
        ' Non-ASCII runs become modified UTF-7 between & and -, and spaces become underscores
        ' unless the second argument is True.
        Assert.Equal("caf&AOk-_au_lait", app.Run("i18nLabel", "café au lait", False))
        Assert.Equal("&AOk-t&AOk-", app.Run("i18nLabel", "été", False))
        Assert.Equal("&APY-l&AOcA,A-", app.Run("i18nLabel", "ölçü", False))
        Assert.Equal("a b/c", app.Run("i18nLabel", "a b/c", True))
        ' labelProof drops punctuation and brackets such as ! # % & [ ] but keeps / as a level
        ' separator.
        Assert.Equal("xy/z", app.Run("labelProof", "x!""#%&'()*;<=>?[\]^{|}~y/z", False))
        ' A label left empty after cleaning becomes badLabel.
        Assert.Equal("badLabel", app.Run("i18nLabel", "<>", False))
        ' A 300-character label is cut to 225 characters.
        Assert.Equal(225, CStr(app.Run("labelProof", New String("a"c, 300), False)).Length)
    End Sub

    <Fact>
    Public Sub LabelKeysAreBuiltForEachMethod()
        Dim folder As String = Filer.MailFolder("", "")
        ' A Nested-Root is matched as it is spelt, even with characters that a pattern reads.
        Dim root As String = Path.Combine(folder, "profile", "Mail", "Local Folders (2)")
        Directory.Move(Path.Combine(folder, "profile", "Mail", "Local Folders"), root)
        Dim app As New Filer
        app.Scan(folder)
        app.Run("toggleWorks")
        ' Each key list comes from loadLabels for the given method and is read back from labelDict
        ' as key=value pairs in dictionary order.
        Dim keys = Function(method As Integer)
                       Assert.True(CBool(app.Run("loadLabels", method)))
                       Return String.Join(" ", CType(app("labelDict"), Dictionary(Of String, String)).Select(Function(p) p.Key & "=" & p.Value))
                   End Function

        app("ovLabel").Text = "a/b c/é"
        ' Method 1 splits ovLabel on / and makes a key for each prefix, giving a, a/b c and a/b
        ' c/é, each mapped to its cleaned and encoded form.
        Assert.Equal("a=a a/b c=a/b_c a/b c/é=a/b_c/&AOk-", keys(1))
        app("NestRootBox").Text = root
        ' Method 2 keys each folder by its path below NestRootBox, so inbox.sbd/work becomes
        ' inbox/work. Method 3 keeps only the last name.
        Assert.Equal("inbox=inbox inbox/work=inbox/work", keys(2))
        Assert.Equal("inbox=inbox work=work", keys(3))
    End Sub

    <Fact>
    Public Sub MessageIdComesFromMessageIdThenXUidl()
        Dim app As New Filer
        ' Message-ID wins even when X-UIDL is also present. X-UIDL is stripped of characters such
        ' as ! and %. With neither header, the result is empty.
        Assert.Equal("<a@b>", app.Run("msgID", "Subject: x" & vbCrLf & "Message-ID: <a@b>" & vbCrLf & "X-UIDL: u1" & vbCrLf))
        Assert.Equal("u1abc", app.Run("msgID", "X-UIDL: u1!abc%" & vbCrLf))
        Assert.Equal("", app.Run("msgID", "Subject: none" & vbCrLf))
    End Sub

    <Fact>
    Public Sub ResponsesAreSplitOnTheTagAndFailuresNamed()
        Dim app As New Filer
        ' The second argument drops that many characters from the front of the reply. The result
        ' is paired with cmdResponse, which holds the outcome code.
        Dim reply = Function(text As String, cut As Integer)
                        app("nPrefix").Append("T1 ")
                        app("streamDump").Append(text)
                        Dim result As String = app.Run("getResponse", cut)
                        app.Run("imapCleaner")
                        Return result & "|" & app("cmdResponse").ToString
                    End Function

        ' With a cut of 8, "* SEARCH 4 5" leaves " 4 5" and the tagged OK line is left out. A code
        ' of 0 means success.
        Assert.Equal(" 4 5" & vbCrLf & "|0", reply("* SEARCH 4 5" & vbCrLf & "T1 OK done" & vbCrLf, 8))
        ' NO gives code 1, while BAD and an untagged BYE give code 2. All three return FAILURE.
        Assert.Equal("FAILURE|1", reply("T1 NO [AUTHENTICATIONFAILED]" & vbCrLf, 0))
        Assert.Equal("FAILURE|2", reply("T1 BAD parse" & vbCrLf, 0))
        Assert.Equal("FAILURE|2", reply("* BYE" & vbCrLf, 0))

        ' The server closes the connection before the tagged line.
        app("conStream") = New MemoryStream
        ' The reply stops at BYE with no tagged line. Running the loop on a thread lets the
        ' 10-second Join fail the test instead of hanging it.
        app("readConStream") = New StreamReader(New MemoryStream(Encoding.ASCII.GetBytes("* BYE" & vbCrLf)))
        Dim answer As Object = Nothing
        Dim reading As New Thread(Sub() answer = app.Run("IMAPer", "noop", 0)) With {.IsBackground = True}
        reading.Start()
        Assert.True(reading.Join(10000), "the reply loop went on after the connection closed")
        Assert.Equal("FAILURE|2", answer & "|" & app("cmdResponse").ToString)
    End Sub

    <Fact>
    Public Sub MessageIsWrittenAsEmlAndDatedForAppend()
        Dim app As New Filer
        Dim eml As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".eml")
        ' myEnc sets how the file is written. clearCounters zeroes UploadCountLabel, so it reads 1
        ' after a single write.
        app("myEnc") = Encoding.UTF8
        app.Run("clearCounters")

        app.Run("writeEML", eml, "From - Fri Mar 05 14:02:33 2010" & vbLf & "Message-ID: <a@b>" & vbLf & "Date: Fri, 5 Mar 2010 14:02:33 +0200" & vbLf & "Subject: café" & vbLf & " au lait" & vbLf & vbLf & "body é" & vbLf)

        ' Header lines get CRLF and the non-ASCII header character becomes ?, while the blank line
        ' and the body keep LF and é.
        Assert.Equal("From - Fri Mar 05 14:02:33 2010" & vbCrLf & "Message-ID: <a@b>" & vbCrLf & "Date: Fri, 5 Mar 2010 14:02:33 +0200" & vbCrLf & "Subject: caf?" & vbCrLf & " au lait" & vbCrLf & vbLf & "body é" & vbLf, File.ReadAllText(eml))
        Assert.Equal("1", app("UploadCountLabel").Text)
        ' inDate reads the Date header and shifts it to +0000, so 14:02:33 at +0200 becomes
        ' 12:02:33.
        Assert.Equal("05-mar-2010 12:02:33 +0000", app.Run("inDate", eml))
    End Sub
End Class
