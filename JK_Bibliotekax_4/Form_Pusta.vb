''' <summary>
''' Formatka bazowa programów: górny i dolny pasek stanu, etykieta stanu (TSL_Status)
''' i pasek postępu (TS_ProgressBar) na dolnym pasku. Paski są ukryte, dopóki program ich nie pokaże.
''' </summary>
Public Class Form_Pusta
    Inherits Form

    ' Okno opcji programu; formatka dziedzicząca ustala tylko jego położenie.
    Public _Form_Opcje As New Form With {.StartPosition = FormStartPosition.Manual}

    Public SS_Gorny As New StatusStrip With {.Dock = DockStyle.Top, .SizingGrip = False, .Visible = False}
    Public SS_Dolny As New StatusStrip With {.Dock = DockStyle.Bottom, .Visible = False}
    Public TSL_Status As New ToolStripStatusLabel With {.Spring = True, .TextAlign = ContentAlignment.MiddleLeft, .ImageAlign = ContentAlignment.MiddleLeft}
    Public TS_ProgressBar As New ToolStripProgressBar With {.Style = ProgressBarStyle.Marquee, .Visible = False}

    Public Sub New()
        MyBase.New()
        SS_Dolny.Items.Add(TSL_Status)
        SS_Dolny.Items.Add(TS_ProgressBar)
        Controls.Add(SS_Gorny)
        Controls.Add(SS_Dolny)
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then _Form_Opcje.Dispose()
        MyBase.Dispose(disposing)
    End Sub

End Class
