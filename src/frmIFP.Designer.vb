<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class frmIFP
    Private components As System.ComponentModel.IContainer
    Friend WithEvents SerialPort1 As System.IO.Ports.SerialPort

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.cmdIOcheck = New System.Windows.Forms.Button()
        Me.btnWrite = New System.Windows.Forms.Button()
        Me.txtInfo = New System.Windows.Forms.Label()
        Me.prgBar1 = New System.Windows.Forms.ProgressBar()
        Me.txtProgress = New System.Windows.Forms.TextBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.txtInfo.Location = New System.Drawing.Point(12, 12)
        Me.txtInfo.Size = New System.Drawing.Size(260, 20)
        Me.txtInfo.Text = "Off line."
        Me.txtProgress.Location = New System.Drawing.Point(12, 38)
        Me.txtProgress.Size = New System.Drawing.Size(260, 20)
        Me.prgBar1.Location = New System.Drawing.Point(12, 64)
        Me.prgBar1.Size = New System.Drawing.Size(260, 20)
        Me.cmdIOcheck.Location = New System.Drawing.Point(12, 96)
        Me.cmdIOcheck.Size = New System.Drawing.Size(125, 28)
        Me.cmdIOcheck.Text = "I/O check"
        Me.btnWrite.Location = New System.Drawing.Point(147, 96)
        Me.btnWrite.Size = New System.Drawing.Size(125, 28)
        Me.btnWrite.Text = "Write"
        Me.ClientSize = New System.Drawing.Size(284, 136)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.txtInfo, Me.txtProgress, Me.prgBar1, Me.cmdIOcheck, Me.btnWrite})
        Me.Text = "Firmware upload"
    End Sub
End Class
