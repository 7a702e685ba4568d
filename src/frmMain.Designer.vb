Option Strict On
Option Explicit On 

Partial Public Class frmMain
  Inherits System.Windows.Forms.Form

  'Form overrides dispose to clean up the component list.
  Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      If Not (components Is Nothing) Then
        components.Dispose()
      End If
    End If
    MyBase.Dispose(disposing)
  End Sub

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  Friend WithEvents btnStart As System.Windows.Forms.Button
  Friend WithEvents txtOut As System.Windows.Forms.TextBox
  Friend WithEvents btnClose As System.Windows.Forms.Button
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.btnStart = New System.Windows.Forms.Button
    Me.txtOut = New System.Windows.Forms.TextBox
    Me.btnClose = New System.Windows.Forms.Button
    Me.SuspendLayout()
    '
    'btnStart
    '
    Me.btnStart.Location = New System.Drawing.Point(8, 8)
    Me.btnStart.Name = "btnStart"
    Me.btnStart.Size = New System.Drawing.Size(128, 23)
    Me.btnStart.TabIndex = 0
    Me.btnStart.Text = "Start"
    '
    'txtOut
    '
    Me.txtOut.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtOut.Location = New System.Drawing.Point(8, 40)
    Me.txtOut.Multiline = True
    Me.txtOut.Name = "txtOut"
    Me.txtOut.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
    Me.txtOut.Size = New System.Drawing.Size(280, 224)
    Me.txtOut.TabIndex = 1
    Me.txtOut.Text = ""
    '
    'btnClose
    '
    Me.btnClose.Location = New System.Drawing.Point(144, 8)
    Me.btnClose.Name = "btnClose"
    Me.btnClose.Size = New System.Drawing.Size(144, 23)
    Me.btnClose.TabIndex = 2
    Me.btnClose.Text = "Close"
    '
    'frmMain
    '
    Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
    Me.ClientSize = New System.Drawing.Size(296, 273)
    Me.Controls.Add(Me.btnClose)
    Me.Controls.Add(Me.txtOut)
    Me.Controls.Add(Me.btnStart)
    Me.Name = "Form1"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = "i3070 Test 3"
    Me.ResumeLayout(False)

  End Sub

End Class
