' Stand-in for WMI (System.Management), which has no host here. It answers the three queries that
' the filer makes, from the machine's real drives, folders and files; any other query throws.
Namespace System.Management

    Public Class ManagementBaseObject
        Protected ReadOnly properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                Return properties(propertyName)
            End Get
        End Property
    End Class

    Public Class ManagementObject
        Inherits ManagementBaseObject

        Friend Sub New(ByVal ParamArray pairs() As Object)
            For i As Integer = 0 To pairs.Length - 1 Step 2
                properties(CStr(pairs(i))) = pairs(i + 1)
            Next
        End Sub
    End Class

    Public Class ManagementObjectCollection
        Implements IEnumerable

        Friend ReadOnly items As New List(Of ManagementObject)

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

    Public Class ManagementClass
        Private ReadOnly path As String

        Public Sub New(ByVal path As String)
            Me.path = path
        End Sub

        ''' <summary>
        ''' Win32_LogicalDisk: a drive each, Name its root without a backslash, FreeSpace in bytes.
        ''' </summary>
        Public Function GetInstances() As ManagementObjectCollection
            If Not path.Equals("Win32_LogicalDisk", StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException("WMI stand-in: no class " & path)
            Dim disks As New ManagementObjectCollection
            For Each drive As DriveInfo In DriveInfo.GetDrives()
                Try
                    disks.items.Add(New ManagementObject("Name", drive.Name.Replace("\", ""), "FreeSpace", drive.AvailableFreeSpace.ToString))
                Catch ex As Exception
                End Try
            Next
            Return disks
        End Function
    End Class

    Public Class SelectQuery
        Friend ReadOnly className, condition As String

        Public Sub New(ByVal className As String, ByVal condition As String, ByVal selectedProperties() As String)
            Me.className = className
            Me.condition = condition
        End Sub
    End Class

    Public Class ManagementObjectSearcher
        Public Property Query As SelectQuery

        ''' <summary>
        ''' WIN32_Directory by Drive and Name like 'prefix%': every folder whose name starts with the
        ''' prefix. CIM_DataFile by FileName and Extension: every such file on the fixed drives.
        ''' </summary>
        Public Function [Get]() As ManagementObjectCollection
            Dim found As New ManagementObjectCollection, m As Match
            Dim drives As String() = DriveInfo.GetDrives().Select(Function(d) d.Name).ToArray()

            m = Regex.Match(Query.condition, "^Drive='(.*)' and Name like '(.*)%'$", RegexOptions.IgnoreCase)
            If Query.className.Equals("WIN32_Directory", StringComparison.OrdinalIgnoreCase) AndAlso m.Success Then
                Dim prefix As String = Regex.Replace(m.Groups(2).Value, "\\(.)", "$1")
                If Not Path.GetPathRoot(prefix).Replace("\", "").Equals(m.Groups(1).Value, StringComparison.OrdinalIgnoreCase) Then Return found
                Dim parent As String = Path.GetDirectoryName(prefix)
                For Each folder As String In If(parent Is Nothing, {prefix}, Directory.GetDirectories(parent))
                    If folder.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then walk(folder, drives, found, Nothing)
                Next
                Return found
            End If

            m = Regex.Match(Query.condition, "^FileName = '(.*)' and Extension = '(.*)'$", RegexOptions.IgnoreCase)
            If Query.className.Equals("CIM_DataFile", StringComparison.OrdinalIgnoreCase) AndAlso m.Success Then
                For Each drive As DriveInfo In DriveInfo.GetDrives().Where(Function(d) d.DriveType = DriveType.Fixed)
                    walk(drive.Name, drives, found, m.Groups(1).Value & "." & m.Groups(2).Value)
                Next
                Return found
            End If

            Throw New NotSupportedException("WMI stand-in: no query " & Query.className & " where " & Query.condition)
        End Function

        ''' <summary>
        ''' Adds the folder and every folder under it, or with fileName the files of that name. It
        ''' follows no links, enters no other drive's mount point and passes over what it can't read.
        ''' </summary>
        Private Sub walk(ByVal folder As String, ByVal drives() As String, ByVal found As ManagementObjectCollection, ByVal fileName As String)
            Try
                If fileName Is Nothing Then
                    found.items.Add(New ManagementObject("Name", folder))
                Else
                    For Each file As String In Directory.GetFiles(folder)
                        If Path.GetFileName(file).Equals(fileName, StringComparison.OrdinalIgnoreCase) Then found.items.Add(New ManagementObject("Name", file))
                    Next
                End If
                For Each subFolder As DirectoryInfo In New DirectoryInfo(folder).GetDirectories()
                    If (subFolder.Attributes And FileAttributes.ReparsePoint) = 0 AndAlso Not drives.Contains(subFolder.FullName) Then walk(subFolder.FullName, drives, found, fileName)
                Next
            Catch ex As Exception
            End Try
        End Sub
    End Class

End Namespace
