' The dialog's jobs, clicked as a user would.
Public Class TravauxTests
    ''' <summary>
    ''' There are two tools, the second turning CCLW, so the output shows M3 for the first and M4
    ''' for the second and ends by reloading tool 3.
    ''' </summary>
    Private ReadOnly piece() As String = {
        "PARTNO PIECE 12",
        "LOADTL/3,1",
        "SPINDL/1500.0000,CLW",
        "FEDRAT/250.0000,MMPM",
        "RAPID",
        "GOTO/10.00000,20.00000,30.00000,0.000000,0.000000,1.000000",
        "GOTO/10.00000,20.00000,2.00000,0.000000,0.000000,1.000000",
        "LOADTL/5,1",
        "SPINDL/3000.0000,CCLW",
        "RAPID",
        "GOTO/0.00000,0.00000,10.00000,0.000000,0.000000,1.000000",
        "END"}

    ''' <summary>
    ''' This uses the form's default instance: the APT path goes in TextBox1 and Button1 runs the
    ''' job, and the form is returned so tests read Label2 and click Button3 on it.
    ''' </summary>
    Private Function Executer(source As String) As pp_saisie
        Dim forme = Project1.My.Forms.pp_saisie
        forme.Show()
        forme.TextBox1.Text = source
        forme.Button1.PerformClick()
        Return forme
    End Function

    <Fact>
    Public Sub Executer_ecrit_le_programme_principal()
        Dim source = Ecrire(piece)
        ' Label2 shows the name of the .tap written, taken from PARTNO PIECE 12.
        Assert.Equal("12.tap", Executer(source).Label2.Text)
        Assert.Equal(Blocs(
            "%O0012",
            "N10 G0 G40 G49 G80 G90 M9", "N15 G52 X0. Y0. Z0.", "N20 (------------)",
            "N25 G53 G90 G0 Z0. H0", "N30 M1", "N35 T0003 M6", "N40 T0005",
            "N45 M79", "N50 M11", "N55 G0 G54 G90 A0. C0.", "N60 M78", "N65 M10",
            "N70 X10. Y20. S1500 M3", "N75 G43 Z30. H3", "N80 G1 G94 Z2. F250",
            "N85 G53 G90 G0 Z0. H0", "N90 M1", "N95 T0005 M6", "N100 T0003",
            "N105 M79", "N110 M11", "N115 G0 G54 G90 A0. C0.", "N120 M78", "N125 M10",
            "N130 X0. Y0. S3000 M4", "N135 G43 Z10. H5",
            "N140 M9", "N145 G53 G90 G0 Z0. H0", "N150 M5", "N155 G53 G90 G0 X0. Y0.",
            "N160 T0003 M6", "N165 M30", "%", ""), Lire(source, "12.tap"))
    End Sub

    ' A recording WordPad of the test's own, laid out as stubs/wordpad: the executable in nested
    ' folders, found on PATH through a link under the one name that Shell looks up.
    <Fact>
    Public Sub Editer_ouvre_le_tap_dans_WordPad()
        Dim wordpad = Path.Combine(Path.GetTempPath(), System.Guid.NewGuid().ToString("N"))
        Dim nom = "C:/Program Files/Windows NT/Accessories/Wordpad.EXE"
        Dim journal = Path.Combine(wordpad, "journal")
        Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(wordpad, nom)))
        ' The script writes its argument count and each argument followed by |, first to a .tmp
        ' that is then moved, so the journal appears only once complete.
        File.WriteAllText(Path.Combine(wordpad, nom), "#!/bin/sh" & vbLf & "printf '%s|' ""$#"" ""$@"" > " & journal & ".tmp && mv " & journal & ".tmp " & journal & vbLf)
        System.Diagnostics.Process.Start("chmod", "+x """ & Path.Combine(wordpad, nom) & """").WaitForExit()
        ' The link is named with the whole Windows path, backslashes included, inside the
        ' temporary folder.
        System.Diagnostics.Process.Start("ln", "-s """ & nom & """ """ & Path.Combine(wordpad, nom.Replace("/", "\")) & """").WaitForExit()
        ' This puts that folder first on PATH, using the Unix : separator.
        System.Environment.SetEnvironmentVariable("PATH", wordpad & ":" & System.Environment.GetEnvironmentVariable("PATH"))

        Dim source = Ecrire(piece)
        Dim forme = Executer(source)
        ' Clicks Button3, waits up to 20 seconds for the journal, then reads and deletes it so the
        ' next call waits for a fresh one.
        Dim lu = Function()
                     forme.Button3.PerformClick()
                     Dim fin = System.DateTime.Now.AddSeconds(20)
                     While Not File.Exists(journal) And System.DateTime.Now < fin
                         System.Threading.Thread.Sleep(50)
                     End While
                     Dim texte = File.ReadAllText(journal)
                     File.Delete(journal)
                     Return texte
                 End Function
        ' WordPad gets one argument: the .tap path beside the APT file, with its backslashes kept.
        Assert.Equal("1|" & source.Replace("PIECE.APT", "12.tap") & "|", lu())
        ' With no .tap there, WordPad opens with no file.
        File.Delete(source.Replace("\", "/").Replace("PIECE.APT", "12.tap"))
        Assert.Equal("0|", lu())
    End Sub
End Class
