Imports System.IO

''' <summary>The end of a game and the high-score table in IxvoVo.rec.</summary>
Public Class RecordTests
  Implements IDisposable

  Private Const Records As String = "IxvoVo.rec"

  Public Sub New()
    File.Delete(Records)
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    File.Delete(Records)
  End Sub

  ''' <summary>The saved table, a "score name" line an entry.</summary>
  Private Shared Function Table() As String()
    Return File.ReadAllLines(Records).Select(Function(l) String.Join(" ", l.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries))).ToArray()
  End Function

  ''' <summary>A game that the player leaves with ESC at the given score, and its end.</summary>
  Private Shared Sub EndGame(ByVal score As Integer, ByVal ParamArray steps() As Action)
    StartGame()
    Terra().Score = score
    KeyDown(Keys.Escape)
    EseguiCicloGioco()
    Using New Player(steps)
      VisualizzaRisultato()
    End Using
  End Sub

  <Fact()> Public Sub TheEndShowsTheTableAsksANewRecordsNameAndSavesIt()
    ' A landed ship ends the game: its message, skipped with ESC, then the table.
    StartGame()
    Terra().Score = 500
    Alieni().Ships(0) = Alien("SHIP", 100, Picture().Height - GROUNDHEIGHT - Sprite("SHIP").Height)
    EseguiCicloGioco()
    Using New Player(Sub() Type(ChrW(27)), Sub() Answer("Anna"), Sub() Type(" "c))
      VisualizzaRisultato()
    End Using
    Assert.False(CBool(Field("FlagFineProgramma")))
    Assert.Equal({"500 Anna"}, Table())

    ' An equal score ranks below; ENTER starts a new game too.
    EndGame(500, Sub() Answer("Bea"), Sub() Type(ControlChars.Cr))
    Assert.False(CBool(Field("FlagFineProgramma")))
    Assert.Equal({"500 Anna", "500 Bea"}, Table())

    ' ESC on the table leaves the program.
    EndGame(0, Sub() Type(ChrW(27)))
    Assert.True(CBool(Field("FlagFineProgramma")))
    Assert.Equal({"500 Anna", "500 Bea"}, Table())
  End Sub

  <Fact()> Public Sub TheTableKeepsTheTenBestAndAnEmptyNameSavesNothing()
    Dim ten As String() = Enumerable.Range(1, 10).Select(Function(i) (1100 - 100 * i) & " P" & i).ToArray()
    File.WriteAllLines(Records, ten)
    EndGame(550, Sub() Answer("Neri"), Sub() Type(ChrW(27)))
    Assert.Equal(ten.Take(5).Concat({"550 Neri"}).Concat(ten.Skip(5).Take(4)), Table())

    ' Below all ten: no new record, no fanfare.
    Dim saved As String() = Table()
    EndGame(50, Sub() Type(ChrW(27)))
    Assert.False(Playing("dxTada"))
    Assert.Equal(saved, Table())

    ' A record whose name is left empty changes nothing.
    EndGame(5000, Sub() Answer(""), Sub() Type(ChrW(27)))
    Assert.True(Playing("dxTada"))
    Assert.Equal(saved, Table())

    ' Reading stops at a zero score.
    File.WriteAllLines(Records, {"300 Ada", "0 Zero", "200 Cleo"})
    EndGame(100, Sub() Answer("Neri"), Sub() Type(ChrW(27)))
    Assert.Equal({"300 Ada", "100 Neri"}, Table())
  End Sub
End Class
