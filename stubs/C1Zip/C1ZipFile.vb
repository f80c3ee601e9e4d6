' Stand-in for the commercial C1.C1Zip library (ComponentOne Zip): only the members the project calls.
' The zip work itself is done by SharpZipLib, with traditional (ZipCrypto) encryption.

''' <summary>
''' A zip file on disk. Create or Open remembers the path; each change to the archive is written at once,
''' so Close only forgets the path and no file stays open between calls.
''' </summary>
Public Class C1ZipFile
    Private _path As String
    Private ReadOnly _entries As C1ZipEntryCollection

    Public Sub New()
        _entries = New C1ZipEntryCollection(Me)
    End Sub

    ''' <summary>Used to encrypt entries added from now on and to decrypt entries extracted.</summary>
    Public Property Password As String

    Public ReadOnly Property Entries As C1ZipEntryCollection
        Get
            Return _entries
        End Get
    End Property

    ''' <summary>Nothing while no zip file is open.</summary>
    Friend ReadOnly Property ZipPath As String
        Get
            Return _path
        End Get
    End Property

    ''' <summary>Opens an existing zip file and reads its entry names.</summary>
    Public Sub Open(ByVal fileName As String)
        If Not File.Exists(fileName) Then Throw New FileNotFoundException("Zip file not found.", fileName)
        _path = fileName
        _entries.Reload()
    End Sub

    ''' <summary>Creates a new empty zip file, replacing any file already there.</summary>
    Public Sub Create(ByVal fileName As String)
        Using zip As New ZipOutputStream(File.Create(fileName))
            zip.Finish()
        End Using
        _path = fileName
        _entries.Reload()
    End Sub

    Public Sub Close()
        _path = Nothing
        _entries.Reload()
    End Sub

    Friend Function OpenZip() As ZipFile
        If _path Is Nothing Then Throw New InvalidOperationException("No zip file is open.")
        Dim zip As New ZipFile(_path)
        zip.Password = If(String.IsNullOrEmpty(Password), Nothing, Password)
        Return zip
    End Function
End Class

Public Class C1ZipEntryCollection
    Private ReadOnly _owner As C1ZipFile
    Private ReadOnly _items As New List(Of C1ZipEntry)

    Friend Sub New(ByVal owner As C1ZipFile)
        _owner = owner
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _items.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As C1ZipEntry
        Get
            Return _items(index)
        End Get
    End Property

    ''' <summary>Writes the entry's content, decrypted with the owner's Password, to destinationPath.</summary>
    Public Sub Extract(ByVal index As Integer, ByVal destinationPath As String)
        Using zip As ZipFile = _owner.OpenZip()
            Using source As Stream = zip.GetInputStream(zip(index)), target As Stream = File.Create(destinationPath)
                source.CopyTo(target)
            End Using
        End Using
    End Sub

    ''' <summary>Adds the file under its own name (no folder), encrypted with the owner's current Password.</summary>
    Public Sub Add(ByVal filePath As String)
        Using zip As ZipFile = _owner.OpenZip()
            Dim entry As ZipEntry = New ZipEntryFactory().MakeFileEntry(filePath, Path.GetFileName(filePath), True)
            entry.IsCrypted = Not String.IsNullOrEmpty(_owner.Password)
            zip.BeginUpdate()
            zip.Add(New StaticDiskDataSource(filePath), entry)
            zip.CommitUpdate()
        End Using
        Reload()
    End Sub

    Friend Sub Reload()
        _items.Clear()
        If _owner.ZipPath Is Nothing Then Return
        Using zip As New ZipFile(_owner.ZipPath)
            For Each entry As ZipEntry In zip
                _items.Add(New C1ZipEntry(entry.Name))
            Next
        End Using
    End Sub
End Class

Public Class C1ZipEntry
    Private ReadOnly _fileName As String

    Friend Sub New(ByVal fileName As String)
        _fileName = fileName
    End Sub

    Public ReadOnly Property FileName As String
        Get
            Return _fileName
        End Get
    End Property
End Class
