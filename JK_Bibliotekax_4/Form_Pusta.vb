' Formularz bazowy programów: pasek górny, pasek stanu i przycisk opcji, który otwiera konfigurację
' formularza pochodnego (jego metodę Konfiguracja_Call).
Public Class Form_Pusta
    Inherits Form
    Public SS_Gorny As New StatusStrip With {.Dock = DockStyle.Top, .SizingGrip = False}
    Public SS_Dolny As New StatusStrip
    Public TSL_Status As New ToolStripStatusLabel
    Public WithEvents _Form_Opcje As New Button With {.Text = "Opcje", .Size = New Size(60, 23)}

    Public Sub New()
        SS_Dolny.Items.Add(TSL_Status)
        Controls.AddRange({_Form_Opcje, SS_Gorny, SS_Dolny})
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        ' Formularz pochodny przesuwa swoje kontrolki na wierzch: przycisk opcji wraca nad nie.
        _Form_Opcje.BringToFront()
        MyBase.OnLoad(e)
    End Sub

    Private Sub _Form_Opcje_Click(sender As Object, e As EventArgs) Handles _Form_Opcje.Click
        CallByName(Me, "Konfiguracja_Call", CallType.Method)
    End Sub
End Class
