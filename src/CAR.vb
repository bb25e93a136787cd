' Builds a car sprite from an embedded bitmap resource by pre-rendering it in 48 rotations. It
' then moves, clips, draws and lap-counts that sprite on a shared DOSScreen. The shared fields
' (assembly, screen, boundary colour, finish-line coordinates, road colour) must be assigned
' before any Car is constructed, because the constructor checks or uses them. For each race a
' caller picks SetHuman or SetRobot, calls PrepareStart with a grid slot, then calls DoMove and
' Draw on each tick. DoMove either reads the keyboard or runs AutomaticMove, and both paths end in
' Move, which alone commits position, speed and lap count.
Option Explicit On 
Option Strict On

Imports System
Imports System.Drawing
Imports System.IO
Imports System.Reflection

Friend Class Car
Implements IDisposable

  ' Pre-calcolo dei seni e coseni associati ad ogni angolo
  Public Shared CurrAssembly As Assembly
  Public Shared BackScreen As DOSScreen
  Public Shared BoundDOSColor As DOSScreen.DOSColor
  Public Shared XMinTrag As Integer
  Public Shared XMaxTrag As Integer
  Public Shared YTrag As Integer
  Public Shared RoadDOSColor As DOSScreen.DOSColor
  ''' <summary>
  ''' Lookup tables indexed by heading step, where step i is i*360/48 degrees, so each step is 7.5
  ''' degrees clockwise on screen.
  ''' </summary>
  Private Shared preloadSin(NUMANGLES - 1) As Double
  Private Shared preloadCos(NUMANGLES - 1) As Double
  ''' <summary>
  ''' Snaps near-exact results to 0, 1 or -1. For example, cos of step 12 (90 degrees) becomes
  ''' exactly 0 instead of a tiny residue, so axis-aligned moves add no drift to CurrX or CurrY.
  ''' </summary>
  Shared Sub New()
    Dim angle As Double
    For idx As Integer = 0 To NUMANGLES - 1
      angle = idx * 2 * Math.PI / NUMANGLES
      preloadSin(idx) = Math.Sin(angle)
      preloadCos(idx) = Math.Cos(angle)
      If Math.Abs(preloadSin(idx)) < 0.000001 Then
        preloadSin(idx) = 0
      End If
      If Math.Abs(preloadSin(idx) - 1) < 0.000001 Then
        preloadSin(idx) = 1
      End If
      If Math.Abs(preloadSin(idx) + 1) < 0.000001 Then
        preloadSin(idx) = -1
      End If
      If Math.Abs(preloadCos(idx)) < 0.000001 Then
        preloadCos(idx) = 0
      End If
      If Math.Abs(preloadCos(idx) - 1) < 0.000001 Then
        preloadCos(idx) = 1
      End If
      If Math.Abs(preloadCos(idx) + 1) < 0.000001 Then
        preloadCos(idx) = -1
      End If
    Next
  End Sub

  Public Sub New(ByVal BitmapResourcename As String, ByVal colr As DOSScreen.DOSColor)
    If IsNothing(CurrAssembly) Then
      Throw (New NullReferenceException("Impostare CurrAssembly prima di istanziare un oggetto Car."))
    End If
    ' GDI+ needs the source stream to stay open while the bitmap is in use, which is why the
    ' bitmap is disposed before its stream.
    Dim mystream As IO.Stream = CurrAssembly.GetManifestResourceStream(BitmapResourcename)
    Dim bmp As New Bitmap(mystream)
    InitFromBmp(bmp, colr)
    bmp.Dispose()
    mystream.Dispose()
  End Sub

  ''' <summary>
  ''' Uses BackScreen.BackColor as the transparent key, so BackScreen must already be set. The
  ''' NullReferenceExceptions here signal unmet setup rather than a real null dereference.
  ''' </summary>
  Private Sub InitFromBmp(ByVal bmp As Bitmap, ByVal colr As DOSScreen.DOSColor)
    If IsNothing(BackScreen) Then
      Throw (New NullReferenceException("Impostare BackScreen prima di istanziare un oggetto Car."))
    End If
    If BoundDOSColor = DOSScreen.DOSColor.BLACK Then
      Throw (New NullReferenceException("Impostare BoundDOSColor diverso da DOSColor.BLACK prima di istanziare un oggetto Car."))
    End If
    Dim newang As Integer
    bmp.MakeTransparent(BackScreen.BackColor)
    Dim sinval, cosval, relx, rely As Double
    ' Centre in pixel coordinates: a width of 16 gives 7.5, the midpoint between pixels 7 and 8.
    Dim w2 As Double = bmp.Width / 2 - 0.5
    Dim h2 As Double = bmp.Height / 2 - 0.5
    Dim px, py As Integer
    Dim newpx, newpy As Double
    Dim tmppixel As Color
    For aidx As Integer = 0 To NUMANGLES - 1
      ' Each destination pixel samples the source rotated by the opposite angle, so every output
      ' pixel gets a value. With aidx 12 the table index is 36 (270 degrees); aidx 0 maps to 48,
      ' which wraps to 0.
      newang = NUMANGLES - aidx
      If newang = NUMANGLES Then
        newang = 0
      End If
      sinval = preloadSin(newang)
      cosval = preloadCos(newang)
      ' Cloning gives a canvas the same size as the source, so every rotation shares one size. The
      ' loops below overwrite every pixel of it.
      ImageArray(aidx) = CType(bmp.Clone(), Bitmap)
      For x As Integer = 0 To bmp.Width - 1
        For y As Integer = 0 To bmp.Height - 1
          relx = x - w2
          rely = y - h2
          newpx = relx * cosval - rely * sinval
          newpy = relx * sinval + rely * cosval
          ' CType rounds to the nearest integer, with halves going to the even value.
          px = CType(newpx + w2, Integer)
          py = CType(newpy + h2, Integer)
          If 0 <= px AndAlso px < bmp.Width AndAlso 0 <= py AndAlso py < bmp.Height Then
            tmppixel = bmp.GetPixel(px, py)
            ' White pixels are the paint area and are recoloured with this car's colour.
            If DOSScreen.CDOSColor(tmppixel) = DOSScreen.DOSColor.WHITE Then
              tmppixel = DOSScreen.CWinColor(colr)
            End If
            ImageArray(aidx).SetPixel(x, y, tmppixel)
          Else
            ImageArray(aidx).SetPixel(x, y, BackScreen.BackColor)
          End If
        Next
      Next
      ImageArray(aidx).MakeTransparent(BackScreen.BackColor)
    Next
    CurrVel = 0
    CurrAng = 0
    CurrX = 0
    CurrY = 0
    MyDOSColor = colr
  End Sub

  ' Immagini rappresentanti le macchine
  Private ImageArray(NUMANGLES - 1) As Bitmap

  ' Distrugge bitmaps contenute in ImageArray
  ' Liberando quindi memoria non gestita
  Public Sub Dispose() Implements IDisposable.Dispose
    For Each bmap As Bitmap In ImageArray
      bmap.Dispose()
    Next
  End Sub

  ' Variabili per la gestione dei movimenti
  Private CurrAng, CurrVel As Integer       'Abbiamo CurrAng*360/NUMANGOLI
  ''' <summary>
  ''' Top-left corner of the current image, kept as Double so fractional steps accumulate between
  ''' ticks.
  ''' </summary>
  Private CurrX, CurrY As Double
  Private Const MAXVELOCITY As Integer = 32
  ''' <summary>
  ''' Sizes the trig tables and ImageArray, so changing it changes both the angular resolution and
  ''' the memory used.
  ''' </summary>
  Private Const NUMANGLES As Integer = 48
  Private debugmode As Boolean

  Private MyDOSColor As DOSScreen.DOSColor

  'Attributi per la parte di Intelligenza Artificiale
  Private MyDriverName As String
  Private IsHuman As Boolean
  Private MyAcuita As Integer
  Private MyPrudenza As Integer
  Private MyOriginalMaxVel As Integer
  Private MyMaxVel As Integer
  Private GasKey As DOSKeyboard.ScanCode
  Private BrakeKey As DOSKeyboard.ScanCode
  Private LeftKey As DOSKeyboard.ScanCode
  Private RightKey As DOSKeyboard.ScanCode
  'Variabili per gestire i giri in pista
  Private NumGiri As Integer
  ''' <summary>
  ''' Tick at which the last lap was counted.
  ''' </summary>
  Private LastTime As Integer
  Private Arrived As Boolean

  Public Sub SetHuman(ByVal drvname As String, _
                      ByVal gask As DOSKeyboard.ScanCode, _
                      ByVal brakek As DOSKeyboard.ScanCode, _
                      ByVal leftk As DOSKeyboard.ScanCode, _
                      ByVal rightk As DOSKeyboard.ScanCode)
    IsHuman = True
    MyDriverName = drvname
    GasKey = gask
    BrakeKey = brakek
    LeftKey = leftk
    RightKey = rightk
  End Sub

  ''' <summary>
  ''' MyOriginalMaxVel only reaches MyMaxVel in PrepareStart, so this must be called before
  ''' PrepareStart.
  ''' </summary>
  Public Sub SetRobot(ByVal drvname As String, ByVal acui As Integer, ByVal prud As Integer, ByVal maxv As Integer)
    IsHuman = False
    MyDriverName = drvname
    MyAcuita = acui
    MyPrudenza = prud
    MyOriginalMaxVel = maxv
  End Sub

  Public ReadOnly Property DriverName() As String
    Get
      DriverName = MyDriverName
    End Get
  End Property

  ' Eseguita prima di ogni gara...
  Public Sub PrepareStart(ByVal gridpos As Integer)
    MyMaxVel = MyOriginalMaxVel
    ' NumGiri starts at -1 because the grid lies below the finish line. The first upward crossing
    ' therefore only brings it to 0, and GiriCompiuti hides the -1.
    NumGiri = -1 : LastTime = 0 : Arrived = False
    Dim posx, posy As Integer
    If gridpos Mod 2 = 0 Then
      ' Even slots sit left of centre and odd slots right, with two cars per row and every other
      ' row shifted right by one car width. For example, slot 0 is at centre-Width, slot 1 at
      ' centre+Width, and slot 2 at centre, two car heights lower.
      posx = (XMinTrag + XMaxTrag) \ 2 - Width + ((gridpos \ 2) Mod 2) * Width
    Else
      posx = (XMinTrag + XMaxTrag) \ 2 + Width + ((gridpos \ 2) Mod 2) * Width
    End If
    posy = YTrag + 2 + (gridpos \ 2) * 2 * Height
    ' 90 degrees points up the screen, so the car leaves the grid toward YTrag.
    Place(posx, posy, 90, 0)
  End Sub


  ''' <summary>
  ''' An argument of -1 or out of range leaves that value unchanged. The angle is applied first, so
  ''' the position offset uses the new heading.
  ''' </summary>
  Public Sub Place(Optional ByVal musox As Integer = -1, _
                   Optional ByVal musoy As Integer = -1, _
                   Optional ByVal ang As Integer = -1, _
                   Optional ByVal vel As Integer = -1)
    If 0 <= ang AndAlso ang < 360 Then
      If ang = 0 Then
        CurrAng = 0
      Else
        ' Converts counter-clockwise degrees to a clockwise step index, truncating. For example,
        ' 90 gives 36 and 100 gives 34.
        CurrAng = (360 - ang) * NUMANGLES \ 360
      End If
    End If
    If 0 <= vel AndAlso vel <= MAXVELOCITY Then
      CurrVel = vel
    End If
    If 0 <= musox AndAlso musox < BackScreen.Width AndAlso 0 <= musoy AndAlso musoy < BackScreen.Height Then
      'Calcola skippatura dovuta alla rotazione
      Dim tmpsk As Double = musox - preloadCos(CurrAng) * ImageArray(0).Width / 2
      CurrX = tmpsk - ImageArray(CurrAng).Width / 2
      tmpsk = musoy - preloadSin(CurrAng) * ImageArray(0).Width / 2
      CurrY = tmpsk - ImageArray(CurrAng).Height / 2
    End If
  End Sub

  Public Sub [Stop]()
    CurrVel = 0
  End Sub

  'Esegue il movimento relativo al tick corrente
  Public Sub DoMove(ByVal dosm As DOSMachine, ByVal nTick As Integer)
    ' Human cars read their four keys on each tick, while robots use their stored skill values and
    ' the current, possibly reduced, MyMaxVel.
    If IsHuman Then
      Dim acc, brk, lftkey, rgtkey As Boolean
      acc = dosm.Keyboard.IsPressed(GasKey)
      brk = dosm.Keyboard.IsPressed(BrakeKey)
      lftkey = dosm.Keyboard.IsPressed(LeftKey)
      rgtkey = dosm.Keyboard.IsPressed(RightKey)
      Move(acc, brk, lftkey, rgtkey, nTick)
    Else
      AutomaticMove(MyAcuita, MyPrudenza, MyMaxVel, nTick)
    End If
  End Sub

  Public Sub Move(ByVal isAcceleratorOn As Boolean, _
                  ByVal isBrakeOn As Boolean, _
                  ByVal isLeftOn As Boolean, _
                  ByVal isRightOn As Boolean, _
                  ByVal nTick As Integer)
    If isAcceleratorOn Then
      If CurrVel < MAXVELOCITY Then
        CurrVel += 1
      End If
    End If
    If isBrakeOn Then
      If 0 < CurrVel Then
        CurrVel -= 1
      End If
    End If
    If isLeftOn Then
      CurrAng = AddRotAngle(CurrAng, -1)
    End If
    If isRightOn Then
      CurrAng = AddRotAngle(CurrAng, +1)
    End If
    'border bounds is enforced from here
    Dim x As Double = CurrX + CurrVel * preloadCos(CurrAng)
    Dim y As Double = CurrY + CurrVel * preloadSin(CurrAng)
    If (x < 0) Then
      ' Scales the y movement by the fraction of the x movement that fits. For example, CurrX=2,
      ' x=-4 and a y move of 6 keep 2/6 of it, so the y move becomes 2.
      y = CurrY + (y - CurrY) * (CurrX * -1) / (x - CurrX)
      x = 0
      CurrVel = 0
    End If
    If (BackScreen.Width - 1) < (x + ImageArray(CurrAng).Width) Then
      y = CurrY + (y - CurrY) * ((BackScreen.Width - 1 - ImageArray(CurrAng).Width) - CurrX) / (x - CurrX)
      x = BackScreen.Width - 1 - ImageArray(CurrAng).Width
      CurrVel = 0
    End If
    If (y < 0) Then
      x = CurrX + (x - CurrX) * (CurrY * -1) / (y - CurrY)
      y = 0
      CurrVel = 0
    End If
    If (BackScreen.Height - 1) < (y + ImageArray(CurrAng).Height) Then
      x = CurrX + (x - CurrX) * ((BackScreen.Height - 1 - ImageArray(CurrAng).Height) - CurrY) / (y - CurrY)
      y = BackScreen.Height - 1 - ImageArray(CurrAng).Height
      CurrVel = 0
    End If
    'Incrementa ogni volta che la macchina passa per la linea di
    ' traguardo verso il centro del circuito e verso sinistra
    ' Aggiorna anche il numero di tick che ha impiegato
    If Not IsHuman AndAlso _
                  x >= (XMinTrag - Width) And x <= XMaxTrag And _
                  CurrY < YTrag And y >= YTrag Then
      'Evita il caso di una macchina che passa inversa alla linea di traguardo
      CurrAng = AddRotAngle(CurrAng, NUMANGLES \ 2)
      Exit Sub
    ElseIf x >= (XMinTrag - Width) And x <= XMaxTrag And _
      CurrY > YTrag And y <= YTrag Then
      NumGiri += 1
      LastTime = nTick
    End If
    CurrX = x : CurrY = y
    ' PosX and PosY give the nose position. Hitting the boundary colour at a speed above 5 stops
    ' the car, while slower cars may creep across it.
    If (BackScreen.GetPoint(PosX, PosY) = BoundDOSColor AndAlso (CurrVel > 5)) Then
      CurrVel = 0
    End If
  End Sub

  Public Function HitTest(ByVal car2 As Car) As Boolean
    If IsNothing(car2) Then
      HitTest = False : Exit Function
    End If
    ' Bounding-box overlap with a one-pixel inset, so boxes that share only an edge pixel do not
    ' collide.
    If CurrX < car2.CurrX + car2.Width - 1 AndAlso car2.CurrX < CurrX + Width - 1 AndAlso _
         CurrY < car2.CurrY + car2.Height - 1 AndAlso car2.CurrY < CurrY + Height - 1 Then
      HitTest = True
    Else
      HitTest = False
    End If
  End Function

  Public Sub Draw()
    BackScreen.PutImage(CType(CurrX, Integer), _
                       CType(CurrY, Integer), _
                       ImageArray(CurrAng))
  End Sub

  ' Velocità sullo schermo
  Public ReadOnly Property Velocity() As Integer
    Get
      Velocity = CurrVel
    End Get
  End Property

  ' Angolazione sullo schermo
  Public ReadOnly Property Angle() As Integer
    Get
      ' Step 0 is handled separately because the general formula would return 360. Step 36 gives
      ' (48-36)*360/48 = 90.
      If CurrAng = 0 Then
        Angle = CurrAng
      Else
        Angle = (NUMANGLES - CurrAng) * 360 \ NUMANGLES
      End If
    End Get
  End Property

  Public ReadOnly Property PosX() As Integer
    Get
      ' The nose is the image centre plus half the unrotated length along the heading.
      Dim tmpsk As Double = CurrX + ImageArray(CurrAng).Width / 2
      PosX = CType(tmpsk + preloadCos(CurrAng) * ImageArray(0).Width / 2, Integer)
    End Get
  End Property

  Public ReadOnly Property PosY() As Integer
    Get
      Dim tmpsk As Double = CurrY + ImageArray(CurrAng).Height / 2
      PosY = CType(tmpsk + preloadSin(CurrAng) * ImageArray(0).Width / 2, Integer)
    End Get
  End Property

  ''' <summary>
  ''' All rotations share the source size, so Width and Height do not change with the heading.
  ''' </summary>
  Public ReadOnly Property Width() As Integer
    Get
      Width = ImageArray(CurrAng).Width
    End Get
  End Property

  Public ReadOnly Property Height() As Integer
    Get
      Height = ImageArray(CurrAng).Height
    End Get
  End Property

  Public ReadOnly Property UltimoTempo() As Integer
    Get
      UltimoTempo = LastTime
    End Get
  End Property

  Public ReadOnly Property GiriCompiuti() As Integer
    Get
      If NumGiri < 0 Then
        GiriCompiuti = 0
      Else
        GiriCompiuti = NumGiri
      End If
    End Get
  End Property

  Public Property IsArrived() As Boolean
    Get
      IsArrived = Arrived
    End Get
    Set(ByVal Value As Boolean)
      Arrived = Value
    End Set
  End Property

  ''' <summary>
  ''' VB Mod keeps the sign of the dividend, so negative sums are lifted into range: 0-1 gives 47,
  ''' and 47+1 gives 0.
  ''' </summary>
  Private Shared Function AddRotAngle(ByVal angrot1 As Integer, ByVal angrot2 As Integer) As Integer
    Dim tempangle As Integer = angrot1 + angrot2
    tempangle = tempangle Mod NUMANGLES
    If tempangle < 0 Then
      tempangle += NUMANGLES
    End If
    Return tempangle
  End Function

  '4 PRINC. FUNZIONI (PER LE 3 DIREZIONI)
  '1: Sinistra (erod. esterno curve a destra)
  '2: Dritto
  '3: Destra (erod. interno curve a destra e rettilineo)

  ' Esegue uno spostamento automatico ad ogni tick
  Public Sub AutomaticMove(ByVal acuita As Integer, ByVal prudenza As Integer, ByVal maxvel As Integer, ByVal nTick As Integer)
    ' Casts three probe rays starting one step left, straight and one step right. Each ray also
    ' keeps bending further toward its own side. The ray that travels furthest before reaching the
    ' boundary colour picks the steering, and its free distance against prudenza*CurrVel picks
    ' accelerate, brake or coast.
    Dim dir As Integer
    Dim pru As Integer
    Dim turnleft As Boolean
    Dim turnright As Boolean
    Dim ang(2) As Integer
    Dim ipotx, ipoty As Integer
    Dim d As Integer
    Dim dx, dy As Double
    Dim curang As Integer
    Dim x, y As Double
    Dim myvel As Integer
    Dim idx, dist As Integer
    Dim startx, starty As Integer
    Dim accelx As Boolean

    myvel = Velocity
    pru = 0
    dir = 0
    dist = 0
    Dim minv As Integer
    ' Sets the bend interval for the rays. Below speed 8 the rays bend every 8 pixels; faster cars
    ' bend them less often, so they look along wider curves.
    If CurrVel < 8 Then
      minv = 8
    Else
      minv = CurrVel
    End If
    For idx = 0 To 2
      curang = AddRotAngle(CurrAng, idx - 1)
      d = 0 : dx = preloadCos(curang) : dy = preloadSin(curang)
      x = 0 : y = 0 : dist = 0
      'Strategia "Sempre Dritto" (nuova)
      Dim startfrom As Integer = 3
      startx = 0 : starty = 0
      While True
        ' True when the next 3-pixel step passes a multiple of minv. For example, with dist=6 and
        ' minv=8, 6 Mod 8 = 6 is greater than 9 Mod 8 = 1, so the ray turns one more step.
        If dist Mod minv > (dist + 3) Mod minv Then
          d = AddRotAngle(d, idx - 1)
          ipotx = AddRotAngle(curang, d)
          dx = preloadCos(ipotx)
          dy = preloadSin(ipotx)
        End If
        dist += 3
        x += dx * 3
        ' y is subtracted here and again in ipoty, so the probe moves in the same screen direction
        ' as Move.
        y -= dy * 3
        ipotx = CType(PosX + x, Integer)
        ipoty = CType(PosY - y, Integer)
        If BackScreen.GetSafePoint(ipotx, ipoty, BoundDOSColor) = BoundDOSColor Then
          Exit While
        End If
        If debugmode AndAlso Not (startx = 0) And Not (starty = 0) Then
          BackScreen.Line(startx, starty, ipotx, ipoty, CType(5 + idx, DOSScreen.DOSColor))
        End If
        startx = ipotx : starty = ipoty
        If dist > 80 And dist > CurrVel * acuita Then
          startfrom += 3
          Exit While
        End If
        startfrom += 3
      End While
      ' The score is 3 plus 3 for each clear step, so 3 means the first step already hit the
      ' boundary.
      ang(idx) = startfrom
    Next idx
    dir = 0
    ' Left must beat straight and match right; right must match straight and beat left.
    If (ang(0) >= ang(2) And ang(0) > ang(1)) Then
      dir = -1
      dist = ang(0)
    ElseIf (ang(2) >= ang(1) And ang(2) > ang(0)) Then
      dir = +1
      dist = ang(2)
    Else
      dir = 0
      dist = ang(1)
    End If

    'Decide lo spostamento più corretto in base ai seguenti calcoli:
    pru = 0
    ' With prudenza 4 and speed 10, a free distance of 45 accelerates, 30 brakes and exactly 40
    ' coasts.
    If (dist < prudenza * CurrVel) Then
      pru = -1
    ElseIf (dist > prudenza * CurrVel) Then
      pru = +1
    End If

    ' Nearly stopped with every ray blocked at once: this searches rings of radius 8, 16 and 24
    ' for the road colour, trying +t before -t steps (7.5 to 172.5 degrees). The first hit sets
    ' the turn direction, with no throttle.
    If CurrVel <= 1 And dist = 3 Then
      'Ricerca la prima strada raggiungibile
      pru = 0 : dir = 0
      Dim sizet, t As Integer
      For sizet = 1 To 3
        dist = sizet * 8
        For t = 1 To 23
          curang = AddRotAngle(CurrAng, t)
          ipotx = CType(PosX + preloadCos(curang) * dist, Integer)
          If ipotx >= 0 Then
            ipoty = CType(PosY + preloadSin(curang) * dist, Integer)
            If (BackScreen.GetSafePoint(ipotx, ipoty, BoundDOSColor) = RoadDOSColor) Then
              dir = +1
              Exit For
            Else
              If debugmode Then
                BackScreen.Line(PosX, PosY, ipotx, ipoty, CType(12 + sizet, DOSScreen.DOSColor))
                BackScreen.Update()
              End If
            End If
          End If
          curang = AddRotAngle(CurrAng, -t)
          ipotx = CType(PosX + preloadCos(curang) * dist, Integer)
          If ipotx >= 0 Then
            ipoty = CType(PosY + preloadSin(curang) * dist, Integer)
            If (BackScreen.GetSafePoint(ipotx, ipoty, BoundDOSColor) = RoadDOSColor) Then
              dir = -1
              Exit For
            Else
              If debugmode Then
                BackScreen.Line(PosX, PosY, ipotx, ipoty, CType(12 + sizet, DOSScreen.DOSColor))
                BackScreen.Update()
              End If
            End If
          End If
        Next t
        If dir <> 0 Then
          Exit For
        Else
          If debugmode Then
            System.Diagnostics.Debugger.Break()
          End If
        End If
      Next sizet
    End If
    turnright = False
    turnleft = False
    If dir = +1 Then
      turnright = True
    ElseIf dir = -1 Then
      turnleft = True
    End If
    accelx = False
    Dim frn As Boolean : frn = False
    If pru = +1 Then
      If CurrVel < maxvel Then
        accelx = True
      End If
    ElseIf pru = -1 Then
      frn = True
    End If
    If debugmode Then
      BackScreen.Update()
      System.Diagnostics.Debugger.Break()
    End If
    ' Move applies at most one speed and one steering step per tick.
    Move(accelx, frn, turnleft, turnright, nTick)
    ' Throttle changes speed by only 1, so a drop from above 8 to 0 comes from an edge or boundary
    ' stop in Move. Each crash lowers this robot's limit by 2 until PrepareStart restores it.
    If Velocity = 0 And myvel > 8 Then
      MyMaxVel -= 2
    End If
  End Sub

  Public Sub Relax()
    MyMaxVel = 12
  End Sub

End Class
