''' <summary>
''' Runs the Gmail stand-in of stubs/ for one test and keeps what it prints.
''' </summary>
Friend Class Gmail
    Implements IDisposable
    ''' <summary>
    ''' Credentials the server is launched with, for tests to log in with.
    ''' </summary>
    Public Const Account As String = "you@gmail.com", Password As String = "secret1"
    Private ReadOnly server As Process
    ''' <summary>
    ''' Everything the server prints is kept here. The reader thread writes it and Label reads it,
    ''' so both lock on it.
    ''' </summary>
    Private ReadOnly printed As New StringBuilder

    ''' <summary>
    ''' Arguments are the certificate, account, password, quota and All Mail name, each quoted,
    ''' followed by one .eml path per seed. A seed file is named after the current argument count,
    ''' so the first seed is seed5.eml and the second seed6.eml.
    ''' </summary>
    Public Sub New(Optional ByVal quotaKB As Integer = 15728640, Optional ByVal allMail As String = "All Mail", Optional ByVal seeds As String() = Nothing)
        Dim bin As String = Path.Combine(Filer.Root, "stubs", "bin")
        Dim args As String() = {Path.Combine(bin, "imap.gmail.com.pfx"), Account, Password, quotaKB.ToString, allMail}
        For Each seed As String In If(seeds, {})
            Dim eml As String = Path.Combine(Path.GetTempPath(), "seed" & args.Length & ".eml")
            File.WriteAllText(eml, seed)
            args = args.Concat({eml}).ToArray
        Next
        ' UseShellExecute must be False for standard output to be redirected.
        server = Process.Start(New ProcessStartInfo(Path.Combine(bin, "GmailImap"), String.Join(" ", args.Select(Function(a) """" & a & """"))) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim ready As New ManualResetEvent(False)
        Dim reader As New Thread(Sub()
                                     Dim line As String = server.StandardOutput.ReadLine()
                                     Do Until line Is Nothing
                                         SyncLock printed
                                             printed.AppendLine(line)
                                         End SyncLock
                                         ' The first printed line counts as ready. The constructor
                                         ' waits up to 30 seconds for it and fails the test if
                                         ' nothing arrives.
                                         ready.Set()
                                         line = server.StandardOutput.ReadLine()
                                     Loop
                                 End Sub)
        ' A background thread still blocked on the pipe does not keep the test process alive.
        reader.IsBackground = True
        reader.Start()
        Assert.True(ready.WaitOne(30000), "the Gmail stand-in did not start")
    End Sub

    ''' <summary>
    ''' The messages of a label, sorted, as the stand-in last printed them after a LOGOUT.
    ''' </summary>
    Public Function Label(ByVal name As String) As String
        SyncLock printed
            Dim lines As String() = printed.ToString.Split({vbLf}, StringSplitOptions.None)
            ' Takes the last line beginning with the label name and a colon, drops that prefix,
            ' splits on spaces and stray carriage returns, and sorts ordinally. For example,
            ' "INBOX: 3 10 2" gives "10 2 3". Last throws if no such line was printed.
            Return String.Join(" ", lines.Last(Function(l) l.StartsWith(name & ": ")).Substring(name.Length + 2).Split({" "c, vbCr}, StringSplitOptions.RemoveEmptyEntries).OrderBy(Function(id) id, StringComparer.Ordinal))
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Waiting after Kill means the process has ended before Dispose returns.
        server.Kill()
        server.WaitForExit()
    End Sub
End Class
