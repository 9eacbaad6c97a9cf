Module Module_PP_5AX
    ''' <summary>
    ''' word_spindl rounds spindle speeds and holds them between Smini and Smaxi. calculavance holds
    ''' feeds between Fmini and Fmaxi, and tests each bound on the CInt-rounded value.
    ''' </summary>
    Private Const Smini As Integer = 10
    Private Const Smaxi As Integer = 20000
    Private Const Fmini As Integer = 1
    Private Const Fmaxi As Integer = 10000

    ''' <summary>
    ''' The three debutligne blocks open the program, and word_loadtl writes them only at the first
    ''' tool change, while oldvar.outil.tc still holds its 1.0E+100 starting value.
    ''' retourChangtOutil starts every tool change. pp5axes writes the finligne blocks in the order
    ''' 1 to 4 to close the main program, with the change back to the first tool placed just before
    ''' finligne4.
    ''' </summary>
    Private Const debutligne1 As String = " G0 G40 G49 G80 G90 M9"
    Private Const debutligne2 As String = " G52 X0. Y0. Z0."
    Private Const debutligne3 As String = " (------------)"
    Private Const retourChangtOutil As String = " G53 G90 G0 Z0. H0"
    Private Const finligne1 As String = " G53 G90 G0 Z0. H0"
    Private Const finligne2 As String = " M5"
    Private Const finligne3 As String = " G53 G90 G0 X0. Y0."
    Private Const finligne4 As String = " M30"

    ''' <summary>
    ''' pp5axes copies these five texts into outil.code_arr(0..4), and format_sortie writes
    ''' code_arr(outil.arr) whenever arr differs from what was last written. COOLNT sets arr as
    ''' follows: OFF 0, FLOOD 1, MIST or MIST,1 2, MIST,2 3, MIST,3 4. The last two write a
    ''' parenthesised message instead of an M code.
    ''' </summary>
    Private Const cstarr0 As String = " M9"
    Private Const cstarr1 As String = " M8"
    Private Const cstarr2 As String = " M7"
    Private Const cstarr3 As String = " (CODE ARROSAGE NON DEFINI)"
    Private Const cstarr4 As String = " (CODE ARROSAGE NON DEFINI)"

    ''' <summary>
    ''' Word prefixes for the output blocks. Every one except cstn begins with a space, so the
    ''' pieces can be joined straight after a block number. cstn has no space because it opens the
    ''' block: numN joins N and 10 to give N10.
    ''' </summary>
    Private Const cstn As String = "N"
    Private Const cg0 As String = " G0"
    Private Const cg1 As String = " G1"
    Private Const cg2 As String = " G2"
    Private Const cg3 As String = " G3"
    Private Const cstx As String = " X"
    Private Const csty As String = " Y"
    Private Const cstz As String = " Z"
    Private Const csti As String = " I"
    Private Const cstj As String = " J"
    Private Const csta As String = " A"
    Private Const cstc As String = " C"
    Private Const cstp As String = " P"
    Private Const cstq As String = " Q"
    Private Const cst_r As String = " R"
    ''' <summary>
    ''' Clamp codes for the A axis (M79 before the move, M78 after) and for the C axis (M11 before,
    ''' M10 after). format_sortie writes them around any block that moves the matching rotary axis,
    ''' depending on cldx and clex.
    ''' </summary>
    Private Const caunclamp As String = " M79"
    Private Const caclamp As String = " M78"
    Private Const ccunclamp As String = " M11"
    Private Const ccclamp As String = " M10"
    Private Const cg90 As String = " G90"
    Private Const cg52 As String = " G52"
    Private Const cg53 As String = " G53"
    Private Const cg54 As String = " G54"
    Private Const cg55 As String = " G55"
    Private Const cg56 As String = " G56"
    Private Const cg57 As String = " G57"
    Private Const cg58 As String = " G58"
    Private Const cg59 As String = " G59"
    ''' <summary>
    ''' Followed by gb - 100 for the extended work offsets 101 to 148, so gb = 105 gives G54.1 P5.
    ''' </summary>
    Private Const cg541p As String = " G54.1 P"
    Private Const cstt As String = " T"

    Private Const cm0 As String = " M0"
    Private Const cm1 As String = " M1"
    Private Const cm6 As String = " M6"

    Private Const cvitesse As String = " S"
    Private Const cm3 As String = " M3"
    Private Const cm4 As String = " M4"
    Private Const cm5 As String = " M5"
    Private Const cm51 As String = " M51"
    Private Const cm68 As String = " M68"
    Private Const cavance As String = " F"

    Private Const cg94 As String = " G94"
    Private Const cg93 As String = " G93"
    Private Const cg43 As String = " G43"
    Private Const cg434 As String = " G43.4"
    Private Const cg49 As String = " G49"
    Private Const csth As String = " H"
    Private Const cg41 As String = " G41"
    Private Const cg42 As String = " G42"
    Private Const cg40 As String = " G40"
    Private Const cstd As String = " D"
    Private Const cg682 As String = " G68.2"
    Private Const cg69 As String = " G69"
    Private Const cg531 As String = " G53.1"
    Private Const cg80 As String = " G80"
    Private Const cg73 As String = " G73"
    Private Const cg74 As String = " G74"
    Private Const cg76 As String = " G76"
    Private Const cg81 As String = " G81"
    Private Const cg82 As String = " G82"
    Private Const cg83 As String = " G83"
    Private Const cm29s As String = ""
    Private Const cg84 As String = " G84"
    Private Const cg85 As String = " G85"
    Private Const cg86 As String = " G86"
    Private Const cg87 As String = " G87"
    Private Const cg88 As String = " G88"
    Private Const cg89 As String = " G89"
    Private Const cg98 As String = " G98"
    Private Const cg99 As String = " G99"
    ''' <summary>
    ''' High-speed mode words, written by MODE/HIGH and around tilted-plane changes. cg51q1r is
    ''' completed with the level, so MODE/HIGH,3 gives G5.1 Q1 R3.
    ''' </summary>
    Private Const cg51q0 As String = " G5.1 Q0"
    Private Const cg51q1r As String = " G5.1 Q1 R"

    ''' <summary>
    ''' Ends of a subprogram (ENDSUB writes it after a block number) and of a program. The line feed
    ''' puts the % on its own line.
    ''' </summary>
    Private Const cstFinSP As String = " M99" & ControlChars.Lf & "%"
    Private Const cstFinProg As String = " M99" & ControlChars.Lf & "%"

    ''' <summary>
    ''' Used for every conversion between degrees and radians; angle returns degrees by multiplying
    ''' by 180 / pi.
    ''' </summary>
    Private Const pi As Double = 3.14159265358979

    ''' <summary>
    ''' Tool and cutting state, held in newvar.outil and oldvar.outil. tc is the loaded tool and ts
    ''' the tool preselected after it; s and rot are the spindle speed and turning code (3, 4 or 5);
    ''' arr is the coolant index into code_arr. Forigin is the programmed feed and f the feed to
    ''' write after calculavance adjusts it; couple is the arc-feed adjustment (0, 1 or 2). h and
    ''' corrh are the length-offset number and code (43, 43.4, 49); d and corrd are the
    ''' radius-offset number and code (40, 41, 42).
    ''' </summary>
    Public Structure outilclass
        Public tc As Double
        Public ts As Double
        Public dia As Double
        Public s As Double
        Public rot As Double
        Public arr As Double
        Public code_arr() As String
        Public f As Double
        Public Forigin As Double
        Public couple As Double
        Public h As Double
        Public corrh As Double
        Public d As Double
        Public corrd As Double
        ''' <summary>
        ''' code_arr must be allocated before pp5axes fills indexes 0 to 4; varclass.Initialize
        ''' calls this for its outil. Arrays are references, so assigning an outilclass copies the
        ''' reference, not the texts.
        ''' </summary>
        Public Sub Initialize()
            ReDim code_arr(10)
        End Sub
    End Structure

    ''' <summary>
    ''' The whole modal state of the output. newvar is the state the current statement asks for and
    ''' oldvar the state already written; format_sortie writes only what differs between them. ptd
    ''' is the APT point and tool vector, ptf the machine axes, ptfa the point built from INDIRV,
    ''' and ptc the arc being gathered. ga holds the motion or cycle number, gb the work offset, gc
    ''' 90, gd 43.4 or 49, and ge 93 or 94. etat = 1 asks pp5axes to print sortie.chaine for the
    ''' current statement.
    ''' </summary>
    Public Structure varclass
        ''' <summary>
        ''' rota and rotb are used at indexes 1..3 by 1..4, where the fourth column is a
        ''' translation. rotb is the latest CATMAT matrix and rota the inverse of the first one.
        ''' </summary>
        Public rota(,) As Double
        Public rotb(,) As Double
        Public rotetat As Short
        Public ptd As pointdebut
        Public ptf As pointfinal
        Public ptfa As pointfinal
        Public ptc As pointfinalcercle
        Public ga, gb, gc, gd, ge, gz, m As Double
        Public outil As outilclass
        Public cycle As cycleclass
        Public sortie As String
        ''' <summary>
        ''' PIVOTZ point; CalculPointFinal uses py and pz to turn the A rotation about it.
        ''' </summary>
        Public px, py, pz As Double
        ''' <summary>
        ''' 1 when the A (cldx) or C (clex) axis is to be clamped after it moves, 0 after CLAMP OFF.
        ''' </summary>
        Public cldx As Short
        Public clex As Short
        ''' <summary>
        ''' G52 shift read by ORIGIN, 1.0E+100 where a value was not given.
        ''' </summary>
        Public xdec, ydec, zdec As Double
        Public plunge As Double
        Public Zplunge As Double
        ''' <summary>
        ''' rotdx and rotex are A and C positions forced by ROTABL, 1.0E+100 when none is set.
        ''' defaultex is the C that MOVETO/START,CAXIS gives a vertical tool. finvers is 1 while
        ''' FEDRAT/INVERS,ON is in force.
        ''' </summary>
        Public rotdx As Double
        Public rotex As Double
        Public defaultex As Double
        Public finvers As Short
        ''' <summary>
        ''' g682x/y/z is the origin passed to G68.2 when g682auto is 1. g682m is 68.2 while a tilted
        ''' plane is active and 69 otherwise; word_loadtl and format_sortie test it to cancel the
        ''' plane with G69.
        ''' </summary>
        Public g682x, g682y, g682z, g682m As Double
        Public g682auto As Double
        ''' <summary>
        ''' 1 in MODE/ON (G43.4) mode. CalculPointFinal then returns unrotated X, Y, Z, and
        ''' format_sortie writes every axis on each block.
        ''' </summary>
        Public g434etat As Short
        Public lintol As Double
        ''' <summary>
        ''' high is the MODE/HIGH level. high_etat is 1 when START was given; the G5.1 words are
        ''' then written only around the G68.2 changes.
        ''' </summary>
        Public high As Short
        Public high_etat As Short
        Public etat As Short
        ''' <summary>
        ''' The arrays are sized 0..3 by 0..4; the code uses only indexes from 1.
        ''' </summary>
        Public Sub Initialize()
            ReDim rota(3, 4)
            ReDim rotb(3, 4)
            outil.Initialize()
        End Sub
    End Structure

    ''' <summary>
    ''' Output buffer shared by every routine. chaine gathers the text for the current statement and
    ''' Erreur the overflow messages, which pp5axes prints first. While an arc is held back, cetat
    ''' is 1 and imanew1 and imaold1 keep newvar and oldvar as they stood after that arc. A
    ''' statement that must come after the arc sets cetat to 2, so pp5axes writes the arc first.
    ''' </summary>
    Public Structure sortieclass
        Public imanew1 As varclass
        Public imaold1 As varclass
        Public Erreur As String
        Public chaine As String
        Public cetat As Short
        Public Sub Initialize()
            imanew1.Initialize()
            imaold1.Initialize()
        End Sub
    End Structure

    ''' <summary>
    ''' Drilling-cycle values, in the same units as Z. Zp (depth) and Zr (R level) are relative to
    ''' the point's Z. Za is the clearance from POSZ, and Zaf the absolute clearance Z + Za, which
    ''' format_sortie works out. Q is the peck, P the dwell, and Gs is 98 or 99.
    ''' </summary>
    Public Structure cycleclass
        Public Za As Double
        Public Zaf As Double
        Public Zp As Double
        Public Zr As Double
        Public Q As Double
        Public P As Double
        Public Gs As Double
    End Structure
    ''' <summary>
    ''' APT point x, y, z and tool axis vector i, j, k, as read from GOTO and the arc statements,
    ''' before any transformation.
    ''' </summary>
    Public Structure pointdebut
        Public x As Double
        Public y As Double
        Public z As Double
        Public i As Double
        Public j As Double
        Public k As Double
    End Structure
    ''' <summary>
    ''' Machine position: format_sortie writes ax, bx, cx as X, Y, Z, dx as A and ex as C, all A and
    ''' C values in degrees.
    ''' </summary>
    Public Structure pointfinal
        Public ax As Double
        Public bx As Double
        Public cx As Double
        Public dx As Double
        Public ex As Double
    End Structure
    Public Structure pointfinalcercle
        Public debut As pointfinal
        Public fin As pointfinal
        Public axc As Double
        Public bxc As Double
        Public ix As Double
        Public jx As Double
        Public g As Double
        Public ac As Double
        Public pas As Double
        Public bc As Double
        Public at As Double
    End Structure

    ''' <summary>
    ''' Module state shared by all routines. ptd, ptf, cercle and ptindirv are scratch values filled
    ''' by the statement routines. buffer holds the complete current statement after continuation
    ''' lines are joined. numeroBloc is the last block number given out (-1 turns numbering off),
    ''' and increment is the step numN adds.
    ''' </summary>
    Public newvar As varclass
    Public oldvar As varclass
    Public sortie As sortieclass
    Public ptindirv As pointfinal
    Public ptd As pointdebut
    Public ptf As pointfinal
    Public cercle As pointfinalcercle
    Public ptfa As pointfinal
    Public path As String
    Public numeroBloc As Integer
    Public increment As Short
    Public buffer As String

    ''' <summary>
    ''' Sets oldvar equal to newvar, field by field, after a block is written, so the next
    ''' format_sortie sees no change until newvar moves. rota, rotb, plunge and Zplunge are not
    ''' copied; linearisation copies the matrices itself. outil and cycle are copied as whole
    ''' structures.
    ''' </summary>
    Public Sub oldegalnew()
        oldvar.rotetat = newvar.rotetat
        oldvar.ptd = newvar.ptd
        oldvar.ptf = newvar.ptf
        oldvar.ptfa = newvar.ptfa
        oldvar.ptc = newvar.ptc
        oldvar.ga = newvar.ga
        oldvar.gb = newvar.gb
        oldvar.gc = newvar.gc
        oldvar.gd = newvar.gd
        oldvar.ge = newvar.ge
        oldvar.gz = newvar.gz
        oldvar.m = newvar.m
        oldvar.outil = newvar.outil
        oldvar.cycle = newvar.cycle
        oldvar.sortie = newvar.sortie
        oldvar.px = newvar.px
        oldvar.py = newvar.py
        oldvar.pz = newvar.pz
        oldvar.cldx = newvar.cldx
        oldvar.clex = newvar.clex
        oldvar.xdec = newvar.xdec
        oldvar.ydec = newvar.ydec
        oldvar.zdec = newvar.zdec
        oldvar.rotdx = newvar.rotdx
        oldvar.rotex = newvar.rotex
        oldvar.defaultex = newvar.defaultex
        oldvar.finvers = newvar.finvers
        oldvar.g682x = newvar.g682x
        oldvar.g682y = newvar.g682y
        oldvar.g682z = newvar.g682z
        oldvar.g682m = newvar.g682m
        oldvar.g682auto = newvar.g682auto
        oldvar.g434etat = newvar.g434etat
        oldvar.lintol = newvar.lintol
        oldvar.high = newvar.high
        oldvar.high_etat = newvar.high_etat
        oldvar.etat = newvar.etat
    End Sub
    ''' <summary>
    ''' Returns the next block number as text, or an empty string once SEQNO/OFF has set numeroBloc
    ''' to -1. The counter is advanced before formatting, so numeroBloc 5 with increment 5 gives
    ''' N10. Every call uses up a number even if the caller later throws the text away; pp5axes
    ''' restores numeroBloc for that reason when it replays a statement. Mid(Str(...), 2) drops the
    ''' leading space that Str puts before a positive number.
    ''' </summary>
    Public Function numN() As String
        If numeroBloc = -1 Then
            numN = ""
        Else
            numeroBloc = numeroBloc + increment
            numN = cstn & Mid(Str(numeroBloc), 2)
        End If
    End Function

    ''' <summary>
    ''' Calls FileExists on a late-bound Scripting.FileSystemObject and returns the result as a
    ''' Boolean. pp5axes calls it before opening each .tap file, so an existing file can be deleted
    ''' and the Append open starts from an empty file.
    ''' </summary>
    Public Function PresenceFichier(ByRef varNomFichier As String) As Boolean
        '**********************************************************************
        ' Recherche la présence du fichier dont son nom est le paramètre, si
        ' c'est le cas on renvoie TRUE, sinon FALSE
        '**********************************************************************

        'On crèe une variable auquelle on affecte la méthode permettant de créer 
        'une instance d'un composant

        Dim objFileSysObject As Object = CreateObject("Scripting.FileSystemObject")
        Dim bolReturnValue As Boolean
        'On appelle la commande "FileExists" permettant de retourner un booléen
        'et on la place dans une variable
        Dim varResultatDecision = objFileSysObject.FileExists(varNomFichier)
        'On test la variable si c'est true ou false et on retourne un booléen
        If varResultatDecision Then
            bolReturnValue = True
        Else
            bolReturnValue = False
        End If
        objFileSysObject = Nothing
        Return bolReturnValue
    End Function

    ''' <summary>
    ''' Converts one APT source file, given by full path, into .tap files written in the same
    ''' folder. The first pass lists the tools. The second pass reads statements, joins continuation
    ''' lines, dispatches on the keyword, and prints sortie.chaine whenever newvar.etat is 1. A
    ''' held-back arc is written by restoring its saved state and reading the current statement
    ''' again on the next round. The program ends with coolant off, Z and then X/Y sent to machine
    ''' zero, spindle stop, a change back to the first tool when needed, and M30.
    ''' </summary>
    Public Sub pp5axes(ByVal urlaptsource As String)
        Dim ecrire As Double
        Dim sav1 As Double
        Dim aptligne As String
        Dim aptligne1 As String
        Dim chaine_urlaptsource As String
        Dim diese As String
        Dim imot As String
        Dim i As Short
        Dim NomFichierSP_LD As String
        Dim nosp As Integer
        Dim nfic As Short
        Dim sp As Short
        Dim vide As Short
        Dim aptnomfichiersortie As String
        Dim aptnomligne As String
        Dim tabe_apt() As Integer
        Dim ifichapt As Short
        Dim ifichsource As Short
        Dim fichapt As Short
        Dim tempapt As Short
        Dim mot_apt_cl As String
        Dim incre As Integer
        Dim ibonobch As Short
        Dim ligne As Short
        Dim colonne As Short
        Dim ifix As Double
        Dim path As String = ""
        Dim chaine_attente As String
        Dim bloc_attente As Integer

        ' Allocates the matrix and coolant arrays; every later write into rota, rotb or code_arr
        ' depends on it.
        newvar.Initialize()
        oldvar.Initialize()
        sortie.Initialize()

        newvar.ptf.ex = 15
        oldvar.ptf.ex = 10

        pp_saisie.Label1.Text = "debut traitement"
        Application.DoEvents()

        ' Splits the source path at each backslash: path keeps everything up to the last backslash
        ' and chaine_urlaptsource keeps the file name, so dir\sub\part.apt gives dir\sub\ and
        ' part.apt. The output files go into path.
        chaine_urlaptsource = urlaptsource
        While InStr(chaine_urlaptsource, "\") > 0
            path = path & Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, "\"))
            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, "\") + 1)
        End While

        ' File name without its extension, taken up to the first dot.
        aptnomligne = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ".") - 1)

        '  debut initialisation des variables 
        NomFichierSP_LD = ""
        sp = -1
        nfic = FreeFile()
        ' Numbering starts at 5 with step 5, so the first block is N10 unless SEQNO changes it.
        numeroBloc = 5
        increment = 5
        newvar.rotetat = 0
        ' Both matrices start as identity with zero translation, so CalculPointFinal leaves points
        ' untransformed until a CATMAT arrives.
        For ligne = 0 To 3
            For colonne = 0 To 4
                newvar.rota(ligne, colonne) = 0
                newvar.rotb(ligne, colonne) = 0
            Next colonne
        Next ligne
        newvar.rota(1, 1) = 1
        newvar.rota(2, 2) = 1
        newvar.rota(3, 3) = 1

        newvar.rotb(1, 1) = 1
        newvar.rotb(2, 2) = 1
        newvar.rotb(3, 3) = 1

        ' oldvar starts with 1.0E+100 (9999 for ge) in every word it has not written yet. No real
        ' value equals these, so the first blocks write the motion word, work offset, G90, G94,
        ' every axis and the spindle. oldvar.outil.tc = 1.0E+100 also tells word_loadtl to write
        ' the program header at the first tool change.
        oldvar.ga = 1.0E+100
        oldvar.gb = 1.0E+100
        oldvar.gc = 1.0E+100
        oldvar.ge = 9999

        oldvar.ptf.ax = 1.0E+100
        oldvar.ptf.bx = 1.0E+100
        oldvar.ptf.cx = 1.0E+100
        oldvar.ptf.dx = 1.0E+100
        oldvar.ptf.ex = 0
        oldvar.outil.tc = 1.0E+100
        oldvar.outil.arr = 0
        oldvar.outil.s = 1.0E+100
        oldvar.outil.rot = 1.0E+100
        oldvar.outil.corrd = 40
        oldvar.cycle.Zaf = 1.0E+100
        oldvar.ptc.ac = 1.0E+100
        oldvar.ptc.bc = 1.0E+100
        oldvar.ptc.at = 0
        oldvar.cycle.Gs = 1.0E+100
        oldvar.plunge = 0
        oldvar.cldx = 1
        oldvar.clex = 1
        oldvar.g682m = 69

        newvar.px = 0.0
        newvar.py = 0
        newvar.pz = 0

        ' stocke la situation à défaut 
        newvar.ga = 1.0E+100
        newvar.gb = 54
        newvar.gc = 90
        newvar.ge = 94
        newvar.ptf.dx = 0.0 : newvar.ptf.ex = 0.0
        newvar.outil.arr = 0
        ' The code_arr indexes follow outil.arr as COOLNT sets it.
        newvar.outil.code_arr(0) = cstarr0
        newvar.outil.code_arr(1) = cstarr1
        newvar.outil.code_arr(2) = cstarr2
        newvar.outil.code_arr(3) = cstarr3
        newvar.outil.code_arr(4) = cstarr4
        newvar.outil.s = 1.0E+100
        newvar.outil.f = 1.0E+10
        newvar.outil.rot = 1.0E+100
        newvar.outil.couple = 0
        newvar.outil.corrd = 40
        newvar.cycle.Zaf = 1.0E+100
        newvar.ptc.at = 0
        newvar.plunge = 0
        newvar.cldx = 1
        newvar.clex = 1
        ' 1.0E+100 here means no forced A or C, and no default C for a vertical tool axis.
        newvar.rotdx = 1.0E+100
        newvar.rotex = 1.0E+100
        newvar.defaultex = 1.0E+100
        newvar.g682auto = 0
        newvar.g682m = 69
        newvar.g682x = 0
        newvar.g682y = 0
        newvar.g682z = 0

        newvar.g434etat = 0
        newvar.lintol = 0
        newvar.rotetat = 0
        sortie.cetat = 0
        sortie.chaine = vbNullString
        sortie.Erreur = vbNullString

        Dim aptligneaouvrir As String
        Dim nbap As Integer

        newvar.etat = 0
        ' First pass. Each LOADTL tool number goes into tabe_apt from index 1; a tool equal to the
        ' previous entry is written over the same slot, so LOADTL/3, LOADTL/3, LOADTL/7 gives 3,
        ' 7. nbap counts the lines for the progress label. The table holds up to 2000 entries.
        ReDim tabe_apt(1999)
        tempapt = 1
        ifichapt = FreeFile()
        FileOpen(ifichapt, urlaptsource, OpenMode.Input)
        nbap = 0
        While Not EOF(ifichapt)
            aptligneaouvrir = LineInput(ifichapt)
            nbap = nbap + 1

            chaine_urlaptsource = aptligneaouvrir
            If InStr(chaine_urlaptsource, "LOADTL") = 1 Then
                ' The number is the text after / up to and including the first comma. Val stops at
                ' the comma, and Fix drops any decimals.
                chaine_urlaptsource = Mid(aptligneaouvrir, InStr(aptligneaouvrir, "/") + 1)
                If InStr(chaine_urlaptsource, ",") > 0 Then
                    mot_apt_cl = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ","))
                Else
                    mot_apt_cl = chaine_urlaptsource
                End If

                tabe_apt(tempapt) = Fix(Val(mot_apt_cl))
                If tempapt > 1 And tabe_apt(tempapt) = tabe_apt(tempapt - 1) Then
                    tempapt = tempapt - 1
                End If
                tempapt = tempapt + 1
            End If

        End While
        ' sauvegarder le premier outil et prendre le traitement du premier au final
        tabe_apt(tempapt) = tabe_apt(1)
        FileClose(ifichapt)
        ' fichapt points at the preselect for the next tool change. It starts at 2 because entry 1
        ' is the tool the first LOADTL loads. The entry after the last tool was set to the first
        ' tool, so the last change preselects the first tool again.
        fichapt = 2
        incre = 0
        ibonobch = 0
        ' ecrire = 1 reads a new line. ecrire = -1 makes the next round reuse buffer, which holds
        ' the statement that caused a held-back arc to be written. sav1 turns reading back on once
        ' that round is done.
        ecrire = 1
        sav1 = 0
        ifichsource = FreeFile()
        FileOpen(ifichsource, urlaptsource, OpenMode.Input)
        While Not EOF(ifichsource)
            If ecrire = 1 Then
                aptligne = LineInput(ifichsource)
            Else
                aptligne = buffer
                sav1 = 1
            End If
            ' The progress label is refreshed whenever the line count divided by 100, rounded by
            ' CInt, changes, which is about every hundred lines.
            ifix = ifix + 1
            If CInt(ifix / 100) <> incre Then
                incre = CInt(ifix / 100)
                pp_saisie.Label1.Text = Str(incre * 100) & "  lignes traitees sur " & Str(nbap)
                Application.DoEvents()
            End If
            ' Gerer le separateur $$ 
            If InStr(aptligne, "$$") > 0 Then
                aptligne = "rien"
                newvar.etat = 0
            Else
                aptligne1 = aptligne
            End If
            vide = Len(aptligne)    ' definition de vide=longueur de la ligne
            ' A single $ marks a line that continues on the next one. The text before the $ is
            ' kept, and ibonobch stays 1 until a line without $ completes the statement.
            ' GOTO/1,2,$ followed by 3,0,0,1 puts GOTO/1,2,3,0,0,1 in buffer.
            If InStr(aptligne, "$") > 0 Then
                If ibonobch = 0 Then
                    buffer = Mid(aptligne, 1, InStr(aptligne, "$") - 1)
                    ibonobch = 1
                Else
                    buffer = buffer & Mid(aptligne, 1, InStr(aptligne, "$") - 1)
                End If
            Else
                If ibonobch = 0 Then
                    buffer = aptligne
                Else
                    buffer = buffer & aptligne
                    ibonobch = 0
                End If
            End If

            ' Only a complete statement is dispatched. Each keyword is tested at position 1 of
            ' buffer, except INDIRV, CIRCLE, CYLNDR and HELICAL, which may appear anywhere in it.
            If ibonobch = 0 Then
                newvar.etat = 0
                ' What stands before this statement: text not yet written, such as an arc that a
                ' following arc flushed, and the block number.
                chaine_attente = sortie.chaine
                bloc_attente = numeroBloc
                ' PARTNO: the program number is made of the digits, in order, of the text after
                ' PARTNO and a space, so PARTNO PIECE 12B gives 12. Zero or a value over 9999
                ' becomes 0001. The header is %O followed by four digits: Str(10012) is a space
                ' and 10012, so Mid from 3 gives 0012. The file itself is named from the digits as
                ' found (12.tap). Any existing file of that name is deleted, and sp = 0 marks the
                ' main program as open.
                If InStr(buffer, "PARTNO") = 1 Then
                    chaine_urlaptsource = UCase(Mid(buffer, 8))
                    NomFichierSP_LD = ""
                    For i = 1 To Len(chaine_urlaptsource)
                        vide = Asc(Mid(chaine_urlaptsource, i, 1))
                        If vide >= 48 And vide <= 57 Then
                            NomFichierSP_LD = NomFichierSP_LD & Chr(vide)
                        End If
                    Next i
                    If Val(NomFichierSP_LD) = 0 Or Val(NomFichierSP_LD) > 9999 Then
                        NomFichierSP_LD = "0001"
                        MsgBox("PARTNO incorrect, sortie renommée en 0001 ")
                    End If
                    sortie.chaine = "%O" & Mid(Str(Val(NomFichierSP_LD) + 10000), 3)
                    aptnomfichiersortie = NomFichierSP_LD
                    newvar.etat = 1
                    If PresenceFichier(path & aptnomfichiersortie & ".tap") Then
                        Dim objFileSysObject = CreateObject("Scripting.FileSystemObject")
                        Dim fichier = objFileSysObject.GetFile(path & aptnomfichiersortie & ".tap")
                        fichier.Delete()
                    End If
                    nosp = FreeFile()
                    FileOpen(nosp, path & aptnomfichiersortie & ".tap", OpenMode.Append)
                    pp_saisie.Label2.Text = aptnomfichiersortie & ".tap"
                    Application.DoEvents()
                    sp = 0
                End If
                ' SEQNO/OFF sets numeroBloc to -1, so numN returns nothing. Otherwise the first
                ' value is the base and the value after INCR is the step. SEQNO/100,INCR,10 makes
                ' the next block N110, because numN adds the step before use.
                If InStr(buffer, "SEQNO") = 1 Then
                    If InStr(buffer, "OFF") > 0 Then
                        numeroBloc = -1
                    Else
                        chaine_urlaptsource = Mid(buffer, InStr(buffer, "/") + 1)
                        numeroBloc = Math.Abs(Val(Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)))
                        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, "INCR,") + 5)
                        increment = Math.Abs(Val(chaine_urlaptsource))
                    End If
                End If
                ' PPRINT becomes a comment block: the text from the character after PPRINT,
                ' uppercased, inside parentheses. PPRINT/hello writes (/HELLO).
                If InStr(buffer, "PPRINT") = 1 Then
                    imot = Mid(buffer, 7)
                    chaine_urlaptsource = StrConv(imot, VbStrConv.Uppercase)
                    imot = "("
                    imot = imot & chaine_urlaptsource
                    imot = imot & ")"
                    sortie.chaine = imot
                    newvar.etat = 1

                    ' Here and in the statements below, cetat 1 means an arc is held back. Setting
                    ' it to 2 makes pp5axes write that arc before this statement's own output.
                    If sortie.cetat = 1 Then
                        sortie.cetat = 2
                    End If
                End If

                ' INSERT writes the text after INSERT/ unchanged, as its own line.
                If InStr(buffer, "INSERT") = 1 Then
                    imot = Mid(buffer, 8)
                    sortie.chaine = imot
                    newvar.etat = 1

                    If sortie.cetat = 1 Then
                        sortie.cetat = 2
                    End If
                End If
                ' PIVOTZ OFF and PIVOTZ AUTO are ignored. Other forms set the pivot through
                ' word_pivotz, and oldvar takes the same pivot.
                If InStr(buffer, "PIVOTZ") = 1 Then
                    If InStr(buffer, "OFF") > 0 Or InStr(buffer, "AUTO") > 0 Then
                    Else
                        word_pivotz()
                        oldvar.px = newvar.px
                        oldvar.py = newvar.py
                        oldvar.pz = newvar.pz
                    End If
                End If
                ' DEFSUB/n opens a subprogram file only while the main program is open (sp = 0).
                ' The main file is closed, and the new file is named from the part number, S, and
                ' n on four digits, so part 12 with DEFSUB/3 gives 12S0003.tap. Any old copy is
                ' deleted and the header %O0003 is written. sp stays 1 until ENDSUB.
                If InStr(buffer, "DEFSUB") = 1 Then
                    If sp = 0 Then
                        chaine_urlaptsource = Mid(buffer, InStr(buffer, "/") + 1)
                        diese = Str(10000 + Val(chaine_urlaptsource))
                        diese = Mid(diese, 3)
                        aptnomfichiersortie = NomFichierSP_LD & "S" & diese
                        If PresenceFichier(path & aptnomfichiersortie & ".tap") Then
                            Dim objFileSysObject = CreateObject("Scripting.FileSystemObject")
                            Dim fichier = objFileSysObject.GetFile(path & aptnomfichiersortie & ".tap")
                            fichier.Delete()
                        End If
                        FileClose(nosp)
                        nosp = FreeFile()
                        FileOpen(nosp, path & aptnomfichiersortie & ".tap", OpenMode.Append)
                        pp_saisie.Label2.Text = aptnomfichiersortie & ".tap"
                        Application.DoEvents()
                        sortie.chaine = "%O" & diese
                        newvar.etat = 1
                        sp = 1
                    End If
                    If sortie.cetat = 1 Then
                        sortie.cetat = 2
                    End If
                End If
                ' ENDSUB writes the numbered M99 and % to the subprogram file and closes it. It
                ' then reopens the main file in Append mode, so the main text continues after what
                ' was written before DEFSUB.
                If InStr(buffer, "ENDSUB") = 1 Then
                    If sp = 1 Then
                        newvar.etat = 0
                        PrintLine(nosp, numN() & cstFinSP & ControlChars.Lf)
                        FileClose(nosp)
                        sp = 0
                        aptnomfichiersortie = NomFichierSP_LD
                        nosp = FreeFile()
                        FileOpen(nosp, path & aptnomfichiersortie & ".tap", OpenMode.Append)
                        pp_saisie.Label2.Text = aptnomfichiersortie & ".tap"
                        Application.DoEvents()
                    End If
                    If sortie.cetat = 1 Then
                        sortie.cetat = 2
                    End If
                End If
                ' CALSUB/n writes a call, M98 P with n on four digits, so CALSUB/3 gives M98
                ' P0003. numN is called here, so this block takes a number.
                If InStr(buffer, "CALSUB") = 1 Then
                    chaine_urlaptsource = Mid(buffer, InStr(buffer, "/") + 1)
                    diese = Str(10000 + Val(chaine_urlaptsource))
                    diese = Mid(diese, 3)
                    sortie.chaine = numN() & " M98 P" & diese
                    newvar.etat = 1

                    If sortie.cetat = 1 Then
                        sortie.cetat = 2
                    End If
                End If
                ' CLAMP chooses the axis by the first digit found anywhere in the statement: a 1
                ' sets cldx (A), otherwise a 2 sets clex (C), otherwise both are set. OFF releases
                ' and any other form clamps. Nothing is written now; format_sortie adds the clamp
                ' codes around the next move of that axis.
                If InStr(buffer, "CLAMP") = 1 Then
                    If InStr(buffer, "1") > 0 Then
                        If InStr(buffer, "OFF") > 0 Then
                            newvar.cldx = 0
                        Else
                            newvar.cldx = 1
                        End If
                    ElseIf InStr(buffer, "2") > 0 Then
                        If InStr(buffer, "OFF") > 0 Then
                            newvar.clex = 0
                        Else
                            newvar.clex = 1
                        End If
                    Else
                        If InStr(buffer, "OFF") > 0 Then
                            newvar.cldx = 0
                            newvar.clex = 0
                        Else
                            newvar.cldx = 1
                            newvar.clex = 1
                        End If
                    End If
                    newvar.etat = 0
                    If sortie.cetat = 1 Then
                        sortie.cetat = 2
                    End If
                End If
                ' CUTTER/d sets the diameter that word_spindl uses for SFM speeds and calculavance
                ' uses for the arc-feed adjustment.
                If InStr(buffer, "CUTTER") = 1 Then
                    newvar.outil.dia = Val(Mid(buffer, InStr(buffer, "/") + 1))
                    newvar.etat = 0
                End If
                If InStr(buffer, "LOADTL") = 1 Then

                    ' fichapt starts at 2, so each tool change takes the following entry of the
                    ' first-pass list as its preselect. Only a change that is written moves on: the
                    ' first pass dropped a LOADTL of the tool in place, and one before a buffered
                    ' arc is replayed.
                    newvar.outil.ts = tabe_apt(fichapt)
                    word_loadtl()
                    If Len(sortie.chaine) > 0 And sortie.cetat <> 1 Then
                        fichapt = fichapt + 1
                    End If

                    If sortie.cetat = 1 Then
                        sortie.cetat = 2
                    End If

                End If
                ' COOLNT sets outil.arr, using the mapping given at cstarr0. An ON form writes
                ' nothing now; format_sortie adds the code on the next move. OFF writes M9 at
                ' once, but only if oldvar shows the coolant on.
                If InStr(buffer, "COOLNT") = 1 Then
                    If InStr(buffer, "FLOOD") > 0 Then
                        newvar.outil.arr = 1
                    End If
                    If InStr(buffer, "MIST") > 0 Then
                        If InStr(buffer, ",1") > 0 Or InStr(buffer, ",") = 0 Then
                            newvar.outil.arr = 2
                        End If
                        If InStr(buffer, ",2") > 0 Then
                            newvar.outil.arr = 3
                        End If
                        If InStr(buffer, ",3") > 0 Then
                            newvar.outil.arr = 4
                        End If
                    End If
                    If InStr(buffer, "OFF") > 0 Then
                        newvar.outil.arr = 0
                        If newvar.outil.arr <> oldvar.outil.arr Then
                            sortie.chaine = cstarr0
                        Else
                            sortie.chaine = vbNullString
                        End If
                        newvar.etat = 1
                    Else
                        newvar.etat = 0
                    End If
                    If sortie.cetat = 1 Then
                        sortie.cetat = 2
                    End If
                End If
                ' A changed speed, or a form that writes text (OFF, LOCK, OUT), makes a buffered
                ' arc be written first.
                If InStr(buffer, "SPINDL") = 1 Then

                    word_spindl()
                    If sortie.cetat = 1 And (newvar.outil.s <> oldvar.outil.s Or newvar.etat = 1) Then
                        sortie.cetat = 2
                    End If
                End If

                ' COUPLE/ON,1 sets 1, any other ON form sets 2, and anything else sets 0.
                ' calculavance uses the value to scale the feed on compensated arcs. A held arc is
                ' written first only when the value changes.
                If InStr(buffer, "COUPLE") = 1 Then

                    If InStr(buffer, "ON") > 0 Then
                        If InStr(buffer, "1") > 0 Then
                            newvar.outil.couple = 1
                        Else
                            newvar.outil.couple = 2
                        End If
                    Else
                        newvar.outil.couple = 0
                    End If
                    newvar.etat = 0
                    If sortie.cetat = 1 And newvar.outil.couple <> oldvar.outil.couple Then
                        sortie.cetat = 2
                    End If
                End If

                ' word_fedrat handles FEDRAT. A held arc is written first only when the programmed
                ' feed changes.
                If InStr(buffer, "FEDRAT") = 1 Then

                    word_fedrat()
                    If sortie.cetat = 1 And newvar.outil.Forigin <> oldvar.outil.Forigin Then
                        sortie.cetat = 2
                    End If
                End If
                ' RAPID makes the next GOTO a G0 move unless ga is 80. word_goto sets ga back to
                ' 1.0E+100 after that move, so the rapid applies to one GOTO only.
                If InStr(buffer, "RAPID") = 1 Then
                    If newvar.ga <> 80 Then
                        newvar.ga = 0
                    End If
                    newvar.etat = 0
                    If sortie.cetat = 1 Then
                        sortie.cetat = 2
                    End If
                End If

                ' CUTCOM sets outil.corrd (40, 41 or 42); format_sortie writes G40, G41 or G42
                ' with D on the next G1 move.
                If InStr(buffer, "CUTCOM") = 1 Then
                    extract_cutcom()
                    newvar.etat = 0
                    If sortie.cetat = 1 Then
                        sortie.cetat = 2
                    End If
                End If
                ' word_goto decides itself whether a held arc must be written first. If so, it
                ' only sets cetat 2, and the GOTO is handled again on the replay round.
                If InStr(buffer, "GOTO") = 1 Then

                    word_goto()
                End If
                ' INDIRV records the point one step along the given direction from the current APT
                ' point. The next arc statement compares that point with the arc centre to choose
                ' G2 or G3.
                If InStr(buffer, "INDIRV") > 0 Then
                    extract_indirv()
                    newvar.etat = 0
                End If

                ' cetat 10 is treated as a flush request; otherwise words_circle_cylndr reads the
                ' arc and holds it back.
                If InStr(buffer, "CIRCLE") > 0 Or InStr(buffer, "CYLNDR") > 0 Then
                    If sortie.cetat = 10 Then
                        sortie.cetat = 2
                    Else
                        words_circle_cylndr()
                    End If
                End If
                ' word_helical reads HELICAL and holds it back in the same way.
                If InStr(buffer, "HELICAL") > 0 Then
                    If sortie.cetat = 10 Then
                        sortie.cetat = 2
                    Else
                        word_helical()
                    End If
                End If

                ' MODE/HIGH,n writes G5.1 Q1 Rn at once for n from 1 to 10 unless START is
                ' given; with START the switching is left to the G68.2 changes in format_sortie.
                ' MODE/HIGH,OFF writes G5.1 Q0 unless START mode is on.
                If InStr(buffer, "MODE") = 1 Then
                    If InStr(buffer, "HIGH") > 0 Then

                        If InStr(buffer, "OFF") > 0 Then
                            newvar.high = 0
                            If newvar.high_etat = 1 Then
                                newvar.etat = 0    ' on est forcément en grande vitesse donc pas d'écriture implicite
                            Else

                                sortie.chaine = cg51q0
                                newvar.etat = 1

                            End If

                        Else
                            chaine_urlaptsource = Mid(buffer, InStr(buffer, ",") + 1)
                            If InStr(chaine_urlaptsource, ",") > 0 Then
                                chaine_urlaptsource = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
                            End If
                            newvar.high = Val(chaine_urlaptsource)
                            If InStr(buffer, "START") > 0 Then
                                newvar.high_etat = 1
                                newvar.etat = 0
                            Else
                                newvar.high_etat = 0 '' on est plus en cntr d'où écriture explicite à chaque tour
                            End If
                            If newvar.high >= 1 And newvar.high <= 10 And newvar.high_etat = 0 Then
                                sortie.chaine = cg51q1r & Mid(Str(newvar.high), 2)
                                newvar.etat = 1

                            End If
                        End If
                    End If
                    ' MODE without HIGH or XYZ turns G43.4 mode on or off. OFF writes G49G53Z0 at
                    ' once. ON writes nothing now: gd becomes 43.4, and oldvar's gd, ga, gc and
                    ' feed are set to values nothing equals, so the next move writes G0 or G1,
                    ' G90, G43.4 and F.
                    If InStr(buffer, "XYZ") = 0 And InStr(buffer, "HIGH") = 0 Then
                        If InStr(buffer, "OFF") > 0 Then
                            sortie.chaine = "G49G53Z0"
                            newvar.g434etat = 0
                            newvar.etat = 1

                        End If
                        If InStr(buffer, "ON") > 0 Then
                            newvar.gd = 43.4
                            oldvar.gd = 1.0E+100    ' forcément implicite donc on = oldvar quand implicite
                            oldvar.ga = 1.0E+100
                            oldvar.gc = 1.0E+100
                            oldvar.outil.f = 100000000
                            newvar.g434etat = 1
                            newvar.etat = 0
                        End If
                    End If
                End If


                ' REVERS/OFF cancels the automatic tilted plane: G69 is written now and the G68.2
                ' origin is reset. Any other REVERS sets g682auto, so every A or C change makes
                ' format_sortie write a G68.2 block. g682m = 68.2 lets the next tool change cancel
                ' the plane with G69.
                If InStr(buffer, "REVERS") = 1 Then
                    If InStr(buffer, "OFF") > 0 Then
                        newvar.g682auto = 0
                        newvar.g682m = 69
                        newvar.g682x = 0
                        newvar.g682y = 0
                        newvar.g682z = 0
                        sortie.chaine = "G69"
                        oldvar.g682m = 69
                        newvar.etat = 1
                    Else
                        newvar.g682auto = 1
                        newvar.g682m = 68.2
                        newvar.etat = 0
                    End If
                End If
                ' TOOLNO/n sets the length-offset number H. With RADIUS, the number after the
                ' first comma sets the radius-offset number D instead. format_sortie writes either
                ' one the next time it differs from oldvar.
                If InStr(buffer, "TOOLNO") = 1 Then
                    If InStr(buffer, "RADIUS") > 0 Then
                        newvar.outil.d = CShort(Fix(Val(Mid(buffer, InStr(buffer, ",") + 1))))
                    Else
                        newvar.outil.h = CShort(Fix(Val(Mid(buffer, InStr(buffer, "/") + 1))))
                        oldvar.outil.corrh = -1
                    End If
                    newvar.etat = 0
                End If
                ' STOP writes M0 and OSTOP writes M1. OSTOP does not start with STOP, so only one
                ' of the two tests matches.
                If InStr(buffer, "STOP") = 1 Then
                    sortie.chaine = cm0
                    newvar.etat = 1

                    If sortie.cetat = 1 Then
                        sortie.cetat = 2
                    End If
                End If
                If InStr(buffer, "OSTOP") = 1 Then
                    sortie.chaine = cm1
                    newvar.etat = 1
                    If sortie.cetat = 1 Then
                        sortie.cetat = 2
                    End If

                End If


                ' ROTABL sets a forced A (rotdx) or C (rotex) position from the value after the
                ' axis name, so ROTABL/CAXIS,90 gives rotex 90. For C, ptf.ex is also set at once.
                ' word_goto clears both after its next move.
                If InStr(buffer, "ROTABL") = 1 Then
                    chaine_urlaptsource = Mid(buffer, InStr(buffer, "/") + 1)
                    If InStr(chaine_urlaptsource, "AAXIS") > 0 Then
                        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
                        If InStr(chaine_urlaptsource, ",") > 0 Then
                            imot = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ","))
                        Else
                            imot = chaine_urlaptsource
                        End If
                        newvar.rotdx = Val(imot)
                    End If
                    If InStr(chaine_urlaptsource, "CAXIS") > 0 Then
                        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
                        If InStr(chaine_urlaptsource, ",") > 0 Then
                            imot = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ","))
                        Else
                            imot = chaine_urlaptsource
                        End If
                        newvar.rotex = Val(imot)
                        newvar.ptf.ex = newvar.rotex
                    End If
                    newvar.etat = 0

                    If sortie.cetat = 1 Then
                        sortie.cetat = 2
                    End If

                End If
                If InStr(buffer, "MOVETO") = 1 Then
                    word_moveto()

                    If sortie.cetat = 1 Then
                        sortie.cetat = 2
                    End If

                End If

                ' DELAY/t writes a G4 dwell with X and t in chaine's format, so DELAY/2 gives
                ' G4X2.
                If InStr(buffer, "DELAY") = 1 Then

                    chaine_urlaptsource = Mid(buffer, InStr(buffer, "/") + 1)
                    sortie.chaine = "G4X" & chaine(Val(chaine_urlaptsource))
                    newvar.etat = 1
                    If sortie.cetat = 1 Then
                        sortie.cetat = 2
                    End If

                End If

                ' word_origin handles ORIGIN; a held arc is written before it.
                If InStr(buffer, "ORIGIN") = 1 Then
                    word_origin()

                    If sortie.cetat = 1 Then
                        sortie.cetat = 2
                    End If

                End If
                ' CYCLE/OFF writes G80 at once and sets ga back to the no-motion sentinel on both
                ' sides. oldvar's Z becomes the clearance of the last cycle, so the next move
                ' compares its Z against the height where the cycle left the tool.
                If InStr(buffer, "CYCLE/OFF") = 1 Then
                    newvar.ga = 1.0E+100
                    oldvar.ga = 1.0E+100
                    newvar.cycle.Gs = 999
                    sortie.chaine = numN() & cg80
                    oldvar.ptf.cx = newvar.cycle.Zaf
                    newvar.etat = 1

                End If
                ' LINTOL/t with t above 0 makes word_goto split G1 moves through linearisation;
                ' LINTOL/OFF sets 0 and stops it.
                If InStr(buffer, "LINTOL") = 1 Then
                    If InStr(buffer, "OFF") > 0 Then
                        newvar.lintol = 0
                    Else
                        newvar.lintol = Val(Mid(buffer, InStr(buffer, "/") + 1))
                    End If
                    newvar.etat = 0

                    If sortie.cetat = 1 Then
                        sortie.cetat = 2
                    End If
                End If
                ' A drilling cycle. word_cycle reads the cycle and its feed. oldvar.cycle.Gs = 999
                ' and oldvar.outil.f = -1 make the first cycle block write G98 or G99 and F.
                ' Forigin takes the cycle feed, so calculavance keeps it.
                If InStr(buffer, "CYCLE/BRKCHP") = 1 Or InStr(buffer, "CYCLE/INVERS") = 1 Or
                        InStr(buffer, "CYCLE/LOCK") = 1 Or InStr(buffer, "CYCLE/DRILL") = 1 Or InStr(buffer, "CYCLE/FACE") = 1 Or InStr(buffer, "CYCLE/DEEP") = 1 Or InStr(buffer, "CYCLE/TAP") = 1 Or InStr(buffer, "CYCLE/BORE") = 1 Or InStr(buffer, "CYCLE/REAM") = 1 Or InStr(buffer, "CYCLE/STEP") = 1 Or InStr(buffer, "CYCLE/MANUAL") = 1 Or InStr(buffer, "CYCLE/THRU") = 1 Then

                    oldvar.cycle.Gs = 999
                    word_cycle()
                    newvar.outil.Forigin = newvar.outil.f
                    oldvar.outil.f = -1
                    newvar.etat = 0

                    If sortie.cetat = 1 Then
                        sortie.cetat = 2
                    End If

                End If
                ' word_catmat loads a new matrix. With REVERS on, the G68.2 origin is rotb(.,4) +
                ' rota(.,4), where rota(.,4) holds the first CATMAT translation negated; that is,
                ' the origin is the new translation minus the first one. A first CATMAT translated
                ' by 10,0,0 gives origin 0,0,0, and a later one by 10,5,0 gives 0,5,0. A and C in
                ' oldvar are marked unknown, so the next move rewrites them and the G68.2 block
                ' with them.
                If InStr(buffer, "CATMAT") = 1 Then
                    word_catmat()
                    If newvar.g682auto = 1 Then
                        newvar.g682x = newvar.rotb(1, 4) + newvar.rota(1, 4)
                        newvar.g682y = newvar.rotb(2, 4) + newvar.rota(2, 4)
                        newvar.g682z = newvar.rotb(3, 4) + newvar.rota(3, 4)
                        oldvar.ptf.dx = 1.0E+100
                        oldvar.ptf.ex = 1.0E+100
                    End If
                    newvar.etat = 0
                End If
                ' A buffered arc (cetat 1) is written once another statement arrives (cetat 2).
                ' The state saved with the arc replaces newvar and oldvar, so what the current
                ' statement did to them is dropped, and so are its text and block numbers, but a
                ' DEFSUB header that its replay won't write again; the arc is formatted, printed
                ' below, and ecrire = -1 replays the same statement on the next round.
                If sortie.cetat = 2 And ecrire = 1 Then
                    newvar = sortie.imanew1
                    oldvar = sortie.imaold1
                    newvar.etat = 1
                    numeroBloc = bloc_attente
                    If InStr(buffer, "DEFSUB") <> 1 Then sortie.chaine = chaine_attente
                    spcircle()
                    ecrire = -1
                    sortie.cetat = 0
                End If
                ' Prints the statement's result: the overflow messages first, then the text. Both
                ' are cleared so the next statement starts empty. Output before any PARTNO (sp =
                ' -1) closes the source, shows a message and ends the conversion.
                If newvar.etat = 1 Then
                    If sp <> -1 Then
                        If Len(sortie.Erreur) > 0 Then
                            PrintLine(nosp, sortie.Erreur)
                        End If
                        If Len(sortie.chaine) > 0 Then
                            PrintLine(nosp, sortie.chaine)
                        End If
                        sortie.chaine = vbNullString
                        sortie.Erreur = vbNullString
                    Else
                        FileClose(ifichsource)
                        MsgBox("PARTNO non défini !")
                        GoTo fin

                    End If
                End If
            End If
            ' The replayed statement has now been handled, so the next round reads a new line.
            If sav1 = 1 Then
                ecrire = 1
                sav1 = 0
            End If
        End While
        ' End of program after the last line: M9, a return of Z to machine zero (numbered N9999
        ' when numbering is off), M5, and X/Y to machine zero. Then a change back to the first
        ' tool of the list if another tool is loaded (T0003 M6 when the first was tool 3), then
        ' M30 and %. Each numN call takes the next number.
        FileClose(ifichsource)
        sortie.chaine = numN() & cstarr0 & ControlChars.Lf
        If numeroBloc > 0 Then
            sortie.chaine = sortie.chaine & numN() & finligne1 & ControlChars.Lf
        Else
            sortie.chaine = sortie.chaine & "N9999" & finligne1 & ControlChars.Lf
        End If
        sortie.chaine = sortie.chaine & numN() & finligne2 & ControlChars.Lf
        sortie.chaine = sortie.chaine & numN() & finligne3 & ControlChars.Lf
        If tabe_apt(1) <> newvar.outil.tc Then
            sortie.chaine = sortie.chaine & numN() & cstt & Mid(Str(10000 + tabe_apt(1)), 3) & " M6" & ControlChars.Lf
        End If
        sortie.chaine = sortie.chaine & numN() & finligne4 & ControlChars.Lf & "%" & ControlChars.Lf
        PrintLine(nosp, sortie.chaine)

        FileClose(nosp)
        pp_saisie.Label1.Text = "fin traitement"
