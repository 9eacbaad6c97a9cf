' Stand-in for the COM component Scripting.FileSystemObject, which this machine lacks: CreateObject
' finds it by its ProgId. Only the members the program calls, doing the real file work.
<System.Runtime.InteropServices.ProgId("Scripting.FileSystemObject")>
Public Class FileSystemObject
    Public Function FileExists(ByVal FileSpec As String) As Boolean
        Return System.IO.File.Exists(FileSpec)
    End Function

    Public Function GetFile(ByVal FilePath As String) As Object
        If Not System.IO.File.Exists(FilePath) Then
            Throw New System.IO.FileNotFoundException("Fichier non trouvé", FilePath)
        End If
        Return New Fichier(FilePath)
    End Function

    Public Class Fichier
        Private ReadOnly Chemin As String

        Public Sub New(ByVal FilePath As String)
            Chemin = FilePath
        End Sub

        Public Sub Delete()
            System.IO.File.Delete(Chemin)
        End Sub
    End Class
End Class
