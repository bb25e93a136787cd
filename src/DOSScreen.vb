' Emulates DOS-style text and graphics output on a PictureBox. All drawing goes to an off-screen
' bitmap that the box shows as its Image, and Update invalidates the box and pumps messages so the
' changes appear. A pixel text cursor, set by Locate or SetLocateHiPrec, advances with each Print,
' and SetColor chooses the foreground and background used by Print and Cls. CWinColor and
' CDOSColor map the 16-color palette to RGB and back, which lets GetPoint read pixels as palette
' colors. Dispose releases the drawing tools and the bitmap and detaches the bitmap from the box.
Option Strict On

Friend Class DOSScreen
    Implements IDisposable

    ' Costanti DOS
    Public Enum DOSColor
        BLACK
        DARKBLUE
        DARKGREEN
        DARKCYAN
        DARKRED
        DARKMAGENTA
        BROWN
        LIGHTGRAY
        DARKGRAY
        BLUE
        GREEN
        CYAN
        RED
        MAGENTA
        YELLOW
        WHITE
        INVALID
    End Enum
    ' Control variables
    Private picScreen As PictureBox
    Private imgScreen As Bitmap
    Private grpScreen As Graphics
    Private currFont As Font
    Private currFontBrush As Brush
    Private currPen As Pen
    Private currBrush As Brush
    ''' <summary>
    ''' Palette colors for text and for Cls; the BackColor and ForeColor properties expose them as
    ''' RGB.
    ''' </summary>
    Private dosBackColor As DOSColor = DOSColor.Black
    Private dosForeColor As DOSColor = DOSColor.LightGray

    ' Screen metrics
    Public Const HTXT As Integer = 10
    Public Const WTXT As Integer = 8
    Public Const HLINE As Integer = 19

    ' DOS cursor memory
    Private XCUR, YCUR As Integer

    ' Vertical resolutions
    Private Const VGAVERTRES As Integer = 480
    Private Const EGAVERTRES As Integer = 350

    ' Property Get/Let
    Public ReadOnly Property BackColor() As Color
        Get
            Return CWinColor(dosBackColor)
        End Get
    End Property
    Public ReadOnly Property ForeColor() As Color
        Get
            Return CWinColor(dosForeColor)
        End Get
    End Property
    ' Constuctor/Destructor
    Public Sub New(ByVal pic As PictureBox)
        ' Receive a PictureBox for the DOS presentations
        picScreen = pic

        ' Create the virtual screen that must be same size as the picturebox
        Dim g As Graphics = picScreen.CreateGraphics
        ' The off-screen bitmap takes its size from the box at construction; drawing goes to it
        ' through grpScreen.
        imgScreen = New Bitmap(picScreen.Width, picScreen.Height, g)
        g.Dispose()

        ' Open a DrawingContext
        grpScreen = Graphics.FromImage(imgScreen)

        ' Memorize something else
        grpScreen.CompositingMode = Drawing2D.CompositingMode.SourceOver

        ' The old image is detached before it is disposed so the box never paints a disposed
        ' image.
        If Not IsNothing(picScreen.Image) Then
            ' If an old image is present then empty and destroy it
            Dim img As Image = picScreen.Image
            picScreen.Image = Nothing
            img.Dispose()
        End If
        ' Copy the virtual screen into the Picture.Image
        picScreen.Image = imgScreen

        ' Elenca qui sotto tutte le risorse necessarie che hanno bisogno del Dispose()
        currFont = New Font(FontFamily.GenericMonospace, HTXT)
        ' The tools start from the default colors, light gray on black; SetColor replaces them
        ' later.
        currFontBrush = New SolidBrush(CWinColor(dosForeColor))
        currPen = New Pen(CWinColor(dosForeColor))
        currBrush = New SolidBrush(CWinColor(dosBackColor))
    End Sub
    ''' <summary>
    ''' Releases the tools, then the drawing context before its bitmap, and detaches the bitmap from
    ''' the box before disposing it so the box does not paint it afterwards.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Release all resources (avoid MEM LEAK)
        currBrush.Dispose()
        currPen.Dispose()
        currFontBrush.Dispose()
        currFont.Dispose()
        grpScreen.Dispose()
        picScreen.Image = Nothing
        imgScreen.Dispose()
    End Sub
    ' Screen metrics
    Public ReadOnly Property Width() As Integer
        Get
            Return picScreen.Width
        End Get
    End Property
    Public ReadOnly Property Height() As Integer
        Get
            Return picScreen.Height
        End Get
    End Property
    ''' <summary>
    ''' Returns an independent copy that later drawing does not change; the caller owns the copy and
    ''' should dispose it.
    ''' </summary>
    Public ReadOnly Property BitmapClone() As Bitmap
        Get
            Return CType(imgScreen.Clone, Bitmap)
        End Get
    End Property
    ' Location of the DOS cursor
    Public Sub SetLocateHiPrec(ByVal pixelRow As Integer, ByVal pixelColum As Integer)
        ' It works with real pixel
        XCUR = pixelColum
        YCUR = pixelRow
    End Sub
    ''' <summary>
    ''' Rows and columns are 1-based: Locate(3, 5) puts the cursor at x = 32, y = 38. A negative row
    ''' counts up from the bottom and replaces the first result: on a 480-pixel screen, row -1 gives
    ''' y = 480 - 19 = 461. Row 0 gives y = -19, above the top.
    ''' </summary>
    Public Sub Locate(ByVal row As Integer, ByVal column As Integer)
        ' It works with text row/columns
        XCUR = (column - 1) * WTXT
        YCUR = (row - 1) * HLINE
        If row < 0 Then YCUR = picScreen.Height + row * HLINE
    End Sub
    ' Text functions
    Public Sub Print(ByVal msg As String, Optional ByVal flagStayOnLine As Boolean = False)
        ' Print a message at the EOL
        grpScreen.DrawString(msg, currFont, currFontBrush, XCUR, YCUR)
        ' With flagStayOnLine the cursor advances WTXT pixels per character, for example 40 pixels
        ' after "SCORE"; otherwise it returns to x = 0 one row lower, even if that row is off the
        ' screen.
        If flagStayOnLine Then
            XCUR += (WTXT * msg.Length)
        Else
            XCUR = 0
            YCUR += HLINE
        End If
    End Sub
    ' Basic drawing functions
    Public Sub Cls()
        ' Clear the context
        grpScreen.Clear(CWinColor(dosBackColor))
    End Sub
    ''' <summary>
    ''' The old brushes and pen are disposed before new ones are made from the new colors. Pixels
    ''' already drawn keep their colors; only later Print and Cls calls use the new ones.
    ''' </summary>
    Public Sub SetColor(ByVal forecol As DOSColor, ByVal backcol As DOSColor)
        ' Refresh the tools
        dosForeColor = forecol
        dosBackColor = backcol
        currFontBrush.Dispose()
        currPen.Dispose()
        currBrush.Dispose()
        currFontBrush = New SolidBrush(CWinColor(dosForeColor))
        currPen = New Pen(CWinColor(dosForeColor))
        currBrush = New SolidBrush(CWinColor(dosBackColor))
    End Sub
    ''' <summary>
    ''' Each shape method makes a pen or brush in the given color for one call and disposes it,
    ''' leaving the SetColor tools untouched.
    ''' </summary>
    Public Sub Line(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal col As DOSColor)
        ' Draw a line
        Dim pen As New Pen(CWinColor(col))
        grpScreen.DrawLine(pen, x1, y1, x2, y2)
        pen.Dispose()
    End Sub
    ''' <summary>
    ''' DrawRectangle outlines out to x1 + w and y1 + h, so the outline spans one pixel more each
    ''' way than BoxFilled fills with the same w and h.
    ''' </summary>
    Public Sub Box(ByVal x1 As Integer, ByVal y1 As Integer, ByVal w As Integer, ByVal h As Integer, ByVal col As DOSColor)
        ' Draw a rectangle
        Dim pen As New Pen(CWinColor(col))
        grpScreen.DrawRectangle(pen, x1, y1, w, h)
        pen.Dispose()
    End Sub
    Public Sub BoxFilled(ByVal x1 As Integer, ByVal y1 As Integer, ByVal w As Integer, ByVal h As Integer, ByVal col As DOSColor)
        ' Draw a filled rectangle
        Dim brs As New SolidBrush(CWinColor(col))
        grpScreen.FillRectangle(brs, x1, y1, w, h)
        brs.Dispose()
    End Sub
    ''' <summary>
    ''' Angles are in radians, measured counterclockwise as in BASIC; both default to 0, and equal
    ''' angles draw a full ellipse. Each angle is negated and turned into degrees because GDI+
    ''' measures clockwise. IEEERemainder gives a result between -180 and 180, so negative results
    ''' get 360 added to land in 0 to 360.
    ''' </summary>
    Public Sub Circle(ByVal cenX As Integer, ByVal cenY As Integer, ByVal rad As Single, ByVal colr As DOSColor, Optional ByVal startang As Single = 0, Optional ByVal endang As Single = 0)
        Dim angleS, angleE, sweep As Single
        Dim pen As New Pen(CWinColor(colr))
        Dim rect As New RectangleF(cenX - rad, cenY - rad, rad * 2, rad * 2)
        ' Anomalies of the "System.Math.IEEERemainder(x, y)" function : (x or y are negative values !!!)
        angleS = CSng(System.Math.IEEERemainder((-startang * 180.0) / Math.PI, 360))
        If angleS < 0 Then angleS += 360
        angleE = CSng(System.Math.IEEERemainder((-endang * 180.0) / Math.PI, 360))
        If angleE < 0 Then angleE += 360
        ' The arc is drawn clockwise from the end angle round to the start angle. For example,
        ' startang = 0 and endang = pi/2 give angleS = 0 and angleE = 270, so sweep = (360 - 270)
        ' + 0 = 90 and the upper-right quarter is drawn. Swapping them gives angleS = 270, angleE
        ' = 0 and sweep = 270, three quarters of the circle.
        If angleE < angleS Then
            sweep = angleS - angleE
        Else
            sweep = (360 - angleE) + angleS
        End If
        If angleE = angleS Then
            grpScreen.DrawEllipse(pen, rect)
        Else
            grpScreen.DrawArc(pen, rect, angleE, sweep)
        End If
        pen.Dispose()
    End Sub
    ''' <summary>
    ''' Only the centre's y is scaled: cenY = 175 becomes 175 * 480 / 350 = 240, while x and the
    ''' radius pass through unchanged.
    ''' </summary>
    Public Sub EGACircle(ByVal cenX As Integer, ByVal cenY As Integer, ByVal rad As Single, ByVal colr As DOSColor, Optional ByVal startang As Single = 0, Optional ByVal endang As Single = 0)
        ' EGA Adapter : It works with EGA coordinates (350 is high resolution)
        Dim scrY As Integer
        scrY = CInt((cenY * VGAVERTRES) / EGAVERTRES)
        Circle(cenX, scrY, rad, colr, startang, endang)
    End Sub
    ''' <summary>
    ''' Draws the bitmap with its top-left corner at (x, y), without stretching it into a target
    ''' rectangle.
    ''' </summary>
    Public Sub PutImage(ByVal x As Integer, ByVal y As Integer, ByVal img As Bitmap)
        grpScreen.DrawImageUnscaled(img, x, y)
    End Sub
    ''' <summary>
    ''' The metafile is stretched to cover the whole bitmap from (0, 0).
    ''' </summary>
    Public Sub PlayMetafile(ByVal wmf As Imaging.Metafile)
        grpScreen.DrawImage(wmf, 0, 0, imgScreen.Width, imgScreen.Height)
    End Sub
    ''' <summary>
    ''' Only exact matches of the sixteen palette RGB values map to a color; any other pixel gives
    ''' INVALID, and coordinates outside the bitmap make GetPixel throw.
    ''' </summary>
    Public Function GetPoint(ByVal x As Integer, ByVal y As Integer) As DOSColor
        Dim col As Color = imgScreen.GetPixel(x, y)
        Return (CDOSColor(col))
    End Function
    ''' <summary>
    ''' Off-bitmap coordinates return safeColor instead of throwing. The valid x range is 0 to Width
    ''' - 1, so x = Width already returns safeColor.
    ''' </summary>
    Public Function GetSafePoint(ByVal x As Integer, ByVal y As Integer, ByVal safeColor As DOSColor) As DOSColor
        If (x < 0 OrElse imgScreen.Width <= x OrElse y < 0 OrElse imgScreen.Height <= y) Then
            'Coordinate non corrette
            Return (safeColor)
        End If

        Return GetPoint(x, y)
    End Function
    ''' <summary>
    ''' Drawing reaches the window only when the box repaints. Invalidate queues the repaint, and
    ''' DoEvents processes pending messages, including the repaint and any input events, before
    ''' returning.
    ''' </summary>
    Public Sub Update()
        picScreen.Invalidate()
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Uses its own temporary font and brush, disposed afterwards, and shows the text at once
    ''' through Update; the text cursor is not moved.
    ''' </summary>
    Public Sub BigMessage(ByVal msg As String, ByVal col As DOSColor)
        Dim pt As Integer = 20
        Dim fnt As New Font(FontFamily.GenericMonospace, pt)
        Dim brs As New SolidBrush(CWinColor(col))
        Dim O_H, O_V As Integer
        ' O_V is the vertical offset, assuming text height of 2*pt. O_H is the horizontal offset,
        ' estimating each character at pt*8/10 pixels wide. Example: 10 characters gives
        ' 20*10*8\10 = 160, so a 640-wide screen gives (640-160)\2 = 240.
        O_V = (Me.Height - (pt * 2)) \ 2
        O_H = (Me.Width - (pt * msg.Length * WTXT \ HTXT)) \ 2

        grpScreen.DrawString(msg, fnt, brs, O_H, O_V)
        Update()
        fnt.Dispose()
        brs.Dispose()
    End Sub

    ' Funzioni statiche per la conversione tra valori DOS e Windows
    Public Shared Function CWinColor(ByVal b As DOSColor) As Color
        ' Maps each palette entry to the usual 16-color RGB triple built from the levels 0, 85,
        ' 170 and 255; INVALID or any other value throws ArgumentException.
        Select Case b
            Case DOSColor.BLACK
                Return Color.FromArgb(0, 0, 0) ' in EGA 0
            Case DOSColor.DARKBLUE
                Return Color.FromArgb(0, 0, 170) ' in EGA 1
            Case DOSColor.DARKGREEN
                Return Color.FromArgb(0, 170, 0) ' in EGA 2
            Case DOSColor.DARKCYAN
                Return Color.FromArgb(0, 170, 170) ' in EGA 3
            Case DOSColor.DARKRED
                Return Color.FromArgb(170, 0, 0) ' in EGA 4
            Case DOSColor.DARKMAGENTA
                Return Color.FromArgb(170, 0, 170) ' in EGA 5
            Case DOSColor.BROWN
                Return Color.FromArgb(170, 85, 0) ' in EGA 20
            Case DOSColor.LIGHTGRAY
                Return Color.FromArgb(170, 170, 170) ' in EGA 7
            Case DOSColor.DARKGRAY
                Return Color.FromArgb(85, 85, 85) ' in EGA 56
            Case DOSColor.BLUE
                Return Color.FromArgb(85, 85, 255) ' in EGA 57
            Case DOSColor.GREEN
                Return Color.FromArgb(85, 255, 85) ' in EGA 58
            Case DOSColor.CYAN
                Return Color.FromArgb(85, 255, 255) ' in EGA 59
            Case DOSColor.RED
                Return Color.FromArgb(255, 85, 85) ' in EGA 60
            Case DOSColor.MAGENTA
                Return Color.FromArgb(255, 85, 255) ' in EGA 61
            Case DOSColor.YELLOW
                Return Color.FromArgb(255, 255, 85) ' in EGA 62
            Case DOSColor.WHITE
                Return Color.FromArgb(255, 255, 255) ' in EGA 63
            Case Else
                Throw New ArgumentException("Colore DOS non valido.")
        End Select
    End Function
    ''' <summary>
    ''' Checks the palette in enum order and returns the first entry whose R, G and B match,
    ''' ignoring alpha; a color matching none returns INVALID rather than throwing.
    ''' </summary>
    Public Shared Function CDOSColor(ByVal c As Color) As DOSColor
        If (CWinColor(DOSColor.BLACK).R = c.R And CWinColor(DOSColor.BLACK).G = c.G And CWinColor(DOSColor.BLACK).B = c.B) Then Return (DOSColor.BLACK)
        If (CWinColor(DOSColor.DARKBLUE).R = c.R And CWinColor(DOSColor.DARKBLUE).G = c.G And CWinColor(DOSColor.DARKBLUE).B = c.B) Then Return (DOSColor.DARKBLUE)
        If (CWinColor(DOSColor.DARKGREEN).R = c.R And CWinColor(DOSColor.DARKGREEN).G = c.G And CWinColor(DOSColor.DARKGREEN).B = c.B) Then Return (DOSColor.DARKGREEN)
        If (CWinColor(DOSColor.DARKCYAN).R = c.R And CWinColor(DOSColor.DARKCYAN).G = c.G And CWinColor(DOSColor.DARKCYAN).B = c.B) Then Return (DOSColor.DARKCYAN)
        If (CWinColor(DOSColor.DARKRED).R = c.R And CWinColor(DOSColor.DARKRED).G = c.G And CWinColor(DOSColor.DARKRED).B = c.B) Then Return (DOSColor.DARKRED)
        If (CWinColor(DOSColor.DARKMAGENTA).R = c.R And CWinColor(DOSColor.DARKMAGENTA).G = c.G And CWinColor(DOSColor.DARKMAGENTA).B = c.B) Then Return (DOSColor.DARKMAGENTA)
        If (CWinColor(DOSColor.BROWN).R = c.R And CWinColor(DOSColor.BROWN).G = c.G And CWinColor(DOSColor.BROWN).B = c.B) Then Return (DOSColor.BROWN)
        If (CWinColor(DOSColor.LIGHTGRAY).R = c.R And CWinColor(DOSColor.LIGHTGRAY).G = c.G And CWinColor(DOSColor.LIGHTGRAY).B = c.B) Then Return (DOSColor.LIGHTGRAY)
        If (CWinColor(DOSColor.DARKGRAY).R = c.R And CWinColor(DOSColor.DARKGRAY).G = c.G And CWinColor(DOSColor.DARKGRAY).B = c.B) Then Return (DOSColor.DARKGRAY)
        If (CWinColor(DOSColor.BLUE).R = c.R And CWinColor(DOSColor.BLUE).G = c.G And CWinColor(DOSColor.BLUE).B = c.B) Then Return (DOSColor.BLUE)
        If (CWinColor(DOSColor.GREEN).R = c.R And CWinColor(DOSColor.GREEN).G = c.G And CWinColor(DOSColor.GREEN).B = c.B) Then Return (DOSColor.GREEN)
        If (CWinColor(DOSColor.CYAN).R = c.R And CWinColor(DOSColor.CYAN).G = c.G And CWinColor(DOSColor.CYAN).B = c.B) Then Return (DOSColor.CYAN)
        If (CWinColor(DOSColor.RED).R = c.R And CWinColor(DOSColor.RED).G = c.G And CWinColor(DOSColor.RED).B = c.B) Then Return (DOSColor.RED)
        If (CWinColor(DOSColor.MAGENTA).R = c.R And CWinColor(DOSColor.MAGENTA).G = c.G And CWinColor(DOSColor.MAGENTA).B = c.B) Then Return (DOSColor.MAGENTA)
        If (CWinColor(DOSColor.YELLOW).R = c.R And CWinColor(DOSColor.YELLOW).G = c.G And CWinColor(DOSColor.YELLOW).B = c.B) Then Return (DOSColor.YELLOW)
        If (CWinColor(DOSColor.WHITE).R = c.R And CWinColor(DOSColor.WHITE).G = c.G And CWinColor(DOSColor.WHITE).B = c.B) Then Return (DOSColor.WHITE)
        Return (DOSColor.INVALID)
    End Function
End Class
