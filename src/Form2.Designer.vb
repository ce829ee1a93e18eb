<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form2
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TLP_Opcje = New System.Windows.Forms.TableLayoutPanel()
        Me.Button_OK = New System.Windows.Forms.Button()
        Me.Button_Anuluj = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'TLP_Opcje
        '
        Me.TLP_Opcje.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TLP_Opcje.AutoSize = True
        Me.TLP_Opcje.ColumnCount = 2
        Me.TLP_Opcje.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 60.0!))
        Me.TLP_Opcje.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 40.0!))
        Me.TLP_Opcje.Location = New System.Drawing.Point(12, 12)
        Me.TLP_Opcje.Name = "TLP_Opcje"
        Me.TLP_Opcje.Size = New System.Drawing.Size(500, 160)
        Me.TLP_Opcje.TabIndex = 0
        '
        'Button_OK
        '
        Me.Button_OK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_OK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Button_OK.Location = New System.Drawing.Point(356, 184)
        Me.Button_OK.Name = "Button_OK"
        Me.Button_OK.Size = New System.Drawing.Size(75, 23)
        Me.Button_OK.TabIndex = 1
        Me.Button_OK.Text = "Zapisz"
        '
        'Button_Anuluj
        '
        Me.Button_Anuluj.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button_Anuluj.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button_Anuluj.Location = New System.Drawing.Point(437, 184)
        Me.Button_Anuluj.Name = "Button_Anuluj"
        Me.Button_Anuluj.Size = New System.Drawing.Size(75, 23)
        Me.Button_Anuluj.TabIndex = 2
        Me.Button_Anuluj.Text = "Anuluj"
        '
        'Form2
        '
        Me.AcceptButton = Me.Button_OK
        Me.CancelButton = Me.Button_Anuluj
        Me.ClientSize = New System.Drawing.Size(524, 219)
        Me.Controls.Add(Me.TLP_Opcje)
        Me.Controls.Add(Me.Button_OK)
        Me.Controls.Add(Me.Button_Anuluj)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form2"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Konfiguracja"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TLP_Opcje As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Button_OK As System.Windows.Forms.Button
    Friend WithEvents Button_Anuluj As System.Windows.Forms.Button
End Class
