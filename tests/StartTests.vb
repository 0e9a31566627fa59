Imports System.IO

''' <summary>The start, the introduction and the sounds.</summary>
Public Class StartTests

  <Fact()> Public Sub StartShowsTheIntroductionAndAGameStartsOnIt()
    Dim sounds As New StringWriter()
    Dim saved As TextWriter = Console.Error
    Console.SetError(sounds)
    Try
      StartProgram()
    Finally
      Console.SetError(saved)
    End Try

    Assert.True(Window().Visible)
    Assert.NotNull(Window().Icon)
    ' Each sprite is drawn where Presentazione puts it, above its name.
    Dim screen As Bitmap = CType(Picture().Image, Bitmap)
    For Each s In {("SHIP", 43, 68), ("CRUISER", 57, 137), ("RAIDER", 51, 205), ("TANK", 35, 294)}
      Assert.Equal(Sprite(s.Item1).GetPixel(0, 0).ToArgb(), screen.GetPixel(s.Item2 + 1, s.Item3 + 1).ToArgb())
    Next
    ' The riff played with the story and stopped when ESC skipped it.
    Assert.Matches("Play \d+ bytes looping\s+\S+ stand-in: Stop", sounds.ToString())
    Assert.False(Playing("dxRiff"))

    IniziaPartita()
    IniziaSchema()
    Assert.Equal(1, Alieni().Level)
    Assert.Equal(MyConfig.CurrentProfileGetKeyAsInteger("NumTanks"), Terra().NumTanks)
    Assert.Equal(Picture().Height - GROUNDHEIGHT, Terra().Tank.GetLowY() + 1)
  End Sub

  <Fact()> Public Sub EachSoundStartsItsOwnBuffer()
    StartProgram()
    For Each s In {(enumSound.SNDFIRE, "dxFire"), (enumSound.SNDBOMB, "dxBomb"), (enumSound.SNDSHIELD, "dxShield"),
                   (enumSound.SNDEXPLODE, "dxExplode"), (enumSound.SNDEXPLODEBOSS, "dxExplodeBoss"),
                   (enumSound.SNDASTROHELPBEGIN, "dxAstrohelp"), (enumSound.SNDDING, "dxDing"),
                   (enumSound.SNDTADA, "dxTada"), (enumSound.SNDRIFF, "dxRiff")}
      Assert.False(Playing(s.Item2), s.Item2)
      PlaySound(s.Item1)
      Assert.True(Playing(s.Item2), s.Item2)
    Next
    ' SNDSTOP stops the riff alone; the looping Astrohelp sound has its own stop.
    PlaySound(enumSound.SNDSTOP)
    Assert.False(Playing("dxRiff"))
    Assert.True(Playing("dxAstrohelp"))
    PlaySound(enumSound.SNDASTROHELPSTOP)
    Assert.False(Playing("dxAstrohelp"))
  End Sub
End Class
