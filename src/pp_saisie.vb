''' <summary>
''' Holds the dialog used to pick a source file and hand it to processing. Button2 browses for a
''' file and puts its path in TextBox1. Button1 checks that the path exists through PresenceFichier
''' and, if it does, passes it to pp5axes. Button3 opens, in WordPad, the file named by Label2 in
''' the same folder as the TextBox1 path.
''' </summary>
Public Class pp_saisie


    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub Label1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label1.Click

    End Sub

    Private Sub pp_saisie_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click

        Dim Fichier As String
        Dim Chemin As String
        Dim CheminFichier As String

        CheminFichier = ""
        Fichier = Me.TextBox1.Text
        ' Moves each leading folder segment, with its backslash, into CheminFichier. For example,
        ' "C:\a\b.aptsource" gives CheminFichier "C:\a\" and Fichier "b.aptsource". With no
        ' backslash, CheminFichier stays empty.
        While (InStr(Fichier, "\") > 0)
            CheminFichier = CheminFichier & Mid(Fichier, 1, InStr(Fichier, "\"))
            Fichier = Mid(Fichier, InStr(Fichier, "\") + 1)
        End While
        Chemin = CheminFichier & Label2.Text

        ' Dir returns "" when nothing matches, so WordPad opens with no document. Otherwise the
        ' path is quoted so that spaces stay within one argument.
        If Dir(Chemin) = "" Then
            Shell("C:\Program Files\Windows NT\Accessories\Wordpad.EXE  ", AppWinStyle.NormalFocus)
        Else
            Shell("C:\Program Files\Windows NT\Accessories\Wordpad.EXE  " & """" & CheminFichier & Label2.Text & """", AppWinStyle.NormalFocus)
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim FichierAptsource As String
        FichierAptsource = ""
        FichierAptsource = Me.TextBox1.Text
        ' pp5axes runs only when PresenceFichier reports the path in TextBox1 as present.
        If PresenceFichier(FichierAptsource) = False Then
            MsgBox("Fichier non trouvé !")
        Else
            pp5axes(FichierAptsource)
        End If
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click

        Dim Selection As OpenFileDialog

        Dim FichierAptsource As String
        FichierAptsource = ""

        Selection = New OpenFileDialog
        Selection.Filter = "Fichier aptsource|*.aptsource|Tous les fichier|*.*"
        Selection.ShowDialog()

        ' FileName stays empty if the dialog is cancelled, so the message below shows and TextBox1
        ' keeps its previous path.
        FichierAptsource = Selection.FileName

        If FichierAptsource = "" Then
            MsgBox("Pas de fichier selectionné !")
        Else
            Me.TextBox1.Text = FichierAptsource
        End If

    End Sub
End Class
