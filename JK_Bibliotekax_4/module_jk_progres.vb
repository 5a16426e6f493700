''' <summary>
''' Okno postepu dlugich operacji.
''' </summary>
Public Class JK_Progress
    Inherits Form

    Public ProgressBar1 As New ProgressBar With {.Dock = DockStyle.Fill}

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = False
        ClientSize = New Size(300, 24)
        Controls.Add(ProgressBar1)
    End Sub
End Class

Public Module module_jk_progres

    ''' <summary>
    ''' Chowa okno postepu (jesli jeszcze istnieje).
    ''' </summary>
    Public Sub JK_Progres_Ukryj(ByVal _Progres As JK_Progress)
        If _Progres IsNot Nothing AndAlso Not _Progres.IsDisposed Then _Progres.Hide()
    End Sub

End Module
