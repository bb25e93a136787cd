Option Explicit On 
Option Strict On

Partial Friend Class DOSMachine
Inherits System.Windows.Forms.Form

  Public Sub New()
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    ' InitializeComponent must come first because it creates picScreen and tmrClock, which these
    ' wrappers take. tmrClock ticks every 50 ms.
    Screen = New DOSScreen(picScreen)
    Keyboard = New DOSKeyboard(Me)
    Timer = New DOSTimer(tmrClock)
  End Sub

  ' Proprietà contenente il titolo della finestra, che è il nome
  '  del videogioco attualmente eseguito
  Public Property Title() As String
    Get
      Title = Me.Text
    End Get
    Set(ByVal Value As String)
      Me.Text = Value
    End Set
  End Property

  ' Schermo DOS su cui viene eseguito il videogioco
  Public Screen As DOSScreen

  ' Tastiera DOS associata alla macchina virtuale
  Public Keyboard As DOSKeyboard

  ' Timer gestito in modo DOS
  Public Timer As DOSTimer

  Private Sub DOSMachine_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
    ' Stops the ticks once the window closes, and ends the race so that the LostFocus the closing
    ' window raises does not pause it.
    Timer.Stop()
    RUNNING = False
  End Sub

  Private Sub DOSMachine_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.LostFocus
    ' Losing focus pauses a running game.
    If RUNNING Then
      PauseGame(Me)
    End If
  End Sub
End Class
