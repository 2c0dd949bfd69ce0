''' <summary>
''' The main form, created and shown as the program does it, with its private members reached by
''' name. Every test runs on one form at a time.
''' </summary>
Friend Class Filer
    Private Const flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance
    Public ReadOnly Form As New MailFilerForm

    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(Filer).Assembly.Location), "..", "..", "..", ".."))
    Public Shared ReadOnly WorkFolder As String = Path.Combine(Application.StartupPath, "GWFTB")

    Public Sub New()
        Form.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' A field, or a control of the Designer file, by name.
    ''' </summary>
    Default Public Property Item(ByVal name As String) As Object
        Get
            Dim f As FieldInfo = GetType(MailFilerForm).GetField(name, flags)
            If f IsNot Nothing Then Return f.GetValue(Form)
            Return GetType(MailFilerForm).GetProperty(name, flags).GetValue(Form)
        End Get
        Set(ByVal value As Object)
            GetType(MailFilerForm).GetField(name, flags).SetValue(Form, value)
        End Set
    End Property

    Public Function Items(ByVal name As String) As String()
        Return CType(Me(name).Items, IEnumerable).Cast(Of Object).Select(Function(o) o.ToString).ToArray
    End Function

    Public Function Run(ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return GetType(MailFilerForm).GetMethod(name, flags).Invoke(Form, args)
    End Function

    ''' <summary>
    ''' A mail folder as the mail client keeps it: Local Folders/{Inbox, Inbox.msf,
    ''' Inbox.sbd/{Work, Work.msf}} under profile/Mail, and profile/prefs.js.
    ''' </summary>
    Public Shared Function MailFolder(ByVal inbox As String, ByVal work As String, Optional ByVal prefs As String = "") As String
        Dim profile As String = Path.Combine(Path.GetTempPath(), "filer-" & Guid.NewGuid.ToString("N"), "profile")
        Dim local As String = Path.Combine(profile, "Mail", "Local Folders")
        Directory.CreateDirectory(Path.Combine(local, "Inbox.sbd"))
        File.WriteAllText(Path.Combine(local, "Inbox"), inbox)
        File.WriteAllText(Path.Combine(local, "Inbox.msf"), "")
        File.WriteAllText(Path.Combine(local, "Inbox.sbd", "Work"), work)
        File.WriteAllText(Path.Combine(local, "Inbox.sbd", "Work.msf"), "")
        File.WriteAllText(Path.Combine(profile, "prefs.js"), prefs)
        Return Path.GetDirectoryName(profile)
    End Function

    ''' <summary>
    ''' Scans a folder as "..." beside Mail Folder does once the folder is chosen.
    ''' </summary>
    Public Sub Scan(ByVal folder As String)
        Me("FolderDialog").SelectedPath = folder
        Me("searchComplete") = False
        Run("mboxSearch")
    End Sub
End Class

''' <summary>
''' Answers every modal dialog that opens while it lives, as a user would, and keeps their titles.
''' </summary>
Friend Class Dialogs
    Implements IDisposable
    Private ReadOnly ticker As New System.Windows.Forms.Timer With {.Interval = 100}
    Public ReadOnly Seen As New List(Of String)

    Public Sub New(ByVal answer As DialogResult)
        AddHandler ticker.Tick, Sub()
                                    For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(o) o.Modal).ToArray
                                        Seen.Add(f.Text)
                                        f.DialogResult = answer
                                    Next
                                End Sub
        ticker.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ticker.Dispose()
    End Sub
End Class
