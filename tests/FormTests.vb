''' <summary>
''' Drives the main form through its handlers and checks what its controls, fields and dialogs show
''' afterwards. Most tests build a fresh Filer and open a Dialogs block around the steps that raise
''' prompts. Inside the block, answer.Seen records each prompt, so a test can count them, and each
''' prompt gets the fixed result the block was made with. Tests that need an earlier state set it up
''' first: a mail folder is scanned before tags are accepted, and filing is frozen before keys are
''' typed or the form is closed.
''' </summary>
Public Class FormTests
    <Fact>
    Public Sub CreditsOpensTheCreditsDialog()
        Dim app As New Filer
        Using answer As New Dialogs(DialogResult.OK)
            app.Run("Ack", Nothing, Nothing)
            ' Exactly one dialog, the credits, is raised by the Ack handler.
            Assert.Equal({"Credits"}, answer.Seen)
        End Using
    End Sub

    <Fact>
    Public Sub TagsAreRefusedBeforeAMailFolderAndAcceptedAfter()
        Dim app As New Filer
        Using answer As New Dialogs(DialogResult.OK)
            ' Before any scan, checking the tagger is undone. The box unchecks itself, useTags
            ' stays False, and one dialog explains the refusal.
            app("tagger").Checked = True
            Assert.False(app("tagger").Checked)
            Assert.False(app("useTags"))
            Assert.Equal(1, answer.Seen.Count)

            ' After a scan the same check is kept and raises no further dialog, so the count stays
            ' at one.
            app.Scan(Filer.MailFolder("", ""))
            app("tagger").Checked = True
            Assert.True(app("useTags"))
            Assert.Equal(1, answer.Seen.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ValidateEncodingNamesTheCodePageOrClearsIt()
        Dim app As New Filer
        Using answer As New Dialogs(DialogResult.OK)
            app("CodePageBox").Text = "65001"
            app.Run("validateEncoding")
            ' A recognised name puts a code page number after the prefix. An unrecognised one
            ' leaves only the prefix. Each run raises one dialog, which makes two in all.
            Assert.Equal("CP: 1200", app("CodePageLabel").Text)
            app("CodePageBox").Text = "no-such-encoding"
            app.Run("validateEncoding")
            Assert.Equal("CP: ", app("CodePageLabel").Text)
            Assert.Equal(2, answer.Seen.Count)
        End Using
    End Sub

    <Fact>
    Public Sub NestedRootIsChosenOnlyWithThatOption()
        Dim app As New Filer
        Using answer As New Dialogs(DialogResult.OK)
            app("FolderDialog").SelectedPath = Path.GetTempPath()
            ' Without NestedRootOption the path picked in FolderDialog is not copied into
            ' NestRootBox. With the option set, the path is copied exactly as picked.
            app.Run("setNest")
            Assert.Equal("", app("NestRootBox").Text)
            app("NestedRootOption").Checked = True
            app.Run("setNest")
            Assert.Equal(Path.GetTempPath(), app("NestRootBox").Text)
        End Using
    End Sub

    <Fact>
    Public Sub NativeAllMailOpensTheBoxAndClearsItWhenOff()
        Dim app As New Filer
        ' Checking NativeAllMailCheck makes AllMailBox editable, and allMail then returns whatever
        ' the box holds. Unchecking it locks the box again, and allMail falls back to the default
        ' name.
        app("NativeAllMailCheck").Checked = True
        Assert.False(app("AllMailBox").ReadOnly)
        app("AllMailBox").Text = "Tous les messages"
        Assert.Equal("Tous les messages", app.Run("allMail"))
        app("NativeAllMailCheck").Checked = False
        Assert.True(app("AllMailBox").ReadOnly)
        Assert.Equal("All Mail", app.Run("allMail"))
    End Sub

    <Fact>
    Public Sub TypingIsIgnoredWhileFiling()
        Dim app As New Filer
        Dim key As New KeyPressEventArgs("a"c)
        ' While frozen, a key press is marked handled and so ignored. After release, passKey
        ' leaves a new key unhandled. A fresh KeyPressEventArgs is needed because Handled stays
        ' set from the first call.
        app.Run("freeze")
        app.Run("accKey", Nothing, key)
        Assert.True(key.Handled)
        app.Run("release")
        key = New KeyPressEventArgs("a"c)
        app.Run("passKey", Nothing, key)
        Assert.False(key.Handled)
    End Sub

    <Fact>
    Public Sub ClosingWhileFilingAsksFirst()
        Dim app As New Filer
        Dim closing As New FormClosingEventArgs(CloseReason.UserClosing, False)
        app.Run("freeze")
        ' Answering No to the question asked during filing cancels the close, and only one
        ' question is asked.
        Using answer As New Dialogs(DialogResult.No)
            app.Run("onClose", Nothing, closing)
            Assert.Equal(1, answer.Seen.Count)
        End Using
        Assert.True(closing.Cancel)
    End Sub

    <Fact>
    Public Sub ClosingWhenIdleClosesAndDisposesTheForm()
        ' Application.Exit closes every open form: earlier tests' forms go first.
        For Each other As Form In Application.OpenForms.Cast(Of Form).ToArray
            other.Dispose()
        Next
        Dim app As New Filer
        ' An idle close is not cancelled. DoEvents lets the messages queued by the close run
        ' before IsDisposed is read.
        app.Form.Close()
        Application.DoEvents()
        Assert.True(app.Form.IsDisposed)
    End Sub
End Class
