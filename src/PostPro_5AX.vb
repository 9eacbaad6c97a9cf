''' <summary>
''' Starts the program by showing the pp_saisie form modally, returning once it closes.
''' </summary>
Module PostPro_5AX
    Sub Main()
        pp_saisie.ShowDialog()
    End Sub

End Module
