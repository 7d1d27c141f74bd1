<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmInfo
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
        Me.components = New System.ComponentModel.Container()
        Me.LblMessaggio = New System.Windows.Forms.Label()
        Me.ProgressBar = New System.Windows.Forms.ProgressBar()
        Me.TimerProgressBar = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'LblMessaggio
        '
        Me.LblMessaggio.Font = New System.Drawing.Font("Verdana", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblMessaggio.Location = New System.Drawing.Point(29, 29)
        Me.LblMessaggio.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.LblMessaggio.Name = "LblMessaggio"
        Me.LblMessaggio.Size = New System.Drawing.Size(433, 23)
        Me.LblMessaggio.TabIndex = 0
        Me.LblMessaggio.Text = "Il file excel è in fase di creazione"
        Me.LblMessaggio.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'ProgressBar
        '
        Me.ProgressBar.Location = New System.Drawing.Point(29, 74)
        Me.ProgressBar.Name = "ProgressBar"
        Me.ProgressBar.Size = New System.Drawing.Size(433, 23)
        Me.ProgressBar.TabIndex = 1
        '
        'TimerProgressBar
        '
        Me.TimerProgressBar.Interval = 200
        '
        'frmInfo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoValidate = System.Windows.Forms.AutoValidate.EnableAllowFocusChange
        Me.ClientSize = New System.Drawing.Size(499, 104)
        Me.Controls.Add(Me.ProgressBar)
        Me.Controls.Add(Me.LblMessaggio)
        Me.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Name = "frmInfo"
        Me.Opacity = 0.8R
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Messaggio di attesa"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents LblMessaggio As Label
    Friend WithEvents ProgressBar As ProgressBar
    Friend WithEvents TimerProgressBar As Timer
End Class
