' Declares the designer-side fields of a Windows Forms window built on Form_Pusta: three
' DataGridView grids set in group boxes and split containers, plus a combo box, a text box, a
' check box, a button and a NumericUpDown. Each grid field has a matching public JKDGV_Class
' field, and the form also holds two DefinicjaDokumentuClass objects with two strings.
Imports System.Data.SqlClient
Imports JK_Bibliotekax_4
Imports CDNHeal
Imports CDNBase

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits Form_Pusta

    'Wymagane przez Projektanta formularzy systemu Windows
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes the base Dispose run even if disposing the components throws.
        Try
            ' When disposing is False the call comes from finalization, so the managed components
            ' are left alone.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Friend WithEvents ComboBox_Rejestr As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents DGV_Lista_Wyciagow As System.Windows.Forms.DataGridView
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents DGV_Pozycje As System.Windows.Forms.DataGridView
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents DGV_Dokumenty As System.Windows.Forms.DataGridView
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents TextBox_Kontrahent As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents CheckBox_Pokaz_All As System.Windows.Forms.CheckBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents Button_Filtruj_Pozycje As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents NumericUpDown_IleCofnacMiesiecy As System.Windows.Forms.NumericUpDown

    ''' <summary>
    ''' These are public, unlike the Friend controls, and stay Nothing until something assigns them.
    ''' </summary>
    Public JKDGV_Lista_Wyciagow As JKDGV_Class
    Public JKDGV_Pozycje As JKDGV_Class
    Public JKDGV_Dokumenty As JKDGV_Class

    ''' <summary>
    ''' Private, and Nothing until assigned.
    ''' </summary>
    Private dok_KP As DefinicjaDokumentuClass
    Private dok_KW As DefinicjaDokumentuClass
    Private dokKP As String
    Private dokKW As String

End Class
