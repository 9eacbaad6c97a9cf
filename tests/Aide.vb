' Writes a small APT file into a folder of its own and reads the .tap files back. Paths are given
' with backslashes, as the program splits them, and MONO_IOMAP=all maps them.
Friend Module Aide
    Friend Function Ecrire(ParamArray lignes() As String) As String
        Dim dossier = Path.Combine(Path.GetTempPath(), System.Guid.NewGuid().ToString("N"))
        Dim source = Path.Combine(dossier, "PIECE.APT")
        Directory.CreateDirectory(dossier)
        File.WriteAllLines(source, lignes)
        Return source.Replace("/", "\")
    End Function

    ' The blocks given, each ended by a line feed as in a .tap read back.
    Friend Function Blocs(ParamArray lignes() As String) As String
        Return String.Join(vbLf, lignes) & vbLf
    End Function

    Friend Function Lire(source As String, nom As String) As String
        Return File.ReadAllText(Path.Combine(Path.GetDirectoryName(source.Replace("\", "/")), nom)).Replace(vbCr, "")
    End Function

    ' Runs pp5axes as Executer does and gives the text of the .tap named.
    Friend Function Traiter(nom As String, ParamArray lignes() As String) As String
        Dim source = Ecrire(lignes)
        Module_PP_5AX.pp5axes(source)
        Return Lire(source, nom)
    End Function
End Module
