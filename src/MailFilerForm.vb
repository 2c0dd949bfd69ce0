' Copies mail from local mbox files into an IMAP mailbox over TLS, filing each message under a
' label taken from a fixed name, the folder hierarchy or the file name, and optionally under
' labels mapped from the tags in a prefs.js file. The Start button runs mailWork on a worker
' thread, which validates settings, builds labelDict and tagDict, then handles each checked file
' in turn: connect, log in, check quota, create labels, select the all-mail folder, read the file
' in chunks and split it into messages. mailKeeper copies each message already online to its
' labels by UID and queues the rest as .eml files, and injectMail then APPENDs the queue. The
' methods share many reused fields (StringBuilders, arrays, the connection), so IMAPer depends on
' the tag left in nPrefix by commandBuilder, and failSafe must run between files to reset them.
' The UI handlers check free2Quit and searchComplete so that a search and a filing job never
' overlap.
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Management
Imports System.Threading
Imports System.Net

Imports anmar.SharpMimeTools
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Collections.ObjectModel

Public Class MailFilerForm

#Region "declarations"
    ' UI Constants
    Private Enum LMethod
        ''' <summary>
        ''' Values returned by labelingMethod; 0 means no option is checked, and mailWork aborts on
        ''' it.
        ''' </summary>
        override = 1
        nested = 2
        filenames = 3
    End Enum

    ''' <summary>
    ''' Chooses which StringBuilders strBCleaner empties: mbox clears msgDump, imap clears
    ''' streamLine and streamDump, all clears all three.
    ''' </summary>
    Private Enum builder
        mbox = 0
        imap = 1
        all = 2
    End Enum

    ''' <summary>
    ''' Outcome of the last IMAP command, kept in cmdResponse. getResponse sets no or bad from the
    ''' status word of the tagged reply line, and IMAPer sets bad on any exception.
    ''' </summary>
    Private Enum cmdState
        ok = 0
        no = 1
        bad = 2
    End Enum

    ''' <summary>
    ''' Tells IMAPer how to send a command and how to cut its reply. initAppend returns after the
    ''' first reply line, and appendMsg sends a file's bytes instead of a tagged command.
    ''' </summary>
    Private Enum imapOp
        none = 0
        login = 1
        sFolder = 2
        checkQuota = 3
        createFolder = 4
        getMsgID = 5
        checkMsgID = 6
        initAppend = 7
        appendMsg = 8
        getBMarked = 9
        getAllMail = 10
    End Enum

    ''' <summary>
    ''' Divisor choice for fileSize; the default unit 0 leaves the size in bytes.
    ''' </summary>
    Private Enum sizeUnit
        KB = 1
        MB = 2
        GB = 3
    End Enum

    ''' <summary>
    ''' WMI class of logical disks; enoughSpace walks its instances to find the FreeSpace of the
    ''' working folder's drive.
    ''' </summary>
    Private localDisk As ManagementClass = New ManagementClass("Win32_LogicalDisk")
    Private VOLUMEs As ManagementObjectCollection = localDisk.GetInstances()

    ' Social stuff
    Private Const serverName As String = "imap.gmail.com"
    ''' <summary>
    ''' Port for IMAP over implicit TLS; mailWork wraps the socket in an SslStream right after
    ''' connecting, before anything is sent.
    ''' </summary>
    Private Const portNumber As Integer = 993
    ''' <summary>
    ''' Suffix of every command tag. commandBuilder puts random digits in front of it, and the
    ''' tagged reply line starting with the full tag is what ends the read loop in IMAPer and splits
    ''' the reply in getResponse.
    ''' </summary>
    Private Const prefix As String = "_____tlsmCMD "
    ''' <summary>
    ''' GETQUOTA on the empty quota root. A reply such as "* QUOTA "" (STORAGE 120 1000)" loses its
    ''' first 20 characters and the ")" in IMAPer, leaving "120 1000", which is used then limit in
    ''' kilobytes.
    ''' </summary>
    Private Const quotaGot As String = "getquota """""
    ''' <summary>
    ''' Separator between mbox messages. Split removes it, so every piece after the first loses its
    ''' "From " line, and writeEML gets mboxHead put back in front.
    ''' </summary>
    Private Const limiter As String = vbLf & "From "
    ''' <summary>
    ''' Line prefix put in front of every message text queued as .eml.
    ''' </summary>
    Private Const mboxHead As String = "From - "
    ''' <summary>
    ''' Header name stripped from the matched line in tagList, leaving only the space-separated tag
    ''' keys.
    ''' </summary>
    Private Const tagProof As String = "X-Mozilla-Keys: "
    Private Const homePage As String = "http://toolsmith.example/products/gwftb/"
    ''' <summary>
    ''' Compared by updater with the integer read from the downloaded ver.txt; only a larger remote
    ''' number triggers the prompt.
    ''' </summary>
    Private Const ver As Integer = 2900

    ' Technical stuff
    Private Const chunk As Integer = 4194304
    ''' <summary>
    ''' Upload limit in bytes, 24.5 × 1024 × 1024 = 25690112; injectMail sends larger .eml files to
    ''' Bad.Mail instead. It also caps the capacity of dirtyHeader.
    ''' </summary>
    Private Const msgLimit As Integer = 25690112
    ''' <summary>
    ''' Status of the last IMAP command; mailWork reads it after SELECT to decide whether to abort.
    ''' </summary>
    Private cmdResponse As Integer = cmdState.ok

    ' File/Folder stuff
    Private wmDir As String = Application.StartupPath & "\GWFTB\"
    ''' <summary>
    ''' Written by updater and read back as an integer to compare with ver.
    ''' </summary>
    Private verFile As String = wmDir & "ver.txt"
    ''' <summary>
    ''' Holds .eml files that injectMail refuses, through badMail.
    ''' </summary>
    Private baDir As String = wmDir & "Bad.Mail\"
    Private logFile As String = wmDir & "GWFTB.log"
    Private errLog As String = wmDir & "GWFTB.Error.log"
    ''' <summary>
    ''' srcMSG and tempMSG are scratch files used only inside writeEML and deleted at its end.
    ''' </summary>
    Private srcMSG As String = wmDir & "src.eml"
    Private tempMSG As String = wmDir & "temp.eml"
    ''' <summary>
    ''' Root of the working folder with the backslash removed, so "C:\" becomes "C:", the form of
    ''' the Name property of Win32_LogicalDisk that enoughSpace compares against.
    ''' </summary>
    Private diskName As String = Replace(My.Computer.FileSystem.GetDirectoryInfo(wmDir).Root.Name, "\", "")

    ''' <summary>
    ''' Opened by mailWork for the mbox file being read.
    ''' </summary>
    Private mboxReader As FileStream
    ''' <summary>
    ''' Feeds the MIME parser in writeEML and inDate.
    ''' </summary>
    Private srcReader As FileStream
    ''' <summary>
    ''' connector, conStream and readConStream are created per mbox file in mailWork and set to
    ''' Nothing by failSafe.
    ''' </summary>
    Private connector As TcpClient
    Private conStream As Stream
    Private readConStream As StreamReader
    Private readSource As StreamReader

    ''' <summary>
    ''' Read buffer of chunk (4194304) bytes. Decoding in mailWork always covers the whole array, so
    ''' it is cleared after each read; otherwise a short final read would decode old bytes a second
    ''' time. Cleared bytes decode to NUL, which is stripped.
    ''' </summary>
    Private rwBuffer(chunk - 1) As Byte

    ''' <summary>
    ''' Text for the search animation in busyWorks.
    ''' </summary>
    Private busyShow As New StringBuilder(30)
    ''' <summary>
    ''' Name of the current step, set by opNamer and shown by alert so that an error says where it
    ''' happened.
    ''' </summary>
    Private opName As New StringBuilder(200)
    ''' <summary>
    ''' Working copy of a label while labelProof strips characters from it.
    ''' </summary>
    Private dirtyLabel As New StringBuilder(5120)
    ''' <summary>
    ''' Output of gLabeler; callers copy it with ToString before the next call overwrites it.
    ''' </summary>
    Private gLabel As New StringBuilder(2048)
    ''' <summary>
    ''' Tag of the command in flight. It stays set until imapCleaner runs, which the APPEND sequence
    ''' in IMAPer depends on.
    ''' </summary>
    Private nPrefix As New StringBuilder(50)
    Private imapCommand As New StringBuilder(1024)
    ''' <summary>
    ''' Message-ID or X-UIDL of the message mailKeeper is handling; fewer than 4 characters counts
    ''' as no ID.
    ''' </summary>
    Private idHeader As New StringBuilder(1024)
    ''' <summary>
    ''' One header line at a time in writeEML.
    ''' </summary>
    Private dirtyHeader As New StringBuilder(51200, msgLimit)
    ''' <summary>
    ''' Decoded mbox text not yet handed to mailKeeper: the partial message after the last separator
    ''' is carried here into the next read.
    ''' </summary>
    Private msgDump As New StringBuilder("")
    ''' <summary>
    ''' streamLine is the last reply line read; streamDump collects every line of the current
    ''' command's reply.
    ''' </summary>
    Private streamLine As New StringBuilder("")
    Private streamDump As New StringBuilder("")
    ''' <summary>
    ''' Bytes of the command or line end that IMAPer sends.
    ''' </summary>
    Private data(-1) As Byte

    ''' <summary>
    ''' False from freeze until release while a filing job runs. The handlers refuse input while it
    ''' is false, and onClose asks before quitting.
    ''' </summary>
    Private free2Quit As Boolean = True
    ''' <summary>
    ''' False while mboxSearch runs; busyWorks animates until it turns true, and the Play, encoding
    ''' and toggle handlers wait for it.
    ''' </summary>
    Private searchComplete As Boolean = True
    Private overrideLabel As Boolean = False
    ''' <summary>
    ''' Set only through considerTags, after a prefs.js exists and a mail folder is chosen.
    ''' </summary>
    Private useTags As Boolean = False
    ''' <summary>
    ''' True unless mboxSearch found at least one prefs.js.
    ''' </summary>
    Private noPrefs As Boolean = False
    ''' <summary>
    ''' Set once tag labels are created on the current connection; failSafe resets it after each
    ''' file.
    ''' </summary>
    Private doneTagging As Boolean = False
    ''' <summary>
    ''' Result of quotaOK; gates queuing of messages without an ID and all of injectMail.
    ''' </summary>
    Private uploadAllowed As Boolean = False
    Private logAll As Boolean = False

    ''' <summary>
    ''' quotaBounds holds used and limit from GETQUOTA, msgBin the pieces of the split mbox text,
    ''' response the reply split on the tag, and msgList the UIDs returned by SEARCH.
    ''' </summary>
    Private quotaBounds(-1), msgBin(-1), response(-1), msgList(-1) As String
    ''' <summary>
    ''' Tag key and tag name parsed from one prefs.js line in loadTags.
    ''' </summary>
    Private tagDuo(-1) As String

    ''' <summary>
    ''' tagDict maps a tag key from X-Mozilla-Keys to its encoded label; labelDict maps a label
    ''' path, built by loadLabels, to its encoded mailbox name.
    ''' </summary>
    Private tagDict As New Dictionary(Of String, String)
    Private labelDict As New Dictionary(Of String, String)
    ''' <summary>
    ''' Encoding for decoding mbox bytes and for every writeFile; mailWork sets it from the code
    ''' page box before any file is written.
    ''' </summary>
    Private myEnc As Encoding
    ''' <summary>
    ''' Big-endian UTF-16 without a byte order mark, as mb64 needs.
    ''' </summary>
    Private uEnc As New UnicodeEncoding(True, False)
    ''' <summary>
    ''' fork runs mailWork or mboxSearch, busy runs busyWorks, and upLink runs updater.
    ''' </summary>
    Private fork, busy, upLink As System.Threading.Thread
    Private smMSG As SharpMimeMessage
    Private sMSG As SharpMessage
#End Region

#Region "auxiliary"
    ''' <summary>
    ''' Name of the all-mail folder to look for in the LIST reply. A custom name goes through
    ''' i18nLabel with root set, so its spaces stay spaces.
    ''' </summary>
    Private Function allMail() As String
        If NativeAllMailCheck.Checked Then
            Return Me.i18nLabel(Me.AllMailBox.Text, True)
        Else
            Return "All Mail"
        End If
    End Function


#End Region

#Region "IO"
    ''' <summary>
    ''' Kills every process with this program's name, this one included, so the program ends even
    ''' while worker threads are still running.
    ''' </summary>
    Private Sub killMe()
        Dim processes() As Process

        processes = Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)
        For Each currentProcess As Process In processes
            currentProcess.Kill()
        Next
    End Sub

    ''' <summary>
    ''' Runs on upLink at load. A download failure, a missing file or a non-numeric content throws
    ''' and is swallowed, so the check fails silently; the download overwrites the old file with a
    ''' 60000 ms timeout.
    ''' </summary>
    Private Sub updater()
        Try
            My.Computer.Network.DownloadFile("http://toolsmith.example/code/.net/VB/GWFTB/ver.txt", verFile, "", "", False, 60000, True)
            If Me.fileFound(Me.verFile) AndAlso CInt(Me.readFile(Me.verFile)) > ver Then
                Dim yn As DialogResult = MessageBox.Show("A newer version is released. Update recommended." _
                & vbNewLine & vbNewLine & "Do you want to go to download page now?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Information)
                If yn = DialogResult.Yes Then
                    Process.Start(homePage)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Switches the window to Minimized and back to Normal; called at load and after an abort.
    ''' </summary>
    Private Sub dotNetShame()
        Me.WindowState = FormWindowState.Minimized
        Me.WindowState = FormWindowState.Normal
    End Sub

    Private Sub alert(ByVal txt As String)
        Me.progress.AppendText(vbNewLine & "Error@" & Me.opName.ToString & ": " & txt & vbNewLine)
    End Sub

    ''' <summary>
    ''' Without append the old text is replaced; with append the name is added followed by "
    ''' &gt;&gt; ", so names can be chained into a path of steps.
    ''' </summary>
    Private Sub opNamer(ByVal name As String, Optional ByVal append As Boolean = False)
        If append Then
            Me.opName.Append(name & " >> ")
        Else
            Me.opName.Remove(0, Me.opName.Length)
            GC.Collect()
            Me.opName.Insert(0, name, 1)
        End If
    End Sub

    ''' <summary>
    ''' Locks the account controls by type name: text boxes lose their shortcut menu (the KeyPress
    ''' handlers block typing), and radio buttons and check boxes stop toggling on click.
    ''' </summary>
    Private Sub freeze()
        Me.free2Quit = False

        For Each item As Object In Me.AccountGroup.Controls
            Select Case item.GetType.ToString.ToLower
                Case "system.windows.forms.textbox"
                    item.ShortcutsEnabled = False
                Case "system.windows.forms.radiobutton"
                    item.AutoCheck = False
                Case "system.windows.forms.checkbox"
                    item.AutoCheck = False
            End Select
        Next

        Me.yesLog.AutoCheck = False
        Me.MboxList.Enabled = False
        Me.UploadProgressBar.Value = 0
    End Sub

    ''' <summary>
    ''' Reverses freeze, resets the Play caption and marks the form idle again, which the handlers
    ''' check through free2Quit.
    ''' </summary>
    Private Sub release()
        For Each item As Object In Me.AccountGroup.Controls
            Select Case item.GetType.ToString.ToLower
                Case "system.windows.forms.textbox"
                    item.ShortcutsEnabled = True
                Case "system.windows.forms.radiobutton"
                    item.AutoCheck = True
                Case "system.windows.forms.checkbox"
                    item.AutoCheck = True
            End Select
        Next

        Me.yesLog.AutoCheck = True
        Me.Play.Text = "Start Filing!"
        Me.MboxList.Enabled = True
        Me.free2Quit = True
    End Sub

    ''' <summary>
    ''' Sets one element to its default; an index out of range or a Nothing array is swallowed.
    ''' </summary>
    Private Sub clearElement(ByRef arr As Array, ByVal i As Integer)
        Try
            Array.Clear(arr, i, 1)
        Catch ex As Exception
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Sets every element to its default and keeps the length; a Nothing array throws inside and is
    ''' swallowed.
    ''' </summary>
    Private Sub clearArray(ByRef arr As Array)
        Try
            Array.Clear(arr, 0, arr.Length)
        Catch ex As Exception
        End Try
        GC.Collect()
    End Sub

    Private Sub flusher(ByRef stream As Stream)
        Try
            stream.Flush()
        Catch ex As Exception
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Brings the shared state back to empty between files and after an abort: builders, arrays and
    ''' the tag map are emptied, connection references are dropped, and every queued .eml is
    ''' deleted, which discards anything not yet uploaded.
    ''' </summary>
    Private Sub failSafe()
        Me.strBCleaner(builder.all)
        Me.clearArray(msgBin)
        Me.clearArray(rwBuffer)
        Me.clearArray(tagDuo)
        msgBin = Nothing
        Me.mboxReader = Nothing
        Me.readConStream = Nothing
        Me.conStream = Nothing
        Me.connector = Nothing
        Me.tagDict.Clear()
        Me.clearEML()
        Me.doneTagging = False
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Deletes the log through cmd without waiting for it to finish.
    ''' </summary>
    Private Sub clearLog()
        Shell("cmd /c del /f /q """ & Me.logFile & """", AppWinStyle.Hide, False)
    End Sub

    ''' <summary>
    ''' Deletes every .eml in the working folder, the upload queue; it waits for cmd to finish so
    ''' that the next step sees an empty folder.
    ''' </summary>
    Private Sub clearEML()
        Shell("cmd /c del /f /q """ & Me.wmDir & "*.eml""", AppWinStyle.Hide, True)
    End Sub

    ''' <summary>
    ''' Checks the selection by asking for the encoding and shows its code page. A numeric entry is
    ''' taken as a code page and anything else as an encoding name; an unknown one throws, and the
    ''' label is reset to "CP: " and False returned.
    ''' </summary>
    Private Function validEnc() As Boolean
        Try
            Select Case Me.CodePageBox.Text
                Case Me.CodePageBox.Items(0)
                    Me.CodePageLabel.Text = "CP: " & Encoding.Default.WindowsCodePage.ToString
                Case Me.CodePageBox.Items(1)
                    Me.CodePageLabel.Text = "CP: 1200"
                Case Else
                    If IsNumeric(Me.CodePageBox.Text) Then
                        Encoding.GetEncoding(CInt(Me.CodePageBox.Text))
                        Me.CodePageLabel.Text = "CP: " & Encoding.GetEncoding(CInt(Me.CodePageBox.Text)).WindowsCodePage.ToString
                    Else
                        Encoding.GetEncoding(Me.CodePageBox.Text)
                        Me.CodePageLabel.Text = "CP: " & Encoding.GetEncoding(Me.CodePageBox.Text).WindowsCodePage.ToString
                    End If
            End Select
            Return True
        Catch ex As Exception
            Me.CodePageLabel.Text = "CP: "
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same mapping as validEnc, but list item 1 gives UTF-8. An unknown name throws here uncaught,
    ''' so validEnc must pass first, as mailWork does.
    ''' </summary>
    Private Function getEnc() As Encoding
        Select Case Me.CodePageBox.Text
            Case Me.CodePageBox.Items(0)
                Return Encoding.Default
            Case Me.CodePageBox.Items(1)
                Return Encoding.UTF8
            Case Else
                If IsNumeric(Me.CodePageBox.Text) Then
                    Return Encoding.GetEncoding(CInt(Me.CodePageBox.Text))
                Else
                    Return Encoding.GetEncoding(Me.CodePageBox.Text)
                End If
        End Select
    End Function

    ''' <summary>
    ''' Concatenates m random numbers as text, reseeding from the timer each time, e.g. one value
    ''' like "0.7055475". rando(9) names the queued files and makes the APPEND keywords.
    ''' </summary>
    Private Function rando(Optional ByRef m As Integer = 1) As String
        Dim v As String = ""

        For i As Integer = 1 To m
            Randomize()
            v = v & Rnd().ToString
        Next
        Return v
    End Function

    ''' <summary>
    ''' Size of a file, or the character count of a string when self is set, divided by the chosen
    ''' unit. Dividing a Long with / yields a Double that is rounded back, banker's style: 1536
    ''' bytes in KB is 1.5, stored as 2.
    ''' </summary>
    Private Function fileSize(ByRef fileString As String, Optional ByVal unit As Integer = 0, Optional ByVal self As Boolean = False) As Long
        If self Then
            fileSize = fileString.Length
        Else
            ' The path goes through onDisk, so lowercased paths from the mbox list still resolve.
            fileSize = My.Computer.FileSystem.GetFileInfo(Me.onDisk(fileString)).Length
        End If

        Select Case unit
            Case sizeUnit.KB
                fileSize /= 1024
            Case sizeUnit.MB
                fileSize /= 1024 * 1024
            Case sizeUnit.GB
                fileSize /= 1024 * 1024 * 1024
        End Select
    End Function

    Private Function fileFound(ByVal filePath As String) As Boolean
        Return My.Computer.FileSystem.FileExists(filePath)
    End Function

    ''' <summary>
    ''' The file as it is spelt on disk. The mbox list holds lowercased paths, which a case-sensitive
    ''' file system does not find as they are.
    ''' </summary>
    Private Function onDisk(ByVal filePath As String) As String
        If Me.fileFound(filePath) Then Return filePath
        ' Starts at the root and, for each path component, takes the first directory entry whose
        ' name matches ignoring case; First throws when nothing matches, so a missing file raises
        ' an exception here.
        Dim found As String = IO.Path.GetPathRoot(filePath)
        For Each part As String In filePath.Substring(found.Length).Split(IO.Path.DirectorySeparatorChar)
            found = IO.Directory.GetFileSystemEntries(found).First(Function(e) IO.Path.GetFileName(e).ToLower = part.ToLower)
        Next
        Return found
    End Function

    Private Function folderFound(ByVal folPath As String) As Boolean
        Return My.Computer.FileSystem.DirectoryExists(folPath)
    End Function

    Private Function readFile(ByVal filePath As String) As String
        Return My.Computer.FileSystem.ReadAllText(filePath)
    End Function

    Private Function readBinary(ByVal filePath As String) As Byte()
        Return My.Computer.FileSystem.ReadAllBytes(filePath)
    End Function

    ''' <summary>
    ''' Writes in myEnc, appending or replacing as asked.
    ''' </summary>
    Private Sub writeFile(ByVal filePath As String, ByVal text As String, ByVal append As Boolean)
        My.Computer.FileSystem.WriteAllText(filePath, text, append, Me.myEnc)
    End Sub

    Private Sub deleteFile(ByRef filePath As String)
        If Me.fileFound(filePath) Then My.Computer.FileSystem.DeleteFile(filePath)
    End Sub

    ''' <summary>
    ''' Parses the message with the MIME library only to learn how many lines its header has, then
    ''' copies that many source lines forced to ASCII, and appends the body unchanged.
    ''' </summary>
    Private Sub writeEML(ByVal emlPath As String, ByVal src As String)
        'HeaderChecker
        'short header lines that are empty or only '?' are not written
        Me.UploadCountLabel.Text = (CInt(Me.UploadCountLabel.Text) + 1).ToString
        Dim headerLines As Integer = 0, headerI As Integer = 0

        Try
            Me.deleteFile(tempMSG)
            Me.deleteFile(srcMSG)

            ' The text goes through a file because the parser reads from a stream.
            Me.writeFile(srcMSG, src, False)
            srcReader = New FileStream(srcMSG, FileMode.Open)
            smMSG = New SharpMimeMessage(srcReader)
            Me.writeFile(tempMSG, smMSG.Header.RawHeaders, False)
            srcReader.Close()

            ' Number of LF-split pieces of the raw header, which is one more than the number of
            ' LFs in it.
            headerLines = Split(Me.readFile(Me.tempMSG), vbLf).Count
            Me.deleteFile(Me.tempMSG)

            Me.writeFile(tempMSG, src, False)
            ' Reads the copy back in myEnc, honouring a byte order mark if one is present.
            Me.readSource = New StreamReader(tempMSG, Me.myEnc, True)
            Do Until headerI = headerLines
                Me.dirtyHeader.Remove(0, Me.dirtyHeader.Length)
                ' The ASCII round trip turns every non-ASCII character into "?". ReadLine returns
                ' Nothing at the end of the file, which makes GetBytes throw, so a short file ends
                ' in the Catch.
                Me.dirtyHeader.Insert(0, Encoding.ASCII.GetString(Encoding.ASCII.GetBytes(Me.readSource.ReadLine)), 1)
                If Me.dirtyHeader.ToString.Length < 4 Then
                    If Not Me.dirtyHeader.ToString = "" AndAlso Not Regex.IsMatch(Me.dirtyHeader.ToString, "^\?*$") Then Me.writeFile(emlPath, Me.dirtyHeader.ToString & vbNewLine, True)
                Else
                    Me.writeFile(emlPath, Me.dirtyHeader.ToString & vbNewLine, True)
                End If
                headerI += 1
            Loop
            ' Everything after the counted header lines, the body included, is copied as it is.
            Me.writeFile(emlPath, Me.readSource.ReadToEnd, True)
            Me.readSource.Close()
        Catch ex As Exception
            ' Closes what the exception left open, so that the temp files below can go.
            If Me.srcReader IsNot Nothing Then Me.srcReader.Close()
            If Me.readSource IsNot Nothing Then Me.readSource.Close()
        End Try

        ' Runs after both success and failure, so the scratch files never outlive one call.
        Me.readSource = Nothing
        Me.deleteFile(Me.srcMSG)
        Me.deleteFile(Me.tempMSG)
        headerLines = Nothing
        headerI = Nothing
        Me.smMSG = Nothing
        GC.Collect()
    End Sub

    Private Sub writeFolder(ByVal folPath As String)
        If Not Me.folderFound(folPath) Then My.Computer.FileSystem.CreateDirectory(folPath)
    End Sub

    ''' <summary>
    ''' True when the working folder's drive has at least twice the mbox file's size free, e.g. 3 GB
    ''' free for a 1 GB file gives 3 ≥ 2. An empty file always passes; an unmatched drive name or
    ''' any exception gives False.
    ''' </summary>
    Private Function enoughSpace(ByRef diskName As String, ByRef item As String) As Boolean
        Dim vUnit As ManagementBaseObject, enough As Boolean = False

        Try
            For Each vUnit In VOLUMEs
                If vUnit("Name").ToString.ToLower = diskName.ToLower Then
                    If Me.fileSize(item) > 0 Then
                        If Convert.ToInt64(vUnit("FreeSpace").ToString) / Me.fileSize(item) >= 2 Then
                            enough = True
                        End If
                    Else
                        enough = True
                    End If
                End If
            Next
        Catch ex As Exception
            enough = False
        End Try
        Return enough
    End Function
#End Region

#Region "Network"
    ''' <summary>
    ''' Makes an IMAP quoted string by escaping backslash and double quote: a"b\c becomes "a\"b\\c".
    ''' </summary>
    Private Function imapQuote(ByVal value As String) As String
        Return Chr(34) & Replace(Replace(value, "\", "\\"), Chr(34), "\" & Chr(34)) & Chr(34)
    End Function

    Private Function pass() As String
        pass = Me.imapQuote(Me.password.Text)
    End Function

    ''' <summary>
    ''' Only a shape check: an account of 6 or more characters containing "@" and a password of 6 or
    ''' more; nothing is checked against the server.
    ''' </summary>
    Private Function credMaybeOK() As Boolean
        credMaybeOK = True
        If Me.account.Text.Length < 6 OrElse Not Me.account.Text.Contains("@") Then credMaybeOK = False
        If Me.password.Text.Length < 6 Then credMaybeOK = False
    End Function

    ''' <summary>
    ''' Prefers Message-ID over X-UIDL, anywhere in the text. Removing 12 characters drops
    ''' "message-id: " and keeping up to the last "&gt;" on the line leaves "&lt;a@b&gt;"; for
    ''' X-UIDL 8 characters drop "x-uidl: ". A match too short for Remove throws and gives "".
    ''' mailKeeper tells the two kinds apart by the leading "&lt;".
    ''' </summary>
    Private Function msgID(ByVal msg As String) As String
        Try
            If msg.ToLower.Contains("message-id") Then
                Return Regex.Match(msg, "message-id.*>", RegexOptions.IgnoreCase).Value.Remove(0, 12).Replace(vbLf, "").Replace(vbCr, "").Replace("!", "").Replace("%", "")
            ElseIf msg.ToLower.Contains("x-uidl") Then
                Return Regex.Match(msg, "x-uidl.*", RegexOptions.IgnoreCase).Value.Remove(0, 8).Replace(vbLf, "").Replace(vbCr, "").Replace("!", "").Replace("%", "")
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds the date-time string for APPEND as dd-mon-yyyy HH:mm:ss followed by the offset. "zz"
    ''' gives only the hours of the local system time zone's offset, and "00" is appended, so +05:30
    ''' becomes +0500. An unreadable date gives "".
    ''' </summary>
    Private Function inDate(ByVal filePath As String) As String
        srcReader = New FileStream(filePath, FileMode.Open)
        smMSG = New SharpMimeMessage(srcReader)
        sMSG = New SharpMessage("Date: " & smMSG.Header.Date)
        Dim bDate As String = ""

        Try
            Select Case Me.sMSG.Date.ToString("MM")
                Case "01"
                    bDate = "jan"
                Case "02"
                    bDate = "feb"
                Case "03"
                    bDate = "mar"
                Case "04"
                    bDate = "apr"
                Case "05"
                    bDate = "may"
                Case "06"
                    bDate = "jun"
                Case "07"
                    bDate = "jul"
                Case "08"
                    bDate = "aug"
                Case "09"
                    bDate = "sep"
                Case "10"
                    bDate = "oct"
                Case "11"
                    bDate = "nov"
                Case "12"
                    bDate = "dec"
                Case Else
                    bDate = "fail"
            End Select

            If bDate = "fail" Then
                inDate = ""
            Else
                inDate = Me.sMSG.Date.ToString("dd") & "-" & bDate & "-" & Me.sMSG.Date.ToString("yyyy HH:mm:ss zz") & "00"
            End If
            srcReader.Close()
        Catch ex As Exception
            inDate = ""
        End Try

        bDate = Nothing
        Me.sMSG = Nothing
        Me.smMSG = Nothing
        GC.Collect()
    End Function

    ''' <summary>
    ''' Reads the selected prefs.js and fills tagDict. Removing 25 characters drops the text up to
    ''' the tag key, and the split on .tag", separates key and name: a line for key work with name
    ''' "Work" gives tagDict("work") = the encoded "Work". A duplicate key makes Add throw, and the
    ''' function returns False.
    ''' </summary>
    Private Function loadTags() As Boolean
        loadTags = True
        Dim mColl As MatchCollection

        Try
            mColl = Regex.Matches(Me.readFile(CStr(Me.prefs.SelectedItem)), "user_pref\(.mailnews.tags.*.tag.*", RegexOptions.IgnoreCase)
            For i As Integer = 0 To mColl.Count - 1
                If mColl(i).Length > 7 AndAlso mColl(i).Value.Contains(",") Then
                    clearArray(tagDuo)
                    tagDuo = mColl(i).Value.Remove(0, 25).Replace(");", "").Replace("\""", "`").Replace(vbLf, "").Replace(vbCr, "").Split(New String() {".tag"","}, StringSplitOptions.RemoveEmptyEntries)
                    gLabeler(Me.tagDuo(1).Replace("""", "").Trim())
                    tagDict.Add(Me.tagDuo(0).Replace("""", "").Trim(), Me.gLabel.ToString)
                End If
            Next
            mColl = Nothing
            GC.Collect()
        Catch ex As Exception
            mColl = Nothing
            GC.Collect()
            loadTags = False
        End Try
    End Function

    ''' <summary>
    ''' Takes the first X-Mozilla-Keys line and splits it on spaces, so "X-Mozilla-Keys: work later"
    ''' gives {"work", "later"}; no such line gives an empty array.
    ''' </summary>
    Private Function tagList(ByRef msg As String) As String()
        Dim keys As String = Regex.Match(msg, "X-Mozilla-Keys: .*", RegexOptions.IgnoreCase).Value.Replace(vbLf, "").Replace(vbCr, "").Replace(tagProof, "").Trim()
        Return keys.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>
    ''' When several options are checked, the last test wins; none checked gives 0.
    ''' </summary>
    Private Function labelingMethod() As Integer
        labelingMethod = 0
        If Me.OverrideLabelOption.Checked Then labelingMethod = LMethod.override
        If Me.NestedRootOption.Checked Then labelingMethod = LMethod.nested
        If Me.FileNamesOption.Checked Then labelingMethod = LMethod.filenames
    End Function

    Private Sub gLabeler(ByRef lbl As String)
        Me.gLabel.Remove(0, Me.gLabel.Length)
        Me.gLabel.Insert(0, Me.i18nLabel(lbl), 1)
    End Sub

    ''' <summary>
    ''' Only checks that the server name resolves through DNS; no connection is tried.
    ''' </summary>
    Private Function connected() As Boolean
        Try
            If Dns.GetHostEntry(serverName).AddressList.Length < 1 Then
                connected = False
            Else
                connected = True
            End If
        Catch ex As Exception
            connected = False
        End Try
    End Function

    ''' <summary>
    ''' Builds a fresh tag such as "0.7055475" followed by prefix and the full command line ending
    ''' in CRLF. With logging on, a login is written with the password masked.
    ''' </summary>
    Private Sub commandBuilder(ByRef cmd As String)
        Try
            Me.nPrefix.Remove(0, Me.nPrefix.Length)
            Me.imapCommand.Remove(0, Me.imapCommand.Length)

            Me.nPrefix.Insert(0, Me.rando() & prefix, 1)
            Me.imapCommand.Insert(0, Me.nPrefix.ToString & cmd & vbNewLine, 1)

            If logAll Then
                If cmd.StartsWith("login ") Then
                    Me.writeFile(logFile, Me.nPrefix.ToString & "login ***" & vbNewLine, True)
                Else
                    Me.writeFile(logFile, Me.imapCommand.ToString, True)
                End If
            End If
            cmd = Nothing
        Catch ex As Exception
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Splits the reply on the tag. Piece 1 starts with the tagged status, and NO or BAD gives
    ''' "FAILURE". Otherwise piece 0, the untagged lines, is returned minus preBytes characters,
    ''' e.g. 8 removes "* SEARCH" and leaves " 12 34". A reply without the tag, or one shorter than
    ''' preBytes, throws and gives "FAILURE" with BAD.
    ''' </summary>
    Private Function getResponse(Optional ByVal preBytes As Integer = 0) As String
        Me.cmdResponse = cmdState.ok

        Try
            Me.response = Split(Me.streamDump.ToString, Me.nPrefix.ToString)

            If Me.response(1).Trim.ToLower.Replace(vbLf, "").Replace(vbCr, "").StartsWith("no") Then
                cmdResponse = cmdState.no
                getResponse = "FAILURE"
            ElseIf Me.response(1).Trim.ToLower.Replace(vbLf, "").Replace(vbCr, "").StartsWith("bad") Then
                cmdResponse = cmdState.bad
                getResponse = "FAILURE"
            Else
                getResponse = Split(Me.streamDump.ToString, Me.nPrefix.ToString)(0).Remove(0, preBytes)
            End If
        Catch ex As Exception
            Me.clearArray(Me.response)
            Me.cmdResponse = cmdState.bad
            getResponse = "FAILURE"
        End Try
        Me.clearArray(Me.response)
    End Function

    ''' <summary>
    ''' Replaces streamLine with the next reply line; a read error such as a timeout is swallowed
    ''' and leaves it empty.
    ''' </summary>
    Private Sub streamLineFiller()
        Try
            Me.streamLine.Remove(0, Me.streamLine.Length)
            Me.streamLine.Insert(0, Me.readConStream.ReadLine, 1)
            GC.Collect()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub streamLineCleaner()
        Try
            Me.streamLine.Remove(0, Me.streamLine.Length)
        Catch ex As Exception
        End Try
        GC.Collect()
    End Sub

    Private Sub strBCleaner(ByVal builderGroup As Integer)
        Try
            Select Case builderGroup
                Case builder.mbox
                    Me.msgDump.Remove(0, Me.msgDump.Length)
                Case builder.imap
                    Me.streamLine.Remove(0, Me.streamLine.Length)
                    Me.streamDump.Remove(0, Me.streamDump.Length)
                Case builder.all
                    Me.msgDump.Remove(0, Me.msgDump.Length)
                    Me.streamLine.Remove(0, Me.streamLine.Length)
                    Me.streamDump.Remove(0, Me.streamDump.Length)
            End Select
        Catch ex As Exception
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Forgets the tag and the command after a reply has been fully handled.
    ''' </summary>
    Private Sub imapCleaner()
        Try
            Me.strBCleaner(builder.imap)
            Me.clearArray(Me.data)
            Me.nPrefix.Remove(0, Me.nPrefix.Length)
            Me.imapCommand.Remove(0, Me.imapCommand.Length)
        Catch ex As Exception
        End Try
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Sends one command and collects every reply line up to and including the tagged one, or up to
    ''' the end of the stream when the server closes it first. Errors, and a reply without the tag,
    ''' give "FAILURE" with cmdResponse set to BAD.
    ''' </summary>
    Private Function IMAPer(ByVal cmd As String, Optional ByVal operation As Integer = imapOp.none) As String
        Try
            Me.strBCleaner(builder.imap)
            Me.clearArray(Me.data)

            ' For appendMsg, cmd is a file path: its bytes go out as the literal announced by
            ' initAppend, followed by the CRLF that ends the APPEND.
            If operation = imapOp.appendMsg Then
                Me.conStream.Write(Me.readBinary(cmd), 0, CInt(Me.fileSize(cmd)))
                Me.conStream.Flush()
                Me.data = Encoding.UTF8.GetBytes(vbCrLf.ToCharArray)
            Else
                Me.commandBuilder(cmd)
                Me.data = Encoding.UTF8.GetBytes(imapCommand.ToString.ToCharArray)
            End If

            Me.conStream.Write(Me.data, 0, Me.data.Length)
            Me.conStream.Flush()

            Me.streamLineFiller()
            ' After initAppend only the continuation line is read. Returning here skips
            ' imapCleaner, so nPrefix keeps the APPEND tag, and the following appendMsg call waits
            ' for that tag.
            If operation = imapOp.initAppend Then Return ""

            Me.streamDump.Insert(0, Me.streamLine.ToString & vbNewLine, 1)
            ' The first line read can also be the server's greeting, which the login call
            ' therefore collects along with its own reply.
            Do Until streamLine.ToString.StartsWith(Me.nPrefix.ToString) OrElse Me.readConStream.EndOfStream
                Me.streamLineFiller()
                Me.streamDump.Append(Me.streamLine.ToString & vbNewLine)
            Loop
            Me.streamLineCleaner()

            If logAll Then Me.writeFile(logFile, Me.streamDump.ToString, True)

            Select Case operation
                Case imapOp.getAllMail
                    ' Finds a bracketed name followed by "/" and the all-mail name in the LIST
                    ' reply, e.g. "[Box]/All Mail"; the all-mail text goes into the pattern
                    ' unescaped.
                    IMAPer = Regex.Match(Me.getResponse(), "\[.*]/" & Me.allMail).Value.Replace(vbLf, "").Replace(vbCr, "")
                Case imapOp.getMsgID
                    IMAPer = Me.msgID(Me.streamDump.ToString)
                Case imapOp.checkMsgID
                    ' Strips "* SEARCH" and keeps the space-separated UIDs.
                    IMAPer = Me.getResponse(8).Replace(vbLf, "").Replace(vbCr, "")
                Case imapOp.getBMarked
                    ' Strips "* SEARCH " so that a single match leaves just one UID.
                    IMAPer = Me.getResponse(9).Replace(vbLf, "").Replace(vbCr, "")
                Case imapOp.checkQuota
                    IMAPer = Me.getResponse(20).Replace(")", "").Replace(vbLf, "").Replace(vbCr, "")
                Case Else
                    IMAPer = Me.getResponse()
            End Select
            Me.imapCleaner()
        Catch ex As Exception
            cmdResponse = cmdState.bad
            Return "FAILURE"
        End Try
    End Function

    ''' <summary>
    ''' Allows upload when used plus the whole mbox file, both in KB, stays under 85% of the limit.
    ''' With used 12000000 and limit 15000000, a file of 500000 KB gives 0.833 and passes; 800000 KB
    ''' gives 0.853 and fails. A failed or non-numeric reply also sets uploadAllowed to False.
    ''' </summary>
    Private Function quotaOK(ByRef item As String) As Boolean
        Me.quotaBounds = Split(Me.IMAPer(quotaGot, imapOp.checkQuota), " ")
        If Not Join(Me.quotaBounds, " ").Replace(vbNullChar, "").Trim.Contains("FAILURE") Then
            If Not IsNumeric(Me.quotaBounds(0)) Then GoTo failed
            If Not IsNumeric(Me.quotaBounds(1)) Then GoTo failed
            GoTo ok
        End If
failed:
        Me.uploadAllowed = False
        quotaOK = False
        GoTo aftermath
ok:
        If (CInt(Me.quotaBounds(0)) + Me.fileSize(item, sizeUnit.KB)) / CInt(Me.quotaBounds(1)) >= 0.85 Then
            quotaOK = False
            Me.uploadAllowed = False
        Else
            quotaOK = True
            Me.uploadAllowed = True
        End If
aftermath:
        Me.clearArray(Me.quotaBounds)
    End Function

    ''' <summary>
    ''' Cuts to 225 characters, turns spaces into "_" unless root, and removes control characters
    ''' and ! " # % &amp; ' ( ) * ; &lt; = &gt; ? [ \ ] ^ { | } ~ DEL. "Work &amp; Play?" becomes
    ''' "Work__Play". "/" is kept, which loadLabels uses for nesting, and with "&amp;" gone
    ''' i18nLabel's "&amp;" can only start an encoded run.
    ''' </summary>
    Private Function labelProof(ByRef lbl As String, Optional ByVal root As Boolean = False) As String
        Me.dirtyLabel.Remove(0, Me.dirtyLabel.Length)
        Me.dirtyLabel.Insert(0, lbl, 1)

        'Gmail Label Limit: 225 characters
        If lbl.Length > 225 Then Me.dirtyLabel.Remove(225, lbl.Length - 225)
        If Not root Then Me.dirtyLabel.Replace(" ", "_")

        'basic non-visible ascii chars: 0~31
        For z As Integer = 0 To 31
            Me.dirtyLabel.Replace(Chr(z), "")
        Next
        'basic printable ascii chars: 33~126
        For z As Integer = 33 To 35
            Me.dirtyLabel.Replace(Chr(z), "")
        Next

        For z As Integer = 37 To 42
            Me.dirtyLabel.Replace(Chr(z), "")
        Next

        For z As Integer = 59 To 63
            Me.dirtyLabel.Replace(Chr(z), "")
        Next

        For z As Integer = 91 To 94
            Me.dirtyLabel.Replace(Chr(z), "")
        Next

        For z As Integer = 123 To 127
            Me.dirtyLabel.Replace(Chr(z), "")
        Next

        Dim nLabel As String = Me.dirtyLabel.ToString
        GC.Collect()
        Return nLabel
    End Function

    ''' <summary>
    ''' Base64 of big-endian UTF-16 with the padding dropped and "," for "/", as IMAP's modified
    ''' UTF-7 has it. For example, "é" (bytes 00 E9) gives "AOk".
    ''' </summary>
    Private Function mb64(ByRef uChar() As Char) As String
        Return Convert.ToBase64String(Me.uEnc.GetBytes(uChar)).Replace("=", "").Replace("/", ",")
    End Function

    ''' <summary>
    ''' Keeps ASCII runs as they are and writes each run of characters above 127 as "&amp;", mb64 of
    ''' the run, and "-". "Aé" gives "A&amp;AOk-" and "éA" gives "&amp;AOk-A". A label that
    ''' labelProof empties, or any error, gives "badLabel".
    ''' </summary>
    Private Function i18nLabel(ByRef lbl As String, Optional ByVal root As Boolean = False) As String
        Dim uLabel As New StringBuilder(""), pLabel As New StringBuilder("")
        Dim uTemp As New StringBuilder("")

        Try
            Dim labelChars() As Char = labelProof(lbl, root).ToCharArray
            Dim uOpen As Boolean = False
            Dim charCode As Integer

            For i As Integer = 0 To UBound(labelChars)
                charCode = AscW(labelChars(i))
                If i = 0 Then
                    If charCode > 127 Then
                        uTemp.Append(labelChars(i))
                    Else
                        pLabel.Append(labelChars(i))
                    End If
                Else
                    If charCode > 127 Then
                        ' On entering a non-ASCII run, the pending ASCII text is flushed first.
                        If Not uOpen Then uLabel.Append(pLabel.ToString)
                        pLabel.Remove(0, pLabel.Length)
                        uTemp.Append(labelChars(i))
                    Else
                        ' On leaving a non-ASCII run, the run is flushed in encoded form.
                        If uOpen Then uLabel.Append("&" & Me.mb64(uTemp.ToString.ToCharArray) & "-")
                        uTemp.Remove(0, uTemp.Length)
                        pLabel.Append(labelChars(i))
                    End If
                End If

                If charCode > 127 Then
                    uOpen = True
                Else
                    uOpen = False
                End If
                charCode = 0
            Next

            If pLabel.Length > 0 Then uLabel.Append(pLabel.ToString)
            pLabel = Nothing
            If uTemp.Length > 0 Then uLabel.Append("&" & Me.mb64(uTemp.ToString.ToCharArray) & "-")
            uTemp = Nothing

            If uLabel.Length < 1 Then
                i18nLabel = "badLabel"
            Else
                i18nLabel = uLabel.ToString
            End If
            uLabel = Nothing
            GC.Collect()
        Catch ex As Exception
            GC.Collect()
            Return "badLabel"
        End Try
    End Function

    ''' <summary>
    ''' Fills labelDict with the keys that mailKeeper and injectMail look up, mapped to encoded
    ''' names. For "a/b/c", and for nested paths, every prefix "a", "a/b", "a/b/c" is added, so
    ''' mailWork creates the parent labels too. Duplicate keys are skipped, and any error returns
    ''' False.
    ''' </summary>
    Private Function loadLabels(ByRef m As Integer) As Boolean
        Dim parts(-1) As String '/label ==> parent/child ==> parts(0)/parts(1)
        Dim cleanLabel As New StringBuilder

        loadLabels = True

        Try
            If Me.labelDict.Count > 0 Then Me.labelDict.Clear()

            Select Case m
                Case LMethod.override
                    If Me.ovLabel.Text.Contains("/") Then
                        parts = Split(Me.ovLabel.Text, "/")
                        For p As Integer = 0 To UBound(parts)
                            cleanLabel.Append(parts(p))
                            gLabeler(cleanLabel.ToString)

                            If Not Me.labelDict.ContainsKey(cleanLabel.ToString) Then Me.labelDict.Add(cleanLabel.ToString, gLabel.ToString)
                            If p < UBound(parts) Then cleanLabel.Append("/")
                        Next
                    Else
                        Me.gLabeler(Me.ovLabel.Text)
                        If Not Me.labelDict.ContainsKey(Me.ovLabel.Text) Then Me.labelDict.Add(Me.ovLabel.Text, Me.gLabel.ToString)
                    End If

                Case LMethod.nested
                    For Each item As String In Me.MboxList.CheckedItems
                        If cleanLabel.Length > 0 Then cleanLabel.Remove(0, cleanLabel.Length)
                        ' Root "c:\mail" and file "c:\mail\inbox.sbd\work" give "inbox.sbd\work",
                        ' then "inbox\work", and parts {"inbox", "work"}.
                        If item.ToLower.StartsWith(Me.NestRootBox.Text.ToLower & IO.Path.DirectorySeparatorChar) Then parts = Regex.Replace(item, Regex.Escape(Me.NestRootBox.Text) & Regex.Escape(IO.Path.DirectorySeparatorChar), "", RegexOptions.IgnoreCase).Replace(".sbd" & IO.Path.DirectorySeparatorChar, IO.Path.DirectorySeparatorChar).Split(New String() {IO.Path.DirectorySeparatorChar}, StringSplitOptions.RemoveEmptyEntries)
                        ' The owning mbox of a root ending in ".sbd", "...\inbox" for "...\inbox.sbd", is not
                        ' under it and is labeled by its file name.
                        If (item & ".sbd").ToLower = Me.NestRootBox.Text.ToLower Then parts = New String() {IO.Path.GetFileName(item)}
                        For p As Integer = 0 To UBound(parts)
                            cleanLabel.Append(parts(p))
                            gLabeler(cleanLabel.ToString)

                            If Not Me.labelDict.ContainsKey(cleanLabel.ToString) Then Me.labelDict.Add(cleanLabel.ToString, gLabel.ToString)
                            If p < UBound(parts) Then cleanLabel.Append("/")
                        Next
                    Next

                Case LMethod.filenames
                    For Each item As String In Me.MboxList.CheckedItems
                        cleanLabel.Remove(0, cleanLabel.Length)
                        ' Takes the text after the last separator, so "c:\mail\inbox" gives
                        ' "inbox". Mid stops at the end of the string, so the oversized length
                        ' does not throw.
                        cleanLabel.Append(Mid(item, item.LastIndexOf(IO.Path.DirectorySeparatorChar) + 2, item.Length - item.LastIndexOf(IO.Path.DirectorySeparatorChar) + 2))
                        gLabeler(cleanLabel.ToString)
                        If Not Me.labelDict.ContainsKey(cleanLabel.ToString) Then Me.labelDict.Add(cleanLabel.ToString, gLabel.ToString)
                    Next

            End Select

        Catch ex As Exception
            loadLabels = False
        End Try
        parts = Nothing
        cleanLabel = Nothing
        GC.Collect()
    End Function

    Private Sub clearCounters()
        Me.MsgCountLabel.Text = "0"
        Me.SizeLabel.Text = "0"
        Me.UploadCountLabel.Text = "0"
    End Sub

    Private Sub preMature(ByRef err As String)
        Me.alert(err)
        Me.failSafe()
        Me.progress.AppendText("Aborted: " & Now.ToString("yyyy.MM.dd@HH.mm.ss" & vbNewLine))
        Me.release()
        Me.dotNetShame()
    End Sub

    Private Sub badMail(ByVal filePath As String, ByVal filename As String, ByVal overSize As Boolean)
        If Not Me.folderFound(baDir) Then Me.writeFolder(baDir)

        If overSize Then
            Me.writeFile(errLog, "Moving over-size message " & filename & " to Bad.Mail folder. Limit is 24.5MB." & vbNewLine, True)
        Else
            Me.writeFile(errLog, "Moving current message " & filename & " to Bad.Mail folder. An error occured." & vbNewLine, True)
        End If

        My.Computer.FileSystem.MoveFile(filePath, baDir & filename)
    End Sub

    ''' <summary>
    ''' Handles one message. If a copy with the same Message-ID or X-UIDL is already online, UID
    ''' COPY gives it the file's label and its tag labels. Otherwise the message is written as an
    ''' .eml for upload. An ID shorter than 4 characters counts as none; such a message is queued
    ''' only when uploadAllowed, and otherwise skipped. lastMsg reads msgDump, otherwise msgBin(i).
    ''' </summary>
    Private Sub mailKeeper(ByVal lastMsg As Boolean, ByRef i As Integer, ByRef item As String)
        ' Counts messages handled in this file.
        Me.MsgCountLabel.Text = (CInt(Me.MsgCountLabel.Text) + 1).ToString

        Dim tag As String

        ' The file name after the last separator, matching the keys loadLabels builds for the
        ' file-name method.
        Dim label As String = Mid(item, item.LastIndexOf(IO.Path.DirectorySeparatorChar) + 2, item.Length - item.LastIndexOf(IO.Path.DirectorySeparatorChar) + 2)
        Dim hierarchy As String = ""
        ' Must produce the key that loadLabels built for this file, with separators turned into
        ' "/".
        If Me.labelingMethod = LMethod.nested Then hierarchy = Regex.Replace(item, Regex.Escape(Me.NestRootBox.Text) & Regex.Escape(IO.Path.DirectorySeparatorChar), "", RegexOptions.IgnoreCase).Replace(".sbd" & IO.Path.DirectorySeparatorChar, IO.Path.DirectorySeparatorChar).Replace(IO.Path.DirectorySeparatorChar, "/")
        If (item & ".sbd").ToLower = Me.NestRootBox.Text.ToLower Then hierarchy = label

        Me.idHeader.Remove(0, Me.idHeader.Length)
        ' The last message of a file comes from msgDump, the others from msgBin(i).
        If lastMsg Then
            Me.SizeLabel.Text = Me.fileSize(Me.msgDump.ToString, sizeUnit.KB, True).ToString
            opNamer("webMatch.Last")
            Me.idHeader.Insert(0, Me.msgID(Me.msgDump.ToString.Replace(vbNullChar, "")))

            ' Without a usable ID the message cannot be looked up online, so it is only queued,
            ' and only while upload is allowed.
            If Me.idHeader.Length < 4 AndAlso uploadAllowed Then
                Me.writeEML(Me.wmDir & Me.rando(9) & ".last.eml", mboxHead & Me.msgDump.ToString.Replace(vbNullChar, ""))
            ElseIf Me.idHeader.Length >= 4 Then
                Dim msgTags() As String

                If Me.idHeader.ToString.StartsWith("<") Then
                    ' Searches the selected all-mail folder by header; the reply is split on
                    ' spaces into UIDs.
                    Me.msgList = Split(Me.IMAPer("uid search header message-id " & Me.imapQuote(Me.idHeader.ToString), imapOp.checkMsgID), " ")
                Else
                    Me.msgList = Split(Me.IMAPer("uid search header x-uidl " & Me.imapQuote(Me.idHeader.ToString), imapOp.checkMsgID), " ")
                End If

                ' Any UID found means the message is already online; no UID means it is queued as
                ' .eml even when upload is off, and failSafe later deletes the queue unsent.
                If Join(Me.msgList, " ").Replace(vbNullChar, "").Trim.Length > 0 AndAlso Not Join(Me.msgList, " ").Replace(vbNullChar, "").Trim.Contains("FAILURE") Then
                    For im As Integer = 0 To UBound(Me.msgList)
                        If Me.msgList(im).Length > 0 AndAlso IsNumeric(Me.msgList(im)) Then
                            Select Case labelingMethod()
                                Case LMethod.override
                                    ' A key missing from labelDict throws KeyNotFoundException,
                                    ' which reaches mailWork's Catch and aborts the run.
                                    Me.IMAPer("uid copy " & Me.msgList(im).Replace(vbLf, "").Replace(vbCr, "") & " """ & Me.labelDict(Me.ovLabel.Text) & """")
                                Case LMethod.nested
                                    Me.IMAPer("uid copy " & Me.msgList(im).Replace(vbLf, "").Replace(vbCr, "") & " """ & Me.labelDict(hierarchy) & """")
                                Case LMethod.filenames
                                    Me.IMAPer("uid copy " & Me.msgList(im).Replace(vbLf, "").Replace(vbCr, "") & " """ & Me.labelDict(label) & """")
                            End Select

                            ' Each tag key on the message with a mapping in tagDict adds one more
                            ' UID COPY to that tag's label.
                            If useTags Then
                                msgTags = Me.tagList(Me.msgDump.ToString.Replace(vbNullChar, ""))
                                For Each tag In msgTags
                                    If Me.tagDict.ContainsKey(tag) Then Me.IMAPer("uid copy " & Me.msgList(im).Replace(vbLf, "").Replace(vbCr, "") & " """ & Me.tagDict(tag) & """")
                                Next
                            End If
                        End If
                    Next
                Else
                    Me.writeEML(Me.wmDir & Me.rando(9) & ".last.eml", mboxHead & Me.msgDump.ToString.Replace(vbNullChar, ""))
                End If
            End If
        Else
            ' Guards against the -1 index that is meant for lastMsg.
            If i >= 0 Then
                Me.SizeLabel.Text = Me.fileSize(Me.msgBin(i), sizeUnit.KB, True).ToString
                opNamer("webMatch." & i.ToString)
                Me.idHeader.Insert(0, Me.msgID(Me.msgBin(i)))

                If Me.idHeader.Length < 4 AndAlso uploadAllowed Then
                    Me.writeEML(Me.wmDir & Me.rando(9) & ".eml", mboxHead & Me.msgBin(i))
                ElseIf Me.idHeader.Length >= 4 Then
                    Dim msgTags() As String

                    If Me.idHeader.ToString.StartsWith("<") Then
                        Me.msgList = Split(Me.IMAPer("uid search header message-id " & Me.imapQuote(Me.idHeader.ToString), imapOp.checkMsgID), " ")
                    Else
                        Me.msgList = Split(Me.IMAPer("uid search header x-uidl " & Me.imapQuote(Me.idHeader.ToString), imapOp.checkMsgID), " ")
                    End If

                    If Join(Me.msgList, " ").Replace(vbNullChar, "").Trim.Length > 0 AndAlso Not Join(Me.msgList, " ").Replace(vbNullChar, "").Trim.Contains("FAILURE") Then
                        For im As Integer = 0 To UBound(Me.msgList)
                            If Me.msgList(im).Length > 0 AndAlso IsNumeric(Me.msgList(im)) Then
                                Select Case labelingMethod()
                                    Case LMethod.override
                                        Me.IMAPer("uid copy " & Me.msgList(im).Replace(vbLf, "").Replace(vbCr, "") & " """ & Me.labelDict(Me.ovLabel.Text) & """")
                                    Case LMethod.nested
                                        Me.IMAPer("uid copy " & Me.msgList(im).Replace(vbLf, "").Replace(vbCr, "") & " """ & Me.labelDict(hierarchy) & """")
                                    Case LMethod.filenames
                                        Me.IMAPer("uid copy " & Me.msgList(im).Replace(vbLf, "").Replace(vbCr, "") & " """ & Me.labelDict(label) & """")
                                End Select

                                If useTags Then
                                    msgTags = Me.tagList(Me.msgBin(i))
                                    For Each tag In msgTags
                                        If Me.tagDict.ContainsKey(tag) Then Me.IMAPer("uid copy " & Me.msgList(im).Replace(vbLf, "").Replace(vbCr, "") & " """ & Me.tagDict(tag) & """")
                                    Next
                                End If
                            End If
                        Next
                    Else
                        Me.writeEML(Me.wmDir & Me.rando(9) & ".eml", mboxHead & Me.msgBin(i))
                    End If
                End If
            End If
        End If
        label = Nothing
        hierarchy = Nothing
        Me.clearArray(Me.msgList)
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Appends every queued .eml in the working folder under the label of the current mbox file.
    ''' With tags, each APPEND sets a random keyword so a search can find the new UID. The UID is
    ''' copied to its tag labels, then the keyword is removed. Files over msgLimit go to Bad.Mail.
    ''' Any exception ends the loop and is reported; failSafe then drops what was not uploaded.
    ''' </summary>
    Private Sub injectMail(ByRef item As String)
        Dim label As String = Mid(item, item.LastIndexOf(IO.Path.DirectorySeparatorChar) + 2, item.Length - item.LastIndexOf(IO.Path.DirectorySeparatorChar) + 2)
        Dim hierarchy As String = ""
        If Me.labelingMethod = LMethod.nested Then hierarchy = Regex.Replace(item, Regex.Escape(Me.NestRootBox.Text) & Regex.Escape(IO.Path.DirectorySeparatorChar), "", RegexOptions.IgnoreCase).Replace(".sbd" & IO.Path.DirectorySeparatorChar, IO.Path.DirectorySeparatorChar).Replace(IO.Path.DirectorySeparatorChar, "/")
        If (item & ".sbd").ToLower = Me.NestRootBox.Text.ToLower Then hierarchy = label
        Try
            If uploadAllowed Then
                ' Picks up every queued .eml in the top level of the working folder, ".last.eml"
                ' files included.
                Dim files As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(Me.wmDir, FileIO.SearchOption.SearchTopLevelOnly, "*.eml")

                If files.Count < 1 Then
                    Me.progress.AppendText("Nothing to upload! :)" & vbNewLine)
                    clearCounters()
                    files = Nothing
                    GC.Collect()
                    Exit Sub
                End If

                Me.clearCounters()
                Me.UploadCountLabel.Text = files.Count.ToString
                Me.UploadProgressBar.Value = 0
                Me.UploadProgressBar.Maximum = files.Count
                Me.UploadProgressBar.Step = 1

                For m As Integer = 0 To files.Count - 1
                    Me.MsgCountLabel.Text = (m + 1).ToString
                    ' Counts down the files still to send.
                    Me.UploadCountLabel.Text = (CInt(Me.UploadCountLabel.Text) - 1).ToString

                    Me.SizeLabel.Text = Me.fileSize(files(m), sizeUnit.KB).ToString
                    ' Compares bytes against msgLimit, 25690112.
                    If Me.fileSize(files(m)) > msgLimit Then
                        Me.badMail(files(m), IO.Path.GetFileName(files(m)), True)
                    Else
                        If Me.useTags Then
                            ' A fresh random keyword per message marks the new copy so that a
                            ' keyword search can find its UID.
                            Dim tag As String = Me.rando(9)

                            Select Case Me.labelingMethod
                                Case LMethod.override
                                    ' APPEND mailbox (keyword) "date" {size}. The size is the
                                    ' file's byte count, and appendMsg sends exactly that many
                                    ' bytes from the same file.
                                    Me.IMAPer("append " & """" & Me.labelDict(Me.ovLabel.Text) & """ (" & tag & ") """ & Me.inDate(files(m)) & """ {" & Me.fileSize(files(m)).ToString & "}", imapOp.initAppend)
                                Case LMethod.nested
                                    Me.IMAPer("append " & """" & Me.labelDict(hierarchy) & """ (" & tag & ") """ & Me.inDate(files(m)) & """ {" & Me.fileSize(files(m)).ToString & "}", imapOp.initAppend)
                                Case LMethod.filenames
                                    Me.IMAPer("append " & """" & Me.labelDict(label) & """ (" & tag & ") """ & Me.inDate(files(m)) & """ {" & Me.fileSize(files(m)).ToString & "}", imapOp.initAppend)
                            End Select
                            Me.IMAPer(files(m), imapOp.appendMsg)
                            ' Expects exactly one UID; none, several, or a failure skips the tag
                            ' copies.
                            Dim msgUid As String = Me.IMAPer("uid search keyword " & tag, imapOp.getBMarked)

                            If Not msgUid = "" AndAlso Not msgUid.Contains(" ") AndAlso IsNumeric(msgUid) Then
                                For Each msgTag As String In Me.tagList(Me.readFile(files(m)))
                                    If Me.tagDict.ContainsKey(msgTag) Then Me.IMAPer("uid copy " & msgUid & " """ & Me.tagDict(msgTag) & """")
                                Next
                                ' Removes the temporary keyword once the tag labels are copied.
                                Me.IMAPer("uid store " & msgUid & " -flags " & tag)
                            End If
                            msgUid = Nothing
                            tag = Nothing
                        Else
                            Select Case Me.labelingMethod
                                Case LMethod.override
                                    Me.IMAPer("append " & """" & Me.labelDict(Me.ovLabel.Text) & """ """ & Me.inDate(files(m)) & """ {" & Me.fileSize(files(m)).ToString & "}", imapOp.initAppend)
                                Case LMethod.nested
                                    Me.IMAPer("append " & """" & Me.labelDict(hierarchy) & """ """ & Me.inDate(files(m)) & """ {" & Me.fileSize(files(m)).ToString & "}", imapOp.initAppend)
                                Case LMethod.filenames
                                    Me.IMAPer("append " & """" & Me.labelDict(label) & """ """ & Me.inDate(files(m)) & """ {" & Me.fileSize(files(m)).ToString & "}", imapOp.initAppend)
                            End Select
                            ' Without tags the APPEND carries no flag list and no UID is looked
                            ' up.
                            Me.IMAPer(files(m), imapOp.appendMsg)
                        End If
                    End If
                    Me.UploadProgressBar.PerformStep()
                    GC.Collect()
                Next
                Me.clearCounters()
                Me.UploadProgressBar.Value = 0
            End If
        Catch ex As Exception
            Me.alert("Upload stopped! " & ex.Message)
        End Try
        label = Nothing
        hierarchy = Nothing
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Runs on fork. Any exception during one file's work aborts the whole run through preMature,
    ''' and files already done stay done.
    ''' </summary>
    Private Sub mailWork()
        ' Starts from empty shared state, so nothing left from an earlier run or abort is reused.
        Me.failSafe()
        Me.clearCounters()

        ' Setting Text replaces the previous run's progress log.
        Me.progress.Text = "Started: " & Now.ToString("yyyy.MM.dd@HH.mm.ss" & vbNewLine)
        Me.freeze()

        ' myEnc has to be set before anything calls writeFile.
        If Me.validEnc Then
            Me.myEnc = Me.getEnc
        Else
            Me.preMature("bad encoding selected!")
            Exit Sub
        End If

        Select Case Me.labelingMethod
            Case 0
                Me.preMature("no Labeling Method selected!")
                Exit Sub
            Case LMethod.override
                If Me.ovLabel.Text.Length < 1 Then
                    Me.preMature("override-label missing!")
                    Exit Sub
                End If
            Case LMethod.nested
                ' The nested root must be at least 3 characters and lie inside the chosen mail
                ' folder.
                If Me.NestRootBox.Text.Length < 3 Then
                    Me.preMature("Nested-Root missing!")
                    Exit Sub
                End If

                If Not Me.NestRootBox.Text.ToLower.StartsWith(Me.mboxPath.Text.ToLower) Then
                    Me.preMature("Nested-Root overlapping!")
                    Exit Sub
                End If
        End Select

        If Me.useTags Then
            ' Index 0 of prefs is the fixed first entry that mboxSearch never removes, so choosing
            ' it means no prefs.js.
            If Me.prefs.SelectedIndex = 0 Then
                Me.preMature("no preferences (prefs.js) file selected!")
                Exit Sub
            End If

            If Not Me.loadTags Then
                Me.preMature("reading preferences file.")
                Exit Sub
            End If
        End If

        If MboxList.Items.Count > 0 AndAlso MboxList.CheckedItems.Count > 0 Then
            Dim validate As Boolean

            Me.opNamer("Basic Credentials Check")
            If Me.credMaybeOK Then
                ' Labels are built once for all checked files before the loop.
                If Not Me.loadLabels(Me.labelingMethod()) Then
                    Me.preMature("reading mailbox labels!")
                    Exit Sub
                End If

                For Each item As String In Me.MboxList.CheckedItems
                    validate = True
                    If Me.labelingMethod = LMethod.nested Then
                        ' A root ending in ".sbd" is compared without its last 4 characters, so
                        ' root "c:\mail\inbox.sbd" also admits the owning file "c:\mail\inbox".
                        If Me.NestRootBox.Text.ToLower.EndsWith(".sbd") Then
                            If Not item.ToLower.StartsWith(Me.NestRootBox.Text.ToLower.Remove(Me.NestRootBox.Text.Length - 4, 4)) Then validate = False
                        Else
                            If Not item.ToLower.StartsWith(Me.NestRootBox.Text.ToLower) Then validate = False
                        End If
                    End If

                    If validate Then
                        Me.progress.AppendText("Current file: " & item & vbNewLine)
                        Me.opNamer("FreeSpace Check")
                        ' Checked per file against the working folder's drive, where the .eml
                        ' queue is written.
                        If enoughSpace(Me.diskName, item) Then
                            Me.opNamer("Connection Check")
                            If Me.connected Then
                                Try
                                    Me.opNamer("TCPClient.Init")
                                    ' Each file gets its own connection, closed off by logout and
                                    ' failSafe.
                                    Me.connector = New TcpClient(serverName, portNumber)

                                    Me.opNamer("SSL.Init.Stream")
                                    Me.conStream = New SslStream(Me.connector.GetStream, False)

                                    Me.opNamer("SSL.Timeout.Set")
                                    Me.conStream.ReadTimeout = 60000
                                    Me.conStream.WriteTimeout = 60000

                                    Me.opNamer("SSL.Auth")
                                    ' No validation callback is given, so SslStream's default
                                    ' certificate checks decide whether the handshake succeeds.
                                    CType(Me.conStream, SslStream).AuthenticateAsClient(serverName)

                                    Me.opNamer("StreamReader.Init")
                                    ' Replies are read as UTF-8 text, one line at a time, by
                                    ' streamLineFiller.
                                    Me.readConStream = New StreamReader(Me.conStream, Encoding.UTF8, True)

                                    Me.opNamer("IMAP.Login")
                                    If Me.IMAPer("login " & Me.imapQuote(Me.account.Text) & " " & pass, imapOp.login) = "FAILURE" Then
                                        Me.preMature("Login Failed!")
                                        Exit Sub
                                    End If

                                    Me.opNamer("IMAP.CheckQuota")
                                    ' A failed or exceeded quota only turns off uploading;
                                    ' matching and copying of messages already online still run.
                                    If Not Me.quotaOK(item) Then Me.progress.AppendText("Either your Google mailbox >= %85 of quota, or quota check failed! Disabling upload..." & vbNewLine)

                                    Me.opNamer("IMAP.CreateLabel")
                                    ' CREATE results are not checked, so a label that already
                                    ' exists costs only a NO reply.
                                    For Each keyL As String In Me.labelDict.Keys
                                        Me.IMAPer("create """ & Me.labelDict(keyL) & """", imapOp.createFolder)
                                    Next

                                    If Me.useTags AndAlso Not Me.doneTagging Then
                                        For Each keyT As String In Me.tagDict.Keys
                                            Me.IMAPer("create """ & Me.tagDict(keyT) & """", imapOp.createFolder)
                                        Next
                                        Me.doneTagging = True
                                    End If

                                    Me.opNamer("IMAP.Select")
                                    ' LIST finds the all-mail folder and SELECT opens it, so the
                                    ' later UID SEARCH and COPY commands work across all mail; if
                                    ' no name is found, SELECT fails and the run aborts.
                                    Me.IMAPer("select """ & Me.IMAPer("list """" ""*""", imapOp.getAllMail) & """", imapOp.sFolder)
                                    If Me.cmdResponse <> cmdState.ok Then
                                        Me.preMature("Could not reach your online Google mailbox! This seems like a network connection problem.")
                                        Exit Sub
                                    End If

                                    ' onDisk restores the real spelling of the lowercased path
                                    ' from the list; the reads are done in chunk-sized blocks.
                                    mboxReader = New FileStream(Me.onDisk(item), FileMode.Open, FileAccess.Read, FileShare.Read, chunk, True)
                                    Dim rCount As Integer = -1, rMark As Integer = 0
                                    ' Read returns 0 only at end of file, and that last pass
                                    ' decodes an all-zero buffer that adds nothing.
                                    Do Until rCount = 0
                                        Me.opNamer("mbox >> Read@" & mboxReader.Position.ToString)
                                        rCount = mboxReader.Read(rwBuffer, 0, chunk)
                                        Me.flusher(mboxReader)
                                        Me.opNamer("mbox >> Decode@" & mboxReader.Position.ToString)
                                        Me.msgDump.Append(myEnc.GetString(rwBuffer).Replace(vbNullChar, ""))
                                        Me.clearArray(rwBuffer)
                                        Me.opNamer("mbox >> Split@" & mboxReader.Position.ToString)
                                        ' Pieces 0 to n-2 are complete messages, piece 0 finishing
                                        ' the text carried from the last read. The last piece may
                                        ' be cut off, so it goes back into msgDump; with a single
                                        ' piece msgDump just keeps growing.
                                        Me.msgBin = Split(Me.msgDump.ToString, limiter)
                                        If Me.msgBin.Length > 1 Then
                                            Me.strBCleaner(builder.mbox)
                                            If Me.msgBin(0).Length > 0 Then Me.mailKeeper(False, 0, item)
                                            For rMark = 1 To UBound(Me.msgBin) - 1
                                                If Me.msgBin(rMark).Length > 0 Then Me.mailKeeper(False, rMark, item)
                                                Me.clearElement(Me.msgBin, rMark)
                                            Next
                                            Me.msgDump.Insert(0, Me.msgBin(UBound(Me.msgBin)))
                                        End If
                                        Me.clearArray(Me.msgBin)
                                    Loop

                                    ' What remains after the last read is the file's final
                                    ' message.
                                    If Me.msgDump.Length > 0 Then Me.mailKeeper(True, -1, item)
                                    Me.strBCleaner(builder.mbox)
                                    ' Uploads what this file queued before the connection is
                                    ' closed.
                                    Me.injectMail(item)

                                    Me.opNamer("IMAP.LogOut")
                                    Me.IMAPer("logout")
                                    Me.failSafe()
                                    ' failSafe emptied tagDict; the next file needs the tags again.
                                    If Me.useTags Then Me.loadTags()
                                Catch ex As Exception
                                    Me.preMature(ex.Message)
                                    Exit Sub
                                End Try
                            Else
                                Me.preMature("Check you internet connection!")
                                Exit Sub
                            End If
                        Else
                            Me.preMature("Not enough free space to run!")
                            Exit Sub
                        End If
                    Else
                        Me.progress.AppendText("Current file: " & item & vbNewLine)
                        Me.progress.AppendText("Not under selected Nested-Root!" & vbNewLine)
                    End If
                    validate = False
                Next
            Else
                Me.alert("Credentials do not seem correct!")
            End If
        Else
            Me.alert("No mailboxes specified!")
        End If
        ' Reached after all checked files, or after a credentials or list error reported by alert.
        Me.progress.AppendText("Ended: " & Now.ToString("yyyy.MM.dd@HH.mm.ss") & vbNewLine)
        Me.release()
    End Sub
#End Region

#Region "UI"
    ''' <summary>
    ''' Runs on busy and redraws a line of up to seven dots every 200 ms until mboxSearch sets
    ''' searchComplete, then shows the count found.
    ''' </summary>
    Private Sub busyWorks()
        Me.progress.Text = "Looking for mbox files"
        Do Until Me.searchComplete
            Me.busyShow.Remove(0, Me.busyShow.Length)
            Me.busyShow.Insert(0, "Looking for mbox files", 1)
            Me.progress.Text = busyShow.ToString
            For i As Integer = 1 To 7
                Me.busyShow.Append(".")
                Me.progress.Text = busyShow.ToString
                Thread.Sleep(200)
            Next
        Loop
        Me.progress.Text = "Found " & Me.MboxList.Items.Count.ToString & " possible mbox files!"
    End Sub

    ''' <summary>
    ''' Treats a folder as a mail folder only when it holds a .msf file, then adds every other file
    ''' there except .dat, .html and .mab, lowercased. Errors such as denied access skip the folder.
    ''' </summary>
    Private Sub inSider(ByRef xfol As String)
        Try
            Dim hasMsf As Boolean = False, goodItems As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(xfol, FileIO.SearchOption.SearchTopLevelOnly)

            If goodItems.Count > 0 Then
                For Each item As String In goodItems
                    If item.ToLower.EndsWith(".msf") Then
                        hasMsf = True
                        Exit For
                    End If
                Next

                If hasMsf Then
                    For Each item As String In goodItems
                        If Not item.ToLower.EndsWith(".msf") AndAlso Not item.ToLower.EndsWith(".dat") AndAlso Not item.ToLower.EndsWith(".html") AndAlso Not item.ToLower.EndsWith(".mab") Then Me.MboxList.Items.Add(item.ToLower)
                    Next
                End If
            End If
            goodItems = Nothing
            hasMsf = Nothing
            GC.Collect()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs on fork. WMI lists every directory on the chosen drive whose name starts with the path;
    ''' backslashes are doubled and quotes escaped for the WQL LIKE pattern. The prefs.js query has
    ''' no drive or path condition, so it covers every drive WMI reports. Entries above index 0 are
    ''' removed first.
    ''' </summary>
    Private Sub mboxSearch()
        Me.MboxList.Items.Clear()
        Me.noPrefs = True

        If Me.prefs.Items.Count > 1 Then
            For i As Integer = Me.prefs.Items.Count - 1 To 1 Step -1
                Me.prefs.Items.RemoveAt(i)
            Next
        End If

        Me.mboxPath.Text = Me.FolderDialog.SelectedPath
        Dim path As String = Replace(Me.mboxPath.Text, "\", "\\"), diskName = My.Computer.FileSystem.GetDirectoryInfo(path).Root.ToString.Replace("\", "")

        Dim readSub As New ManagementObjectSearcher()
        readSub.Query = New SelectQuery("WIN32_Directory", "Drive='" + diskName + "' and Name like '" & path.Replace("'", "\'") & "%'", New String() {"Name"})

        For Each result As ManagementObject In readSub.Get
            Me.inSider(result("Name"))
        Next

        readSub.Query = New SelectQuery("CIM_DataFile", "FileName = 'prefs' and Extension = 'js'", New String() {"Name"})
        For Each result As ManagementObject In readSub.Get
            Me.prefs.Items.Add(result("Name"))
        Next

        If Me.prefs.Items.Count > 1 Then Me.noPrefs = False

        path = Nothing
        diskName = Nothing
        readSub = Nothing

        GC.Collect()
        Me.MboxList.Enabled = True
        Me.searchComplete = True
    End Sub

    ''' <summary>
    ''' Creates the working folder, deletes leftover queued .eml files and the old log, and starts
    ''' the update check in the background.
    ''' </summary>
    Private Sub onStart() Handles MyBase.Load
        Me.CodePageBox.SelectedIndex = 0
        Me.dotNetShame()

        Me.writeFolder(wmDir)
        Me.clearEML()
        Me.clearLog()

        upLink = New Thread(AddressOf updater)
        upLink.Start()
    End Sub

    ''' <summary>
    ''' Starts mailWork when idle. During a job the button suspends or resumes the worker thread,
    ''' with its caption holding which is next.
    ''' </summary>
    Private Sub postMan() Handles Play.Click
        If Me.free2Quit AndAlso Me.searchComplete Then
            fork = New Thread(AddressOf Me.mailWork)
            fork.Start()
            Me.Play.Text = "Pause!"

        ElseIf Me.searchComplete Then
            If Me.Play.Text = "Pause!" Then
                fork.Suspend()
                Me.Play.Text = "Play!"
            Else
                fork.Resume()
                Me.Play.Text = "Pause!"
            End If
        End If
    End Sub

    ''' <summary>
    ''' searchComplete is cleared before the dialog opens, so the other handlers are blocked. A
    ''' search only starts for a real path different from the current one; otherwise the flags are
    ''' restored.
    ''' </summary>
    Private Sub getMBOX() Handles getFile.LinkClicked
        If Me.free2Quit AndAlso Me.searchComplete Then
            MboxList.Enabled = False
            searchComplete = False
            FolderDialog.ShowDialog()

            If Me.FolderDialog.SelectedPath.Length > 2 Then
                If Me.mboxPath.Text <> Me.FolderDialog.SelectedPath Then
                    fork = New Thread(AddressOf Me.mboxSearch)
                    fork.Start()
                    busy = New Thread(AddressOf Me.busyWorks)
                    busy.Start()
                Else
                    Me.MboxList.Enabled = True
                    Me.searchComplete = True
                End If
            Else
                Me.MboxList.Enabled = True
                Me.searchComplete = True
            End If
        End If
    End Sub

    Private Sub setNest() Handles getNest.LinkClicked
        ' Only active while the nested option is checked.
        If Me.free2Quit AndAlso Me.searchComplete AndAlso Me.NestedRootOption.Checked Then
            FolderDialog.ShowDialog()

            If Me.FolderDialog.SelectedPath.Length > 2 Then
                Me.NestRootBox.Text = Me.FolderDialog.SelectedPath
            Else
                Me.MboxList.Enabled = True
                Me.searchComplete = True
            End If
        End If
    End Sub

    Private Sub accKey(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles account.KeyPress
        ' Blocks typing in the account box while a job runs, alongside freeze.
        If Not Me.free2Quit Then e.Handled = True
    End Sub

    Private Sub passKey(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles password.KeyPress
        If Not Me.free2Quit Then e.Handled = True
    End Sub

    Private Sub amKey(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles AllMailBox.KeyPress
        If Not Me.free2Quit Then e.Handled = True
    End Sub

    Private Sub ovlKey(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ovLabel.KeyPress
        If Not Me.free2Quit Then e.Handled = True
    End Sub

    ''' <summary>
    ''' Refuses tags until a mail folder is chosen and a prefs.js was found. Unchecking the box from
    ''' code raises this handler again with Checked false, which clears useTags.
    ''' </summary>
    Private Sub considerTags() Handles tagger.CheckedChanged
        If Me.free2Quit Then
            If Me.prefs.Text.Length = 0 Then Me.prefs.SelectedIndex = 0

            If Me.tagger.Checked Then
                If Me.mboxPath.Text.Length = 0 Then
                    Me.tagger.Checked = False
                    MessageBox.Show("Label using message Tags:" _
                    & "  Please select Mail Folder first!", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                ElseIf Me.noPrefs Then
                    Me.tagger.Checked = False
                    MessageBox.Show("Not one (prefs.js) file was found, will not use Tags for labeling." & vbNewLine & vbNewLine _
                    & "If mbox search is still running, please wait until it is finished, then try again.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    Me.useTags = True
                End If
            Else
                Me.useTags = False
            End If
        End If
    End Sub

    Private Sub validateEncoding() Handles validateEnc.Click
        If Me.free2Quit AndAlso Me.searchComplete Then
            If Me.validEnc Then
                MsgBox(Me.CodePageBox.Text & ": Valid!")
            Else
                MsgBox(Me.CodePageBox.Text & ": Bad!")
            End If
        End If
    End Sub

    Private Sub logLevel() Handles yesLog.CheckedChanged
        ' freeze stops this box from toggling while a job runs, so logging stays fixed for the
        ' run.
        If Me.yesLog.Checked Then
            Me.logAll = True
        Else
            Me.logAll = False
        End If
    End Sub

    Private Sub brag() Handles persona.LinkClicked
        Process.Start(homePage)
    End Sub

    ''' <summary>
    ''' Aborts the worker thread, then resets state and unlocks the UI; errors during this are
    ''' swallowed.
    ''' </summary>
    Private Sub onCancel(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel.Click
        If Not Me.free2Quit Then
            Dim yn As DialogResult = MessageBox.Show("Are you sure you want to cancel current job?" _
            & vbNewLine & "If you cancel now:" _
            & vbNewLine & "- no more messages will be uploaded, if any." _
            & vbNewLine & "- you wil have to start all over again with the current file." _
            & vbNewLine & vbNewLine & "So, are you sure?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)

            If yn = DialogResult.Yes Then
                Try
                    If fork.IsAlive Then fork.Abort()
                    Me.failSafe()
                    Me.release()
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' When idle the application exits. During a job the close is cancelled and, once the user
    ''' confirms, the worker is aborted, the state reset and the process killed; any exception also
    ''' ends in killMe.
    ''' </summary>
    Private Sub onClose(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If Me.free2Quit AndAlso Me.searchComplete Then
            Try
                ' Mono's Application.Exit raises FormClosing again (ApplicationExitCall) with no guard
                ' against being called from inside it, as .NET Framework's has.
                If e.CloseReason <> CloseReason.ApplicationExitCall Then Application.Exit()
            Catch ex As Exception
                Me.killMe()
            End Try
        Else
            Try
                e.Cancel = True
                Dim yn As DialogResult = MessageBox.Show("Are you sure you want to quit?" _
                & vbNewLine & "If you quit now:" _
                & vbNewLine & "- no more messages will be uploaded, if any." _
                & vbNewLine & "- you wil have to start all over again with the current file." _
                & vbNewLine & vbNewLine & "So, are you sure?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)

                If yn = DialogResult.Yes Then
                    If fork.IsAlive Then fork.Abort()
                    Me.failSafe()
                    Me.killMe()
                End If
            Catch ex As Exception
                Me.killMe()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Checks or unchecks every mbox entry, then sets toggler to match, and does nothing while a
    ''' job or search runs.
    ''' </summary>
    Private Sub toggleWorks()
        If Me.free2Quit AndAlso Me.searchComplete Then
            Dim mark As Integer

            If Me.toggler.Checked Then
                For mark = 0 To Me.MboxList.Items.Count - 1
                    Me.MboxList.SetItemChecked(mark, False)
                Next
                Me.toggler.Checked = False
            Else
                For mark = 0 To Me.MboxList.Items.Count - 1
                    Me.MboxList.SetItemChecked(mark, True)
                Next
                Me.toggler.Checked = True
            End If
        End If
    End Sub

    Private Sub toggleMouse() Handles toggler.MouseUp
        Me.toggleWorks()
    End Sub

    Private Sub toggleKey() Handles toggler.KeyUp
        Me.toggleWorks()
    End Sub

    Private Sub Ack(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles CreditsLink.LinkClicked
        f2.ShowDialog()
    End Sub

    ''' <summary>
    ''' Unchecking clears the custom name, so allMail falls back to "All Mail".
    ''' </summary>
    Private Sub i18AM_Check(ByVal sender As Object, ByVal e As System.EventArgs) Handles NativeAllMailCheck.CheckedChanged
        If Me.NativeAllMailCheck.Checked Then
            Me.AllMailBox.ReadOnly = False
        Else
            Me.AllMailBox.ReadOnly = True
            Me.AllMailBox.ResetText()
        End If
    End Sub
#End Region
End Class
