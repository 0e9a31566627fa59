''' <summary>The aliens and Astrohelp.</summary>
Public Class AlienTests
  Implements IDisposable

  ''' <summary>
  ''' Deletes any AlienConfig.xml a test left beside the program and clears MyConfig's two cached
  ''' fields, so the next test starts from no configuration.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    UseConfig(Nothing)
  End Sub

  Private Shared Function Gone(ByVal a As clsAlienSprite) As Func(Of Boolean)
    ' The lambda reads the slots again on each call, so PlayUntil can poll it; an alien counts as
    ' gone only once it is in none of Ships, Raider and Cruisers.
    Return Function() Not Alieni().Ships.Contains(a) AndAlso Alieni().Raider IsNot a AndAlso Not Alieni().Cruisers.Contains(a)
  End Function

  <Fact()> Public Sub ShotShipsRaidersAndCruisersExplodeAndScore()
    StartGame()
    ' Rnd(-1) followed by Randomize with a number restarts VB's generator on a fixed sequence, so
    ' the frames played here behave the same on every run.
    Rnd(-1)
    Randomize(7)
    ' Each alien is centred on the tank's middle, where its bullet leaves, 300 pixels down, so a
    ' shot fired straight up crosses it.
    Dim x As Integer = Terra().Tank.GetMidX()
    Dim score As Integer = Terra().Score
    ' The expected gain per kind: 150 for a ship, 100 for a raider, 50 for a cruiser; score is
    ' carried forward so each gain is checked alone.
    For Each c In {("SHIP", 150), ("RAIDER", 100), ("CRUISER", 50)}
      Dim a As clsAlienSprite = Alien(c.Item1, x, 300)
      Select Case c.Item1
        Case "SHIP" : Alieni().Ships(0) = a
        Case "RAIDER" : Alieni().Raider = a
        Case Else
          Alieni().Cruisers(0) = a
          Alieni().CruiserNum = 1
      End Select
      Fire()
      PlayUntil(Gone(a))
      ' PlayUntil stops silently after 60 frames, so this assert is what reports a miss, naming
      ' the kind.
      Assert.True(Gone(a)(), c.Item1)
      Assert.Equal(score + c.Item2, Terra().Score)
      Assert.True(Playing("dxExplode"))
      score = Terra().Score
    Next
    ' After all three kills ShipDown is 1: only the ship adds to it.
    Assert.Equal(1, Alieni().ShipDown)
  End Sub

  <Fact()> Public Sub ABombCostsALifeUnlessShieldedAndALandingEndsTheGame()
    StartGame()
    Dim tank As clsAlienSprite = Terra().Tank
    Dim lives As Integer = Terra().NumTanks
    ' With DOWN held the tank is shielded, so the first bomb, placed on the tank's middle and top,
    ' is removed while the same tank stays.
    KeyDown(Keys.Down)
    Alieni().Bombs(0) = New clsAlienSprite(6, 6) With {.posx = tank.GetMidX(), .posy = tank.posy}
    EseguiCicloGioco()
    Assert.Same(tank, Terra().Tank)
    Assert.Null(Alieni().Bombs(0))
    KeyUp(Keys.Down)

    Alieni().Bombs(0) = New clsAlienSprite(6, 6) With {.posx = tank.GetMidX(), .posy = tank.posy}
    EseguiCicloGioco()
    Assert.Null(Terra().Tank)
    Assert.Equal(lives - 1, Terra().NumTanks)
    Assert.True(Playing("dxExplode"))
    EseguiCicloGioco() ' the sky is clear: a new tank
    Assert.NotNull(Terra().Tank)

    ' The ship's top is set so that its bottom row reaches the ground line, which counts as a
    ' landing.
    Alieni().Ships(0) = Alien("SHIP", 100, Picture().Height - GROUNDHEIGHT - Sprite("SHIP").Height)
    EseguiCicloGioco()
    Assert.True(Alieni().FlagLanded)
    Assert.True(CBool(Field("FlagFinePartita")))
  End Sub

  <Fact()> Public Sub CruisersRaidersAndBombsComeOnTheirLevels()
    StartGame()
    Rnd(-1)
    Randomize(3)
    Dim a As clsAlienCommand = Alieni()
    Dim cruisers, raiders As New List(Of Boolean)
    For level As Integer = 1 To 9
      ' Each of the nine levels is prepared with Level set to the one below it.
      a.Level = level - 1
      a.PrepareNewLevel()
      For i As Integer = 1 To 160 ' a raider waits up to 151 frames after the previous level's one
        a.MuoviSprite()
      Next
      cruisers.Add(a.CruiserNum > 0)
      raiders.Add(a.Raider IsNot Nothing)
      If level = 1 Then
        ' Ships came, but none bombs before one of them is shot down.
        Assert.True(a.ShipGenerated > 0)
        Assert.True(a.Bombs.All(Function(b) b Is Nothing))
        ' A ship is marked exploding and drawn once, then 40 frames are played, after which at
        ' least one bomb is expected.
        a.Ships.First(Function(s) s IsNot Nothing).isExploding = True
        a.VisualizzaSprite(enumSound.SNDNONE)
        For i As Integer = 1 To 40
          a.MuoviSprite()
        Next
        Assert.True(a.Bombs.Any(Function(b) b IsNot Nothing))
      End If
    Next
    ' Index 0 is level 1: cruisers come on every level from 2 but level 6, raiders on levels 3 to
    ' 5, 8 and 9.
    Assert.Equal({False, True, True, True, True, False, True, True, True}, cruisers)
    Assert.Equal({False, False, True, True, True, False, False, True, True}, raiders)
  End Sub

  <Fact()> Public Sub F1SendsAstrohelpWhenTheProfileAllowsItAndItShootsTheMostDangerousAlien()
    StartGame()
    KeyDown(Keys.F1)
    EseguiCicloGioco()
    Assert.Null(Terra().Astrohelp)

    ' F1 is still held from above, so once the profile allows Astrohelp the next frame sends it.
    MyConfig.CurrentProfileSetKey("AstrohelpPresent", True)
    Alieni().Ships(0) = Alien("SHIP", 100, 200)
    EseguiCicloGioco()
    Assert.NotNull(Terra().Astrohelp)
    Assert.True(Playing("dxAstrohelp"))
    PlayUntil(Function() Alieni().ShipDown = 1, 10)
    Assert.Equal(150, Terra().Score)
    ' Astrohelp leaves on its own within 200 frames, and its looping sound stops with it.
    PlayUntil(Function() Terra().Astrohelp Is Nothing, 200)
    Assert.Null(Terra().Astrohelp)
    Assert.False(Playing("dxAstrohelp"))
  End Sub

  <Fact()> Public Sub AstrohelpAimsAtTheLowestShipANearRaiderOrTheNearestCruiser()
    StartGame()
    Dim a As clsAlienCommand = Alieni()
    Dim tank As clsAlienSprite = Terra().Tank
    Assert.Null(a.GetMoreDangerousAlienSprite(tank))
    ' Both cruisers are checked first: the near one is 60 pixels from the tank's middle, the other
    ' 200 and higher up.
    Dim near As clsAlienSprite = Alien("CRUISER", tank.GetMidX() + 60, 200)
    a.Cruisers(0) = Alien("CRUISER", tank.GetMidX() - 200, 150)
    a.Cruisers(3) = near
    Assert.Same(near, a.GetMoreDangerousAlienSprite(tank))
    Dim low As clsAlienSprite = Alien("SHIP", 300, 250)
    a.Ships(1) = Alien("SHIP", 100, 50)
    a.Ships(2) = low
    ' A ship outranks the near cruiser, and of two ships the lower one, top at 250 against 50, is
    ' chosen.
    Assert.Same(low, a.GetMoreDangerousAlienSprite(tank))
    ' A raider far above the lowest ship is left for later; one nearing the ground comes first.
    a.Raider = Alien("RAIDER", 500, 0)
    Assert.Same(low, a.GetMoreDangerousAlienSprite(tank))
    a.Raider.posy = 200
    Assert.Same(a.Raider, a.GetMoreDangerousAlienSprite(tank))
  End Sub
End Class
