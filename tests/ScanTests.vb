''' <summary>
''' Scans a generated mail folder and checks what the form lists: mbox files with lowercased paths,
''' prefs.js locations, and the progress text. It also checks that the select-all toggle checks
''' every listed file and then clears them.
''' </summary>
Public Class ScanTests
    <Fact>
    Public Sub ScanListsMboxFilesLowercasedAndFindsPrefs()
        Dim folder As String = Filer.MailFolder("", "")
        Dim local As String = Path.Combine(folder, "profile", "Mail", "Local Folders").ToLower
        Dim app As New Filer

        app.Scan(folder)
        app.Run("busyWorks")

        ' Only the two mbox files are listed, with their paths lowercased, while the inbox.sbd
        ' folder is walked into but not listed. The prefs path keeps its case.
        Assert.Equal({Path.Combine(local, "inbox"), Path.Combine(local, "inbox.sbd", "work")}, app.Items("MboxList"))
        Assert.Contains(Path.Combine(folder, "profile", "prefs.js"), app.Items("prefs"))
        Assert.False(CBool(app("noPrefs")))
        Assert.Equal("Found 2 possible mbox files!", app("progress").Text)
    End Sub

    <Fact>
    Public Sub SelectAllChecksEveryFileThenNone()
        Dim app As New Filer
        app.Scan(Filer.MailFolder("", ""))

        ' The first toggle checks both files and the toggler, and the second clears them.
        app.Run("toggleWorks")
        Assert.Equal(2, app("MboxList").CheckedItems.Count)
        Assert.True(app("toggler").Checked)
        app.Run("toggleWorks")
        Assert.Equal(0, app("MboxList").CheckedItems.Count)
    End Sub
End Class
