<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A DOSMachine whose keys are raised by the test through the form's own key events. Machine()
''' sets up Car as Main does.
''' </summary>
Friend Class TestMachine
    Inherits DOSMachine

    Public Shared Function Machine() As TestMachine
        Dim m As New TestMachine()
        Car.CurrAssembly = GetType(MainModule).Assembly
        Car.BackScreen = m.Screen
        Car.BoundDOSColor = DOSScreen.DOSColor.DARKGRAY
        Car.RoadDOSColor = DOSScreen.DOSColor.BLACK
        Car.XMinTrag = 9
        Car.XMaxTrag = 80
        Car.YTrag = 288
        m.Show()
        Application.DoEvents()
        Return m
    End Function

    Public Shared Function NewCar() As Car
        Return New Car("GPNET.CARB.BMP", DOSScreen.DOSColor.RED)
    End Function

    Public Shared Function NewHuman() As Car
        Dim c = NewCar()
        c.SetHuman("Ceccot", DOSKeyboard.ScanCode.KEYUP, DOSKeyboard.ScanCode.KEYDOWN, DOSKeyboard.ScanCode.KEYLEFT, DOSKeyboard.ScanCode.KEYRIGHT)
        Return c
    End Function

    Public Sub Press(ByVal key As Keys)
        OnKeyDown(New KeyEventArgs(key))
    End Sub

    Public Sub Release(ByVal key As Keys)
        OnKeyUp(New KeyEventArgs(key))
    End Sub

    Public Sub Type(ByVal c As Char)
        OnKeyPress(New KeyPressEventArgs(c))
    End Sub

    ''' <summary>Counts the pixels of one colour in a rectangle of the screen.</summary>
    Public Function CountColor(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal col As DOSScreen.DOSColor) As Integer
        Dim count As Integer
        For x As Integer = x1 To x2
            For y As Integer = y1 To y2
                If Screen.GetPoint(x, y) = col Then count += 1
            Next
        Next
        Return count
    End Function
End Class
