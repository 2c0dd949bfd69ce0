Public Class StartTests
    <Fact>
    Public Sub StartMakesWorkFolderAndRemovesOldMail()
        Directory.CreateDirectory(Filer.WorkFolder)
        File.WriteAllText(Path.Combine(Filer.WorkFolder, "old.eml"), "x")

        Dim app As New Filer

        Assert.True(Directory.Exists(Filer.WorkFolder))
        Assert.False(File.Exists(Path.Combine(Filer.WorkFolder, "old.eml")))
        Assert.Equal("Toolsmith.Example - GWFTB v2.9: Last GPL Version", app.Form.Text)
    End Sub
End Class
