Imports System.IO
Imports System.Web.UI

Namespace C1.Web.MiviToBase

    ''' <summary>
    ''' An image file or handler beside a page: dir is fileName up to its last "/", the target is
    ''' dir + folder + name, or fileName itself when name is empty.
    ''' </summary>
    Friend Class ChartFileHandle
        Private _page As Page
        Private _dir As String
        Private _folder As String
        Private _name As String
        Private _target As String

        Public Sub New(ByVal page As Page, ByVal fileName As String, ByVal folder As String, ByVal name As String)
            _page = page
            _dir = DirOf(fileName)
            _folder = folder
            _name = name
            If name.Length = 0 Then
                _target = fileName
            Else
                _target = _dir + folder + name
            End If
        End Sub

        Private Shared Function DirOf(ByVal fileName As String) As String
            Return fileName.Substring(0, fileName.LastIndexOf("/"c) + 1)
        End Function

        ''' <summary>
        ''' The handler path: the directory of fileName followed by name.
        ''' </summary>
        Public Shared Function fq(ByVal fileName As String, ByVal name As String) As String
            Return DirOf(fileName) + name
        End Function

        Private Function Url(ByVal path As String) As String
            If path.StartsWith("~/") Then
                Return _page.ResolveUrl(path)
            End If
            Return path
        End Function

        ' URL of the target
        Public ReadOnly Property kd() As String
            Get
                Return Url(_target)
            End Get
        End Property

        ' URL of dir + name
        Public ReadOnly Property ke() As String
            Get
                Return Url(_dir + _name)
            End Get
        End Property

        ' URL of dir + folder
        Public ReadOnly Property kg() As String
            Get
                Return Url(_dir + _folder)
            End Get
        End Property

        ' Physical path of the target
        Public ReadOnly Property kj() As String
            Get
                Return _page.MapPath(_target)
            End Get
        End Property

        ' The target file exists
        Public ReadOnly Property ki() As Boolean
            Get
                Return File.Exists(kj)
            End Get
        End Property

        ''' <summary>
        ''' Makes the folder if it is missing and says whether it exists.
        ''' </summary>
        Public Function ft() As Boolean
            Dim folder As String = _page.MapPath(_dir + _folder)
            If Not Directory.Exists(folder) Then
                Directory.CreateDirectory(folder)
            End If
            Return Directory.Exists(folder)
        End Function

        ''' <summary>
        ''' Sets the target's last-write time to now + expiry, the time it expires.
        ''' </summary>
        Public Sub fo(ByVal expiry As TimeSpan)
            File.SetLastWriteTime(kj, DateTime.Now.Add(expiry))
        End Sub

        ''' <summary>
        ''' The target's expiry time has passed.
        ''' </summary>
        Public Function fs() As Boolean
            Return File.GetLastWriteTime(kj) < DateTime.Now
        End Function

        ''' <summary>
        ''' Deletes the folder's files that match pattern and whose expiry time has passed.
        ''' </summary>
        Public Sub fr(ByVal pattern As String)
            Dim now As DateTime = DateTime.Now
            For Each f As FileInfo In New DirectoryInfo(_page.MapPath(_dir + _folder)).GetFiles(pattern)
                If f.LastWriteTime < now Then
                    f.Delete()
                End If
            Next
        End Sub
    End Class

End Namespace
