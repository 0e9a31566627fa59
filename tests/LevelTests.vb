''' <summary>The end of a level and its bonus, the extra life, and the mothership.</summary>
Public Class LevelTests
  Implements IDisposable

  Public Sub Dispose() Implements IDisposable.Dispose
    UseConfig(Nothing)
  End Sub

  Private Shared Function Shot(ByVal x As Integer, ByVal y As Integer) As clsAlienSprite
    Return New clsAlienSprite(2, 8) With {.posx = x, .posy = y, .vely = 16}
  End Function

  <Fact()> Public Sub ALevelEndsWithItsBonusAndTheLastBringsTheMothership()
    UseConfig(ConfigXml("Anna", Profile("Anna", 3, 2, 1)))
    StartGame()
    ' Level 1: its one ship is shot down, but the level waits for a bomb still falling.
    Alieni().Ships(0) = Alien("SHIP", Terra().Tank.GetMidX(), 300)
    Alieni().Bombs(0) = New clsAlienSprite(6, 6) With {.posx = 10, .posy = 100}
    Fire()
    PlayUntil(Function() Alieni().ShipDown = 1)
    Assert.False(CBool(Field("FlagFineSchema")))
    PlayUntil(Function() CBool(Field("FlagFineSchema")))
    Assert.Null(Alieni().Bombs(0))
    Assert.Equal(150 + 200, Terra().Score)

    ' Level 2, the last: the mothership. A shot low in it carves a hole, a shot near its top explodes it.
    IniziaSchema()
    Dim boss As clsAlienSprite = Alieni().Astroboss
    Assert.NotNull(boss)
    boss.velx = 0
    Terra().Bullets(0) = Shot(boss.posx + 40, boss.posy + boss.dimy - 4)
    EseguiCicloGioco()
    Assert.Same(boss, Alieni().Astroboss)
    Assert.Equal(0, boss.image.GetPixel(41, boss.dimy - 16).A)
    Assert.NotEqual(0, boss.image.GetPixel(41, 2).A)
    Assert.NotEqual(0, boss.image.GetPixel(100, boss.dimy - 16).A)
    Terra().Bullets(0) = Shot(boss.posx + 100, boss.posy + 20)
    EseguiCicloGioco()
    Assert.Null(Alieni().Astroboss)
    Assert.True(Alieni().AstrobossExploded)
    Assert.True(Playing("dxExplodeBoss"))
    PlayUntil(Function() CBool(Field("FlagFinePartita")), 200)
    Assert.True(CBool(Field("FlagFinePartita")))
    Assert.Equal(350 + 1000 + 2 * 200, Terra().Score)
  End Sub

  <Fact()> Public Sub EveryTenThousandPointsGiveALifeWithTheDing()
    StartGame()
    Dim lives As Integer = Terra().NumTanks
    Terra().Score = 9900
    Alieni().Ships(0) = Alien("SHIP", Terra().Tank.GetMidX(), 300)
    Fire()
    PlayUntil(Function() Alieni().ShipDown = 1)
    Assert.Equal(lives + 1, Terra().NumTanks)
    Assert.True(Playing("dxDing"))

    ' The level's bonus can cross the line too: the next level starts with the life and the ding.
    Field("dxDing").Stop()
    Terra().Score = 19900
    Alieni().ShipDown = clsAlienCommand.ShipPerLevel
    PlayUntil(Function() CBool(Field("FlagFineSchema")))
    IniziaSchema()
    Assert.Equal(lives + 2, Terra().NumTanks)
    Assert.True(Playing("dxDing"))
  End Sub
End Class
