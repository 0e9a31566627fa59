''' <summary>
''' Extends clsSprite with per-frame state flags such as exploding, firing, shielded and used, and
''' passes each constructor's arguments straight to the base class.
''' </summary>
Public Class clsAlienSprite
  Inherits clsSprite

  Public isExploding As Boolean
  Public isFiring As Boolean
  Public isBombing As Boolean
  Public isShielded As Boolean
  Public isLanded As Boolean
  Public isUsed As Boolean

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal img As Bitmap)
    MyBase.New(img)
  End Sub

  Public Sub New(ByVal dx As Integer, ByVal dy As Integer)
    MyBase.New(dx, dy)
  End Sub

End Class
