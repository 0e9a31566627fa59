' Provides DOS-style drawing on a PictureBox. All drawing goes into an off-screen bitmap that
' serves as the box's image, and Update invalidates the box and pumps messages so changes appear.
' Colours are 16-entry palette indices turned into RGB by GetDOSColor, and text uses a monospace
' font at a cursor moved by Locate and Print. The font, brushes and pen are owned here: SetColor
' replaces the brushes and pen, and Dispose releases them.
Option Explicit On 


Public Class clsScreen
  Implements IDisposable

  Private picScreen As PictureBox
  Private imgScreen As Bitmap
  Private grpScreen As Graphics
  Private fntScreen As Font
  Private fntBrush As Brush
  Private penScreen As Pen
  Private brsScreen As Brush

  Private dosBackColor As Integer = DOSColor.Black
  Private dosForeColor As Integer = DOSColor.Grey
  Public Const HTXT As Integer = 10
  Public Const WTXT As Integer = 8

  Public Enum DOSColor
    Black = 0
    DarkBlue
    DarkGreen
    DarkCyan
    DarkRed
    DarkMagenta
    Brown
    Grey
    DarkGrey
    Blue
    Green
    Cyan
    Red
    Magenta
    Yellow
    White
  End Enum

  Public Sub New(ByVal picBox As PictureBox)
    picScreen = picBox

    ' definisce l'immagine per la costruzione
    ' del nuovo sprite
    Dim g As Graphics = picScreen.CreateGraphics()
    ' The bitmap matches the box's size and is created from the box's Graphics, so it shares that
    ' display's resolution.
    imgScreen = New Bitmap(picScreen.Width, picScreen.Height, g)
    g.Dispose()

    ' collega il grafico all'immagine nella quale effettua il disegno
    grpScreen = Graphics.FromImage(imgScreen)
    grpScreen.CompositingMode = Drawing2D.CompositingMode.SourceOver

    ' assegna la nuova immagine nel sito
    If Not IsNothing(picScreen.Image) Then
      With picScreen.Image
        picScreen.Image = Nothing
        .Dispose()
      End With
    End If
    picScreen.Image = imgScreen

    fntScreen = New Font(FontFamily.GenericMonospace, 10.0F)
    fntBrush = New SolidBrush(GetDOSColor(dosForeColor))
    penScreen = New Pen(GetDOSColor(dosForeColor))
    brsScreen = New SolidBrush(GetDOSColor(dosBackColor))
  End Sub

  Public ReadOnly Property Width() As Integer
    Get
      Return Me.picScreen.Width
    End Get
  End Property

  Public ReadOnly Property Height() As Integer
    Get
      Return Me.picScreen.Height
    End Get
  End Property

  Public Sub Dispose() Implements IDisposable.Dispose
    brsScreen.Dispose()
    penScreen.Dispose()
    fntScreen.Dispose()
    fntBrush.Dispose()

    grpScreen.Dispose()
    picScreen.Image = Nothing
    imgScreen.Dispose()
  End Sub

  Public Sub Locate(ByVal row As Integer, ByVal column As Integer)
    ' Locate is 1-based, and each text row is 2*HTXT pixels tall: row 3, column 5 gives XCUR 32
    ' and YCUR 40.
    XCUR = (column - 1) * WTXT
    YCUR = (row - 1) * (2 * HTXT)
  End Sub

  ''' <summary>
  ''' With flagStayOnLine set, the cursor moves right by WTXT per character, so 4 characters move it
  ''' 32 pixels. Otherwise the cursor returns to x 0 and moves down one 20-pixel row.
  ''' </summary>
  Public Sub Print(ByVal msg As String, Optional ByVal flagStayOnLine As Boolean = False)
    grpScreen.DrawString(msg, fntScreen, fntBrush, XCUR, YCUR)
    If flagStayOnLine Then
      XCUR += WTXT * msg.Length
    Else
      XCUR = 0
      YCUR += 2 * HTXT
    End If
  End Sub

  Public Sub Cls()
    grpScreen.Clear(GetDOSColor(dosBackColor))
  End Sub

  ''' <summary>
  ''' The old brushes and pen are disposed before being rebuilt. The foreground colour drives the
  ''' text brush and the pen, and the background colour drives brsScreen and Cls.
  ''' </summary>
  Public Sub SetColor(ByVal forecol As Integer, ByVal backcol As Integer)
    dosForeColor = forecol
    dosBackColor = backcol

    fntBrush.Dispose()
    penScreen.Dispose()
    brsScreen.Dispose()

    fntBrush = New SolidBrush(GetDOSColor(dosForeColor))
    penScreen = New Pen(GetDOSColor(dosForeColor))
    brsScreen = New SolidBrush(GetDOSColor(dosBackColor))

  End Sub

  Public Sub Line(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal col As Integer)
    ' Line and BoxFilled each create and dispose their own pen or brush, so the shared colours set
    ' by SetColor are left unchanged.
    Dim penDraw As Pen = New Pen(GetDOSColor(col))

    grpScreen.DrawLine(penDraw, x1, y1, x2, y2)
    penDraw.Dispose()
  End Sub

  Public Sub BoxFilled(ByVal x1 As Integer, ByVal y1 As Integer, ByVal w As Integer, ByVal h As Integer, ByVal col As Integer)
    Dim brs As SolidBrush = New SolidBrush(GetDOSColor(col))

    grpScreen.FillRectangle(brs, x1, y1, w, h)
    brs.Dispose()
  End Sub

  Public Sub PutImage(ByVal x As Integer, ByVal y As Integer, ByVal img As Bitmap)
    grpScreen.DrawImageUnscaled(img, x, y)
  End Sub

  Public Sub Update()
    picScreen.Invalidate()
    Application.DoEvents()
  End Sub

  ''' <summary>
  ''' Maps the 16 classic text-mode palette indices to RGB. An index outside 0 to 15 matches no case
  ''' and returns the default Color.
  ''' </summary>
  Private Function GetDOSColor(ByVal b As Integer) As Color
    Dim myc As Color

    Select Case b
      Case 0 : myc = Color.FromArgb(0, 0, 0)          'Black
      Case 1 : myc = Color.FromArgb(0, 0, 170)        'DarkBlue
      Case 2 : myc = Color.FromArgb(0, 170, 0)        'DarkGreen
      Case 3 : myc = Color.FromArgb(0, 170, 170)      'DarkCyan
      Case 4 : myc = Color.FromArgb(170, 0, 0)        'DarkRed
      Case 5 : myc = Color.FromArgb(170, 0, 170)      'DarkMagenta
      Case 6 : myc = Color.FromArgb(170, 85, 0)       'Brown
      Case 7 : myc = Color.FromArgb(170, 170, 170)    'Gray
      Case 8 : myc = Color.FromArgb(85, 85, 85)       'DarkGray
      Case 9 : myc = Color.FromArgb(85, 85, 255)      'Blue
      Case 10 : myc = Color.FromArgb(85, 255, 85)     'Green
      Case 11 : myc = Color.FromArgb(85, 255, 255)    'Cyan
      Case 12 : myc = Color.FromArgb(255, 85, 85)     'Red
      Case 13 : myc = Color.FromArgb(255, 85, 255)    'Magenta
      Case 14 : myc = Color.FromArgb(255, 255, 85)    'Yellow
      Case 15 : myc = Color.FromArgb(255, 255, 255)   'White
    End Select
    Return myc
  End Function

  ''' <summary>
  ''' Centres the text approximately, treating it as 2*sizeH tall and each character as 0.8*sizeH
  ''' wide. For a width of 640 and 10 characters, x = (640-160)\2 = 240. A local red brush and font
  ''' are created and disposed here, and Update makes the message appear at once.
  ''' </summary>
  Public Sub BigMessage(ByVal msg As String)
    Dim fntBrush As SolidBrush
    Dim fnt As Font
    Dim sizeH As Integer = 20
    Dim x, y As Integer

    ' costruisce il font e il colore per il messaggio
    fnt = New Font(FontFamily.GenericMonospace, sizeH)
    fntBrush = New SolidBrush(GetDOSColor(DOSColor.Red))

    ' disegna la stringa nella posizione voluta
    y = (Height - sizeH * 2) \ 2
    x = (Width - sizeH * msg.Length * 0.8) \ 2
    grpScreen.DrawString(msg, fnt, fntBrush, x, y)
    fnt.Dispose()
    fntBrush.Dispose()

    ' e renderizza il graphics buffer sul device di output
    Update()
  End Sub

  ' internal use
  Private XCUR As Integer = 0
  Private YCUR As Integer = 0
End Class
