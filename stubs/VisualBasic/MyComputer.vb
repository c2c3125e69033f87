' Stand-in for one member of the Visual Basic run-time library, My.Computer.FileSystem.GetFiles - not the library itself.
' Mono's run-time library matches the wildcards of GetFiles case-sensitively; on Windows, where this module runs, file
' names are matched without regard to case, so "*.DWG" finds "VT_VZ_MAST.dwg". Here GetFiles keeps the names whose
' upper-cased form is Like the upper-cased wildcard. The other members the module calls hand on to
' Microsoft.VisualBasic.FileIO.FileSystem unchanged. Compiled into the module by its vbproj.
Namespace My

    Partial Friend Class MyComputer
        Private ReadOnly pFileSystem As New CaseInsensitiveFileSystem

        Public Shadows ReadOnly Property FileSystem As CaseInsensitiveFileSystem
            Get
                Return pFileSystem
            End Get
        End Property
    End Class

    Friend NotInheritable Class CaseInsensitiveFileSystem

        Public Function GetFiles(ByVal directory As String, ByVal searchType As FileIO.SearchOption, ByVal ParamArray wildcards() As String) As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
            Dim Found As New List(Of String)
            For Each FileName As String In FileIO.FileSystem.GetFiles(directory, searchType)
                Dim Name As String = System.IO.Path.GetFileName(FileName).ToUpperInvariant
                If wildcards.Length = 0 OrElse wildcards.Any(Function(w) Name Like w.ToUpperInvariant) Then Found.Add(FileName)
            Next
            Return Found.AsReadOnly
        End Function

        Public Function CombinePath(ByVal baseDirectory As String, ByVal relativePath As String) As String
            Return FileIO.FileSystem.CombinePath(baseDirectory, relativePath)
        End Function

        Public Function DirectoryExists(ByVal directory As String) As Boolean
            Return FileIO.FileSystem.DirectoryExists(directory)
        End Function

        Public Function FileExists(ByVal file As String) As Boolean
            Return FileIO.FileSystem.FileExists(file)
        End Function

        Public Function GetFileInfo(ByVal file As String) As System.IO.FileInfo
            Return FileIO.FileSystem.GetFileInfo(file)
        End Function

        Public Function ReadAllText(ByVal file As String, ByVal encoding As System.Text.Encoding) As String
            Return FileIO.FileSystem.ReadAllText(file, encoding)
        End Function
    End Class
End Namespace
