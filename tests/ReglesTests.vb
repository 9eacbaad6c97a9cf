' The rules the jobs rest on, each through pp5axes as Executer calls it.
Public Class ReglesTests
    ''' <summary>
    ''' Appended after X,Y,Z in a GOTO, this tool axis points straight along Z, so the blocks it
    ''' gives carry A0. and C0.
    ''' </summary>
    Private Const Vertical As String = ",0.000000,0.000000,1.000000"
    ''' <summary>
    ''' These are the three blocks a program opens with after its %O line; with no SEQNO they are
    ''' numbered from 10 in steps of 5.
    ''' </summary>
    Private Const Debut As String = "N10 G0 G40 G49 G80 G90 M9" & vbLf & "N15 G52 X0. Y0. Z0." & vbLf & "N20 (------------)" & vbLf
    Private Const Fin As String = "N9999 G53 G90 G0 Z0. H0"

    <Fact>
    Public Sub Seqno_numerote_depuis_sa_valeur_et_OFF_retire_les_numeros()
        Dim tap = Traiter("21.tap", "PARTNO 21", "SEQNO/100,INCR,10", "LOADTL/3,1", "FEDRAT/400.0000,MMPM", "RAPID",
            "GOTO/10.00000,20.00000,30.00000" & Vertical, "SEQNO/OFF",
            "GOTO/10.00000,20.00000,2.00000" & Vertical, "LOADTL/4,1", "END")
        ' SEQNO/100,INCR,10 renumbers from the header on, so the first block becomes N110 and the
        ' next N120, one step above the value given; %O0021 is PARTNO 21 padded to four digits.
        Assert.StartsWith("%O0021" & vbLf & "N110 G0 G40 G49 G80 G90 M9" & vbLf & "N120 ", tap)
        ' With numbering off the tool change takes the tool number and the end its own N9999.
        Assert.Contains(Blocs("N240 G43 Z30. H3", " G1 G94 Z2. F400", "N0004 G53 G90 G0 Z0. H0", " M1", " T0004 M6", " T0003", " M9", Fin, " M5"), tap)
    End Sub

    <Fact>
    Public Sub Partno_et_sous_programmes_donnent_leurs_fichiers()
        ' CALSUB/3 comes before the DEFSUB/3 it calls; the GOTO inside DEFSUB goes to the
        ' subprogram's own file, the later one to the main file.
        Dim source = Ecrire("PARTNO PIECE 42-B", "LOADTL/3,1", "CALSUB/3", "DEFSUB/3",
            "GOTO/10.00000,20.00000,2.00000" & Vertical, "ENDSUB",
            "GOTO/10.00000,20.00000,30.00000" & Vertical, "END")
        Module_PP_5AX.pp5axes(source)
        Dim tap = Lire(source, "42.tap")
        Assert.StartsWith("%O0042" & vbLf & Debut, tap)
        Assert.Contains(Blocs("N35 T0003 M6", "N40 M98 P0003", "N80 Z30.", "N85 M9"), tap)
        Dim sp = Lire(source, "42S0003.tap")
        ' Numbering is shared across files: the main program stops at N40 M98, the subprogram goes
        ' on at N45, and the main one resumes at N80 after the subprogram's N75.
        Assert.StartsWith("%O0003" & vbLf & "N45 S10 M3", sp)
        ' The subprogram clamps with M10 after its move, returns with M99 and closes with %.
        Assert.EndsWith(Blocs("N70 M10", "N75 M99", "%", ""), sp)
    End Sub

    <Fact>
    Public Sub Preselection_saute_un_outil_repete_et_garde_le_premier_pour_la_fin()
        ' The second LOADTL/3 repeats the loaded tool and gives no change, so four LOADTL give
        ' three changes, each written as G53 Z0, M1 and M6.
        Dim tap = Traiter("31.tap", "PARTNO 31", "LOADTL/3,1", "LOADTL/3,1", "LOADTL/5,1", "LOADTL/3,1", "END")
        ' The last change loads the first tool again, so it has no preselect and the end no reload.
        Assert.Equal("%O0031" & vbLf & Debut & Blocs("N25 G53 G90 G0 Z0. H0", "N30 M1", "N35 T0003 M6", "N40 T0005",
            "N45 G53 G90 G0 Z0. H0", "N50 M1", "N55 T0005 M6", "N60 T0003",
            "N65 G53 G90 G0 Z0. H0", "N70 M1", "N75 T0003 M6",
            "N80 M9", "N85 G53 G90 G0 Z0. H0", "N90 M5", "N95 G53 G90 G0 X0. Y0.", "N100 M30", "%", ""), tap)
    End Sub

    <Fact>
    Public Sub Vecteur_incline_donne_A_et_C_avec_leurs_blocages()
        Dim tap = Traiter("32.tap", "PARTNO 32", "LOADTL/3,1", "FEDRAT/400.0000,MMPM", "RAPID",
            "GOTO/10.00000,0.00000,30.00000,0.707107,0.000000,0.707107", "CLAMP/OFF",
            "GOTO/10.00000,0.00000,30.00000,0.000000,0.707107,0.707107",
            "GOTO/10.00000,0.00000,30.00000" & Vertical, "END")
        ' The tilt (0.707107,0,0.707107) gives A45. C90.; Y-14.142 and Z28.284 are
        ' 10·0.7071−30·0.7071 and 10·0.7071+30·0.7071, the point seen in the tilted frame, and the
        ' rotary G0 is framed by M79 M11 and M78 M10.
        Assert.Contains(Blocs("N40 M79", "N45 M11", "N50 G0 G54 G90 A45. C90.", "N55 M78", "N60 M10", "N65 X0. Y-14.142 S10 M3", "N70 G43 Z28.284 H3"), tap)
        ' CLAMP/OFF: the clamped C is freed once and then left free, as is A.
        Assert.Contains(Blocs("N75 M11", "N80 G1 G94 X10. Y-21.213 Z21.213 C0. F400", "N85 Y0. Z30. A0.", "N90 M9"), tap)
    End Sub

    ''' <summary>
    ''' Shared start of the arc tests: tool 3, spindle and feed set, and the point (30,50,0) where
    ''' the first arc begins.
    ''' </summary>
    Private ReadOnly arcDepart() As String = {
        "LOADTL/3,1", "SPINDL/2000.0000,CLW", "FEDRAT/400.0000,MMPM",
        "GOTO/30.00000,50.00000,0.00000" & Vertical}

    ''' <summary>
    ''' Builds a two-line APT statement joined by $, where the CIRCLE gives centre and radius, the
    ''' LINE from the centre through the end point marks where the arc stops, and INDIRV gives the
    ''' starting direction.
    ''' </summary>
    Private Shared Function Arc(indirv As String, centre As String, rayon As String, fin As String) As String
        Return "INDIRV/ " & indirv & vbLf & "TLON,GOFWD/ (CIRCLE/ " & centre & ", $" & vbLf & " " & rayon & "), ON, (LINE/ " & centre & ", $" & vbLf & " " & fin & ")"
    End Function

    <Fact>
    Public Sub Cercle_donne_G2_ou_G3_avec_I_J_et_fusionne_sur_un_meme_centre()
        Dim tap = Traiter("33.tap", "PARTNO 33", String.Join(vbLf, arcDepart),
            Arc("0.000000, 1.000000, 0.000000", "50.00000, 50.00000, 0.00000", "20.00000", "50.00000, 70.00000, 0.00000"),
            Arc("1.000000, 0.000000, 0.000000", "50.00000, 50.00000, 0.00000", "20.00000", "70.00000, 50.00000, 0.00000"),
            Arc("0.000000, -1.000000, 0.000000", "80.00000, 50.00000, 0.00000", "10.00000", "90.00000, 50.00000, 0.00000"),
            "GOTO/90.00000,50.00000,5.00000" & Vertical, "END")
        ' The two arcs about (50,50) with radius 20 merge into one G2 from (30,50) to (70,50),
        ' with I20. = 50−30; the third, about (80,50), starts downward with its centre to the
        ' right and gives G3 with I10.
        Assert.Contains(Blocs("N65 M10", "N70 G2 X70. Y50. I20. J0.", "N75 G3 X90. Y50. I10. J0.", "N80 G1 Z5.", "N85 M9"), tap)
    End Sub

    <Fact>
    Public Sub Helice_ecrit_ses_tours_complets_avec_Z_reparti()
        Dim tap = Traiter("34.tap", "PARTNO 34", String.Join(vbLf, arcDepart),
            "HELICAL/50.00000,50.00000,0.00000,0.00000,1.00000,0.00000,0,0,0,0,0,810.00000,0,0,50.00000,70.00000,-8.10000",
            "GOTO/50.00000,70.00000,5.00000" & Vertical, "END")
        ' 810 degrees make two full turns and a quarter, each turn lowering Z by 8.1·360/810 =
        ' 3.6: −3.6 and −7.2 come back at X30 Y50, and the last quarter ends at X50 Y70 Z-8.1.
        Assert.Contains(Blocs("N65 M10", "N70 G2 X30. Y50. Z-3.6 I20. J0.", "N75 X30. Y50. Z-7.2 I20. J0.", "N80 X50. Y70. Z-8.1 I20. J0.", "N85 G1 Z5."), tap)
    End Sub

    <Fact>
    Public Sub Cycles_de_percage_donnent_Q_R_et_G98_ou_G99()
        Dim tap = Traiter("35.tap", "PARTNO 35", "LOADTL/3,1", "SPINDL/1000.0000,CLW",
            "CYCLE/DEEP,-12.0000,3.0000,MMPM,100.0000,2.0000,POSZ,10.0000",
            "GOTO/10.00000,20.00000,0.00000" & Vertical,
            "CYCLE/DRILL,-5.0000,MMPM,80.0000,3.0000",
            "GOTO/30.00000,20.00000,0.00000" & Vertical, "CYCLE/THRU,-12.0000,MMPM,100.0000,2.0000,DWELLV,2,0,1.5000,",
            "MOVETO/OUT", "GOTO/50.00000,20.00000,0.00000" & Vertical, "CYCLE/OFF", "END")
        ' POSZ above R gives G98 and a clearance at point Z plus POSZ; without POSZ, R and G99.
        Assert.Contains(Blocs("N65 X10. Y20. S1000 M3", "N70 G43 Z10. H3", "N75 G83 G94 G98 Z-12. Q3. R2. F100",
            "N80 G80", "N85 G0 X30.", "N90 Z3.", "N95 G81 G99 Z-5. R3. F80"), tap)
        ' MOVETO/OUT keeps a G89 cycle, for its own point and the next.
        Assert.Contains(Blocs("N105 G89 G99 Z-12. P1.5 R2. F100", "N110 G80", "N115 G0 X50.", "N120 Z2.", "N125 G89 G99 Z-12. P1.5 R2. F100", "N130 G80", "N135 M9"), tap)
    End Sub

    <Fact>
    Public Sub Avances_et_vitesses_MMPR_SFM_et_leurs_bornes()
        Dim tap = Traiter("36.tap", "PARTNO 36", "CUTTER/10.0000", "LOADTL/3,1",
            "SPINDL/1000.0000,CLW", "FEDRAT/0.2000,MMPR", "GOTO/10.00000,20.00000,30.00000" & Vertical,
            "SPINDL/200.0000,SFM,CLW", "FEDRAT/20000.0000", "GOTO/10.00000,20.00000,20.00000" & Vertical,
            "SPINDL/5.0000,CLW", "FEDRAT/0.1000,MMPM", "GOTO/10.00000,20.00000,10.00000" & Vertical,
            "SPINDL/30000.0000,CLW", "GOTO/10.00000,20.00000,0.00000" & Vertical, "END")
        ' With S1000, FEDRAT/0.2 MMPR gives F200 = 0.2·1000, and SFM 200 with CUTTER/10 gives
        ' S6366 = 200·1000/(π·10); F20000 comes out as F10000, S5 as S10, F0.1 as F1 and S30000 as
        ' S20000.
        Assert.Contains(Blocs("N55 G1 G54 G90 G94 X10. Y20. Z30. A0. C0. F200", "N60 M78", "N65 M10",
            "N70 S6366 M3", "N75 Z20. F10000", "N80 S10 M3", "N85 Z10. F1", "N90 S20000 M3", "N95 Z0."), tap)
    End Sub

    ' FEDRAT/INVERS,ON: a C turn at one radius takes G93 and an inverse time F, a plain move G94
    ' again.
    <Fact>
    Public Sub Avance_inverse_G93_pour_une_rotation_et_G94_sinon()
        Dim tap = Traiter("38.tap", "PARTNO 38", "LOADTL/3,1", "FEDRAT/500.0000,MMPM",
            "GOTO/50.00000,0.00000,0.00000,0.500000,0.000000,0.866025", "FEDRAT/INVERS,ON",
            "GOTO/50.00000,0.00000,0.00000,0.000000,0.500000,0.866025",
            "GOTO/60.00000,0.00000,0.00000,0.000000,0.500000,0.866025", "END")
        ' C turns 90° at a radius of 50, an arc of 50·π/2 = 78.54 mm; at 500 mm/min, F6.366 =
        ' 500/78.54. The next move changes only X and goes back to G94 F500.
        Assert.Contains(Blocs("N75 G93 X50. Y0. Z0. C0. F6.366", "N80 M10", "N85 G94 X60. F500"), tap)
    End Sub

    <Fact>
    Public Sub Catmat_rapporte_les_points_au_premier_repere()
        Dim tap = Traiter("37.tap", "PARTNO 37", "LOADTL/3,1", "FEDRAT/400.0000,MMPM",
            "CATMAT/1,0,0,0,1,0,0,0,1,5,5,0,", "GOTO/10.00000,0.00000,0.00000" & Vertical,
            "CATMAT/0,-1,0,1,0,0,0,0,1,5,5,0,", "GOTO/10.00000,0.00000,1.00000" & Vertical, "END")
        ' The point (10,0,1), given under the second CATMAT turned 90° about Z, comes out as X0.
        ' Y10. Z1. in the first frame, while (10,0,0) under the first stays X10. Y0.
        Assert.Contains(Blocs("N55 G1 G54 G90 G94 X10. Y0. Z0. A0. C0. F400", "N60 M78", "N65 M10", "N70 X0. Y10. Z1.", "N75 M9"), tap)
    End Sub

    <Fact>
    Public Sub PresenceFichier_refuse_un_fichier_absent()
        Dim source = Ecrire("PARTNO 1")
        ' This gives True for the file Ecrire made and False for a path beside it that does not
        ' exist.
        Assert.True(Module_PP_5AX.PresenceFichier(source))
        Assert.False(Module_PP_5AX.PresenceFichier(source & ".absent"))
    End Sub

    ' A statement after a buffered arc is written once, after the arc, with numbers that follow on;
    ' SPINDL/OFF too, a tool change keeps its preselect, and a DEFSUB its header.
    <Fact>
    Public Sub Instruction_apres_un_arc_ecrite_une_fois_apres_lui()
        Dim source = Ecrire("PARTNO 7", String.Join(vbLf, arcDepart),
            Arc("0.000000, 1.000000, 0.000000", "50.00000, 50.00000, 0.00000", "20.00000", "70.00000, 50.00000, 0.00000"), "STOP",
            Arc("0.000000, -1.000000, 0.000000", "50.00000, 50.00000, 0.00000", "20.00000", "30.00000, 50.00000, 0.00000"), "SPINDL/OFF",
            Arc("0.000000, 1.000000, 0.000000", "50.00000, 50.00000, 0.00000", "20.00000", "70.00000, 50.00000, 0.00000"), "LOADTL/5,1",
            "FEDRAT/400.0000,MMPM", "GOTO/30.00000,50.00000,0.00000" & Vertical,
            Arc("0.000000, 1.000000, 0.000000", "50.00000, 50.00000, 0.00000", "20.00000", "70.00000, 50.00000, 0.00000"), "DEFSUB/2", "ENDSUB", "END")
        Module_PP_5AX.pp5axes(source)
        ' STOP's M0 and SPINDL/OFF's M5 follow their arcs without numbers while the arcs go on at
        ' N75, N80 and N85; the LOADTL after the third arc keeps its preselect T0003.
        Assert.Contains(Blocs("N75 G2 X70. Y50. I20. J0.", " M0", "N80 X30. Y50. I-20. J0.", "M5", "N85 X70. Y50. I20. J0.",
            "N90 G53 G90 G0 Z0. H0", "N95 M1", "N100 T0005 M6", "N105 T0003", "N110 S10 M3"), Lire(source, "7.tap"))
        ' The empty DEFSUB/2 after a buffered arc still gets its %O0002 header in 7S0002.tap.
        Assert.StartsWith("%O0002" & vbLf & "N", Lire(source, "7S0002.tap"))
    End Sub

    <Fact>
    Public Sub Lintol_decoupe_le_mouvement_en_blocs_qui_se_suivent()
        Dim tap = Traiter("8.tap", "PARTNO OP 8", "LOADTL/4,1", "SPINDL/2000.0000,CLW", "FEDRAT/400.0000,MMPM", "RAPID",
            "GOTO/40.00000,0.00000,5.00000,0.000000,-0.500000,0.866025",
            "GOTO/40.00000,0.00000,0.00000,0.000000,-0.500000,0.866025", "LINTOL/0.05",
            "GOTO/0.00000,40.00000,0.00000,0.500000,0.000000,0.866025", "END")
        Dim lignes = tap.Split(CChar(vbLf))
        Dim debut = System.Array.IndexOf(lignes, "N75 G1 G94 Y0. Z0. F400")
        Dim segments = 0
        ' Every block from N75 to the end's M9 follows the one before by 5, each segment framed by
        ' M11 and M10.
        For n = debut To System.Array.FindIndex(lignes, debut, Function(l) l.EndsWith(" M9"))
            Assert.StartsWith("N" & (75 + 5 * (n - debut)) & " ", lignes(n))
            ' A block with X is a segment; the block before it must hold only M11 after its
            ' number, and the one after must end with M10.
            If lignes(n).Contains(" X") Then segments += 1 : Assert.Equal(lignes(n - 1).Substring(lignes(n - 1).IndexOf(" ")), " M11") : Assert.EndsWith(" M10", lignes(n + 1))
        Next
        Assert.True(segments > 1)
        Assert.Contains(Blocs("N85 X-38.765 Y.565 Z.326 C177.188", "N90 M10"), tap)
        ' The last segment, N430, reaches the target written as X-40. Y0. Z0. C90., and M9 follows
        ' its clamp.
        Assert.Contains(Blocs("N425 M11", "N430 X-40. Y0. Z0. C90.", "N435 M10", "N440 M9"), tap)
    End Sub
End Class
