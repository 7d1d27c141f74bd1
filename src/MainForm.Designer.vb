<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.TxtRemotePath = New System.Windows.Forms.TextBox()
        Me.TxtLocalPath = New System.Windows.Forms.TextBox()
        Me.TxtNomeFile = New System.Windows.Forms.TextBox()
        Me.TxtDeleteFile = New System.Windows.Forms.TextBox()
        Me.TxtTipoOperazione = New System.Windows.Forms.TextBox()
        Me.LstMessaggi = New System.Windows.Forms.ListBox()
        Me.TimerControllo = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'TxtRemotePath
        '
        Me.TxtRemotePath.Location = New System.Drawing.Point(12, 12)
        Me.TxtRemotePath.Name = "TxtRemotePath"
        Me.TxtRemotePath.Size = New System.Drawing.Size(300, 20)
        '
        'TxtLocalPath
        '
        Me.TxtLocalPath.Location = New System.Drawing.Point(318, 12)
        Me.TxtLocalPath.Name = "TxtLocalPath"
        Me.TxtLocalPath.Size = New System.Drawing.Size(250, 20)
        '
        'TxtNomeFile
        '
        Me.TxtNomeFile.Location = New System.Drawing.Point(12, 38)
        Me.TxtNomeFile.Name = "TxtNomeFile"
        Me.TxtNomeFile.Size = New System.Drawing.Size(300, 20)
        '
        'TxtDeleteFile
        '
        Me.TxtDeleteFile.Location = New System.Drawing.Point(318, 38)
        Me.TxtDeleteFile.Name = "TxtDeleteFile"
        Me.TxtDeleteFile.Size = New System.Drawing.Size(120, 20)
        '
        'TxtTipoOperazione
        '
        Me.TxtTipoOperazione.Location = New System.Drawing.Point(444, 38)
        Me.TxtTipoOperazione.Name = "TxtTipoOperazione"
        Me.TxtTipoOperazione.Size = New System.Drawing.Size(124, 20)
        '
        'LstMessaggi
        '
        Me.LstMessaggi.Location = New System.Drawing.Point(12, 64)
        Me.LstMessaggi.Name = "LstMessaggi"
        Me.LstMessaggi.Size = New System.Drawing.Size(556, 290)
        Me.LstMessaggi.HorizontalScrollbar = True
        '
        'TimerControllo
        '
        Me.TimerControllo.Interval = 5000
        '
        'MainForm
        '
        Me.ClientSize = New System.Drawing.Size(580, 366)
        Me.Controls.Add(Me.TxtRemotePath)
        Me.Controls.Add(Me.TxtLocalPath)
        Me.Controls.Add(Me.TxtNomeFile)
        Me.Controls.Add(Me.TxtDeleteFile)
        Me.Controls.Add(Me.TxtTipoOperazione)
        Me.Controls.Add(Me.LstMessaggi)
        Me.Name = "MainForm"
        Me.Text = "NetServer"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TxtRemotePath As TextBox
    Friend WithEvents TxtLocalPath As TextBox
    Friend WithEvents TxtNomeFile As TextBox
    Friend WithEvents TxtDeleteFile As TextBox
    Friend WithEvents TxtTipoOperazione As TextBox
    Friend WithEvents LstMessaggi As ListBox
    Friend WithEvents TimerControllo As Timer
End Class
