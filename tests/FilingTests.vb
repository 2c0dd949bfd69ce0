Public Class FilingTests
    ''' <summary>
    ''' Each message opens with an mbox From line. known is the one some tests seed online, and
    ''' fresh and work carry the $label1 key that the tag test's prefs name Important.
    ''' </summary>
    Private Const known As String = "From - Fri Mar 05 14:02:33 2010" & vbLf & "Message-ID: <known@x>" & vbLf & "Date: Fri, 5 Mar 2010 14:02:33 +0200" & vbLf & "Subject: known" & vbLf & vbLf & "online already" & vbLf
    Private Const fresh As String = "From - Sat Mar 06 10:00:00 2010" & vbLf & "Message-ID: <fresh@x>" & vbLf & "Date: Sat, 6 Mar 2010 10:00:00 +0000" & vbLf & "Subject: fresh" & vbLf & "X-Mozilla-Keys: $label1" & vbLf & vbLf & "new" & vbLf
    Private Const work As String = "From - Sun Mar 07 10:00:00 2010" & vbLf & "Message-ID: <work@x>" & vbLf & "Date: Sun, 7 Mar 2010 10:00:00 +0000" & vbLf & "Subject: work" & vbLf & "X-Mozilla-Keys: $label1" & vbLf & vbLf & "work" & vbLf

    ''' <summary>
    ''' Fills in the account, checks every scanned file and, given a label, chooses Override-Label, as a
    ''' user does before "Start Filing!".
    ''' </summary>
    Private Shared Function Ready(Optional ByVal label As String = Nothing, Optional ByVal password As String = Gmail.Password, Optional ByVal prefs As String = "") As Filer
        Dim app As New Filer
        app.Scan(Filer.MailFolder(known & fresh, work, prefs))
        app("account").Text = Gmail.Account
        app("password").Text = password
        ' The missing-choice test calls this a second time to leave no file checked.
        app.Run("toggleWorks")
        If label IsNot Nothing Then
            app("OverrideLabelOption").Checked = True
            app("ovLabel").Text = label
        End If
        Return app
    End Function

    <Fact>
    Public Sub FilingCopiesKnownMessagesAndUploadsTheOthersUnderTheOverrideLabel()
        ' known is seeded, so it already holds UID 1 online and should only be copied, while fresh
        ' and work are new and must be appended.
        Using gmail As New Gmail(seeds:={known})
            Dim app As Filer = Ready("a/b")
            app("yesLog").Checked = True

            app.Run("mailWork")

            Assert.Equal("<fresh@x> <known@x> <work@x>", gmail.Label("a/b"))
            ' The parent part of the nested label a/b gets no messages of its own.
            Assert.Equal("", gmail.Label("a"))
            ' Three messages in All Mail means known was not uploaded a second time.
            Assert.Equal("3 messages", gmail.Label("[Gmail]/All Mail"))
            Assert.Contains("Ended: ", app("progress").Text)
            Dim log As String = File.ReadAllText(Path.Combine(Filer.WorkFolder, "GWFTB.log"))
            Assert.Contains("login ***", log)
            Assert.DoesNotContain(Gmail.Password, log)
            ' The copy uses the seed's UID 1, and the append date is fresh's Date field, Sat, 6
            ' Mar 2010 10:00:00 +0000, in IMAP's day-month-year form.
            Assert.Contains("uid copy 1 ""a/b""", log)
            Assert.Contains("append ""a/b"" ""06-mar-2010 10:00:00 +0000"" {", log)

            ' A second run over the same files must upload nothing, as every Message-ID is then
            ' found online.
            app.Run("mailWork")
            Assert.Equal("3 messages", gmail.Label("[Gmail]/All Mail"))
        End Using
    End Sub

    <Fact>
    Public Sub FileNamesLabelEachFileAndTagsAddTheirLabels()
        Using gmail As New Gmail(seeds:={known})
            Dim prefs As String = "user_pref(""mailnews.tags.$label1.tag"", ""Important"");" & vbLf
            Dim app As Filer = Ready(prefs:=prefs)
            ' The Inbox file's messages go to INBOX and the Work file gives the label work; with
            ' tagging on, the $label1 key on fresh and work adds the label Important.
            app("FileNamesOption").Checked = True
            app("prefs").SelectedItem = Path.Combine(app("mboxPath").Text, "profile", "prefs.js")
            app("tagger").Checked = True
            app("yesLog").Checked = True

            app.Run("mailWork")

            Assert.Equal("<fresh@x> <known@x>", gmail.Label("INBOX"))
            Assert.Equal("<work@x>", gmail.Label("work"))
            Assert.Equal("<fresh@x> <work@x>", gmail.Label("Important"))
            ' The log must show a -flags store, that is, a flag removed from a message by UID.
            Assert.Matches("uid store \d+ -flags ", File.ReadAllText(Path.Combine(Filer.WorkFolder, "GWFTB.log")))
        End Using
    End Sub

    <Fact>
    Public Sub NestedRootLabelsFoldersByTheirPathUnderTheRoot()
        ' A root ending in ".sbd" lets its owning mbox pass too, labeled by its file name.
        For Each run In {(Root:="Local Folders", WorkLabel:="inbox/work"), (Root:=Path.Combine("Local Folders", "Inbox.sbd"), WorkLabel:="work")}
            Using gmail As New Gmail()
                Dim app As Filer = Ready()
                app("NestedRootOption").Checked = True
                app("NestRootBox").Text = Path.Combine(app("mboxPath").Text, "profile", "Mail", run.Root)

                app.Run("mailWork")

                Assert.Equal("<fresh@x> <known@x>", gmail.Label("INBOX"))
                Assert.Equal("<work@x>", gmail.Label(run.WorkLabel))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub NativeAllMailIsSelectedByItsOwnName()
        Using gmail As New Gmail(allMail:="Tous les messages")
            Dim app As Filer = Ready("x")
            app.Run("mailWork")
            Assert.Contains("Could not reach your online Google mailbox!", app("progress").Text)

            app("NativeAllMailCheck").Checked = True
            app("AllMailBox").Text = "Tous les messages"
            app.Run("mailWork")
            Assert.Equal("<fresh@x> <known@x> <work@x>", gmail.Label("x"))
        End Using
    End Sub

    <Fact>
    Public Sub QuotaReachedByUsedAndTheMboxLabelsKnownMessagesAndUploadsNone()
        Using gmail As New Gmail(quotaKB:=2, seeds:={known, "X-UIDL: pop1" & vbLf & "Subject: pop" & vbLf & vbLf & "pop" & vbLf})
            Dim app As Filer = Ready("x")
            Dim local As String = Path.Combine(app("mboxPath").Text, "profile", "Mail", "Local Folders")
            ' A message without Message-ID or X-UIDL is neither uploaded nor matched to others.
            File.AppendAllText(Path.Combine(local, "Inbox"), "From - Mon Mar 08 10:00:00 2010" & vbLf & "Subject: no id" & vbLf & vbLf & "no id" & vbLf)
            ' 601 more bytes bring Inbox to 912 bytes and Work to 735, so 1 KB used plus 1,647
            ' local bytes passes the 2 KB limit.
            For Each mbox As String In {Path.Combine(local, "Inbox"), Path.Combine(local, "Inbox.sbd", "Work")}
                File.AppendAllText(mbox, New String("x"c, 600) & vbLf)
            Next

            app.Run("mailWork")

            Assert.Contains("Disabling upload...", app("progress").Text)
            ' Upload is off, yet known is still matched and labeled; the pop seed matches nothing
            ' local, and All Mail keeps just its two seeds.
            Assert.Equal("<known@x>", gmail.Label("x"))
            Assert.Equal("2 messages", gmail.Label("[Gmail]/All Mail"))
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordFailsLoginAndUnlocksTheForm()
        Using gmail As New Gmail()
            Dim app As Filer = Ready("x", "wrong-password")

            app.Run("mailWork")

            Assert.Contains("Error@IMAP.Login: Login Failed!", app("progress").Text)
            ' free2Quit being true means the form was unlocked after the failed login.
            Assert.True(CBool(app("free2Quit")))
        End Using
    End Sub

    <Fact>
    Public Sub EachMissingChoiceStopsWithItsOwnMessage()
        Dim app As Filer = Ready()
        ' Each step fixes the previous fault and causes the next, so the checks depend on running
        ' in the order written. Checking NestedRootOption clears OverrideLabelOption, and the last
        ' toggleWorks call unchecks the files Ready checked.
        Dim stops As New Dictionary(Of String, Action) From {
            {"no Labeling Method selected!", Sub() app("OverrideLabelOption").Checked = False},
            {"override-label missing!", Sub() app("OverrideLabelOption").Checked = True},
            {"Nested-Root missing!", Sub() app("NestedRootOption").Checked = True},
            {"no preferences (prefs.js) file selected!", Sub()
                                                              app("OverrideLabelOption").Checked = True
                                                              app("ovLabel").Text = "x"
                                                              app("tagger").Checked = True
                                                          End Sub},
            {"bad encoding selected!", Sub()
                                           app("tagger").Checked = False
                                           app("CodePageBox").Text = "no-such-encoding"
                                       End Sub},
            {"Credentials do not seem correct!", Sub()
                                                     app("CodePageBox").Text = "UTF-8"
                                                     app("password").Text = "short"
                                                 End Sub},
            {"No mailboxes specified!", Sub()
                                            app("password").Text = Gmail.Password
                                            app.Run("toggleWorks")
                                        End Sub}}

        For Each missing As KeyValuePair(Of String, Action) In stops
            missing.Value.Invoke()
            app.Run("mailWork")
            Assert.Contains(missing.Key, app("progress").Text)
            Assert.True(CBool(app("free2Quit")))
        Next
    End Sub

    <Fact>
    Public Sub OverSizeMessageGoesToBadMailAndTheNextIsStillUploaded()
        ' A body of 26,000,000 bytes makes big the over-size message. Only item 0, Inbox, is
        ' checked, since Work is empty here.
        Dim big As String = "From - Mon Mar 08 10:00:00 2010" & vbLf & "Subject: big" & vbLf & vbLf & New String("x"c, 26000000) & vbLf
        Using gmail As New Gmail()
            Dim app As New Filer
            app.Scan(Filer.MailFolder(big & fresh, ""))
            app("account").Text = Gmail.Account
            app("password").Text = Gmail.Password
            app("MboxList").SetItemChecked(0, True)
            app("OverrideLabelOption").Checked = True
            app("ovLabel").Text = "x"
            ' Bad.Mail is created first and its files counted, so the check holds whether or not
            ' earlier runs left files there.
            Directory.CreateDirectory(Path.Combine(Filer.WorkFolder, "Bad.Mail"))
            Dim before As Integer = Directory.GetFiles(Path.Combine(Filer.WorkFolder, "Bad.Mail")).Length

            app.Run("mailWork")

            Assert.Equal(before + 1, Directory.GetFiles(Path.Combine(Filer.WorkFolder, "Bad.Mail")).Length)
            Assert.Contains("Moving over-size message ", File.ReadAllText(Path.Combine(Filer.WorkFolder, "GWFTB.Error.log")))
            Assert.Equal("<fresh@x>", gmail.Label("x"))
        End Using
    End Sub

    <Fact>
    Public Sub PauseStopsTheFilingThreadAndPlayResumesIt()
        Using gmail As New Gmail()
            Dim app As Filer = Ready("x")

            app.Run("postMan")
            ' Wait until filing has begun and the form is locked before pausing.
            Do While CBool(app("free2Quit"))
                Thread.Sleep(10)
            Loop
            ' This second postMan call pauses: the button must read Play! and the filing thread be
            ' suspended or about to be. The third call resumes it.
            app.Run("postMan")
            Dim fork As Thread = app("fork")
            Assert.Equal("Play!", app("Play").Text)
            Assert.True(fork.ThreadState.HasFlag(Threading.ThreadState.Suspended) OrElse fork.ThreadState.HasFlag(Threading.ThreadState.SuspendRequested))
            app.Run("postMan")
            Assert.Equal("Pause!", app("Play").Text)
            ' Join bounds the wait at a minute. The resumed run must then finish all three uploads
            ' and reset the button.
            Assert.True(fork.Join(60000))

            Assert.Equal("<fresh@x> <known@x> <work@x>", gmail.Label("x"))
            Assert.Equal("Start Filing!", app("Play").Text)
        End Using
    End Sub

    <Fact>
    Public Sub CancelStopsFilingRemovesQueuedMailAndUnlocks()
        ' A listener that accepts but never answers holds filing at its connection, so Cancel is
        ' sure to meet a running thread.
        Dim silent As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 993)
        silent.Start()
        Try
            Dim app As Filer = Ready("x")
            app.Run("postMan")
            Using connection As Net.Sockets.TcpClient = silent.AcceptTcpClient()
                ' Cancel must remove this file from the work folder.
                File.WriteAllText(Path.Combine(Filer.WorkFolder, "queued.eml"), "x")
                ' Any modal dialog opened while Cancel runs is answered Yes.
                Using answer As New Dialogs(DialogResult.Yes)
                    app.Run("onCancel", Nothing, EventArgs.Empty)
                End Using
                Assert.True(CType(app("fork"), Thread).Join(10000))
            End Using
            Assert.False(File.Exists(Path.Combine(Filer.WorkFolder, "queued.eml")))
            Assert.True(CBool(app("free2Quit")))
            Assert.Equal("Start Filing!", app("Play").Text)
        Finally
            ' Stopping the listener frees port 993 for the other tests, even when an assertion
            ' fails.
            silent.Stop()
        End Try
    End Sub
End Class