fin:
    End Sub


    '
    '  déclaration procedure mot_
    '


    Private Sub word_loadtl()
        Dim s As String
        Dim numero As String

        s = Mid(buffer, InStr(buffer, "/") + 1)
        If InStr(s, ",") > 0 Then
            s = Mid(s, 1, InStr(s, ",") - 1)
            newvar.outil.tc = Val(s)
        Else
            newvar.outil.tc = Val(s)
        End If


        ' Cleared first, so pp5axes can tell from an empty chaine that no change was written, and
        ' then leaves fichapt unchanged.
        sortie.chaine = vbNullString
        If newvar.outil.tc <> oldvar.outil.tc Then
            If oldvar.outil.tc = 1.0E+100 Then
                sortie.chaine = sortie.chaine & numN() & debutligne1 & ControlChars.Lf
                sortie.chaine = sortie.chaine & numN() & debutligne2 & ControlChars.Lf
                sortie.chaine = sortie.chaine & numN() & debutligne3 & ControlChars.Lf
            End If
            If oldvar.g682m = 68.2 Then
                sortie.chaine = numN() & " G69" & ControlChars.Lf
                If newvar.high_etat = 1 Then
                    sortie.chaine = sortie.chaine & numN() & cg51q0 & ControlChars.Lf
                End If
            End If
            ' When numbering is off, the return block still gets a number: N and the tool number
            ' on four digits, so tool 7 gives N0007.
            If numeroBloc > 0 Then
                sortie.chaine = sortie.chaine & numN()
            Else
                sortie.chaine = sortie.chaine & cstn
                s = Str(10000 + newvar.outil.tc)
                sortie.chaine = sortie.chaine & Mid(s, 3)
            End If
            sortie.chaine = sortie.chaine & retourChangtOutil & ControlChars.Lf

            sortie.chaine = sortie.chaine & numN() & " M1" & ControlChars.Lf
            sortie.chaine = sortie.chaine & numN() & cstt
            ' Tool number on four digits: Str(10007) is a space and 10007, so Mid from 3 gives
            ' 0007 and the block reads T0007 M6.
            numero = Str(10000 + newvar.outil.tc)
            numero = Mid(numero, 3)
            sortie.chaine = sortie.chaine & numero & cm6
            ' The preselect block is added only when the next tool in the list differs from the
            ' one being loaded. After the last change it is the first tool, taken from the
            ' wrap-around entry.
            If newvar.outil.tc <> newvar.outil.ts Then
                s = Str(newvar.outil.ts + 10000)
                s = Mid(s, 3)
                sortie.chaine = sortie.chaine & ControlChars.Lf & numN() & cstt & s
            End If
            ' After oldegalnew, newvar's X, Y, Z and motion word become 1.0E+100 and A and C
            ' become zero. oldvar's positions, modes, spindle and feed are set to values nothing
            ' matches, so the first move after the change writes every word. h and d take the tool
            ' number with code 43, so the first rapid Z move writes G43, Z and H with that number.
            oldegalnew()
            newvar.ptf.ax = 1.0E+100
            newvar.ptf.bx = 1.0E+100
            newvar.ptf.cx = 1.0E+100
            newvar.ptf.dx = 0 : newvar.ptf.ex = 0
            newvar.g682m = 69
            newvar.ga = 1.0E+100
            newvar.outil.s = -10
            newvar.outil.rot = 3
            newvar.outil.h = newvar.outil.tc
            newvar.outil.corrh = 43
            newvar.outil.d = newvar.outil.tc
            oldvar.outil.tc = newvar.outil.tc
            oldvar.outil.ts = newvar.outil.ts
            oldvar.outil.h = 1.0E+100
            oldvar.outil.d = 1.0E+100
            oldvar.outil.s = 0
            oldvar.outil.arr = 0
            oldvar.outil.Forigin = 0
            oldvar.outil.f = 0
            oldvar.cycle.Zaf = 1.0E+100
            oldvar.ga = 1.0E+100
            oldvar.gb = 1.0E+100
            oldvar.gc = 1.0E+100
            oldvar.ge = 9999
            oldvar.ptf.ax = 1.0E+100
            oldvar.ptf.bx = 1.0E+100
            oldvar.ptf.cx = 1.0E+100
            oldvar.ptf.dx = 1.0E+100
            oldvar.ptf.ex = 1.0E+100
            oldvar.cldx = 1
            oldvar.clex = 1
            oldvar.g682m = 69
        End If
        ' Done on every LOADTL, whether or not the tool changed. The tilted plane is requested
        ' again, F is forced on the next feed move, and when a default C is set, C is marked
        ' unknown so CalculPointFinal may apply that default.
        If newvar.g682auto = 1 Then
            newvar.g682m = 68.2
        End If
        oldvar.outil.f = -1
        If newvar.defaultex <> 1.0E+100 Then
            oldvar.ptf.ex = 1.0E+100
        End If

        newvar.etat = 1
    End Sub
    ''' <summary>
    ''' Formats a coordinate with at most three decimals and a trailing point: 12.34567 gives
    ''' 12.346, 5 gives 5., -2.5 gives -2.5, and anything under 0.001 in size gives 0. FormatNumber
    ''' rounds to three places, CDbl and Str turn the result back into text with a point, and the
    ''' leading space Str puts before a positive number is removed. Across the module,
    ''' Val(chaine(x)) is used to compare values to three decimals.
    ''' </summary>
    Private Function chaine(ByVal d As Double) As String
        Dim numero1 As String = ""
        Dim numero2 As Double
        numero2 = d

        If Math.Abs(numero2) < 0.001 Then
            numero2 = 0
        End If
        numero1 = Str(CDbl(FormatNumber(numero2, 3, TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)))
        If numero2 >= 0 Then
            numero1 = Mid(numero1, 2)
        End If
        If InStr(numero1, ".") = 0 Then
            numero1 = numero1 & "."
        End If

        Return numero1

    End Function


    ''' <summary>
    ''' GOTO/x,y,z,i,j,k reads the point and tool vector and converts them with CalculPointFinal. If
    ''' all five machine axes equal the last written ones to three decimals, nothing is done and the
    ''' statement prints nothing.
    ''' </summary>
    Private Sub word_goto()
        Dim cs1, cs2, cs3, z4 As String
        Dim chaine_urlaptsource As String
        Dim svge As Double
        Dim svf As Double
        chaine_urlaptsource = Mid(buffer, InStr(buffer, "/") + 1)
        z4 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
        ptd.x = Val(z4)
        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        z4 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
        ptd.y = Val(z4)
        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        z4 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
        ptd.z = Val(z4)
        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        cs1 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
        ptd.i = Val(cs1)
        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        cs2 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
        ptd.j = Val(cs2)
        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        ' The last value runs up to PT when the statement carries one, otherwise to the end of the
        ' statement.
        If InStr(chaine_urlaptsource, "PT") > 0 Then
            cs3 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, "PT") - 1)
        Else
            cs3 = chaine_urlaptsource
        End If
        ptd.k = Val(cs3)


        ptf = CalculPointFinal(ptd)
        If Val(chaine(ptf.ax)) = Val(chaine(oldvar.ptf.ax)) And Val(chaine(ptf.bx)) = Val(chaine(oldvar.ptf.bx)) _
            And Val(chaine(ptf.cx)) = Val(chaine(oldvar.ptf.cx)) And Val(chaine(ptf.dx)) = Val(chaine(oldvar.ptf.dx)) _
            And Val(chaine(ptf.ex)) = Val(chaine(oldvar.ptf.ex)) Then

        Else
            ' A held arc must be written before this move, so only the request is made here.
            ' pp5axes replays the GOTO afterwards, and it comes back here with cetat 0.
            If sortie.cetat = 1 Then
                sortie.cetat = 2
            Else
                newvar.ptf = ptf
                newvar.ptd = ptd
                ' rotdx and rotex apply to one move only.
                newvar.rotdx = 1.0E+100
                newvar.rotex = 1.0E+100
                ' Any motion other than G0 and the drilling cycles becomes G1, so a GOTO after an
                ' arc, or after the reset below, is a feed move.
                If newvar.ga <> 0 And newvar.ga <> 73 And newvar.ga <> 74 And newvar.ga <> 76 And newvar.ga <> 81 And newvar.ga <> 82 And newvar.ga <> 83 And newvar.ga <> 84 And newvar.ga <> 85 And newvar.ga <> 86 And newvar.ga <> 87 And newvar.ga <> 88 And newvar.ga <> 89 Then
                    newvar.ga = 1
                End If
                ' Linearisation needs LINTOL, a G1 move, and a known previous X, Y and Z. It
                ' writes the intermediate moves and leaves oldvar at the last of them.
                If newvar.lintol > 0 And newvar.ga = 1 And Not oldvar.ptf.ax = 1.0E+100 And Not oldvar.ptf.bx = 1.0E+100 And Not oldvar.ptf.cx = 1.0E+100 Then
                    linearisation()
                End If
                format_sortie(oldvar, newvar, sortie)
                ' After a G0, oldvar keeps the feed mode and F it had before, because the G0 block
                ' does not write them, so the next G1 writes them again. Cycle P and Q are set to
                ' -1 so a following cycle writes them, and ga goes back to the sentinel so the
                ' next GOTO becomes G1.
                If newvar.ga = 0 Then
                    svge = oldvar.ge
                    svf = oldvar.outil.f
                    oldegalnew()
                    oldvar.cycle.P = -1
                    oldvar.cycle.Q = -1
                    oldvar.ge = svge
                    oldvar.outil.f = svf
                    newvar.ga = 1.0E+100
                Else
                    oldegalnew()
                End If

                newvar.etat = 1
            End If

        End If


    End Sub

    ''' <summary>
    ''' Returns the direction of the vector (i, j) in degrees, between -180 and 180, the same as
    ''' Atan2(j, i). It is built from Math.Atan of the smaller-over-larger ratio in each octant. (1,
    ''' 1) gives 45, (-1, 0) gives 180, (0, -2) gives -90, (-1, -1) gives -135 and (0, 0) gives 0.
    ''' Callers pass first the axis the angle is measured from.
    ''' </summary>
    Private Function angle(ByVal i As Double, ByVal j As Double) As Double
        Dim angle1, an, an2 As Double

        angle1 = 0
        If i = 0 Then
            If j > 0 Then
                angle1 = pi / 2
            End If
            If j < 0 Then
                angle1 = -pi / 2
            End If
            If j = 0 Then
                angle1 = 0.0
            End If
        End If
        If i > 0 Then
            If j >= 0 Then
                If j <= i Then
                    angle1 = Math.Atan(j / i)
                End If
                If j > i Then
                    angle1 = pi / 2 - Math.Atan(i / j)
                End If
            End If
            If j < 0 Then
                an2 = j * -1
                If an2 <= i Then
                    angle1 = -Math.Atan(an2 / i)
                End If
                If an2 > i Then
                    angle1 = -pi / 2 + Math.Atan(i / an2)
                End If
            End If
        End If
        If i < 0 Then
            an = i * -1
            If j >= 0 Then
                If j <= an Then
                    angle1 = pi - Math.Atan(j / an)
                End If
                If j > an Then
                    angle1 = pi / 2 + Math.Atan(an / j)
                End If
            End If
            If j < 0 Then
                an2 = j * -1
                If an2 <= an Then
                    angle1 = -pi + Math.Atan(an2 / an)
                End If
                If an2 > an Then
                    angle1 = -pi / 2 - Math.Atan(an / an2)
                End If
            End If
        End If
        angle = angle1 * (180 / pi)
    End Function

    ''' <summary>
    ''' Turns an APT point and tool vector into machine X, Y, Z, A and C. It applies the current
    ''' CATMAT matrix, brings the result back into the first CATMAT frame relative to the G68.2
    ''' origin, and finds the A and C that bring the tool vector to vertical. Among the equivalent
    ''' A/C pairs it chooses one near the current position, then turns the point by C about Z and by
    ''' -A about X around the pivot.
    ''' </summary>
    Private Function CalculPointFinal(ByVal ptd As pointdebut) As pointfinal
        Dim vectnor0 As Double
        Dim fin0 As Double
        Dim long0 As Double
        Dim longA As Double
        Dim longC As Double
        Dim absA As Double
        Dim absC As Double
        Dim longrayonfin As Double
        Dim angrayonfin As Double
        Dim ptr As pointfinal
        Dim xrot, yrot, zrot As Double
        Dim tab(6, 3) As Double
        Dim abs1 As Double
        Dim ord1 As Double
        Dim Rot_etat As Short
        Dim ligne As Short
        Dim dernier As Short
        Dim xchangold, ychangold, zchangold As Double
        Dim xchangnew, ychangnew, zchangnew As Double
        Dim vectnorx, vectnory, vectnorz As Double
        Dim vectnor1, vectnor2, vectnor3 As Double
        ord1 = 0
        abs1 = 0
        Rot_etat = 0
        ligne = 0
        dernier = 0

        ' rotb with its translation column moves the point; only its 3x3 part turns the vector.
        xchangold = newvar.rotb(1, 1) * ptd.x + newvar.rotb(1, 2) * ptd.y + newvar.rotb(1, 3) * ptd.z + newvar.rotb(1, 4)
        ychangold = newvar.rotb(2, 1) * ptd.x + newvar.rotb(2, 2) * ptd.y + newvar.rotb(2, 3) * ptd.z + newvar.rotb(2, 4)
        zchangold = newvar.rotb(3, 1) * ptd.x + newvar.rotb(3, 2) * ptd.y + newvar.rotb(3, 3) * ptd.z + newvar.rotb(3, 4)

        vectnorx = newvar.rotb(1, 1) * ptd.i + newvar.rotb(1, 2) * ptd.j + newvar.rotb(1, 3) * ptd.k
        vectnory = newvar.rotb(2, 1) * ptd.i + newvar.rotb(2, 2) * ptd.j + newvar.rotb(2, 3) * ptd.k
        vectnorz = newvar.rotb(3, 1) * ptd.i + newvar.rotb(3, 2) * ptd.j + newvar.rotb(3, 3) * ptd.k
        ' Adds the first CATMAT's negated translation and removes the G68.2 origin before rota,
        ' the inverse of the first 3x3 part, is applied. For the first CATMAT itself this gives
        ' the point back unchanged: rota(M p + t - t) = p.
        xchangold = xchangold + newvar.rota(1, 4) - newvar.g682x
        ychangold = ychangold + newvar.rota(2, 4) - newvar.g682y
        zchangold = zchangold + newvar.rota(3, 4) - newvar.g682z

        xchangnew = newvar.rota(1, 1) * xchangold + newvar.rota(1, 2) * ychangold + newvar.rota(1, 3) * zchangold
        ychangnew = newvar.rota(2, 1) * xchangold + newvar.rota(2, 2) * ychangold + newvar.rota(2, 3) * zchangold
        zchangnew = newvar.rota(3, 1) * xchangold + newvar.rota(3, 2) * ychangold + newvar.rota(3, 3) * zchangold

        vectnor1 = newvar.rota(1, 1) * vectnorx + newvar.rota(1, 2) * vectnory + newvar.rota(1, 3) * vectnorz
        vectnor2 = newvar.rota(2, 1) * vectnorx + newvar.rota(2, 2) * vectnory + newvar.rota(2, 3) * vectnorz
        vectnor3 = newvar.rota(3, 1) * vectnorx + newvar.rota(3, 2) * vectnory + newvar.rota(3, 3) * vectnorz
        ' C comes from the vector's direction in XY, as 90 minus its angle from X. A comes from
        ' its tilt off Z, as angle(z, horizontal length). The vector (0, 0.707, 0.707) gives C 0
        ' and A 45; a vertical vector gives A 0.
        vectnor0 = angle(vectnor1, vectnor2)
        long0 = Math.Sqrt(vectnor1 * vectnor1 + vectnor2 * vectnor2)  ' longueur projetée du vecteur normal
        fin0 = angle(vectnor3, long0)
        If fin0 <> 0 Then
            vectnor0 = 90 - vectnor0
        End If
        ' With the tool vertical, the vector gives no C. The current C is kept, or the
        ' MOVETO/START default is used when one is set and C is unknown or A was not zero; a
        ' ROTABL C overrides both. Rot_etat = 1 stops a forced C from being unwound below.
        If fin0 = 0 Then
            vectnor0 = newvar.ptf.ex
            If newvar.defaultex <> 1.0E+100 And oldvar.ptf.ex = 1.0E+100 Or newvar.defaultex <> 1.0E+100 And oldvar.ptf.dx <> 0 Then
                vectnor0 = newvar.defaultex
                Rot_etat = 1
            End If
            If newvar.rotex <> 1.0E+100 Then
                vectnor0 = newvar.rotex
                Rot_etat = 1
            End If

        End If
        ' Row 1 holds the current A and C. Rows 2 to 5 are candidate pairs, with their cost |dA| +
        ' |dC| in column 1. Rows 2 and 3 are (A, C), row 4 is (-A, C - 180) and row 5 is (-A, C +
        ' 180); all point the tool the same way. Only row 2 is considered when A is above 30 or
        ' the tool is vertical.
        tab(1, 2) = newvar.ptf.dx
        tab(1, 3) = newvar.ptf.ex
        tab(2, 2) = fin0
        tab(2, 3) = vectnor0
        tab(2, 1) = Math.Abs(tab(2, 2) - tab(1, 2)) + Math.Abs(tab(2, 3) - tab(1, 3))
        tab(3, 2) = fin0
        tab(3, 3) = vectnor0
        tab(3, 1) = Math.Abs(tab(3, 2) - tab(1, 2)) + Math.Abs(tab(3, 3) - tab(1, 3))
        tab(4, 2) = -fin0
        tab(4, 3) = vectnor0 - 180
        tab(4, 1) = Math.Abs(tab(4, 2) - tab(1, 2)) + Math.Abs(tab(4, 3) - tab(1, 3))
        tab(5, 2) = -fin0
        tab(5, 3) = vectnor0 + 180
        tab(5, 1) = Math.Abs(tab(5, 2) - tab(1, 2)) + Math.Abs(tab(5, 3) - tab(1, 3))
        dernier = 5
        If tab(4, 2) < -30 Or fin0 = 0 Then
            dernier = 2
        End If
        tab(6, 2) = tab(2, 2)
        tab(6, 3) = tab(2, 3)

        ' Row 6 takes the last of rows 3 to dernier whose cost is below row 2's, or row 2's pair
        ' if none is. From A 0, C 170, a vector giving A 20, C -170 costs 360 as row 2; row 5, A
        ' -20, C 10, costs 180 and is chosen.
        For ligne = 2 To dernier
            If tab(2, 1) > tab(ligne, 1) Then
                tab(6, 1) = tab(ligne, 1)
                tab(6, 2) = tab(ligne, 2)
                tab(6, 3) = tab(ligne, 3)
            End If
        Next ligne
        fin0 = tab(6, 2)
        vectnor0 = tab(6, 3)
        ' C is moved by whole turns until it lies within 180 degrees of the current C, so from C
        ' 350 a C of 5 becomes 365. A forced C is left as given.
        While Math.Abs(vectnor0 - newvar.ptf.ex) > 180 And Rot_etat = 0
            If newvar.ptf.ex <= 0.0 Then
                If vectnor0 < newvar.ptf.ex Then
                    vectnor0 = vectnor0 + 360
                Else
                    vectnor0 = vectnor0 - 360
                End If
            End If
            If newvar.ptf.ex > 0.0 Then
                If vectnor0 < newvar.ptf.ex Then
                    vectnor0 = vectnor0 + 360
                Else
                    vectnor0 = vectnor0 - 360
                End If
            End If
        End While
        ' The point is turned about Z by C through its polar form, then its Y and Z are turned
        ' about X by -A. The terms with py and pz make that second turn happen about the PIVOTZ
        ' point instead of the origin; they vanish when the pivot is zero.
        longC = Math.Sqrt(xchangnew * xchangnew + ychangnew * ychangnew)
        absC = angle(xchangnew, ychangnew)

        xrot = longC * Math.Cos((absC + vectnor0) * pi / 180)
        yrot = longC * Math.Sin((absC + vectnor0) * pi / 180)
        zrot = zchangnew
        longA = Math.Sqrt(yrot * yrot + zrot * zrot)
        absA = angle(zrot, yrot)
        longrayonfin = Math.Sqrt(newvar.py * newvar.py + newvar.pz * newvar.pz)
        angrayonfin = angle(newvar.pz, newvar.py)
        yrot = longA * Math.Sin((absA - fin0) * pi / 180) + newvar.py - longrayonfin * Math.Sin((angrayonfin - fin0) * pi / 180)
        zrot = longA * Math.Cos((absA - fin0) * pi / 180) + newvar.pz - longrayonfin * Math.Cos((angrayonfin - fin0) * pi / 180)
        ptr.ax = xrot
        ptr.bx = yrot
        ptr.cx = zrot
        ptr.dx = fin0
        ptr.ex = vectnor0
        ' In G43.4 mode X, Y and Z stay in the part frame without the C and A turns, while A and C
        ' are still computed.
        If newvar.g434etat = 1 Then
            ptr.ax = xchangnew
            ptr.bx = ychangnew
            ptr.cx = zchangnew
        End If
        CalculPointFinal = ptr

    End Function


    ''' <summary>
    ''' Works out the feed for the block being formatted from the module-level newvar and oldvar.
    ''' parg5 returns a G93 or G94 word when the feed mode changes, and sfed returns the F word when
    ''' the feed changes. It also sets newvar.outil.f and newvar.ge, which oldegalnew later copies.
    ''' </summary>
    Private Sub calculavance(ByRef parg5 As String, ByRef sfed As String)
        Dim dist1 As Double
        Dim ab1 As Double
        Dim ab2 As Double
        Dim Longueur_cercle As Double
        Dim calcul As Double
        Dim Fin0 As Double
        parg5 = ""
        If newvar.outil.couple = 1 Or newvar.outil.couple = 2 Then
            Longueur_cercle = Math.Sqrt(newvar.ptc.ix * newvar.ptc.ix + newvar.ptc.jx * newvar.ptc.jx)
            If newvar.outil.corrd = 41 Then
                If newvar.ga = 3 Then
                    newvar.outil.f = newvar.outil.Forigin * Longueur_cercle / (Longueur_cercle + newvar.outil.dia / 2)
                    If CShort(Fix(newvar.outil.f)) = 0 Then
                        newvar.outil.f = 1
                    End If

                End If
                If newvar.ga = 2 Then
                    calcul = Longueur_cercle - newvar.outil.dia / 2
                    If calcul = 0 Then
                        newvar.outil.f = newvar.outil.Forigin * 2
                    Else
                        newvar.outil.f = newvar.outil.Forigin * Longueur_cercle / (Longueur_cercle - newvar.outil.dia / 2)
                        If newvar.outil.f > newvar.outil.Forigin * 2 Then
                            newvar.outil.f = newvar.outil.Forigin * 2
                        End If
                    End If
                    If newvar.outil.couple = 2 Then
                        newvar.outil.f = newvar.outil.Forigin
                    End If

                End If
            End If
            If newvar.outil.corrd = 42 Then
                If newvar.ga = 3 Then
                    calcul = Longueur_cercle - newvar.outil.dia / 2
                    If calcul = 0 Then
                        newvar.outil.f = newvar.outil.Forigin * 2
                    Else
                        newvar.outil.f = newvar.outil.Forigin * Longueur_cercle / (Longueur_cercle - newvar.outil.dia / 2)
                        If newvar.outil.f > newvar.outil.Forigin * 2 Then
                            newvar.outil.f = newvar.outil.Forigin * 2
                        End If
                    End If
                    If newvar.outil.couple = 2 Then
                        newvar.outil.f = newvar.outil.Forigin
                    End If

                End If
                If newvar.ga = 2 Then
                    newvar.outil.f = newvar.outil.Forigin * Longueur_cercle / (Longueur_cercle + newvar.outil.dia / 2)
                    If CShort(Fix(newvar.outil.f)) = 0 Then
                        newvar.outil.f = 1
                    End If
                End If
            End If

            ' Straight moves, and arcs without compensation, use the programmed feed.
            If newvar.outil.corrd = 40 Or newvar.ga = 1 Then
                newvar.outil.f = newvar.outil.Forigin
            End If
        End If
        If newvar.outil.couple = 0 Then
            newvar.outil.f = newvar.outil.Forigin
        End If
        ' Inverse-time feed (FEDRAT/INVERS,ON) on G1 moves. A pure rotation, with no APT
        ' displacement at three decimals, gives F = feed / (radius x C change in radians), where
        ' the radius is the point's distance from the Z axis: feed 100, radius 50 and C turned 90
        ' degrees give 100 / 78.54 = 1.273, with G93. Without LINTOL, a C change with A unchanged
        ' at equal radius divides by sqrt((r dC)^2 + dZ^2). With LINTOL, any A or C change divides
        ' by the straight distance. Other moves keep the feed with G94.
        If newvar.finvers = 1 And newvar.ga = 1 Then
            Fin0 = Val(chaine(Math.Sqrt((newvar.ptd.x - oldvar.ptd.x) * (newvar.ptd.x - oldvar.ptd.x) + (newvar.ptd.y - oldvar.ptd.y) * (newvar.ptd.y - oldvar.ptd.y) + (newvar.ptd.z - oldvar.ptd.z) * (newvar.ptd.z - oldvar.ptd.z))))
            If Fin0 = 0 Then
                ab1 = Math.Abs(Val(chaine(newvar.ptf.ex - oldvar.ptf.ex)))
                dist1 = Val(chaine(Math.Sqrt((newvar.ptd.x * newvar.ptd.x + newvar.ptd.y * newvar.ptd.y))))
                If ab1 > 0 Then
                    If dist1 > 0 Then
                        newvar.outil.f = newvar.outil.Forigin / (dist1 * (ab1 / 180 * pi))
                        newvar.ge = 93
                    Else
                        newvar.outil.f = newvar.outil.Forigin
                        newvar.ge = 94
                    End If
                End If
            Else
                If newvar.lintol = 0 Then
                    ab1 = Math.Abs(Val(chaine(newvar.ptf.ex - oldvar.ptf.ex)))

                    ab2 = Val(chaine(Math.Sqrt((oldvar.ptd.x * oldvar.ptd.x + oldvar.ptd.y * oldvar.ptd.y))))
                    dist1 = Val(chaine(Math.Sqrt((newvar.ptd.x * newvar.ptd.x + newvar.ptd.y * newvar.ptd.y))))

                    If ab1 > 0 And Val(chaine(newvar.ptf.dx - oldvar.ptf.dx)) = 0 Then
                        If ab2 = dist1 And ab2 > 0 Then
                            newvar.outil.f = newvar.outil.Forigin / Math.Sqrt(ab2 * (ab1 / 180 * pi) * (ab2 * (ab1 / 180 * pi)) + (newvar.ptd.z - oldvar.ptd.z) * (newvar.ptd.z - oldvar.ptd.z))

                            newvar.ge = 93
                        Else
                            newvar.outil.f = newvar.outil.Forigin
                            newvar.ge = 94
                        End If
                    Else
                        newvar.outil.f = newvar.outil.Forigin
                        newvar.ge = 94
                    End If
                Else
                    If (Math.Abs(Val(chaine(newvar.ptf.dx - oldvar.ptf.dx))) + Math.Abs(Val(chaine(newvar.ptf.ex - oldvar.ptf.ex))) > 0) Then
                        newvar.outil.f = newvar.outil.Forigin / Fin0
                        newvar.ge = 93
                    Else
                        newvar.outil.f = newvar.outil.Forigin
                        newvar.ge = 94
                    End If
                End If
            End If
        End If
        ' The mode word is returned only when ge differs from oldvar.
        If newvar.ge <> oldvar.ge Then
            If newvar.ge = 94 Then
                parg5 = cg94
            Else
                parg5 = cg93
            End If
        End If
        ' F is bounded to Fmini..Fmaxi as rounded by CInt. A normal F word has no decimals; a G93 G1
        ' move writes 3 decimals.
        If CInt(newvar.outil.f) < Fmini Then
            newvar.outil.f = Fmini
        End If
        If CInt(newvar.outil.f) > Fmaxi Then
            newvar.outil.f = Fmaxi
        End If
        ' F is written as a whole number when its rounded value changes. In a G93 G1 move it is
        ' written with three decimals when the exact value changes, so 1.273 gives F1.273; a value
        ' that rounds to 0 has already been raised to Fmini above.
        If CInt(newvar.outil.f) <> CInt(oldvar.outil.f) Then
            sfed = cavance & Mid(Str(CInt(newvar.outil.f)), 2)
        Else
            sfed = vbNullString
        End If
        If newvar.ge = 93 And newvar.ga = 1 Then
            If newvar.outil.f <> oldvar.outil.f Then
                sfed = cavance & chaine(newvar.outil.f)
            Else
                sfed = vbNullString
            End If
        End If
    End Sub
    ''' <summary>
    ''' Splits the current G1 move into shorter moves so the machine path between blocks stays
    ''' within LINTOL of the programmed one. The APT point halfway between the start and a trial
    ''' end, with a tool direction averaged from their A and C, is transformed and compared with the
    ''' middle of the straight machine move. The trial end is halved until the gap is within
    ''' tolerance; that move is then written and its end becomes the new start. The loop ends when
    ''' the final point is reached within tolerance, leaving that last move to word_goto, or after
    ''' 1000 rounds.
    ''' </summary>
    Private Sub linearisation()
        Dim cst1, cst2, cst3, cst4, cst5, cst6 As Double   ' pour calculer l'écart
        Dim longueur As Double
        Dim caldebintermed As pointdebut
        Dim caldebpointdebut As pointdebut
        Dim caldebpoint1 As pointdebut
        Dim calfinpoint1 As pointfinal
        Dim calfinpoint2 As pointfinal
        Dim calfinpointintermed As pointfinal
        Dim calfinpointdebut As pointfinal
        Dim caldebbetter As pointdebut
        Dim valeur As Short
        Dim long1 As Double
        Dim finoldvar As varclass
        Dim finnewvar As varclass

        caldebpointdebut = newvar.ptd
        '----------------------------------initialisation variables ------------------------
        finnewvar.Initialize()
        finoldvar.Initialize()
        ' The matrices are arrays, so these lines make oldvar refer to newvar's arrays; oldegalnew
        ' does not copy them.
        oldvar.rota = newvar.rota
        oldvar.rotb = newvar.rotb
        ' finnewvar carries newvar's modes; only its ptd and ptf change for each step written.
        finnewvar = newvar
        finoldvar = newvar
        '----------------------------------initialisation variables ------------------------
        caldebbetter = newvar.ptd    ' pour tenter de déterminer pt1+pt2 puis pt1+intermediaire puis pt2+intermediaire
        valeur = 1
        long1 = 0
        While valeur > 0 And long1 < 1000
            caldebpoint1 = oldvar.ptd
            calfinpoint1 = oldvar.ptf
            calfinpoint2 = CalculPointFinal(caldebbetter)
            caldebintermed.x = caldebpoint1.x + (caldebbetter.x - caldebpoint1.x) / 2
            caldebintermed.y = caldebpoint1.y + (caldebbetter.y - caldebpoint1.y) / 2
            caldebintermed.z = caldebpoint1.z + (caldebbetter.z - caldebpoint1.z) / 2
            cst5 = 90 - calfinpoint1.ex
            cst6 = 90 - calfinpoint2.ex
            cst3 = calfinpoint1.dx
            cst4 = calfinpoint2.dx
            cst1 = cst5 + (cst6 - cst5) / 2   ' polaire
            cst2 = cst3 + (cst4 - cst3) / 2   ' azimut
            ' The halfway tool vector is rebuilt from the averaged angles: cst2, the average A, is
            ' the tilt off Z, and cst1, 90 minus the average C, is its direction in XY, matching
            ' how CalculPointFinal derives A and C.
            caldebintermed.i = Math.Sin(cst2 * pi / 180) * Math.Cos(cst1 * pi / 180) ' pour retrouver le vecteur normal à outil
            caldebintermed.j = Math.Sin(cst2 * pi / 180) * Math.Sin(cst1 * pi / 180) ' pour retrouver le vecteur normal à outil
            caldebintermed.k = Math.Cos(cst2 * pi / 180) ' pour retrouver le vecteur normal à outil
            calfinpointintermed = CalculPointFinal(caldebintermed)
            calfinpointdebut.ax = calfinpoint1.ax + (calfinpoint2.ax - calfinpoint1.ax) / 2
            calfinpointdebut.bx = calfinpoint1.bx + (calfinpoint2.bx - calfinpoint1.bx) / 2
            calfinpointdebut.cx = calfinpoint1.cx + (calfinpoint2.cx - calfinpoint1.cx) / 2
            longueur = Math.Sqrt((calfinpointdebut.ax - calfinpointintermed.ax) * (calfinpointdebut.ax - calfinpointintermed.ax) + (calfinpointdebut.bx - calfinpointintermed.bx) * (calfinpointdebut.bx - calfinpointintermed.bx) + (calfinpointdebut.cx - calfinpointintermed.cx) * (calfinpointdebut.cx - calfinpointintermed.cx))
            ' The gap is compared at three decimals, like every other position test.
            longueur = Val(chaine(longueur))
            If longueur <= newvar.lintol Then
                ' If the final point has been reached, stop and let word_goto write it. Otherwise
                ' write this step, make it the new start, and aim at the final point again.
                If Val(chaine(calfinpoint2.ax)) = Val(chaine(newvar.ptf.ax)) And Val(chaine(calfinpoint2.bx)) = Val(chaine(newvar.ptf.bx)) _
                And Val(chaine(calfinpoint2.cx)) = Val(chaine(newvar.ptf.cx)) And Val(chaine(calfinpoint2.dx)) = Val(chaine(newvar.ptf.dx)) _
                And Val(chaine(calfinpoint2.ex)) = Val(chaine(newvar.ptf.ex)) Then
                    valeur = 0
                Else
                    finnewvar.ptd = caldebbetter
                    finnewvar.ptf = calfinpoint2
                    format_sortie(oldvar, finnewvar, sortie)
                    oldvar = finnewvar
                    caldebbetter = newvar.ptd
                End If
            Else
                ' Too far off the line, so try the halfway point as the end.
                caldebbetter = caldebintermed
            End If
            long1 = long1 + 1
        End While
    End Sub

    ''' <summary>
    ''' Builds the text of one block, or a short run of blocks, from the differences between oldvar
    ''' and newvar, and appends it to sortie.chaine. Each word is prepared only if its value differs
    ''' from oldvar (to three decimals for positions); the pieces are then ordered by motion type:
    ''' rapids, G43.4 moves, G1, arcs and drilling cycles. oldvar and newvar arrive as ByVal copies,
    ''' with their arrays still shared, so changes made to them here stay local. Block numbers,
    ''' sortie, and what calculavance sets in the module newvar are kept.
    ''' </summary>
    Private Sub format_sortie(ByVal oldvar As varclass, ByVal newvar As varclass, ByRef sortie As sortieclass)
        Dim axe1 As String
        Dim axe2 As String
        Dim axe3 As String
        Dim bloc682 As String
        Dim fa As String
        Dim fc As String
        Dim fcuri As String
        Dim fcurj As String
        Dim znew As Double
        Dim zold As Double
        Dim fg0 As String
        Dim fg1 As String
        Dim fg90 As String
        Dim fg43_49 As String
        Dim fstype As String
        Dim fxyvit As String
        Dim farr As String
        Dim fclamps As String
        Dim fdeclamps As String
        Dim fclampc As String
        Dim fdeclampc As String
        Dim fg40_41_42 As String
        Dim fg43h As String
        Dim fd As String
        Dim fh As String
        Dim fac As String
        Dim sf As String
        Dim fg51q0 As String
        Dim fg51q1r As String
        Dim fg68_2 As String
        Dim fg69 As String
        Dim fg98_99 As String
        Dim fstrlocp As String
        Dim fstrlocq As String
        Dim fvit As String
        Dim flocz As String
        Dim fstr As String
        Dim svga As Double
        Dim svptf As pointfinal
        Dim rot_1_4, rot_2_4, rot_3_4 As Double   'coordonnées X,Y,Z  centre rotation
        Dim valnew As Double
        Dim valold As Double
        Dim valcycle As String
        Dim pzoldvar As String

        fg0 = vbNullString
        fg1 = vbNullString
        fg90 = vbNullString
        fg43_49 = vbNullString
        fstype = vbNullString
        farr = vbNullString
        fg43h = vbNullString
        sf = vbNullString
        fg40_41_42 = vbNullString
        fg98_99 = vbNullString
        fg68_2 = vbNullString
        fg69 = vbNullString

        '---------------------- traitement des vitesses de rotation
        If newvar.outil.s <> oldvar.outil.s Then
            fvit = cvitesse & Mid(Str(newvar.outil.s), 2)
            Select Case newvar.outil.rot
                Case 3
                    fvit = fvit & cm3
                Case 4
                    fvit = fvit & cm4
                Case 5
                    fvit = " M5"
            End Select
        Else
            fvit = vbNullString
        End If
        '----------------------- définition des H , G43, G43.4, G49
        If newvar.outil.h <> oldvar.outil.h Or newvar.gd <> oldvar.gd Then
            fh = csth & Mid(Str(newvar.outil.h), 2)
            Select Case newvar.outil.corrh
                Case 43
                    fg43h = cg43
                Case 43.4
                    fg43h = cg434
                Case 49
                    fg43h = cg49
            End Select
        Else
            fh = vbNullString
            fg43h = vbNullString
        End If
        '----------------------- définition des D , G40, G41, G42 -------------------
        If newvar.outil.corrd <> oldvar.outil.corrd Then
            If newvar.outil.corrd <> 40 Then
                fd = cstd & Mid(Str(newvar.outil.d), 2)
            Else
                fd = vbNullString
            End If
            Select Case newvar.outil.corrd
                Case 41
                    fg40_41_42 = cg41
                Case 42
                    fg40_41_42 = cg42
                Case 40
                    fg40_41_42 = cg40
            End Select
        Else
            fd = vbNullString
            fg40_41_42 = vbNullString
        End If

        '----------------------------------- traitement du mot ARROS --------------------------------
        If newvar.outil.arr <> oldvar.outil.arr Then
            farr = newvar.outil.code_arr(newvar.outil.arr)
        Else
            farr = vbNullString
        End If

        '----------------------------------- traitement des codes CYCLES -----------------------
        If newvar.ga <> oldvar.ga Then
            Select Case newvar.ga
                Case 0
                    fg0 = cg0
                Case 1
                    fg0 = cg1
                Case 2
                    fg0 = cg2
                Case 3
                    fg0 = cg3
                Case 73
                    fg0 = cg73
                Case 74
                    fg0 = cg74
                Case 76
                    fg0 = cg76
                Case 81
                    fg0 = cg81
                Case 82
                    fg0 = cg82
                Case 83
                    fg0 = cg83
                Case 84
                    fg0 = cg84
                Case 85
                    fg0 = cg85
                Case 86
                    fg0 = cg86
                Case 87
                    fg0 = cg87
                Case 88
                    fg0 = cg88
                Case 89
                    fg0 = cg89
            End Select
        Else
            fg0 = vbNullString
        End If

        '----------------- traitement du G54
        If newvar.gb <> oldvar.gb Then
            If newvar.gb >= 101 And newvar.gb <= 148 Then
                fg1 = cg541p & Mid(Str(newvar.gb - 100), 2)
            Else
                Select Case newvar.gb
                    Case 52
                        fg1 = cg52
                    Case 53
                        fg1 = cg53
                    Case 54
                        fg1 = cg54
                    Case 55
                        fg1 = cg55
                    Case 56
                        fg1 = cg56
                    Case 57
                        fg1 = cg57
                    Case 58
                        fg1 = cg58
                    Case 59
                        fg1 = cg59
                End Select
            End If
        Else
            fg1 = vbNullString
        End If

        ' G90 is written when gc differs from oldvar. The start, each tool change and MODE/ON
        ' cause this by setting oldvar.gc to 1.0E+100.
        If newvar.gc <> oldvar.gc Then
            fg90 = cg90
        Else
            fg90 = vbNullString
        End If

        If newvar.gd <> oldvar.gd Then
            Select Case newvar.gd
                Case 43.4
                    fg43_49 = cg434
                Case 49
                    fg43_49 = cg49
            End Select
        Else
            fg43_49 = vbNullString
        End If

        If newvar.ge <> oldvar.ge Then
            Select Case newvar.ge
                Case 93
                    fstype = cg93
                Case 94
                    fstype = cg94
            End Select
        Else
            fstype = vbNullString
        End If

        ' traitement des coordonnées angulaires
        valnew = Val(chaine(newvar.ptf.dx))
        valold = Val(chaine(oldvar.ptf.dx))
        If Math.Abs(newvar.ptf.dx) > 999999.999 Then
            sortie.Erreur = sortie.Erreur & ControlChars.Lf & "M00( DEPASSEMENT COORDONNEE A )" & ControlChars.Lf
        End If
        If valnew <> valold Or newvar.g434etat = 1 Then
            fa = csta & chaine(newvar.ptf.dx)
        Else
            fa = vbNullString
        End If
        valnew = Val(chaine(newvar.ptf.ex))
        valold = Val(chaine(oldvar.ptf.ex))
        If Math.Abs(newvar.ptf.ex) > 999999.999 Then
            sortie.Erreur = sortie.Erreur & ControlChars.Lf & "M00( DEPASSEMENT COORDONNEE C )" & ControlChars.Lf
        End If
        If valnew <> valold Or newvar.g434etat = 1 Then
            fc = cstc & chaine(newvar.ptf.ex)
        Else
            fc = vbNullString
        End If

        fclamps = vbNullString
        fdeclamps = vbNullString
        fclampc = vbNullString
        fdeclampc = vbNullString

        ' Around a block that moves A, M79 (unclamp) goes before it when oldvar.cldx is 1, and M78
        ' (clamp) after it when newvar.cldx is 1. With both at 1 the axis is released and clamped
        ' again; with both at 0 nothing is written. C works the same way with M11, M10 and clex.
        If InStr(fa, csta) > 0 Then
            If newvar.cldx = 0 Then
                If oldvar.cldx = 1 Then
                    fclamps = caunclamp
                Else
                    fclamps = vbNullString
                End If
                fdeclamps = vbNullString
            Else
                If oldvar.cldx = 1 Then
                    fclamps = caunclamp
                Else
                    fclamps = vbNullString
                End If
                fdeclamps = caclamp
            End If
        End If
        If InStr(fc, cstc) > 0 Then
            If newvar.clex = 0 Then
                If oldvar.clex = 1 Then
                    fclampc = ccunclamp
                Else
                    fclampc = vbNullString
                End If
                fdeclampc = vbNullString

            Else
                If oldvar.clex = 1 Then
                    fclampc = ccunclamp
                Else
                    fclampc = vbNullString
                End If
                fdeclampc = ccclamp
            End If
        End If

        fg69 = vbNullString

        fac = fa & fc
        fg51q1r = vbNullString
        fg51q0 = vbNullString

        ' With REVERS on, every A or C move comes with a new tilted plane: G68.2 at the G68.2
        ' origin turned by rota, with I = C and J = A (or I90. J0. K-90. when both are zero),
        ' followed by G53.1. In high-speed START mode, G5.1 Q1 R with the level goes before it. If
        ' oldvar shows a plane active, G69 cancels it first, followed by G5.1 Q0 in START mode.
        ' oldvar's X, Y and Z become unknown, so the position is written in full in the new plane.
        If Len(fac) > 0 And newvar.g682auto = 1 Then
            rot_1_4 = newvar.rota(1, 1) * newvar.g682x + newvar.rota(1, 2) * newvar.g682y + newvar.rota(1, 3) * newvar.g682z
            rot_2_4 = newvar.rota(2, 1) * newvar.g682x + newvar.rota(2, 2) * newvar.g682y + newvar.rota(2, 3) * newvar.g682z
            rot_3_4 = newvar.rota(3, 1) * newvar.g682x + newvar.rota(3, 2) * newvar.g682y + newvar.rota(3, 3) * newvar.g682z
            If newvar.high_etat = 1 Then
                fg51q0 = numN() & cg51q0
                fg51q1r = numN() & cg51q1r & Mid(Str(newvar.high), 2)
            End If
            If Val(chaine(newvar.ptf.dx)) = 0 And Val(chaine(newvar.ptf.ex)) = 0 Then
                bloc682 = numN() & " G68.2 X" & chaine(rot_1_4) & csty & chaine(rot_2_4) & cstz & chaine(rot_3_4) & " I90. J0. K-90." & ControlChars.Lf & numN() & cg531
                If Len(fg51q1r) > 1 Then
                    fg68_2 = fg51q1r & ControlChars.Lf & bloc682
                Else
                    fg68_2 = bloc682
                End If
            Else
                bloc682 = numN() & " G68.2 X" & chaine(rot_1_4) & csty & chaine(rot_2_4) & cstz & chaine(rot_3_4) & csti & chaine(newvar.ptf.ex) & cstj & chaine(newvar.ptf.dx) & " K0" & ControlChars.Lf & numN() & cg531
                If Len(fg51q1r) > 1 Then
                    fg68_2 = fg51q1r & ControlChars.Lf & bloc682
                Else
                    fg68_2 = bloc682
                End If
            End If

            If oldvar.g682m = 68.2 Then
                If Len(fg51q0) > 1 Then
                    fg69 = numN() & " G69" & ControlChars.Lf & fg51q0
                Else
                    fg69 = numN() & cg69
                End If
            End If
            oldvar.ptf.ax = 1.0E+100
            oldvar.ptf.bx = 1.0E+100
            oldvar.ptf.cx = 1.0E+100
        End If
        ' traitement des coordonnées cartésiennes 
        valnew = Val(chaine(newvar.ptf.ax))
        valold = Val(chaine(oldvar.ptf.ax))
        If Math.Abs(newvar.ptf.ax) > 999999.999 Then
            sortie.Erreur = sortie.Erreur & ControlChars.Lf & "M00( DEPASSEMENT COORDONNEE X )"
        End If
        If valnew <> valold Or newvar.g434etat = 1 Then
            axe1 = cstx & chaine(newvar.ptf.ax)
        Else
            axe1 = vbNullString
        End If
        valnew = Val(chaine(newvar.ptf.bx))
        valold = Val(chaine(oldvar.ptf.bx))
        If Math.Abs(newvar.ptf.bx) > 999999.999 Then
            sortie.Erreur = sortie.Erreur & ControlChars.Lf & "M00( DEPASSEMENT COORDONNEE Y )"
        End If
        If valnew <> valold Or newvar.g434etat = 1 Then
            axe2 = csty & chaine(newvar.ptf.bx)
        Else
            axe2 = vbNullString
        End If
        valnew = Val(chaine(newvar.ptf.cx))
        valold = Val(chaine(oldvar.ptf.cx))
        If Math.Abs(newvar.ptf.cx) > 999999.999 Then
            sortie.Erreur = sortie.Erreur & ControlChars.Lf & "M00( DEPASSEMENT COORDONNEE Z )"
        End If
        If valnew <> valold Or newvar.g434etat = 1 Then
            axe3 = cstz & chaine(newvar.ptf.cx)
        Else
            axe3 = vbNullString
        End If
        If Math.Abs(newvar.ptc.ix) > 999999.999 Then
            sortie.Erreur = sortie.Erreur & ControlChars.Lf & "M00( DEPASSEMENT COORDONNEE I )"
        End If
        fcuri = csti & chaine(newvar.ptc.ix)
        If Math.Abs(newvar.ptc.jx) > 999999.999 Then
            sortie.Erreur = sortie.Erreur & ControlChars.Lf & "M00( DEPASSEMENT COORDONNEE J )"
        End If
        fcurj = cstj & chaine(newvar.ptc.jx)
        ' calculavance works on the module-level newvar and oldvar, not on these parameters; it
        ' returns the feed-mode word and F.
        calculavance(fstype, sf)

        ' Traitement des déplacements rapides
        If (newvar.ga = 0 Or newvar.ga = 80) And newvar.g434etat = 0 Then
            If farr <> vbNullString Then
                sortie.chaine = sortie.chaine & numN() & farr & ControlChars.Lf
            End If
            znew = Val(chaine(newvar.ptf.cx))
            zold = Val(chaine(oldvar.ptf.cx))
            fxyvit = axe1
            fxyvit = fxyvit & axe2
            fxyvit = fxyvit & fvit
            If zold > znew Then
                If Len(fg69) > 1 Then
                    sortie.chaine = sortie.chaine & fg69 & ControlChars.Lf
                End If
                If Len(fclamps) > 1 Then
                    sortie.chaine = sortie.chaine & numN() & fclamps & ControlChars.Lf
                End If
                If Len(fclampc) > 1 Then
                    sortie.chaine = sortie.chaine & numN() & fclampc & ControlChars.Lf
                End If
                If Len(fac) > 1 Then
                    sortie.chaine = sortie.chaine & numN() & fg0 & fg1 & fg90 & fac & ControlChars.Lf
                End If

                If Len(fg68_2) > 1 Then
                    sortie.chaine = sortie.chaine & fg68_2 & ControlChars.Lf
                End If
                If Len(fdeclamps) > 1 Then
                    sortie.chaine = sortie.chaine & numN() & fdeclamps & ControlChars.Lf
                End If
                If Len(fdeclampc) > 1 Then
                    sortie.chaine = sortie.chaine & numN() & fdeclampc & ControlChars.Lf
                End If
                If Len(fxyvit) > 1 Then
                    If Len(fac) > 1 Then
                        sortie.chaine = sortie.chaine & numN() & fxyvit & ControlChars.Lf
                    Else
                        sortie.chaine = sortie.chaine & numN() & fg0 & fg1 & fg90 & fxyvit & ControlChars.Lf
                    End If
                End If
                sortie.chaine = sortie.chaine & numN() & fg43h
                sortie.chaine = sortie.chaine & axe3
                sortie.chaine = sortie.chaine & fh
            End If
            If znew > zold Then
                sortie.chaine = sortie.chaine & numN() & fg0 & fg1 & fg90
                sortie.chaine = sortie.chaine & fg43h
                sortie.chaine = sortie.chaine & axe3
                sortie.chaine = sortie.chaine & fh

                If Len(fg69) > 1 Then
                    sortie.chaine = sortie.chaine & ControlChars.Lf & fg69
                End If
                If Len(fclamps) > 1 Then
                    sortie.chaine = sortie.chaine & ControlChars.Lf & numN() & fclamps
                End If
                If Len(fclampc) > 1 Then
                    sortie.chaine = sortie.chaine & ControlChars.Lf & numN() & fclampc
                End If
                If Len(fac) > 1 Then
                    sortie.chaine = sortie.chaine & ControlChars.Lf & numN() & fac
                End If
                If Len(fg68_2) > 1 Then
                    sortie.chaine = sortie.chaine & ControlChars.Lf & fg68_2
                End If
                If Len(fdeclamps) > 1 Then
                    sortie.chaine = sortie.chaine & ControlChars.Lf & numN() & fdeclamps
                End If
                If Len(fdeclampc) > 1 Then
                    sortie.chaine = sortie.chaine & ControlChars.Lf & numN() & fdeclampc
                End If

                If Len(fxyvit) > 1 Then
                    sortie.chaine = sortie.chaine & ControlChars.Lf & numN() & fxyvit
                End If
            End If
            If znew = zold Then
                If Len(fg69) > 1 Then
                    sortie.chaine = sortie.chaine & fg69 & ControlChars.Lf
                End If
                If Len(fclamps) > 1 Then
                    sortie.chaine = sortie.chaine & numN() & fclamps & ControlChars.Lf
                End If
                If Len(fclampc) > 1 Then
                    sortie.chaine = sortie.chaine & numN() & fclampc & ControlChars.Lf
                End If
                If Len(fac) > 1 Then
                    sortie.chaine = sortie.chaine & numN() & fg0 & fg1 & fg90 & fac & ControlChars.Lf
                End If
                If Len(fg68_2) > 1 Then
                    sortie.chaine = sortie.chaine & fg68_2 & ControlChars.Lf
                End If
                If Len(fdeclamps) > 1 Then
                    sortie.chaine = sortie.chaine & numN() & fdeclamps & ControlChars.Lf
                End If
                If Len(fdeclampc) > 1 Then
                    sortie.chaine = sortie.chaine & numN() & fdeclampc & ControlChars.Lf
                End If

                If Len(fxyvit) > 1 Then
                    If Len(fac) > 1 Then
                        sortie.chaine = sortie.chaine & numN() & fxyvit
                    Else
                        sortie.chaine = sortie.chaine & numN() & fg0 & fg1 & fg90 & fxyvit
                    End If
                End If
            End If
        End If


        ' In G43.4 mode a rapid is a single block with every axis, A and C included, plus H and D;
        ' spindle and unclamp blocks go before it and clamp blocks after it.
        If newvar.ga = 0 And newvar.g434etat = 1 Then
            If Len(fvit) > 1 Then
                sortie.chaine = sortie.chaine & numN() & fvit & ControlChars.Lf
            End If
            If Len(fclamps) > 1 Then
                sortie.chaine = sortie.chaine & numN() & fclamps & ControlChars.Lf
            End If
            If Len(fclampc) > 1 Then
                sortie.chaine = sortie.chaine & numN() & fclampc & ControlChars.Lf
            End If
            sortie.chaine = sortie.chaine & numN() & fg0 & fg90 & fg43_49

            sortie.chaine = sortie.chaine & axe1
            sortie.chaine = sortie.chaine & axe2
            sortie.chaine = sortie.chaine & axe3
            sortie.chaine = sortie.chaine & fa
            sortie.chaine = sortie.chaine & fc
            sortie.chaine = sortie.chaine & fh
            sortie.chaine = sortie.chaine & fd
            If Len(fdeclamps) > 1 Then
                sortie.chaine = sortie.chaine & ControlChars.Lf & numN() & fdeclamps
            End If
            If Len(fdeclampc) > 1 Then
                sortie.chaine = sortie.chaine & ControlChars.Lf & numN() & fdeclampc
            End If

        End If

        ' G1 in G43.4 mode: the same single block, with F added.
        If newvar.ga = 1 And newvar.g434etat = 1 Then
            If Len(fvit) > 0 Then
                sortie.chaine = sortie.chaine & numN() & fvit & ControlChars.Lf
            End If
            If Len(fclamps) > 0 Then
                sortie.chaine = sortie.chaine & numN() & fclamps & ControlChars.Lf
            End If
            If Len(fclampc) > 1 Then
                sortie.chaine = sortie.chaine & numN() & fclampc & ControlChars.Lf
            End If

            sortie.chaine = sortie.chaine & numN() & fg0 & fg90 & fg43_49
            sortie.chaine = sortie.chaine & axe1
            sortie.chaine = sortie.chaine & axe2
            sortie.chaine = sortie.chaine & axe3
            sortie.chaine = sortie.chaine & fa
            sortie.chaine = sortie.chaine & fc
            sortie.chaine = sortie.chaine & fh
            sortie.chaine = sortie.chaine & fd
            sortie.chaine = sortie.chaine & sf
            If Len(fdeclamps) > 0 Then
                sortie.chaine = sortie.chaine & ControlChars.Lf & numN() & fdeclamps
            End If
            If Len(fdeclampc) > 0 Then
                sortie.chaine = sortie.chaine & ControlChars.Lf & numN() & fdeclampc
            End If
        End If

        ' Plain G1: spindle and unclamp blocks, then one block with G1, work offset, G90, feed
        ' mode, G40/41/42, the axes, D and F, then the clamp blocks.
        If newvar.ga = 1 And newvar.g434etat = 0 Then
            If Len(sortie.chaine) > 0 Then
                sortie.chaine = sortie.chaine & ControlChars.Lf
            End If
            If Len(fvit) > 0 Then
                sortie.chaine = sortie.chaine & numN() & fvit & ControlChars.Lf
            End If
            If Len(fclamps) > 0 Then
                sortie.chaine = sortie.chaine & numN() & fclamps & ControlChars.Lf
            End If
            If Len(fclampc) > 0 Then
                sortie.chaine = sortie.chaine & numN() & fclampc & ControlChars.Lf
            End If
            sortie.chaine = sortie.chaine & numN() & fg0 & fg1 & fg90 & fstype
            sortie.chaine = sortie.chaine & fg40_41_42
            sortie.chaine = sortie.chaine & axe1
            sortie.chaine = sortie.chaine & axe2
            sortie.chaine = sortie.chaine & axe3
            sortie.chaine = sortie.chaine & fa
            sortie.chaine = sortie.chaine & fc
            sortie.chaine = sortie.chaine & fd
            sortie.chaine = sortie.chaine & sf
            If Len(fdeclamps) > 0 Then
                sortie.chaine = sortie.chaine & ControlChars.Lf & numN() & fdeclamps
            End If
            If Len(fdeclampc) > 0 Then
                sortie.chaine = sortie.chaine & ControlChars.Lf & numN() & fdeclampc
            End If
        End If
        If (newvar.ga = 2 Or newvar.ga = 3) AndAlso newvar.etat = 1 Then
            If Len(sortie.chaine) > 0 Then
                sortie.chaine = sortie.chaine & ControlChars.Lf
            End If
            If Len(fvit) > 2 Then
                sortie.chaine = sortie.chaine & numN() & fvit & ControlChars.Lf
            End If
            sortie.chaine = sortie.chaine & numN() & fg0 & fg90 & fg43_49 & fstype
            sortie.chaine = sortie.chaine & axe1
            sortie.chaine = sortie.chaine & axe2
            sortie.chaine = sortie.chaine & axe3
            sortie.chaine = sortie.chaine & fcuri
            sortie.chaine = sortie.chaine & fcurj
            sortie.chaine = sortie.chaine & sf
        End If
        ' Drilling cycles. When the clearance Z (point Z + Za, at three decimals) changes, a G80
        ' ends any previous cycle and a rapid to the clearance is formatted with ga 0. The cycle
        ' block is then formatted again with oldvar's motion and Gs unknown, so the cycle word and
        ' G98/G99 are written. Otherwise a single cycle block is written with Z = point Z + Zp and
        ' R = point Z + Zr, plus Q for G73, G76, G83 or P for G82, G88, G89.
        If newvar.ga = 73 Or newvar.ga = 74 Or newvar.ga = 76 Or newvar.ga = 81 Or
    newvar.ga = 82 Or newvar.ga = 83 Or newvar.ga = 84 Or newvar.ga = 85 Or
    newvar.ga = 86 Or newvar.ga = 87 Or newvar.ga = 88 Or newvar.ga = 89 Then
            newvar.cycle.Zaf = Val(chaine(newvar.ptf.cx + newvar.cycle.Za))
            If Val(chaine(newvar.cycle.Zaf)) <> Val(chaine(oldvar.cycle.Zaf)) Then
                If Val(chaine(oldvar.ptf.cx)) <> Val(chaine(newvar.cycle.Zaf)) Then
                    oldvar.ptf.cx = oldvar.cycle.Zaf
                End If
                svga = newvar.ga
                svptf = newvar.ptf
                ' A G80 is written only when the previous motion was a cycle, not G0, G1 or no
                ' motion.
                If oldvar.ga <> 0 And oldvar.ga <> 1 And oldvar.ga <> 1.0E+100 Then
                    sortie.chaine = sortie.chaine & numN() & " G80" & ControlChars.Lf
                End If
                newvar.ga = 0
                newvar.ptf.cx = newvar.cycle.Zaf
                format_sortie(oldvar, newvar, sortie)
                oldvar.ptf = newvar.ptf
                newvar.ga = svga
                oldvar.ga = 1.0E+100
                newvar.ptf = svptf
                oldvar.cycle.Gs = 1.0E+100
                oldvar.cycle.Zaf = newvar.cycle.Zaf
                format_sortie(oldvar, newvar, sortie)
            Else
                valcycle = chaine(newvar.ptf.cx + newvar.cycle.Zp)
                pzoldvar = chaine(oldvar.ptf.cx + oldvar.cycle.Zp)
                valnew = Val(valcycle)
                valold = Val(pzoldvar)
                ' Z is written when it changes, or whenever the cycle word is written.
                If valnew <> valold Or Len(fg0) > 0 Then   ' donc z différent
                    flocz = cstz
                    flocz = flocz & valcycle
                Else
                    flocz = vbNullString
                End If
                valcycle = chaine(newvar.ptf.cx + newvar.cycle.Zr)
                pzoldvar = chaine(oldvar.ptf.cx + oldvar.cycle.Zr)
                valnew = Val(valcycle)
                valold = Val(pzoldvar)
                If valnew <> valold Or Len(fg0) > 0 Then
                    fstr = cst_r
                    fstr = fstr & valcycle
                Else
                    fstr = vbNullString
                End If
                fstrlocq = vbNullString
                If newvar.ga = 73 Or newvar.ga = 76 Or newvar.ga = 83 Then
                    valcycle = chaine(newvar.cycle.Q)
                    pzoldvar = chaine(oldvar.cycle.Q)
                    valnew = Val(valcycle)
                    valold = Val(pzoldvar)
                    If valnew <> valold Or Len(fg0) > 0 Then
                        fstrlocq = cstq
                        fstrlocq = fstrlocq & valcycle
                    End If
                End If
                fstrlocp = vbNullString
                If newvar.ga = 82 Or newvar.ga = 89 Or newvar.ga = 88 Then
                    valcycle = chaine(newvar.cycle.P)
                    pzoldvar = chaine(oldvar.cycle.P)
                    valnew = Val(valcycle)
                    valold = Val(pzoldvar)
                    If valnew <> valold Or Len(fg0) > 0 Then
                        fstrlocq = cstp
                        fstrlocq = fstrlocq & valcycle
                    End If
                End If

                ' G98 or G99 is written only when Gs changes; the callers set oldvar's Gs to 999
                ' or 1.0E+100 to force it.
                If newvar.cycle.Gs <> oldvar.cycle.Gs Then
                    Select Case newvar.cycle.Gs
                        Case 98
                            fg98_99 = cg98
                        Case 99
                            fg98_99 = cg99
                    End Select
                Else
                    fg98_99 = vbNullString
                End If
                If Len(sortie.chaine) > 0 Then
                    sortie.chaine = sortie.chaine & ControlChars.Lf
                End If
                If Len(fclamps) > 0 Then
                    sortie.chaine = sortie.chaine & numN() & fclamps & ControlChars.Lf
                End If
                sortie.chaine = sortie.chaine & numN() & fg0 & fstype
                sortie.chaine = sortie.chaine & fg98_99
                sortie.chaine = sortie.chaine & axe1
                sortie.chaine = sortie.chaine & axe2
                sortie.chaine = sortie.chaine & fa
                sortie.chaine = sortie.chaine & flocz
                sortie.chaine = sortie.chaine & fstrlocq
                sortie.chaine = sortie.chaine & fstrlocp
                sortie.chaine = sortie.chaine & fstr
                sortie.chaine = sortie.chaine & sf
                If Len(fdeclamps) > 0 Then
                    sortie.chaine = sortie.chaine & fdeclamps
                End If
            End If

        End If
        ' A result one character longer than the motion word, and containing it, is dropped.
        If InStr(sortie.chaine, fg0, CompareMethod.Binary) > 0 And Len(sortie.chaine) = Len(fg0) + 1 Then
            sortie.chaine = vbNullString
        End If
    End Sub
    ''' <summary>
    ''' INDIRV/dx,dy,dz: the direction is added to the current APT point, keeping the current tool
    ''' vector. The sum, converted by CalculPointFinal, is kept in newvar.ptfa as a point ahead of
    ''' the tool for the arc direction test.
    ''' </summary>
    Private Sub extract_indirv()
        Dim chaine_urlaptsource As String
        Dim cstng43 As String
        Dim cstng55 As String
        Dim chaine_z As String
        chaine_urlaptsource = Mid(buffer, InStr(buffer, "/") + 1)
        cstng43 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
        ptd.x = Val(cstng43) + newvar.ptd.x  ' repère indirv absolu donc! à transcoder
        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        cstng55 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
        ptd.y = Val(cstng55) + newvar.ptd.y
        chaine_z = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        ptd.z = Val(chaine_z) + newvar.ptd.z
        ptd.i = newvar.ptd.i
        ptd.j = newvar.ptd.j
        ptd.k = newvar.ptd.k
        newvar.ptfa = CalculPointFinal(ptd)
    End Sub
    ''' <summary>
    ''' Reads an arc. The centre comes from CIRCLE/x,y,z or CYLNDR/x,y,z. The end point is the
    ''' fourth to sixth values after LINE/, the last one closed by ), or for CYLNDR the values after
    ''' the second POINT/ following VECTOR/. Both are converted by CalculPointFinal, and the start
    ''' is the current machine position. The arc is then merged with the held one or started afresh,
    ''' and held in sortie with cetat 1.
    ''' </summary>
    Private Sub words_circle_cylndr()
        Dim angdebut As Double
        Dim angfin As Double
        Dim balayage As Double
        Dim ad2 As Double
        Dim chaine_urlaptsource As String
        Dim cstng43 As String
        Dim cstng55 As String
        Dim cstng56 As String

        ' ptindirv is the INDIRV point. ptd starts from the current APT point, so the tool vector
        ' it carries into CalculPointFinal is the current one.
        cercle.debut = newvar.ptf
        ptindirv = newvar.ptfa
        ptd = newvar.ptd
        Dim ab As Double
        Dim ad As Double
        Dim adyf As Double
        Dim dc As Double
        If InStr(buffer, "CIRCLE") > 0 Then
            chaine_urlaptsource = Mid(buffer, InStr(buffer, "CIRCLE/") + 7)
            cstng43 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
            ptd.x = Val(cstng43)
            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
            cstng55 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
            ptd.y = Val(cstng55)
            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
            cstng56 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
            ptd.z = Val(cstng56)
            ptf = CalculPointFinal(ptd)
            cercle.axc = ptf.ax
            cercle.bxc = ptf.bx
            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, "LINE/") + 5)
            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
            cstng43 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
            ptd.x = Val(cstng43)
            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
            cstng55 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
            ptd.y = Val(cstng55)
            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
            cstng56 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ")") - 1)
            ptd.z = Val(cstng56)
            cercle.fin = CalculPointFinal(ptd)
        Else
            chaine_urlaptsource = Mid(buffer, InStr(buffer, "CYLNDR/") + 7)
            cstng43 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
            ptd.x = Val(cstng43)
            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
            cstng55 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
            ptd.y = Val(cstng55)
            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
            cstng56 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
            ptd.z = Val(cstng56)
            ptf = CalculPointFinal(ptd)
            cercle.axc = ptf.ax
            cercle.bxc = ptf.bx
            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, "VECTOR/") + 7)
            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, "POINT/") + 6)
            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, "POINT/") + 6)
            cstng43 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
            ptd.x = Val(cstng43)
            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
            cstng55 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
            ptd.y = Val(cstng55)
            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
            cstng56 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ")") - 1)
            ptd.z = Val(cstng56)
            cercle.fin = CalculPointFinal(ptd)

        End If

        ' newvar.ptd becomes the arc end, so a following INDIRV or HELICAL adds its direction to
        ' that point.
        newvar.ptd = ptd
        ' Direction: ab is the turn from the INDIRV direction to the direction of the centre, both
        ' seen from the start, brought into -180..180. A centre to the left of the travel (ab > 0)
        ' means counterclockwise, G3. From (0, 0) heading -Y with the centre at (10, 0), ad is 0,
        ' adyf is -90 and ab is 90, so G3.
        adyf = angle(ptindirv.ax - cercle.debut.ax, ptindirv.bx - cercle.debut.bx)
        ad = angle(cercle.axc - cercle.debut.ax, cercle.bxc - cercle.debut.bx)
        ab = ad - adyf   ' angle brut
        If ab > 180 Then
            ab = ab - 360
        End If
        If ab < -180 Then
            ab = ab + 360
        End If
        If ab > 0 Then
            cercle.g = 3
        Else
            cercle.g = 2
        End If

        ' Sweep: the directions from start and end to the centre are compared, and the end angle
        ' is shifted by a turn to follow the direction, so G3 from 170 to -170 sweeps 20 degrees.
        ' An end equal to the start at three decimals is a full circle, 360.
        angdebut = angle(cercle.axc - cercle.debut.ax, cercle.bxc - cercle.debut.bx)   ' point de départ
        angfin = angle(cercle.axc - cercle.fin.ax, cercle.bxc - cercle.fin.bx)   ' point arrivé
        If cercle.g = 3 And angfin < angdebut Then   ' g=3 sens trigo ( anti horaire  positif
            angfin = 360 + angfin  ' on vient en valeur positive (2eme quadrant par -x et -y  ( angles de -180 à -90
        End If
        If cercle.g = 2 And angfin > angdebut Then   ' g=2 sens horaire negatif
            angfin = angfin - 360
        End If
        balayage = angfin - angdebut   ' angle brut Atreel
        If balayage < 0 Then
            balayage = -balayage
        End If
        If Val(chaine(cercle.fin.ax)) = Val(chaine(cercle.debut.ax)) And Val(chaine(cercle.fin.bx)) = Val(chaine(cercle.debut.bx)) Then
            balayage = 360
        End If
        ad2 = 0

        ' dc is the Z change per turn of the held arc, 0 for a flat one. A circle has no Z rate
        ' (ad2 is 0), so it merges only with a flat held arc.
        If newvar.ptc.at = 0 Then
            dc = 0
        Else
            dc = Val(chaine((newvar.ptc.fin.cx - newvar.ptc.debut.cx) / newvar.ptc.at * 360))
        End If

        ' oldvar.ga holds the direction of the held arc. With the same direction, same centre and
        ' a flat held arc, the end moves and the sweeps add up. Otherwise the held arc is written
        ' now and this one replaces it. gz keeps for spcircle the motion word that was in force
        ' before the arc.
        If cercle.g = oldvar.ga And sortie.cetat = 1 Then
            If Val(chaine(cercle.axc)) = Val(chaine(newvar.ptc.axc)) And Val(chaine(cercle.bxc)) = Val(chaine(newvar.ptc.bxc)) And dc = ad2 Then
                newvar.ptc.fin = cercle.fin
                newvar.ptc.at = newvar.ptc.at + balayage
            Else
                newvar.etat = 1
                spcircle()
                newvar.ptc = cercle
                newvar.ptc.at = balayage
            End If
        Else
            If (oldvar.ga = 2 Or oldvar.ga = 3) And sortie.cetat = 1 Then
                newvar.etat = 1
                spcircle()
            End If
            newvar.ptc = cercle
            newvar.ptc.at = balayage
            newvar.ga = newvar.ptc.g
            newvar.gz = oldvar.ga
        End If
        ' oldvar takes the arc's end and direction, so the next arc and the next GOTO compare
        ' against it. The whole state is saved in sortie for the moment the arc is written.
        newvar.etat = 0
        newvar.ptf = cercle.fin
        oldvar.ga = newvar.ga
        oldvar.ptf = newvar.ptf
        ' oldvar.outil.Forigin follows newvar, so a later FEDRAT writes the held arc first only if
        ' it brings a different feed.
        oldvar.outil.Forigin = newvar.outil.Forigin
        sortie.imanew1 = newvar
        sortie.imaold1 = oldvar
        sortie.cetat = 1
    End Sub

    Private Sub spcircle()
        '-------------------------- Pas arc --------------------------------
        If newvar.gz <> oldvar.ga Then
            oldvar.ga = 1.0E+100
        End If
        Dim attotal As Double
        Dim dztotal As Double
        attotal = newvar.ptc.at
        dztotal = newvar.ptc.fin.cx - newvar.ptc.debut.cx
        ' Each pass writes one full turn that ends at its start point; debut then moves to that
        ' block's end, so the next turn starts there.
        While newvar.ptc.at >= 360
            newvar.ptc.at = newvar.ptc.at - 360
            newvar.ptc.ix = newvar.ptc.axc - newvar.ptc.debut.ax
            newvar.ptc.jx = newvar.ptc.bxc - newvar.ptc.debut.bx
            newvar.ptf.ax = newvar.ptc.debut.ax
            newvar.ptf.bx = newvar.ptc.debut.bx
            ' Z at the end of this turn: the end Z minus dztotal / attotal for each degree of
            ' sweep still left.
            newvar.ptf.cx = newvar.ptc.fin.cx - dztotal / attotal * newvar.ptc.at
            newvar.ga = newvar.ptc.g
            oldvar.ptf.ax = 1.0E+100
            oldvar.ptf.bx = 1.0E+100
            oldvar.ptc.ix = 1.0E+100
            oldvar.ptc.jx = 1.0E+100
            oldvar.ptf.cx = newvar.ptc.debut.cx

            format_sortie(oldvar, newvar, sortie)
            oldegalnew()
            newvar.ptc.debut = newvar.ptf
        End While

        ' The part turn left after the whole turns ends at the stored end point; a sweep that was
        ' a whole number of turns has nothing left here.
        If newvar.ptc.at > 0 And newvar.ptc.at < 360 Then
            newvar.ptc.at = 0
            newvar.ptf = newvar.ptc.fin
            newvar.ptc.ix = newvar.ptc.axc - newvar.ptc.debut.ax
            newvar.ptc.jx = newvar.ptc.bxc - newvar.ptc.debut.bx
            newvar.ga = newvar.ptc.g
            oldvar.ptf.ax = 1.0E+100
            oldvar.ptf.bx = 1.0E+100
            oldvar.ptc.ix = 1.0E+100
            oldvar.ptc.jx = 1.0E+100
            oldvar.ptf.cx = newvar.ptc.debut.cx
            format_sortie(oldvar, newvar, sortie)
            oldegalnew()
        End If
        newvar.gz = newvar.ga

    End Sub
    ''' <summary>
    ''' Reads HELICAL/cx,cy,cz,dx,dy,dz,...: the centre, then a direction added to the current APT
    ''' point, as with INDIRV, for the G2/G3 test. The twelfth value is read into pas and the
    ''' fifteenth to seventeenth give the end point, the last one running to the end of the
    ''' statement. pas is used as the sweep in degrees. The arc otherwise merges and is held like
    ''' words_circle_cylndr, with pas added to the sweep.
    ''' </summary>
    Private Sub word_helical()
        Dim ab As Double
        Dim ad As Double
        Dim adyf As Double
        Dim pas As Double
        Dim ad2 As Double
        Dim dc As Double
        Dim chaine_urlaptsource As String
        Dim cstng43 As String
        Dim cstng55 As String
        Dim cstng56 As String

        cercle.debut = newvar.ptf
        ptindirv = newvar.ptfa
        ptd = newvar.ptd
        chaine_urlaptsource = Mid(buffer, InStr(buffer, "HELICAL/") + 8)
        cstng43 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
        ptd.x = Val(cstng43)

        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        cstng55 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
        ptd.y = Val(cstng55)
        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        cstng56 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
        ptd.z = Val(cstng56)
        ptf = CalculPointFinal(ptd)
        cercle.axc = ptf.ax
        cercle.bxc = ptf.bx

        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        cstng43 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
        ' The direction is added to the current APT point and the result, converted, is kept in
        ' ptindirv for the direction test.
        ptd.x = Val(cstng43) + newvar.ptd.x
        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        cstng55 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
        ptd.y = Val(cstng55) + newvar.ptd.y
        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        cstng56 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
        ptd.z = Val(cstng56) + newvar.ptd.z
        ptindirv = CalculPointFinal(ptd)

        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        pas = Val(Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1))
        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        cstng43 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
        ptd.x = Val(cstng43)

        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        cstng55 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
        ptd.y = Val(cstng55)
        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        cstng56 = chaine_urlaptsource
        ptd.z = Val(cstng56)
        cercle.fin = CalculPointFinal(ptd)
        newvar.ptd = ptd
        adyf = angle(ptindirv.ax - cercle.debut.ax, ptindirv.bx - cercle.debut.bx)
        ad = angle(cercle.axc - cercle.debut.ax, cercle.bxc - cercle.debut.bx)
        ab = ad - adyf   ' angle brut
        If ab > 180 Then
            ab = ab - 360
        End If
        If ab < -180 Then
            ab = ab + 360
        End If
        If ab > 0 Then
            cercle.g = 3
        Else
            cercle.g = 2
        End If


        ' ad2 is this piece's Z change per 360 of pas; merging needs the held arc to have the same
        ' rate.
        ad2 = Val(chaine((cercle.fin.cx - cercle.debut.cx) / pas * 360))
        If newvar.ptc.at = 0 Then
            dc = 0
        Else
            dc = Val(chaine((newvar.ptc.fin.cx - newvar.ptc.debut.cx) / newvar.ptc.at * 360))
        End If

        If cercle.g = oldvar.ga And sortie.cetat = 1 Then
            If Val(chaine(cercle.axc)) = Val(chaine(newvar.ptc.axc)) And Val(chaine(cercle.bxc)) = Val(chaine(newvar.ptc.bxc)) And ad2 = dc Then
                newvar.ptc.fin = cercle.fin
                newvar.ptc.at = newvar.ptc.at + pas
            Else
                newvar.etat = 1
                spcircle()
                newvar.ptc = cercle
                newvar.ptc.at = pas
            End If
        Else
            If (oldvar.ga = 2 Or oldvar.ga = 3) And sortie.cetat = 1 Then
                newvar.etat = 1
                spcircle()
            End If
            newvar.ptc = cercle
            newvar.ptc.at = pas
            newvar.ga = newvar.ptc.g
            newvar.gz = oldvar.ga
        End If

        newvar.etat = 0
        newvar.ptf = cercle.fin
        oldvar.ga = newvar.ga
        oldvar.ptf = newvar.ptf
        oldvar.outil.Forigin = newvar.outil.Forigin
        sortie.imanew1 = newvar
        sortie.imaold1 = oldvar
        sortie.cetat = 1
    End Sub

    ''' <summary>
    ''' SPINDL: oldvar first takes the current speed and direction, so format_sortie writes S when
    ''' the new speed differs from the one in force before this statement. The speed is read up to
    ''' the first comma. SFM converts a cutting speed to rpm with the CUTTER diameter, 1000 x v /
    ''' (pi x d), so 200 with diameter 10 gives 6366. CCLW sets rot 4 and ,CLW sets rot 3. OFF
    ''' writes M5 and LOCK M19 at once; ON marks oldvar unknown so the speed is written again; OUT
    ''' writes S and M now.
    ''' </summary>
    Private Sub word_spindl()
        Dim chaine_urlaptsource As String
        Dim vitesse As String
        oldvar.outil.s = newvar.outil.s
        oldvar.outil.rot = newvar.outil.rot
        chaine_urlaptsource = Mid(buffer, InStr(buffer, "/") + 1)
        If InStr(buffer, "OFF") = 0 And InStr(buffer, "LOCK") = 0 And InStr(buffer, "ON") = 0 And InStr(buffer, "OUT") = 0 Then
            If InStr(chaine_urlaptsource, ",") > 0 Then
                vitesse = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ","))
            Else
                vitesse = chaine_urlaptsource
            End If
            newvar.outil.s = Val(vitesse)
            If InStr(buffer, "SFM") > 0 Then
                newvar.outil.s = 1000 * newvar.outil.s / (pi * newvar.outil.dia)   'formule de pi*D * n = 1000*60 si Vc est en m/mn et Diam en mm
            End If
            ' Speed is rounded and held in Smini..Smaxi.
            newvar.outil.s = CInt(newvar.outil.s)
            If newvar.outil.s < Smini Then
                newvar.outil.s = Smini
            End If
            If newvar.outil.s > Smaxi Then
                newvar.outil.s = Smaxi
            End If
            If InStr(buffer, "CCLW") > 0 Then
                newvar.outil.rot = 4
            End If
            If InStr(buffer, ",CLW") > 0 Then
                newvar.outil.rot = 3
            End If
        End If
        newvar.etat = 0
        If InStr(buffer, "OFF") > 0 Then
            sortie.chaine = "M5"
            newvar.etat = 1
        End If
        If InStr(buffer, "LOCK") > 0 Then
            sortie.chaine = "M19"
            newvar.etat = 1
        End If
        If InStr(buffer, "ON") > 0 Then
            oldvar.outil.s = -1
            oldvar.outil.rot = -1
            newvar.etat = 0
        End If
        If InStr(buffer, "OUT") > 0 Then
            sortie.chaine = "S" & Mid(Str(newvar.outil.s), 2) & "M" & Mid(Str(newvar.outil.rot), 2)
            newvar.etat = 1
        End If
    End Sub
    ''' <summary>
    ''' FEDRAT/INVERS,ON switches to inverse-time feed (ge 93, used by calculavance on G1 moves);
    ''' any other INVERS form returns to G94. Otherwise the value after / is the feed. With MMPR it
    ''' is per revolution and is multiplied by the current speed, so 0.1 at 2000 gives 200.
    ''' </summary>
    Private Sub word_fedrat()
        Dim avance As String
        If InStr(buffer, "INVERS") > 0 Then
            If InStr(buffer, "ON") > 0 Then
                newvar.finvers = 1
                newvar.ge = 93
            Else
                newvar.finvers = 0
                newvar.ge = 94
            End If
        Else
            avance = Mid(buffer, InStr(buffer, "/") + 1)
            newvar.outil.Forigin = Val(avance)
            newvar.outil.f = newvar.outil.Forigin
            If InStr(buffer, "MMPR") > 0 Then
                newvar.outil.Forigin = newvar.outil.s * newvar.outil.Forigin
                newvar.outil.f = newvar.outil.Forigin
            End If
        End If
        newvar.etat = 0
    End Sub

    ''' <summary>
    ''' The tests run in order, so OFF wins over RIGHT and RIGHT over LEFT when a statement holds
    ''' more than one.
    ''' </summary>
    Private Sub extract_cutcom()
        If InStr(buffer, "LEFT") > 0 Then
            newvar.outil.corrd = 41
        End If
        If InStr(buffer, "RIGHT") > 0 Then
            newvar.outil.corrd = 42
        End If
        If InStr(buffer, "OFF") > 0 Then
            newvar.outil.corrd = 40
        End If
    End Sub

    ''' <summary>
    ''' Reads CYCLE/type,depth,[peck],MMPM or MMPR,feed,R,[DWELLV...],[POSZ,clearance], and the type
    ''' gives ga from 73 to 89. CYCLE/DRILL,-20,MMPM,150,2 gives Zp -20, F 150 and Zr 2, and with no
    ''' POSZ, Za 2 and G99. For a GOTO at Z 0, format_sortie then writes a rapid with X, Y and Z2.,
    ''' followed by a G81 block with G99, Z-20. and R2.
    ''' </summary>
    Private Sub word_cycle()
        Dim chaine_urlaptsource As String
        Dim cstng43 As String
        Dim typdw1 As Double
        If InStr(buffer, "CYCLE/BRKCHP") > 0 Then
            newvar.ga = 73
        End If
        If InStr(buffer, "CYCLE/INVERS") > 0 Then
            newvar.ga = 74
        End If
        If InStr(buffer, "CYCLE/LOCK") > 0 Then
            newvar.ga = 76
        End If
        If InStr(buffer, "CYCLE/DRILL") > 0 Then
            newvar.ga = 81
        End If
        If InStr(buffer, "CYCLE/FACE") > 0 Then
            newvar.ga = 82
        End If
        If InStr(buffer, "CYCLE/DEEP") > 0 Then
            newvar.ga = 83
        End If
        If InStr(buffer, "CYCLE/TAP") > 0 Then
            newvar.ga = 84
        End If
        If InStr(buffer, "CYCLE/BORE") > 0 Then
            newvar.ga = 85
        End If
        If InStr(buffer, "CYCLE/REAM") > 0 Then
            newvar.ga = 86
        End If
        If InStr(buffer, "CYCLE/STEP") > 0 Then
            newvar.ga = 87
        End If
        If InStr(buffer, "CYCLE/MANUAL") > 0 Then
            newvar.ga = 88
        End If
        If InStr(buffer, "CYCLE/THRU") > 0 Then

            newvar.ga = 89
        End If

        chaine_urlaptsource = Mid(buffer, InStr(buffer, ",") + 1)

        cstng43 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)

        newvar.cycle.Zp = Val(cstng43)

        If InStr(buffer, "CYCLE/BRKCHP") > 0 Or InStr(buffer, "CYCLE/LOCK") > 0 Or InStr(buffer, "CYCLE/DEEP") > 0 Then
            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)

            cstng43 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
            newvar.cycle.Q = Val(cstng43)

        End If
        If InStr(chaine_urlaptsource, "MMPM") > 0 Then
            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, "MMPM") + 5)

            cstng43 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
            newvar.outil.f = Val(cstng43)

        Else
            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, "MMPR") + 5)
            cstng43 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
            newvar.outil.f = Val(cstng43) * newvar.outil.s
        End If
        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        If InStr(chaine_urlaptsource, ",") > 0 Then
            cstng43 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
        Else
            cstng43 = chaine_urlaptsource
        End If
        newvar.cycle.Zr = Val(cstng43)
        If InStr(buffer, "CYCLE/FACE") > 0 Or InStr(buffer, "CYCLE/MANUAL") > 0 Or InStr(buffer, "CYCLE/THRU") > 0 Then

            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, "DWELLV") + 7)
            cstng43 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)

            typdw1 = Val(cstng43)
            ' DWELLV,0 means no dwell. DWELLV,1,n is a dwell of n revolutions turned into seconds,
            ' n / s x 60, so 5 at 600 rpm gives 0.5. DWELLV,2 takes the value two fields further
            ' on as it stands.
            If typdw1 = 0 Then
                newvar.cycle.P = 0
            End If
            If typdw1 = 1.0 Then
                chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
                cstng43 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)

                newvar.cycle.P = Val(cstng43) / newvar.outil.s * 60
            End If
            If typdw1 = 2.0 Then
                chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
                chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
                cstng43 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
                newvar.cycle.P = Val(cstng43)

            End If
        End If
        ' A POSZ above the R level is returned to with G98. At or below the R level, Za becomes
        ' the R level with G99. A clearance of 0 marks oldvar's Z unknown.
        If InStr(chaine_urlaptsource, "POSZ") > 0 Then
            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, "POSZ") + 5)

            If InStr(chaine_urlaptsource, ",") > 0 Then
                cstng43 = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
            Else
                cstng43 = chaine_urlaptsource
            End If
            newvar.cycle.Za = Val(cstng43)
            If newvar.cycle.Za <= newvar.cycle.Zr Then
                newvar.cycle.Za = newvar.cycle.Zr
                newvar.cycle.Gs = 99
            Else
                newvar.cycle.Gs = 98
            End If
        Else
            newvar.cycle.Za = newvar.cycle.Zr
            newvar.cycle.Gs = 99
        End If
        If newvar.cycle.Za = 0 Then
            oldvar.ptf.cx = 1.0E+100

        End If
        newvar.etat = 0
    End Sub

    ''' <summary>
    ''' PIVOTZ/2,x,y,z sets the pivot about which CalculPointFinal turns the A rotation, using py
    ''' and pz; any other first value puts the pivot back to zero. Nothing is written.
    ''' </summary>
    Private Sub word_pivotz()
        Dim chaine_urlaptsource As String
        Dim xbidon As String
        chaine_urlaptsource = Mid(buffer, InStr(buffer, "/") + 1)
        xbidon = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
        If Val(xbidon) = 2 Then
            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
            xbidon = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
            newvar.px = Val(xbidon)
            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
            xbidon = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
            newvar.py = Val(xbidon)
            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
            xbidon = chaine_urlaptsource
            newvar.pz = Val(xbidon)
        Else
            newvar.px = 0
            newvar.py = 0
            newvar.pz = 0
        End If
        sortie.chaine = vbNullString
        newvar.etat = 0

    End Sub


    ''' <summary>
    ''' ORIGIN/TYPE,n selects a work offset: n from 0 to 6 gives 53 + n (TYPE,1 is G54), and 101 to
    ''' 148 give the extended offsets; the next move writes it. ORIGIN/x,y,z writes a G52 shift at
    ''' once, but only when all three values are given. With OUT, the selected offset is written now
    ''' and oldvar takes it, so the next move does not repeat it.
    ''' </summary>
    Private Sub word_origin()
        Dim chaine_urlaptsource As String
        Dim xbidon As String
        Dim obj As String
        newvar.xdec = 1.0E+100
        newvar.ydec = 1.0E+100
        newvar.zdec = 1.0E+100
        chaine_urlaptsource = Mid(buffer, InStr(buffer, "/") + 1)
        If InStr(chaine_urlaptsource, "TYPE") > 0 Then
            chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
            If InStr(chaine_urlaptsource, ",") > 0 Then
                obj = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
            Else
                obj = chaine_urlaptsource
            End If
            If Val(obj) >= 0 And Val(obj) <= 6 Then
                newvar.gb = 53 + Val(obj)
            End If
            If Val(obj) >= 101 And Val(obj) <= 148 Then
                newvar.gb = Val(obj)
            End If
        Else
            If InStr(chaine_urlaptsource, ",") > 0 Then
                xbidon = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
            Else
                xbidon = chaine_urlaptsource
            End If
            newvar.xdec = Val(xbidon)
            If InStr(chaine_urlaptsource, ",") > 0 Then
                chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
                If InStr(chaine_urlaptsource, ",") > 0 Then
                    xbidon = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
                Else
                    xbidon = chaine_urlaptsource
                End If
                newvar.ydec = Val(xbidon)
            End If
            If InStr(chaine_urlaptsource, ",") > 0 Then
                chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
                If InStr(chaine_urlaptsource, ",") > 0 Then
                    xbidon = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
                Else
                    xbidon = chaine_urlaptsource
                End If
                newvar.zdec = Val(xbidon)
            End If
        End If
        newvar.etat = 0
        If newvar.xdec <> 1.0E+100 And newvar.ydec <> 1.0E+100 And newvar.zdec <> 1.0E+100 Then
            sortie.chaine = " G52 X" & chaine(newvar.xdec) & csty & chaine(newvar.ydec) & cstz & chaine(newvar.zdec)
            newvar.etat = 1
        End If


        If InStr(buffer, "OUT") > 0 And newvar.gb <> 1.0E+100 Then
            If newvar.gb >= 53 And newvar.gb <= 59 Then
                sortie.chaine = "G" & Mid(Str(newvar.gb), 2)
            End If
            If newvar.gb >= 101 And newvar.gb <= 148 Then
                sortie.chaine = cg541p & Mid(Str(newvar.gb - 100), 2)
            End If
            oldvar.gb = newvar.gb
            newvar.etat = 1
        End If

    End Sub

    ''' <summary>
    ''' MOVETO/START,CAXIS sets the C used when the tool is vertical: the ROTABL C if one is set,
    ''' else 0. START,OFF removes it. MOVETO/OUT writes a move at once to the current position with
    ''' the named axes rewritten, as G1 unless a rapid or a cycle is in force; oldvar then takes the
    ''' position and modes, but not the feed or spindle. Any other MOVETO only marks the named axes
    ''' unknown, so the next move writes them.
    ''' </summary>
    Private Sub word_moveto()
        Dim on_agit_chaine As String


        on_agit_chaine = Mid(buffer, InStr(buffer, "/") + 1)

        If InStr(on_agit_chaine, "START") > 0 Then


            If InStr(on_agit_chaine, "OFF") > 0 Then
                newvar.defaultex = 1.0E+100
            ElseIf InStr(on_agit_chaine, "CAXIS") > 0 Then
                If newvar.rotex <> 1.0E+100 Then
                    newvar.defaultex = newvar.rotex
                Else
                    newvar.defaultex = 0
                End If

            End If
            newvar.etat = 0
        End If

        If InStr(buffer, "OUT") > 0 Then


            ' Under OUT, AAXIS always rewrites A. CAXIS moves C only to a ROTABL C, which is
            ' written if it differs. XAXIS, YAXIS and ZAXIS mark those axes unknown.
            If InStr(buffer, "AAXIS") > 0 Then
                oldvar.ptf.dx = 1.0E+100
                If newvar.rotdx <> 1.0E+100 Then
                    newvar.ptf.dx = newvar.rotdx
                End If
            End If

            If InStr(buffer, "CAXIS") > 0 Then
                If newvar.rotex <> 1.0E+100 Then
                    newvar.ptf.ex = newvar.rotex
                End If
            End If

            If InStr(on_agit_chaine, "XAXIS") > 0 Then
                oldvar.ptf.ax = 1.0E+100
            End If
            If InStr(on_agit_chaine, "YAXIS") > 0 Then
                oldvar.ptf.bx = 1.0E+100
            End If
            If InStr(on_agit_chaine, "ZAXIS") > 0 Then
                oldvar.ptf.cx = 1.0E+100
            End If

            If newvar.ga <> 0 And newvar.ga <> 73 And newvar.ga <> 74 And newvar.ga <> 76 _
                And newvar.ga <> 81 And newvar.ga <> 82 And newvar.ga <> 83 And newvar.ga <> 84 _
                And newvar.ga <> 85 And newvar.ga <> 86 And newvar.ga <> 87 And newvar.ga <> 88 _
                And newvar.ga <> 89 And newvar.ga <> 80 Then
                newvar.ga = 1
            End If
            oldvar.ga = 1.0E+100
            format_sortie(oldvar, newvar, sortie)
            oldvar.ptf = newvar.ptf
            oldvar.outil.tc = newvar.outil.tc
            oldvar.outil.arr = newvar.outil.arr
            oldvar.ga = newvar.ga
            oldvar.gb = newvar.gb
            oldvar.gc = newvar.gc
            oldvar.gd = newvar.gd
            newvar.etat = 1
        End If

        If InStr(buffer, "START") = 0 And InStr(buffer, "OUT") = 0 Then
            If InStr(on_agit_chaine, "XAXIS") > 0 Then
                oldvar.ptf.ax = 1.0E+100
            End If
            If InStr(on_agit_chaine, "YAXIS") > 0 Then
                oldvar.ptf.bx = 1.0E+100
            End If
            If InStr(on_agit_chaine, "ZAXIS") > 0 Then
                oldvar.ptf.cx = 1.0E+100
            End If
            If InStr(on_agit_chaine, "AAXIS") > 0 Then
                oldvar.ptf.dx = 1.0E+100
            End If
            If InStr(on_agit_chaine, "CAXIS") > 0 Then
                ' C is marked with 2.0E+120 rather than 1.0E+100, the value CalculPointFinal tests
                ' before applying the START default, so here C is rewritten without that default
                ' being taken.
                oldvar.ptf.ex = 2.0E+120
            End If

            oldvar.ga = 1.0E+100

            newvar.etat = 0

        End If

    End Sub
    ''' <summary>
    ''' CATMAT/ reads twelve values into rotb: the 3x3 matrix row by row, then the translation. Only
    ''' the first CATMAT, while rotetat is 0, also sets rota to the inverse of its 3x3 part and the
    ''' negated translation. CalculPointFinal therefore gives the points of that first frame back
    ''' unchanged and puts later frames relative to it. A zero determinant shows a message and
    ''' leaves rota as it was, with rotb already replaced, so the next CATMAT tries again.
    ''' </summary>
    Private Sub word_catmat()
        Dim chaine_urlaptsource As String
        Dim chaine_bidon As String
        Dim determ As Double
        Dim detwork As Double
        Dim ligne As Short
        Dim colonne As Short


        Dim rot5(3, 4) As Double
        Dim inverse(3, 3) As Double
        chaine_urlaptsource = Mid(buffer, InStr(buffer, "/") + 1)
        For ligne = 1 To 3
            For colonne = 1 To 3
                chaine_bidon = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
                rot5(ligne, colonne) = Val(chaine_bidon)

                chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
            Next
        Next
        chaine_bidon = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
        rot5(1, 4) = Val(chaine_bidon)
        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        chaine_bidon = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
        rot5(2, 4) = Val(chaine_bidon)
        chaine_urlaptsource = Mid(chaine_urlaptsource, InStr(chaine_urlaptsource, ",") + 1)
        chaine_bidon = Mid(chaine_urlaptsource, 1, InStr(chaine_urlaptsource, ",") - 1)
        rot5(3, 4) = Val(chaine_bidon)


        For ligne = 1 To 3
            For colonne = 1 To 3
                newvar.rotb(ligne, colonne) = rot5(ligne, colonne)
            Next
        Next
        newvar.rotb(1, 4) = rot5(1, 4)
        newvar.rotb(2, 4) = rot5(2, 4)
        newvar.rotb(3, 4) = rot5(3, 4)

        If newvar.rotetat = 0 Then

            ' Determinant by the rule of Sarrus; inverse, the inverse of the 3x3 part, is the adjugate
            ' divided by it.
            determ = rot5(1, 1) * rot5(2, 2) * rot5(3, 3) + rot5(1, 2) * rot5(2, 3) * rot5(3, 1) + rot5(1, 3) * rot5(2, 1) * rot5(3, 2)
            determ = determ - rot5(1, 3) * rot5(2, 2) * rot5(3, 1) - rot5(2, 3) * rot5(3, 2) * rot5(1, 1) - rot5(3, 3) * rot5(1, 2) * rot5(2, 1)
            If determ <> 0 Then
                detwork = 1 / determ
                inverse(1, 1) = detwork * (rot5(2, 2) * rot5(3, 3) - rot5(2, 3) * rot5(3, 2))
                inverse(1, 2) = detwork * (rot5(1, 3) * rot5(3, 2) - rot5(1, 2) * rot5(3, 3))
                inverse(1, 3) = detwork * (rot5(1, 2) * rot5(2, 3) - rot5(1, 3) * rot5(2, 2))
                inverse(2, 1) = detwork * (rot5(2, 3) * rot5(3, 1) - rot5(2, 1) * rot5(3, 3))
                inverse(2, 2) = detwork * (rot5(1, 1) * rot5(3, 3) - rot5(1, 3) * rot5(3, 1))
                inverse(2, 3) = detwork * (rot5(1, 3) * rot5(2, 1) - rot5(1, 1) * rot5(2, 3))
                inverse(3, 1) = detwork * (rot5(2, 1) * rot5(3, 2) - rot5(2, 2) * rot5(3, 1))
                inverse(3, 2) = detwork * (rot5(1, 2) * rot5(3, 1) - rot5(1, 1) * rot5(3, 2))
                inverse(3, 3) = detwork * (rot5(1, 1) * rot5(2, 2) - rot5(1, 2) * rot5(2, 1))
            Else
                MsgBox("Determinant matrice est nul !!!  erreur ! ")
                GoTo fin
            End If

            For ligne = 1 To 3
                For colonne = 1 To 3
                    newvar.rota(ligne, colonne) = inverse(ligne, colonne)
                Next
            Next
            newvar.rota(1, 4) = -rot5(1, 4)
            newvar.rota(2, 4) = -rot5(2, 4)
            newvar.rota(3, 4) = -rot5(3, 4)
            newvar.rotetat = 1
        End If
fin:
    End Sub

    ''' <summary>
    ''' Arcsine in radians from Math.Atan(x / sqrt(1 - x^2)). x = 1 and x = -1 are answered directly
    ''' because the square root is 0 there. Outside -1..1, Math.Sqrt of a negative gives NaN.
    ''' </summary>
    Private Function Asin(ByRef x As Double) As Double
        If x = 1 Then
            Asin = pi / 2
        ElseIf x = -1 Then
            Asin = -pi / 2
        Else
            Asin = Math.Atan(x / Math.Sqrt(-x * x + 1))
        End If
    End Function
    ''' <summary>
    ''' Angle of the point (x, y) in radians: Math.Atan(y / x) for x &gt; 0, pi - Atan(|y/x|) with
    ''' the sign of y for x &lt; 0, and plus or minus pi/2, or 0, on the Y axis. For x &lt; 0 and y
    ''' = 0, Math.Sign gives 0, so the result is 0.
    ''' </summary>
    Private Function Atan2(ByRef y As Double, ByRef x As Double) As Double

        If x > 0 Then
            Atan2 = Math.Atan(y / x)

        ElseIf x < 0 Then

            Atan2 = Math.Sign(y) * (pi - Math.Atan(Math.Abs(y / x)))
        ElseIf y = 0 Then
            Atan2 = 0
        Else
            Atan2 = Math.Sign(y) * pi / 2
        End If
    End Function


    '
    '  fin des procedures mot_
    '


End Module
