''' <summary>
''' Zwalnianie nieuzywanej pamieci w dlugich petlach.
''' </summary>
Public Module JK_Reduktor_Pamieci

    Public Sub JK_Redukuj_Pamiec()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

End Module
