' Runs the whole game from one Main: it asks for one or two human players and a number of
' computer-driven cars, builds the car array, then plays twelve races in turn on circuits loaded
' from embedded metafile resources. Each race shows a start screen and a three-step light
' sequence, then loops once per timer tick. Each pass moves every car, swaps heading and speed of
' colliding pairs, redraws the circuit with cars and status rows, and checks whether the race has
' ended. DrawCircuit keeps the rendered circuit in a module field and renders again only when the
' name changes, so the per-frame redraw is a plain image copy. Car's shared fields must be set
' before any car is built or the circuit drawn, because DrawCircuit reads the assembly and screen
' from them.
Imports System.IO
Imports System.Drawing.Imaging

Module MainModule
    ''' <summary>
    ''' Highest valid index into the drivers array, not a count; it is overwritten once the player
    ''' choices are known.
    ''' </summary>
    Public MAXDRIVERINDEX As Integer = 1
    ''' <summary>
    ''' True only between the light sequence and the end of a race's main loop.
    ''' </summary>
    Public RUNNING As Boolean

    ''' <summary>
    ''' Windows Forms code, including the Application.DoEvents calls in PauseGame, needs a
    ''' single-threaded apartment.
    ''' </summary>
    <STAThread>
    Public Sub Main()

        Dim i, N As Integer
        Dim InputChar As Char
        Dim InputChoice As String
        Dim nHumans, nRobots As Integer

        Const Y0 As Integer = 288
        Const XMIN As Integer = 9
        Const XMAX As Integer = 80
        Dim DOSMachine As New DOSMachine()
        ' These shared Car settings come before any Car is created and before DrawCircuit runs,
        ' which takes the resource assembly and the target screen from CurrAssembly and
        ' BackScreen.
        Car.CurrAssembly = GetType(MainModule).Assembly
        Car.BackScreen = DOSMachine.Screen
        Car.BoundDOSColor = DOSScreen.DOSColor.DARKGRAY
        Car.RoadDOSColor = DOSScreen.DOSColor.BLACK
        Car.XMinTrag = XMIN
        Car.XMaxTrag = XMAX
        Car.YTrag = Y0

        DOSMachine.Title = "GP.NET un mito!"
        DOSMachine.Show()

        DOSMachine.Timer.SetTick(50)
        DOSMachine.Timer.Start()
        DOSMachine.Screen.BigMessage("Premere 1 o 2 per 1 o 2 giocatori", DOSScreen.DOSColor.RED)
        DOSMachine.Screen.Update()


        '  Chiede all'utente
        '  1 o 2 giocatori

        Do
            ' Waiting for a tick paces the key polling instead of spinning.
            DOSMachine.Timer.AwaitTick()
            InputChoice = DOSMachine.Keyboard.InKey()
            If DOSMachine.Keyboard.IsPressed(DOSKeyboard.ScanCode.KEYESC) Or Not DOSMachine.Visible Then
                DOSMachine.Timer.Stop()
                Exit Sub
            End If
        Loop While InputChoice <> "1" And InputChoice <> "2"

        ' The loop accepts only "1" or "2", so the conversion cannot fail here.
        nHumans = CInt(InputChoice)

        ' Waits until InKey returns something other than the chosen digit, so the same keypress is
        ' not read again as the answer to the next question.
        Do
            DOSMachine.Timer.AwaitTick()
        Loop While InputChoice = DOSMachine.Keyboard.InKey()

        DOSMachine.Screen.Cls()
        If nHumans = 1 Then
            DOSMachine.Screen.BigMessage("Numero di piloti automatici (0-5)", DOSScreen.DOSColor.RED)
        Else
            DOSMachine.Screen.BigMessage("Numero di piloti automatici (0-4)", DOSScreen.DOSColor.RED)
        End If
        DOSMachine.Screen.Update()

        '  Chiede all'utente
        '  numero di piloti automatici

        nRobots = -1

        ' nRobots stays at the sentinel -1 until an accepted digit arrives. One human allows 0-5
        ' robots and two humans allow 0-4, so the total never exceeds the six driver slots built
        ' below.
        Do
            DOSMachine.Timer.AwaitTick()
            InputChoice = DOSMachine.Keyboard.InKey()
            If nHumans = 1 Then
                If InputChoice = "0" Or InputChoice = "1" Or InputChoice = "2" Or InputChoice = "3" Or InputChoice = "4" Or InputChoice = "5" Then
                    nRobots = CInt(InputChoice)
                End If
            Else
                If InputChoice = "0" Or InputChoice = "1" Or InputChoice = "2" Or InputChoice = "3" Or InputChoice = "4" Then
                    nRobots = CInt(InputChoice)
                End If
            End If
            If DOSMachine.Keyboard.IsPressed(DOSKeyboard.ScanCode.KEYESC) Or Not DOSMachine.Visible Then
                DOSMachine.Timer.Stop()
                Exit Sub
            End If

        Loop While nRobots = -1

        Do
            DOSMachine.Timer.AwaitTick()
        Loop While InputChoice = DOSMachine.Keyboard.InKey()

        DOSMachine.Timer.Stop()

        ' Example: one human and three robots give 1 + 3 - 1 = 3, so cars use indices 0 to 3.
        MAXDRIVERINDEX = nHumans + nRobots - 1

        ' The VB bound is the upper index, so this array holds MAXDRIVERINDEX + 1 cars.
        Dim drivers(MAXDRIVERINDEX) As Car

        ' Slot 0 is always a human on the arrow keys.
        drivers(0) = New Car("GPNET.CARB.BMP", DOSScreen.DOSColor.RED)
        drivers(0).SetHuman("Ceccot", DOSKeyboard.ScanCode.KEYUP, DOSKeyboard.ScanCode.KEYDOWN, DOSKeyboard.ScanCode.KEYLEFT, DOSKeyboard.ScanCode.KEYRIGHT)

        ' Slot 1 is a human on W/S/A/D only with two players; otherwise it is a robot. Each later
        ' slot exists only if MAXDRIVERINDEX passes the previous index, so one human with no
        ' robots builds only slot 0.
        If MAXDRIVERINDEX > 0 Then
            drivers(1) = New Car("GPNET.CARB.BMP", DOSScreen.DOSColor.BLUE)
            If nHumans = 2 Then
                drivers(1).SetHuman("Papenna", DOSKeyboard.ScanCode.KEYW, DOSKeyboard.ScanCode.KEYS, DOSKeyboard.ScanCode.KEYA, DOSKeyboard.ScanCode.KEYD)
            Else
                drivers(1).SetRobot("Papenna", 50, 10, 32)
            End If
        End If

        If MAXDRIVERINDEX > 1 Then
            drivers(2) = New Car("GPNET.CARB.BMP", DOSScreen.DOSColor.GREEN)
            drivers(2).SetRobot("MacMerd", 45, 8, 32)
        End If

        If MAXDRIVERINDEX > 2 Then
            drivers(3) = New Car("GPNET.CARB.BMP", DOSScreen.DOSColor.YELLOW)
            drivers(3).SetRobot("Guidoni", 42, 9, 32)
        End If

        If MAXDRIVERINDEX > 3 Then
            drivers(4) = New Car("GPNET.CARB.BMP", DOSScreen.DOSColor.DARKGREEN)
            drivers(4).SetRobot("Pietroni", 37, 7, 32)
        End If

        If MAXDRIVERINDEX > 4 Then
            drivers(5) = New Car("GPNET.CARB.BMP", DOSScreen.DOSColor.CYAN)
            drivers(5).SetRobot("Masolin", 36, 8, 32)
        End If

        ' Both arrays have twelve entries, indices 0 to 11, one per race.
        Dim circuitNames(11), circuitFiles(11) As String

        circuitNames(0) = "Varignano"
        circuitNames(1) = "Corsanico"
        circuitNames(2) = "Lagomare"
        circuitNames(3) = "Binetto"
        circuitNames(4) = "Terminetto"
        circuitNames(5) = "SanRossore"
        circuitNames(6) = "Monteggiori"
        circuitNames(7) = "Cinquale"
        circuitNames(8) = "Estoril"
        circuitNames(9) = "Dandolo"
        circuitNames(10) = "GattoNero"
        circuitNames(11) = "Ponente"

        ' File names are manifest resource names: prefix, two-digit race number, circuit name and
        ' extension, e.g. index 9 gives "GPNET.10" followed by circuitNames(9) and ".wmf".
        circuitFiles(0) = "GPNET.01" + circuitNames(0) + ".wmf"
        circuitFiles(1) = "GPNET.02" + circuitNames(1) + ".wmf"
        circuitFiles(2) = "GPNET.03" + circuitNames(2) + ".wmf"
        circuitFiles(3) = "GPNET.04" + circuitNames(3) + ".wmf"
        circuitFiles(4) = "GPNET.05" + circuitNames(4) + ".wmf"
        circuitFiles(5) = "GPNET.06" + circuitNames(5) + ".wmf"
        circuitFiles(6) = "GPNET.07" + circuitNames(6) + ".wmf"
        circuitFiles(7) = "GPNET.08" + circuitNames(7) + ".wmf"
        circuitFiles(8) = "GPNET.09" + circuitNames(8) + ".wmf"
        circuitFiles(9) = "GPNET.10" + circuitNames(9) + ".wmf"
        circuitFiles(10) = "GPNET.11" + circuitNames(10) + ".wmf"
        circuitFiles(11) = "GPNET.12" + circuitNames(11) + ".wmf"

        For i = 0 To 11
            '--- Nuova GARA-----------------------------------------
            DOSMachine.Title = "GP.NET - " + circuitNames(i)
            For N = 0 To MAXDRIVERINDEX
                ' Each car gets its own array index when the race starts.
                drivers(N).PrepareStart(N)
            Next

            DOSMachine.Screen.Cls()

            DrawCircuit(circuitFiles(i))
            For N = 0 To MAXDRIVERINDEX
                drivers(N).Draw()
            Next N
            ' Row offsets are counted from the screen bottom: -2 puts the first human's status one
            ' row above the second human's at -1.
            PrintStatus(DOSMachine.Screen, drivers(0), -2)
            If nHumans = 2 Then PrintStatus(DOSMachine.Screen, drivers(1), -1)

            DOSMachine.Screen.BigMessage("Press ENTER to start", DOSScreen.DOSColor.RED)
            DOSMachine.Screen.Update()

            ' Attende che l'utente prema ENTER per dare il via -- - - - - - - - -

            DOSMachine.Timer.SetTick(50)
            DOSMachine.Timer.Start()

            ' First waits for ESC to be released, so an ESC still held from an earlier screen does
            ' not skip this race at once.
            Do
                DOSMachine.Timer.AwaitTick()
            Loop While DOSMachine.Keyboard.IsPressed(DOSKeyboard.ScanCode.KEYESC)

            Do
                DOSMachine.Timer.AwaitTick()
                ' ESC here skips the race entirely and goes to the next circuit.
                If DOSMachine.Keyboard.IsPressed(DOSKeyboard.ScanCode.KEYESC) Then GoTo NextRace
            Loop Until DOSMachine.Keyboard.IsPressed(DOSKeyboard.ScanCode.KEYENTER) Or Not DOSMachine.Visible

            '  Prepara la partenza

            DrawCircuit(circuitFiles(i))
            For N = 0 To MAXDRIVERINDEX
                drivers(N).Draw()
            Next N
            PrintStatus(DOSMachine.Screen, drivers(0), -2)
            If nHumans = 2 Then PrintStatus(DOSMachine.Screen, drivers(1), -1)

            DisplaySem(DOSMachine)

            RUNNING = True
            Dim FlagWind, circuitcompleted As Boolean
            Dim TimeEndRace As DateTime
            Dim nTick As Integer

            '  Ciclo principale GARA --------------------------------------------------------------------------------------

            Dim iCar, newAngle, newSpeed As Integer
            circuitcompleted = False
            nTick = 0
            Do
                ' nTick counts frames from the start of this race and is passed to every car's
                ' move.
                nTick += 1
                For N = 0 To MAXDRIVERINDEX
                    ' The lap count before the move is kept so a completed lap is detected by
                    ' comparing it after DoMove.
                    Dim giricompiuti As Integer = drivers(N).GiriCompiuti
                    drivers(N).DoMove(DOSMachine, nTick)
                    If giricompiuti < drivers(N).GiriCompiuti Then
                        ' The first car to reach 7 laps finishes and starts the end phase; after
                        ' that, any car that completes a lap is marked arrived. In both cases Exit
                        ' For leaves the loop, so cars later in the array skip their move on that
                        ' tick.
                        If drivers(N).GiriCompiuti = 7 OrElse circuitcompleted Then
                            drivers(N).IsArrived = True
                            If circuitcompleted Then Exit For
                            TimeEndRace = Now()
                            circuitcompleted = True
                            Exit For
                        End If
                    End If
                Next N

                ' Each unordered pair is tested once (iCar always above N); on contact the two
                ' cars exchange angle and velocity, with -1 passed for both coordinates.
                For N = 0 To MAXDRIVERINDEX - 1
                    For iCar = N + 1 To MAXDRIVERINDEX
                        If drivers(N).HitTest(drivers(iCar)) Then
                            newSpeed = drivers(N).Velocity
                            newAngle = drivers(N).Angle
                            drivers(N).Place(-1, -1, drivers(iCar).Angle, drivers(iCar).Velocity)
                            drivers(iCar).Place(-1, -1, newAngle, newSpeed)
                        End If
                    Next
                Next N


                '  Ridisegna -- OK
                DrawCircuit(circuitFiles(i))
                For N = 0 To MAXDRIVERINDEX
                    drivers(N).Draw()
                Next N
                PrintStatus(DOSMachine.Screen, drivers(0), -2)
                If nHumans = 2 Then PrintStatus(DOSMachine.Screen, drivers(1), -1)


                ' Controlla se e' finita la GARA

                If circuitcompleted Then
                    ' Toggling each frame alternates between the two flag images.
                    FlagWind = Not FlagWind
                    DisplayBan(DOSMachine, FlagWind)
                End If
                DOSMachine.Screen.Update()


                DOSMachine.Timer.AwaitTick()
                If circuitcompleted Then
                    ' The race ends 60 seconds after the first finisher, even if some cars never
                    ' arrive.
                    If TimeEndRace.AddSeconds(60) < Now() Then Exit Do
                End If

                ' If no car is unfinished the For runs to completion and N ends at MAXDRIVERINDEX
                ' + 1, which the next test uses to leave the race once every car has arrived.
                For N = 0 To MAXDRIVERINDEX
                    If Not drivers(N).IsArrived Then Exit For
                Next
                If N > MAXDRIVERINDEX Then Exit Do

                InputChar = DOSMachine.Keyboard.InKey()
                If InputChar = " "c Then
                    PauseGame(DOSMachine)
                End If

            Loop While DOSMachine.Visible And InputChar <> Chr(DOSKeyboard.ScanCode.KEYESC)

            RUNNING = False

            '  Fine GARA


            ' Copy array and sort by arrival

            Dim arrivals(MAXDRIVERINDEX) As GPNET.Car
            ' A copy is sorted so drivers keeps its order, which ties each slot to its controls
            ' and color in later races.
            Array.Copy(drivers, arrivals, MAXDRIVERINDEX + 1)
            Array.Sort(arrivals, AddressOf carArrivalsComparer)
            Dim xpodio, ypodio As Integer
            Dim namepodio As String
            Dim carmetapo As Bitmap
            If circuitcompleted Then
                ' Math.Min keeps the podium to the top three, or fewer when there are fewer cars.
                ' Places step 150 right and 50 down: (50,150), (200,200), (350,250).
                For iCar0 = 0 To Math.Min(2, MAXDRIVERINDEX)
                    xpodio = 50 + 150 * (iCar0)
                    ypodio = 150 + 50 * (iCar0)
                    ' The podium image is a resource named from the first three letters of the
                    ' driver's name in upper case plus ".BMP".
                    namepodio = arrivals(iCar0).DriverName.Substring(0, 3).ToUpper()
                    carmetapo = New Bitmap(GetType(MainModule), namepodio + ".BMP")
                    DOSMachine.Screen.PutImage(xpodio, ypodio, carmetapo)
                    carmetapo.Dispose()
                Next
                DOSMachine.Screen.BigMessage("Press ESC to exit, ENTER to continue", DOSScreen.DOSColor.RED)
                DOSMachine.Screen.Update()

                Do
                    DOSMachine.Timer.AwaitTick()
                Loop While DOSMachine.Keyboard.IsPressed(DOSKeyboard.ScanCode.KEYESC)

                Do
                    DOSMachine.Timer.AwaitTick()
                    ' ESC here leaves the race loop, and with it Main.
                    If DOSMachine.Keyboard.IsPressed(DOSKeyboard.ScanCode.KEYESC) Then Exit For
                Loop Until DOSMachine.Keyboard.IsPressed(DOSKeyboard.ScanCode.KEYENTER) Or Not DOSMachine.Visible
                ' The ENTER still held is cleared, so it does not also start the next race at once.
                DOSMachine.Keyboard.ResetKey(DOSKeyboard.ScanCode.KEYENTER)
            End If
NextRace:
            DOSMachine.Timer.Stop()
            ' Closing the window ends the game instead of moving to the next circuit.
            If Not DOSMachine.Visible Then Exit Sub

        Next i

    End Sub

    ''' <summary>
    ''' Orders cars for the podium: more laps first, then the smaller UltimoTempo first. If both
    ''' match no Return is reached, so the function yields the Integer default 0 and the cars count
    ''' as equal.
    ''' </summary>
    Private Function carArrivalsComparer(ByVal car1 As Car, ByVal car2 As Car) As Integer
        If car1.GiriCompiuti > car2.GiriCompiuti Then Return -1
        If car1.GiriCompiuti < car2.GiriCompiuti Then Return 1
        If car1.UltimoTempo < car2.UltimoTempo Then Return -1
        If car1.UltimoTempo > car2.UltimoTempo Then Return 1
    End Function

    Private Sub PrintStatus(ByVal screen As DOSScreen, ByVal car0 As GPNET.Car, ByVal nrow As Integer)
        ' The vertical position counts back from Height in 16-pixel rows, and the three fields sit
        ' at horizontal offsets 0, 312 and 472.
        screen.SetLocateHiPrec((screen.Height) + nrow * 16, 0)
        screen.Print("Giri: " & car0.GiriCompiuti, True)
        screen.SetLocateHiPrec((screen.Height) + nrow * 16, 312)
        screen.Print("Vel.: " & car0.Velocity, True)
        screen.SetLocateHiPrec((screen.Height) + nrow * 16, 472)
        screen.Print("Ang.: " & car0.Angle, True)
    End Sub

    ''' <summary>
    ''' Shows three light images one second apart at the same place, holding the start for three
    ''' seconds before the race loop begins; the bitmaps are disposed only after the last wait.
    ''' </summary>
    Private Sub DisplaySem(ByVal dos As DOSMachine)
        Dim carsem1 As Bitmap = New Bitmap(GetType(MainModule), "SEM1.BMP")
        Dim carsem2 As Bitmap = New Bitmap(GetType(MainModule), "SEM2.BMP")
        Dim carsem3 As Bitmap = New Bitmap(GetType(MainModule), "SEM3.BMP")
        dos.Screen.PutImage(80, 280, carsem1)
        dos.Screen.Update()
        dos.Timer.AwaitSeconds(1.0R)
        dos.Screen.PutImage(80, 280, carsem2)
        dos.Screen.Update()
        dos.Timer.AwaitSeconds(1.0R)
        dos.Screen.PutImage(80, 280, carsem3)
        dos.Screen.Update()
        dos.Timer.AwaitSeconds(1.0R)
        carsem1.Dispose() : carsem2.Dispose() : carsem3.Dispose()
    End Sub


    Private Sub DisplayBan(ByVal dos As DOSMachine, ByVal flagwind As Boolean)
        Dim cname As String
        Dim carbandiera As Bitmap

        ' Chooses between the two flag images from the flag toggled each frame in Main.
        If flagwind Then cname = "BAND0.BMP" Else cname = "BAND1.BMP"
        carbandiera = New Bitmap(GetType(MainModule), cname)
        dos.Screen.PutImage(80, 280, carbandiera)
        carbandiera.Dispose()
    End Sub


    ''' <summary>
    ''' Cached render of the current circuit, sized like the back screen; DrawCircuit disposes the
    ''' old one before replacing it.
    ''' </summary>
    Private CircuitoBitmap As Bitmap = Nothing

    '**************************************************************************************************

    Public Sub DrawCircuit(Optional ByVal circuitName As String = "")
        ' Static keeps the last rendered name between calls; an empty argument redraws that
        ' circuit, as PauseGame does to remove its message.
        Static circuitNameDrawn As String = ""
        If circuitName = "" Then circuitName = circuitNameDrawn

        ' The metafile is read and rendered only when the circuit changes, so per-frame calls just
        ' copy CircuitoBitmap.
        If circuitName <> circuitNameDrawn Then
            Dim circuitStream As Stream = Car.CurrAssembly.GetManifestResourceStream(circuitName)
            Dim circuitMetafile As New Metafile(circuitStream)
            If Not IsNothing(CircuitoBitmap) Then CircuitoBitmap.Dispose()
            ' A clone of the back screen gives a canvas of the screen's size, and the metafile is
            ' stretched to fill it.
            CircuitoBitmap = Car.BackScreen.BitmapClone
            Dim gr As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(CircuitoBitmap)
            gr.DrawImage(circuitMetafile, 0, 0, CircuitoBitmap.Width, CircuitoBitmap.Height)
            circuitMetafile.Dispose()
            circuitStream.Dispose()
            gr.Dispose()
            circuitNameDrawn = circuitName
        End If
        Car.BackScreen.PutImage(0, 0, CircuitoBitmap)
    End Sub


    Public Sub PauseGame(ByVal DOS As DOSMachine)
        DOS.Screen.BigMessage("Game paused. Press SPACE to resume.", DOSScreen.DOSColor.RED)
        ' Pause waits for SPACE to be released, then pressed, then for InKey to stop returning it.
        ' Otherwise the resuming press would pause the game again on the next frame. DoEvents
        ' keeps the window responsive while the timer is not used. Closing the window ends the wait
        ' for SPACE, as it ends the game's other waits.
        Do : Application.DoEvents() : System.Threading.Thread.Sleep(10) : Loop While DOS.Keyboard.IsPressed(DOSKeyboard.ScanCode.KEYSPACE)
        ' This wait also ends if the window is closed, so the game can shut down while paused.
        Do : Application.DoEvents() : System.Threading.Thread.Sleep(10) : Loop While Not DOS.Keyboard.IsPressed(DOSKeyboard.ScanCode.KEYSPACE) And DOS.Visible
        Do : Application.DoEvents() : System.Threading.Thread.Sleep(10) : Loop While DOS.Keyboard.InKey() = " "c
        DrawCircuit()
    End Sub

End Module
