Option Explicit On 
Option Strict On

Partial Friend Class DOSMachine
Inherits System.Windows.Forms.Form

  'Form overrides dispose to clean up the component list.
  Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      If Not components Is Nothing Then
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
  Friend WithEvents picScreen As System.Windows.Forms.PictureBox
  Friend WithEvents tmrClock As System.Windows.Forms.Timer
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container
    Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(DOSMachine))
    Me.picScreen = New System.Windows.Forms.PictureBox
    Me.tmrClock = New System.Windows.Forms.Timer(Me.components)
    Me.SuspendLayout()
    '
    'picScreen
    '
    Me.picScreen.BackColor = System.Drawing.Color.Black
    Me.picScreen.Location = New System.Drawing.Point(8, 8)
    Me.picScreen.Name = "picScreen"
    Me.picScreen.Size = New System.Drawing.Size(640, 480)
    Me.picScreen.TabIndex = 0
    Me.picScreen.TabStop = False
    '
    'tmrClock
    '
    Me.tmrClock.Interval = 50
    '
    'DOSMachine
    '
    Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
    Me.AutoScale = False
    Me.ClientSize = New System.Drawing.Size(656, 494)
    Me.Controls.Add(Me.picScreen)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.KeyPreview = True
    Me.MaximizeBox = False
    Me.Name = "DOSMachine"
    Me.Text = "DOSMachine"
    Me.ResumeLayout(False)

  End Sub

End Class
