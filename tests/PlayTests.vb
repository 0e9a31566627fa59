''' <summary>Playing a level: the keys, the pause and the sprites' collision rules.</summary>
Public Class PlayTests

  Private Shared Function BulletsInFlight() As Integer
    Return Terra().Bullets.Count(Function(b) b IsNot Nothing)
  End Function

  <Fact()> Public Sub ArrowsMoveUpFiresDownShieldsSpacePausesAndEscLeaves()
    StartGame()
    Dim tank As clsAlienSprite = Terra().Tank
    Dim x As Integer = tank.posx
    KeyDown(Keys.Right)
    EseguiCicloGioco()
    KeyUp(Keys.Right)
    Assert.True(tank.posx > x)
    KeyDown(Keys.Left)
    EseguiCicloGioco()
    EseguiCicloGioco()
    KeyUp(Keys.Left)
    Assert.True(tank.posx < x)

    ' Keys are taken by their key code: Shift alone raises nothing, and LEFT with Shift held still moves.
    x = tank.posx
    KeyDown(Keys.ShiftKey Or Keys.Shift)
    KeyDown(Keys.Left Or Keys.Shift)
    EseguiCicloGioco()
    KeyUp(Keys.Left Or Keys.Shift)
    KeyUp(Keys.ShiftKey)
    Assert.True(tank.posx < x)

    ' UP fires once per press, from the middle of the tank.
    KeyDown(Keys.Up)
    EseguiCicloGioco()
    EseguiCicloGioco()
    Assert.Equal(1, BulletsInFlight())
    Assert.Equal(tank.GetMidX(), Terra().Bullets.First(Function(b) b IsNot Nothing).GetMidX())
    Assert.True(Playing("dxFire"))

    ' DOWN raises the shield, and a shielded tank does not fire.
    KeyDown(Keys.Down)
    Fire()
    EseguiCicloGioco()
    Assert.True(tank.isShielded)
    Assert.True(Playing("dxShield"))
    Assert.Equal(1, BulletsInFlight())
    KeyUp(Keys.Down)

    ' SPACE pauses until SPACE, and so does losing the window's focus: the frame waits for the player.
    KeyDown(Keys.Space)
    Using New Player(Sub() KeyUp(Keys.Space), Sub() KeyDown(Keys.Space))
      EseguiCicloGioco()
    End Using
    KeyUp(Keys.Space)
    Using New Player(Sub() KeyDown(Keys.Space))
      LoseFocus()
    End Using
    KeyUp(Keys.Space)

    KeyDown(Keys.Escape)
    EseguiCicloGioco()
    Assert.True(CBool(Field("FlagFineSchema")) AndAlso CBool(Field("FlagFinePartita")) AndAlso CBool(Field("FlagFineProgramma")))
  End Sub

  <Fact()> Public Sub SpritesHitWhenTheyOverlapByTwoPixelsAndOnlyOnOpaquePixels()
    Dim you As New clsSprite(4, 4) With {.posx = 10, .posy = 10}
    Dim other As New clsSprite(4, 4) With {.posx = 12, .posy = 11}
    Assert.True(other.HitTest(you))
    other.posx = 13
    Assert.False(other.HitTest(you))
    other.posx = 7
    Assert.False(other.HitTest(you))
    other.posx = 8
    other.posy = 13
    Assert.False(other.HitTest(you))
    Assert.False(other.HitTest(Nothing))

    ' The left half of the picture is opaque, the right half transparent.
    Dim picture As New Bitmap(8, 8)
    For py As Integer = 0 To 7
      For px As Integer = 0 To 3
        picture.SetPixel(px, py, Color.Red)
      Next
    Next
    Dim target As New clsSprite(picture)
    Dim shot As New clsSprite(2, 2) With {.posx = 5, .posy = 3}
    Assert.True(shot.HitTest(target))
    Assert.False(shot.HitTestNotTransparent(target))
    shot.posx = 3
    Assert.True(shot.HitTestNotTransparent(target))
  End Sub
End Class
