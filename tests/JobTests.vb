Imports System.Reflection

Public Class JobTests
    ''' <summary>
    ''' Twelve names, each made into the resource "GPNET." + name + ".wmf" by the season test.
    ''' </summary>
    Private Shared ReadOnly CircuitNames() As String = {"01Varignano", "02Corsanico", "03Lagomare", "04Binetto", "05Terminetto", "06SanRossore",
                                                        "07Monteggiori", "08Cinquale", "09Estoril", "10Dandolo", "11GattoNero", "12Ponente"}

    <Fact>
    Public Sub StartWindowKeepsItsScreenOnceShown()
        Using m = TestMachine.Machine()
            ' Machine() has already shown the form and pumped its events once, so the screen size
            ' is fixed by then.
            Assert.Equal(640, m.Screen.Width)
            Assert.Equal(480, m.Screen.Height)
        End Using
    End Sub

    <Fact>
    Public Sub SetupReadsATypedKeyOnce()
        Using m = TestMachine.Machine()
            ' With nothing typed InKey gives ChrW(0), and a typed character is handed out by one
            ' read only.
            Assert.Equal(ChrW(0), m.Keyboard.InKey())
            m.Type("5"c)
            Assert.Equal("5"c, m.Keyboard.InKey())
            Assert.Equal(ChrW(0), m.Keyboard.InKey())
        End Using
    End Sub

    <Fact>
    Public Sub RaceRobotCompletesALapAndHumanDrivesOnGas()
        Using m = TestMachine.Machine()
            Dim robot = TestMachine.NewCar()
            robot.SetRobot("Papenna", 50, 10, 32)
            robot.PrepareStart(1)
            Dim tick As Integer
            DrawCircuit("GPNET.01Varignano.wmf")
            ' At most 400 ticks, leaving on the first counted lap, after which the count must be
            ' exactly one.
            For tick = 1 To 400
                robot.DoMove(m, tick)
                DrawCircuit("GPNET.01Varignano.wmf")
                robot.Draw()
                If robot.GiriCompiuti > 0 Then Exit For
            Next
            Assert.Equal(1, robot.GiriCompiuti)

            Dim human = TestMachine.NewHuman()
            human.PrepareStart(0)
            Dim startY As Integer = human.PosY
            m.Press(Keys.Up)
            For tick = 1 To 5
                human.DoMove(m, tick)
            Next
            ' The asserted 15 equals 1+2+3+4+5: the speeds after each tick if every tick adds one
            ' to the speed and then moves by it.
            Assert.Equal(5, human.Velocity)
            Assert.Equal(startY - 15, human.PosY)
        End Using
    End Sub

    <Fact>
    Public Sub PauseWaitsForSpaceThenRedrawsTheCircuit()
        ' A Windows Forms timer ticks on this thread only while messages are pumped, so the keys
        ' arrive only if PauseGame pumps messages while it waits.
        Using m = TestMachine.Machine(), keyTimer As New Timer()
            DrawCircuit("GPNET.01Varignano.wmf")
            Dim ticks, redWhilePaused As Integer
            Dim pressed As Boolean
            keyTimer.Interval = 20
            AddHandler keyTimer.Tick,
                Sub()
                    ticks += 1
                    If ticks = 5 Then
                        ' About 100 ms into the pause, the band y 200 to 270 must already hold red
                        ' pixels.
                        redWhilePaused = m.CountColor(0, 200, 639, 270, DOSScreen.DOSColor.RED)
                        pressed = True
                        ' Both the key-down state and the typed character are sent, so the pause
                        ' ends whichever of them it reads.
                        m.Press(Keys.Space)
                        m.Type(" "c)
                    ElseIf ticks = 10 Then
                        m.Release(Keys.Space)
                    End If
                End Sub
            keyTimer.Start()
            PauseGame(m)
            Assert.True(pressed)
            Assert.True(redWhilePaused > 0)
            ' Afterwards no red is left in that band, so the circuit was drawn over it.
            Assert.Equal(0, m.CountColor(0, 200, 639, 270, DOSScreen.DOSColor.RED))
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheWindowEndsARunningOrPausedRace()
        Dim rescued As Boolean
        Using m = TestMachine.Machine(), closer As New Timer()
            DrawCircuit("GPNET.01Varignano.wmf")
            ' Should the pause outlive the window, whose key events are gone, SPACE is marked as
            ' pressed from another thread after 3 s.
            Dim pressedKeys = CType(GetType(DOSKeyboard).GetField("keyCodeArray", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(m.Keyboard), Boolean())
            ' With Timeout.Infinite as period the callback runs at most once, 3000 ms in, and
            ' leaving the Using disposes the timer once PauseGame returns.
            Using rescue As New Threading.Timer(Sub(state)
                                                    rescued = True
                                                    pressedKeys(DOSKeyboard.ScanCode.KEYSPACE) = True
                                                End Sub, Nothing, 3000, Threading.Timeout.Infinite)
                closer.Interval = 100
                AddHandler closer.Tick, Sub()
                                            closer.Stop()
                                            m.Close()
                                        End Sub
                closer.Start()
                m.Focus()
                ' RUNNING is raised so the pause is entered as in a race, then lowered so the
                ' shared flag does not carry into other tests.
                RUNNING = True
                PauseGame(m)
                RUNNING = False
            End Using
        End Using
        ' True here would mean the pause ended only through the injected SPACE, not through the
        ' closed window.
        Assert.False(rescued)
    End Sub

    <Fact>
    Public Sub PodiumRanksByLapsThenTimeAndFindsEveryImage()
        Using m = TestMachine.Machine()
            Dim early = TestMachine.NewHuman(), late = TestMachine.NewHuman(), noLap = TestMachine.NewHuman()
            For Each c In {early, late, noLap}
                c.Place(44, 300, 90, 20)
            Next
            ' Both cross the line, and only the last argument, 7 for late and 3 for early, tells
            ' them apart; noLap never moves and keeps zero laps.
            late.Move(False, False, False, False, 7)
            early.Move(False, False, False, False, 3)
            ' carArrivalsComparer is private and Shared in MainModule, so it is reached by
            ' reflection.
            Dim compare = CType([Delegate].CreateDelegate(GetType(Comparison(Of Car)),
                GetType(MainModule).GetMethod("carArrivalsComparer", BindingFlags.NonPublic Or BindingFlags.Static)), Comparison(Of Car))
            Dim arrivals() As Car = {noLap, late, early}
            Array.Sort(arrivals, compare)
            Assert.Equal({early, late, noLap}, arrivals)

            For Each driver In {"Ceccot", "Papenna", "MacMerd", "Guidoni", "Pietroni", "Masolin"}
                ' Portraits are named by the first three letters in capitals, so "Ceccot" gives
                ' "CEC.BMP"; the Bitmap constructor throws if such a resource is absent.
                m.Screen.PutImage(0, 0, New Bitmap(GetType(MainModule), driver.Substring(0, 3).ToUpper() + ".BMP"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub SeasonCircuitsDrawRoadAtTheLineAndWallsInTheIsland()
        Using m = TestMachine.Machine()
            For Each circuit In CircuitNames
                DrawCircuit("GPNET." + circuit + ".wmf")
                ' Every circuit must show road at x=44 on line YTrag (288) and wall colour at the
                ' centre 320,240.
                Assert.Equal(DOSScreen.DOSColor.BLACK, m.Screen.GetPoint(44, Car.YTrag))
                Assert.Equal(DOSScreen.DOSColor.DARKGRAY, m.Screen.GetPoint(320, 240))
            Next
        End Using
    End Sub
End Class
