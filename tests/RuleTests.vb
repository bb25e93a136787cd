''' <summary>
''' Checks single-car rules and the keyboard and screen helpers, each test on a freshly shown
''' TestMachine whose screen is also what cars read road, walls and the lap line from. Cars are set
''' up with Place and stepped once by Move with no keys held, so each outcome follows from position,
''' angle, speed and the colours under the car. Keys go in through the form's own key events via
''' Press and Release.
''' </summary>
Public Class RuleTests
    <Fact>
    Public Sub PlaceStepsDegreesAndKeepsWhatIsLeftOut()
        Using m = TestMachine.Machine()
            Dim c = TestMachine.NewHuman()
            c.Place(100, 100, 90, 10)
            Assert.Equal(90, c.Angle)
            ' A -1 leaves x, y and speed as they were, while an angle of 100 is stored as 105.
            c.Place(-1, -1, 100, -1)
            Assert.Equal(105, c.Angle)
            Dim x = c.PosX, y = c.PosY
            c.Place(-1, -1, -1, -1)
            ' Values past the screen (640, 480), an angle of 360 and a speed of 33 are all ignored
            ' rather than clamped: nothing changes.
            c.Place(640, 480, 360, 33)
            Assert.Equal(105, c.Angle)
            Assert.Equal(10, c.Velocity)
            Assert.Equal(x, c.PosX)
            Assert.Equal(y, c.PosY)
        End Using
    End Sub

    <Fact>
    Public Sub MoveCountsLapsTurnsRobotsAndStopsAtEdgesAndWalls()
        Using m = TestMachine.Machine()
            Dim inside = TestMachine.NewHuman(), outside = TestMachine.NewHuman(), down = TestMachine.NewHuman(), robot = TestMachine.NewCar()
            ' x=44 lies between XMinTrag 9 and XMaxTrag 80, and heading up 300 - 20 = 280 passes
            ' YTrag 288, giving one lap; x=200 is outside that span, and 270 heads down.
            inside.Place(44, 300, 90, 20)
            outside.Place(200, 300, 90, 20)
            down.Place(44, 300, 270, 20)
            For Each c In {inside, outside, down}
                c.Move(False, False, False, False, 1)
            Next
            Assert.Equal({1, 0, 0}, {inside.GiriCompiuti, outside.GiriCompiuti, down.GiriCompiuti})

            robot.SetRobot("Papenna", 50, 10, 32)
            robot.Place(44, 300, 270, 10)
            Dim y = robot.PosY
            robot.Move(False, False, False, False, 1)
            ' A robot facing 270 is turned round to 90 by a single move.
            Assert.Equal(90, robot.Angle)
            ' The image stays put, so the nose is now at its other end.
            Assert.Equal(y - robot.Height, robot.PosY)

            Dim edge = TestMachine.NewHuman()
            edge.Place(12, 100, 180, 20)
            ' Heading left at speed 20 from x=12 would reach -8, so the car stops at 0 with no
            ' speed left.
            edge.Move(False, False, False, False, 1)
            Assert.Equal(0, edge.Velocity)
            Assert.Equal(0, edge.PosX)

            m.Screen.BoxFilled(300, 0, 20, 480, DOSScreen.DOSColor.DARKGRAY)
            Dim fast = TestMachine.NewHuman(), slow = TestMachine.NewHuman()
            fast.Place(290, 100, 0, 10)
            slow.Place(295, 200, 0, 5)
            ' Both noses land on x=300, the wall's first column; the car at speed 10 loses all its
            ' speed while the one at speed 5 keeps it.
            fast.Move(False, False, False, False, 1)
            slow.Move(False, False, False, False, 1)
            Assert.Equal(300, fast.PosX)
            Assert.Equal(0, fast.Velocity)
            Assert.Equal(300, slow.PosX)
            Assert.Equal(5, slow.Velocity)
        End Using
    End Sub

    <Fact>
    Public Sub HitNeedsTwoSharedPixelsOnEachAxis()
        Using m = TestMachine.Machine()
            Dim a = TestMachine.NewHuman(), b = TestMachine.NewHuman()
            ' At 0 degrees the image's top left corner is 16 left of and 8 above the nose.
            a.Place(16, 8, 0)
            b.Place(30, 8, 0)
            Assert.True(a.HitTest(b))
            ' At 30, b's image starts at x=14, two columns inside a's; at 31 it starts at 15,
            ' sharing one column, and neither car reports a hit.
            b.Place(31, 8, 0)
            Assert.False(a.HitTest(b))
            Assert.False(b.HitTest(a))
            b.Place(16, 22, 0)
            Assert.True(a.HitTest(b))
            ' The same holds vertically: a top at 14 shares two rows, a top at 15 only one.
            b.Place(16, 23, 0)
            Assert.False(a.HitTest(b))
            Assert.False(b.HitTest(a))
            ' Nothing gives False rather than an exception.
            Assert.False(a.HitTest(Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub HeldKeyRegistersOnceUntilReleased()
        Using m = TestMachine.Machine()
            Dim up As Integer = DOSKeyboard.ScanCode.KEYUP
            ' A modifier held with the key does not change its code.
            m.Press(Keys.Up Or Keys.Shift)
            Assert.True(m.Keyboard.IsPressed(up))
            m.Keyboard.ResetKey(up)
            m.Press(Keys.Up)
            ' After ResetKey, a key that is still held is not registered again until it has been
            ' released.
            Assert.False(m.Keyboard.IsPressed(up))
            m.Release(Keys.Up)
            m.Press(Keys.Up)
            Assert.True(m.Keyboard.IsPressed(up))
        End Using
    End Sub

    <Fact>
    Public Sub ColoursRoundTripAndSafePointGuardsTheEdges()
        For Each col As DOSScreen.DOSColor In [Enum].GetValues(GetType(DOSScreen.DOSColor))
            If col = DOSScreen.DOSColor.INVALID Then
                ' Every colour except INVALID converts to a Windows colour and back unchanged.
                Assert.Throws(Of ArgumentException)(Function() DOSScreen.CWinColor(col))
            Else
                Assert.Equal(col, DOSScreen.CDOSColor(DOSScreen.CWinColor(col)))
            End If
        Next
        Using m = TestMachine.Machine()
            Const RED = DOSScreen.DOSColor.RED
            ' Inside the screen the real pixel is returned, black on a fresh machine; any
            ' coordinate outside 0..639 or 0..479 gives the fallback colour.
            Assert.Equal(DOSScreen.DOSColor.BLACK, m.Screen.GetSafePoint(0, 0, RED))
            Assert.Equal(RED, m.Screen.GetSafePoint(-1, 0, RED))
            Assert.Equal(RED, m.Screen.GetSafePoint(640, 0, RED))
            Assert.Equal(RED, m.Screen.GetSafePoint(0, 480, RED))
        End Using
    End Sub
End Class
