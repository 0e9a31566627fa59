' Holds the position, size, velocity and optional bitmap of a moving game object, together with
' geometry helpers. HitTest is a bounding-box overlap check. HitTestNotTransparent adds a pixel
' test against the other sprite's image. The midpoint and squared-distance helpers let callers
' compare how close sprites are.
Option Strict On
Option Explicit On 

'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
'
' Package of class for Spacewar game
'
' clsSprite - generic sprite management (any object in the game that must move)
'           - base class for clsAlienSprite
'
'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

Public Class clsSprite
  Public dimx, dimy As Integer
  Public posx, posy As Integer
  Public vely, velx As Integer
  Public image As Bitmap

  Public Sub New(ByVal img As Bitmap)
    image = img
    dimx = img.Width
    dimy = img.Height
  End Sub

  ''' <summary>
  ''' Creates a sized box with no image, as used for bullets.
  ''' </summary>
  Public Sub New(ByVal dx As Integer, ByVal dy As Integer)
    dimx = dx
    dimy = dy
    image = Nothing
  End Sub

  Public Sub New()
    image = Nothing
  End Sub

  ''' <summary>
  ''' Counts as a hit only when the boxes overlap by at least two pixels on each axis. For example,
  ''' with this sprite at posx 0 and 10 wide, another sprite at posx 9 fails because 9 &gt;= 9,
  ''' while one at posx 8 overlaps pixels 8 and 9 and passes.
  ''' </summary>
  Public Function HitTest(ByVal you As clsSprite) As Boolean
    ' detect a null reference
    If IsNothing(you) Then
      Return False
    End If

    ' collision 
    If (Me.posx >= you.posx + you.dimx - 1) OrElse _
       (you.posx >= Me.posx + Me.dimx - 1) OrElse _
       (Me.posy >= you.posy + you.dimy - 1) OrElse _
       (you.posy >= Me.posy + Me.dimy - 1) Then
      Return False
    End If

    Return True
  End Function

  ''' <summary>
  ''' Walks each pixel of this sprite's box and maps it into the other sprite's image through the
  ''' offsets myOrig (x) and yourOrig (y). It returns True at the first covered pixel whose alpha is
  ''' not 0, so the other sprite must have an image. For example, posx 105 against posx 100 gives
  ''' myOrig 5.
  ''' </summary>
  Public Function HitTestNotTransparent(ByVal you As clsSprite) As Boolean
    ' collision 
    If Not HitTest(you) Then Return False

    ' more accurate collision check not transparent
    Dim myOrig As Integer = posx - you.posx
    Dim yourOrig As Integer = posy - you.posy

    For y As Integer = 0 To dimy - 1
      For x As Integer = 0 To dimx - 1
        If myOrig + x >= 0 And _
           myOrig + x <= you.dimx - 1 And _
           yourOrig + y >= 0 And _
           yourOrig + y <= you.dimy - 1 Then
          Dim c As Color = you.image.GetPixel(myOrig + x, yourOrig + y)
          If c.A <> 0 Then Return True
        End If
      Next x
    Next y

    ' Return False if no collision
    Return False
  End Function

  Public Function GetLeftX() As Integer
    Return Me.posx
  End Function

  Public Function GetTopY() As Integer
    Return Me.posy
  End Function

  ''' <summary>
  ''' Right and low edges are inclusive, so a sprite 10 wide at posx 0 ends at x 9.
  ''' </summary>
  Public Function GetRightX() As Integer
    Return Me.posx + Me.dimx - 1
  End Function

  Public Function GetLowY() As Integer
    Return Me.posy + Me.dimy - 1
  End Function

  Public Function GetMidX() As Integer
    Return Me.posx + Me.dimx \ 2
  End Function

  Public Function GetMidY() As Integer
    Return Me.posy + Me.dimy \ 2
  End Function

  Public Function GetMidDistanceXFrom(ByVal other As clsSprite) As Integer
    Return Math.Abs(GetMidX() - other.GetMidX())
  End Function

  Public Function GetMidDistanceYFrom(ByVal other As clsSprite) As Integer
    Return Math.Abs(GetMidY() - other.GetMidY())
  End Function

  ''' <summary>
  ''' Squared distance between the two centres, so callers should compare it with squared
  ''' thresholds. For example, dx 3 and dy 4 give 25.
  ''' </summary>
  Public Function GetMidDistanceQuadFrom(ByVal other As clsSprite) As Integer
    Dim x As Integer = GetMidDistanceXFrom(other)
    Dim y As Integer = GetMidDistanceYFrom(other)
    Return x * x + y * y ' don't SQRT for performance
  End Function

End Class
