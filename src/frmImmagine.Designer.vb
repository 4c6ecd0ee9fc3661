<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmImmagine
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.PBImmagine = New System.Windows.Forms.PictureBox()
        Me.FLPBottoni = New System.Windows.Forms.FlowLayoutPanel()
        Me.BTNChiudi = New System.Windows.Forms.Button()
        Me.BTNRimuovi = New System.Windows.Forms.Button()
        Me.BTNCarica = New System.Windows.Forms.Button()
        Me.OFDImmagine = New System.Windows.Forms.OpenFileDialog()
        CType(Me.PBImmagine, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.FLPBottoni.SuspendLayout()
        Me.SuspendLayout()
        '
        'PBImmagine
        '
        Me.PBImmagine.BackColor = System.Drawing.Color.White
        Me.PBImmagine.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PBImmagine.Location = New System.Drawing.Point(0, 0)
        Me.PBImmagine.Name = "PBImmagine"
        Me.PBImmagine.Size = New System.Drawing.Size(484, 323)
        Me.PBImmagine.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PBImmagine.TabIndex = 0
        Me.PBImmagine.TabStop = False
        '
        'FLPBottoni
        '
        Me.FLPBottoni.Controls.Add(Me.BTNChiudi)
        Me.FLPBottoni.Controls.Add(Me.BTNRimuovi)
        Me.FLPBottoni.Controls.Add(Me.BTNCarica)
        Me.FLPBottoni.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.FLPBottoni.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.FLPBottoni.Location = New System.Drawing.Point(0, 323)
        Me.FLPBottoni.Name = "FLPBottoni"
        Me.FLPBottoni.Size = New System.Drawing.Size(484, 38)
        Me.FLPBottoni.TabIndex = 1
        '
        'BTNChiudi
        '
        Me.BTNChiudi.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BTNChiudi.Name = "BTNChiudi"
        Me.BTNChiudi.Size = New System.Drawing.Size(120, 28)
        Me.BTNChiudi.TabIndex = 2
        Me.BTNChiudi.Text = "Chiudi"
        Me.BTNChiudi.UseVisualStyleBackColor = True
        '
        'BTNRimuovi
        '
        Me.BTNRimuovi.Name = "BTNRimuovi"
        Me.BTNRimuovi.Size = New System.Drawing.Size(120, 28)
        Me.BTNRimuovi.TabIndex = 1
        Me.BTNRimuovi.Text = "Rimuovi"
        Me.BTNRimuovi.UseVisualStyleBackColor = True
        '
        'BTNCarica
        '
        Me.BTNCarica.Name = "BTNCarica"
        Me.BTNCarica.Size = New System.Drawing.Size(120, 28)
        Me.BTNCarica.TabIndex = 0
        Me.BTNCarica.Text = "Carica da file..."
        Me.BTNCarica.UseVisualStyleBackColor = True
        '
        'OFDImmagine
        '
        Me.OFDImmagine.Filter = "Immagini (*.bmp;*.jpg;*.jpeg;*.gif;*.png)|*.bmp;*.jpg;*.jpeg;*.gif;*.png|Tutti i file (*.*)|*.*"
        Me.OFDImmagine.Title = "Scegli l'immagine della scheda"
        '
        'frmImmagine
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BTNChiudi
        Me.ClientSize = New System.Drawing.Size(484, 361)
        Me.Controls.Add(Me.PBImmagine)
        Me.Controls.Add(Me.FLPBottoni)
        Me.ForeColor = System.Drawing.Color.DarkBlue
        Me.MinimizeBox = False
        Me.Name = "frmImmagine"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Immagine della scheda"
        CType(Me.PBImmagine, System.ComponentModel.ISupportInitialize).EndInit()
        Me.FLPBottoni.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PBImmagine As System.Windows.Forms.PictureBox
    Friend WithEvents FLPBottoni As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents BTNChiudi As System.Windows.Forms.Button
    Friend WithEvents BTNRimuovi As System.Windows.Forms.Button
    Friend WithEvents BTNCarica As System.Windows.Forms.Button
    Friend WithEvents OFDImmagine As System.Windows.Forms.OpenFileDialog
End Class
