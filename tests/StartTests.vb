''' <summary>
''' Checks what constructing the form does at start. It prepares WorkFolder, removes earlier mail
''' from it, and sets the title. It also starts an update check on the upLink thread, which the
''' second test serves from a local HTTP server and waits on.
''' </summary>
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

    <Fact>
    Public Sub UpdateCheckFetchesVersionAndPromptsOnlyAboveOwn()
        Dim site As String = Path.Combine(Path.GetTempPath(), "site-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Path.Combine(site, "code", ".net", "VB", "GWFTB"))
        File.WriteAllText(Path.Combine(site, "code", ".net", "VB", "GWFTB", "ver.txt"), "2900")
        ' Python's http.server serves the site folder on port 80. The loop below retries a
        ' connection for up to about ten seconds until the server listens.
        Dim server As Process = Process.Start(New ProcessStartInfo("python3", "-m http.server 80 --bind 127.0.0.1 --directory " & site) With {.UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
        Try
            For i As Integer = 1 To 100
                Try
                    Using New Net.Sockets.TcpClient("127.0.0.1", 80)
                    End Using
                    Exit For
                Catch ex As Net.Sockets.SocketException
                    Thread.Sleep(100)
                End Try
            Next
            ' Deleting any earlier ver.txt means the file read below must have been fetched by
            ' this run.
            File.Delete(Path.Combine(Filer.WorkFolder, "ver.txt"))

            Dim app As New Filer

            ' No prompt is expected for this version, so the thread must end within 30 seconds.
            Assert.True(CType(app("upLink"), Thread).Join(30000), "the update check stopped at the prompt")
            Assert.Equal("2900", File.ReadAllText(Path.Combine(Filer.WorkFolder, "ver.txt")))
        Finally
            ' Stopping the server in Finally shuts it down even when an assertion fails.
            server.Kill()
            server.WaitForExit()
        End Try
    End Sub
End Class
