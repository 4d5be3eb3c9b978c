<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFirma
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmFirma))
        Me.SigCtl = New Florentis.AxSigCtl()
        Me.txtDisplay = New System.Windows.Forms.TextBox()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.WizCtl = New AxFlWizCOMLib.AxWizCtl()
        CType(Me.SigCtl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.WizCtl, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'SigCtl
        '
        Me.SigCtl.Location = New System.Drawing.Point(28, 12)
        Me.SigCtl.Name = "SigCtl"
        Me.SigCtl.OcxState = CType(resources.GetObject("SigCtl.OcxState"), System.Windows.Forms.AxHost.State)
        Me.SigCtl.Size = New System.Drawing.Size(284, 141)
        Me.SigCtl.TabIndex = 10
        Me.SigCtl.Visible = False
        '
        'txtDisplay
        '
        Me.txtDisplay.Location = New System.Drawing.Point(12, 168)
        Me.txtDisplay.Multiline = True
        Me.txtDisplay.Name = "txtDisplay"
        Me.txtDisplay.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtDisplay.Size = New System.Drawing.Size(300, 93)
        Me.txtDisplay.TabIndex = 9
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(233, 267)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(79, 34)
        Me.btnCancel.TabIndex = 8
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'WizCtl
        '
        Me.WizCtl.Enabled = True
        Me.WizCtl.Location = New System.Drawing.Point(12, 12)
        Me.WizCtl.MaximumSize = New System.Drawing.Size(300, 150)
        Me.WizCtl.Name = "WizCtl"
        Me.WizCtl.OcxState = CType(resources.GetObject("WizCtl.OcxState"), System.Windows.Forms.AxHost.State)
        Me.WizCtl.Size = New System.Drawing.Size(300, 150)
        Me.WizCtl.TabIndex = 11
        '
        'frmFirma
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(324, 308)
        Me.Controls.Add(Me.SigCtl)
        Me.Controls.Add(Me.txtDisplay)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.WizCtl)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "frmFirma"
        Me.Text = "Firma Privacy"
        CType(Me.SigCtl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.WizCtl, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents SigCtl As Florentis.AxSigCtl
    Friend WithEvents txtDisplay As System.Windows.Forms.TextBox
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents WizCtl As AxFlWizCOMLib.AxWizCtl
End Class
