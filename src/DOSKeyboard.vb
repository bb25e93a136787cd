' Polls keyboard state for a Windows Forms form by handling its KeyDown, KeyUp and KeyPress
' events. KeyDown and KeyUp keep a held flag per key code. A second lock array keeps a key cleared
' by ResetKey cleared through auto-repeat until it is released and pressed again. KeyPress stores
' the latest typed character, which InKey hands out once.
Option Strict On

Friend Class DOSKeyboard
    ' Costanti DOS
    Public Enum ScanCode
        ''' <summary>
        ''' These values equal the Windows Keys codes for the same keys, so they can be passed
        ''' straight to IsPressed and ResetKey.
        ''' </summary>
        KEYENTER = 13
        KEYESC = 27
        KEYSPACE = 32
        KEYLEFT = 37
        KEYRIGHT = 39
        KEYUP = 38
        KEYDOWN = 40

        ' A - Z
        KEYA = 65
        KEYB = 66
        KEYC = 67
        KEYD = 68
        KEYE = 69
        KEYF = 70
        KEYG = 71
        KEYH = 72
        KEYI = 73
        KEYJ = 74
        KEYK = 75
        KEYL = 76
        KEYM = 77
        KEYN = 78
        KEYO = 79
        KEYP = 80
        KEYQ = 81
        KEYR = 82
        KEYS = 83
        KEYT = 84
        KEYU = 85
        KEYV = 86
        KEYW = 87
        KEYX = 88
        KEYY = 89
        KEYZ = 90
    End Enum
    Public Enum AsciiCode
        ESCAPE = 27
        ENTER = 13
        SPACE = 32
    End Enum
    Private WithEvents frmKeyboard As Form
    ''' <summary>
    ''' Both arrays are indexed by key code from 0 to 255; keyCodeLock stays true from a key's first
    ''' KeyDown until its KeyUp.
    ''' </summary>
    Private keyCodeArray() As Boolean = New Boolean(255) {}
    Private keyCodeLock() As Boolean = New Boolean(255) {}
    Private lastKeyAscii As Char

    Public Sub New(ByVal frm As Form)
        ' Per il keyboard non effettuiamo operazioni allocative, dunque non c'è bisogno del
        ' metodo Dispose().
        frmKeyboard = frm
    End Sub
    Public Sub ResetAll()
        keyCodeArray = New Boolean(255) {}
        keyCodeLock = New Boolean(255) {}
        lastKeyAscii = Nothing
    End Sub
    Public Sub ResetKey(ByVal code As Integer)
        keyCodeArray(code) = False
    End Sub
    ''' <summary>
    ''' Returns the last typed character and clears it, so each is returned once and Chr(0) means
    ''' none is pending; of several characters typed between calls only the latest is kept.
    ''' </summary>
    Public Function InKey() As Char
        InKey = lastKeyAscii
        lastKeyAscii = Nothing
    End Function
    Public Function IsPressed(ByVal scancode As Integer) As Boolean
        Return (keyCodeArray(scancode))
    End Function
    Private Sub frmKeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles frmKeyboard.KeyPress
        lastKeyAscii = e.KeyChar
    End Sub
    Private Sub frmKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles frmKeyboard.KeyDown
        ' KeyCode drops the modifier bits, which Mono's KeyValue keeps (Shift+Up would be 65574).
        If Not keyCodeLock(e.KeyCode) Then
            keyCodeArray(e.KeyCode) = True
            keyCodeLock(e.KeyCode) = True
        End If
    End Sub
    Private Sub frmKeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles frmKeyboard.KeyUp
        keyCodeArray(e.KeyCode) = False
        keyCodeLock(e.KeyCode) = False
    End Sub

End Class
