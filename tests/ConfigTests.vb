Imports System.IO

''' <summary>The profiles, the configuration dialog that F4 opens, and AlienConfig.xml.</summary>
Public Class ConfigTests
  Implements IDisposable

  Public Sub Dispose() Implements IDisposable.Dispose
    UseConfig(Nothing)
  End Sub

  Private Shared Function Dialog() As MyConfigDialog
    ' Single throws while the dialog is not yet open, and the Player then runs the step again on a
    ' later tick.
    Return Application.OpenForms.OfType(Of MyConfigDialog)().Single()
  End Function

  Private Shared Function Find(Of T As Control)(ByVal name As String) As T
    ' Controls.Find with True also searches nested containers; Single and CType throw if the name
    ' is missing, repeated or of another type.
    Return CType(Dialog().Controls.Find(name, True).Single(), T)
  End Function

  Private Shared Sub Click(ByVal name As String)
    Find(Of Button)(name).PerformClick()
  End Sub

  ''' <summary>
  ''' Values go in as text, so tests can also type numbers out of range or words.
  ''' </summary>
  Private Shared Sub Fill(ByVal name As String, ByVal tanks As String, ByVal levels As String, ByVal ships As String)
    Find(Of TextBox)("txtNome").Text = name
    Find(Of TextBox)("txtNumTanks").Text = tanks
    Find(Of TextBox)("txtLastLevel").Text = levels
    Find(Of TextBox)("txtShipPerLevel").Text = ships
  End Sub

  <Fact()> Public Sub F4AddsAProfileThatBecomesCurrentAndDrivesTheGame()
    UseConfig(Nothing)
    ' Each step runs on its own timer tick in the order listed; a step that throws because its
    ' dialog is not open yet is retried, so the dialog sees exactly this sequence.
    StartProgram(Sub() KeyDown(Keys.F4),
                 Sub() Click("cmdNuovo"),
                 Sub() Fill("Anna", "5", "2", "3"),
                 Sub() Find(Of CheckBox)("chkAstrohelpPresent").Checked = True,
                 Sub() Click("cmdNuovo"),
                 Sub() Click("cmdChiudi"))
    Assert.Equal("Anna", MyConfig.GetCurrentProfileName())

    ' Rewriting the saved file and clearing MyConfig's caches makes it load as at the next start,
    ' proving the dialog wrote the profile to disk.
    UseConfig(File.ReadAllText(ConfigFile)) ' the next start loads what the dialog saved
    Assert.Equal("Anna", MyConfig.GetCurrentProfileName())
    IniziaPartita()
    Assert.Equal(5, Terra().NumTanks)
    Assert.Equal(3, clsAlienCommand.ShipPerLevel)
    ' The dialog's txtLastLevel value, 2, becomes AstrobossLevel, and txtShipPerLevel, 3, becomes
    ' ShipPerLevel.
    Assert.Equal(2, clsAlienCommand.AstrobossLevel)
    Assert.True(MyConfig.CurrentProfileGetKeyAsBoolean("AstrohelpPresent"))
  End Sub

  <Fact()> Public Sub DialogChangesAndRemovesProfiles()
    UseConfig(ConfigXml("Bea", Profile("Anna", 5, 2, 3), Profile("Bea", 4, 10, 25)))
    ' The list starts with <default>, so index 1 is Anna and index 2 is Bea, the current profile,
    ' which is removed; the current name is then expected to be Anna Maria.
    StartProgram(Sub() KeyDown(Keys.F4),
                 Sub() Find(Of ListBox)("lstProfili").SelectedIndex = 1,
                 Sub() Click("cmdModifica"),
                 Sub() Fill("Anna Maria", "7", "2", "3"),
                 Sub() Click("cmdModifica"),
                 Sub() Find(Of ListBox)("lstProfili").SelectedIndex = 2,
                 Sub() Click("cmdRimuovi"),
                 Sub() Click("cmdChiudi"))
    UseConfig(File.ReadAllText(ConfigFile))
    Assert.Equal({"<default>", "Anna Maria"}, ProfileNames())
    Assert.Equal("Anna Maria", MyConfig.GetCurrentProfileName())
    Assert.Equal(7, MyConfig.CurrentProfileGetKeyAsInteger("NumTanks"))
  End Sub

  <Fact()> Public Sub DialogRefusesABadProfileWithAMessage()
    UseConfig(ConfigXml("Anna", Profile("Anna", 5, 2, 3)))
    ' Each row fails one rule: a blank name, a name equal to an existing one but for case, tanks
    ' of 0, 101 or words, levels of 0 or words, ships of 101 or words.
    Dim bad()() As String = {({"  ", "3", "10", "25"}), ({"<Default>", "3", "10", "25"}), ({"anna", "3", "10", "25"}),
                             ({"Bea", "0", "10", "25"}), ({"Bea", "101", "10", "25"}), ({"Bea", "tre", "10", "25"}),
                             ({"Bea", "3", "0", "25"}), ({"Bea", "3", "dieci", "25"}), ({"Bea", "3", "10", "101"}),
                             ({"Bea", "3", "10", "x"})}
    Dim refused As Integer = 0
    Dim steps As New List(Of Action) From {Sub() KeyDown(Keys.F4), Sub() Click("cmdNuovo")}
    For Each b As String() In bad
      steps.Add(Sub() Fill(b(0), b(1), b(2), b(3)))
      steps.Add(Sub() Click("cmdNuovo"))
      ' Answer needs exactly one message box open; if a bad row raised none, this step keeps
      ' throwing and being retried, and refused falls short of bad.Length.
      steps.Add(Sub()
                  Answer()
                  refused += 1
                End Sub)
    Next
    ' The limits themselves are accepted: 100 tanks, 1 level and 1 ship.
    steps.Add(Sub() Fill("Bea", "100", "1", "1"))
    steps.Add(Sub() Click("cmdNuovo"))
    steps.Add(Sub() Click("cmdChiudi"))
    StartProgram(steps.ToArray())
    Assert.Equal(bad.Length, refused)
    Assert.Equal({"<default>", "Anna", "Bea"}, ProfileNames())
    Assert.Equal("Bea", MyConfig.GetCurrentProfileName())
  End Sub

  <Fact()> Public Sub LoadingDropsOrRepairsBadProfilesAndMissingCurrentFallsBackToDefault()
    ' Ghost names no profile, so <default> becomes current; the blank and <default> names, the
    ' String-typed AstrohelpPresent and the nameless item are expected to drop, while Fix's counts
    ' are repaired.
    UseConfig(ConfigXml("Ghost",
      Profile("Good", 5, 2, 3, "<AstrohelpPresent type=""Boolean"">True</AstrohelpPresent>"),
      Profile("Fix", 500, 0, -5),
      Profile("   ", 3, 10, 25),
      Profile("<default>", 9, 9, 9),
      Profile("Text", 3, 10, 25, "<AstrohelpPresent type=""String"">True</AstrohelpPresent>"),
      "<Item type=""Dictionary(Of String, Object)""><NumTanks type=""Integer"">3</NumTanks></Item>",
      "<Item type=""Dictionary(Of String, Object)""><Name type=""String"">Old</Name></Item>"))
    ' The second pass checks that Save writes the repaired profiles so they load back identically.
    For pass As Integer = 1 To 2 ' as loaded, then saved and loaded again
      Assert.Equal({"<default>", "Good", "Fix", "Old"}, ProfileNames())
      Assert.Equal("<default>", MyConfig.GetCurrentProfileName())
      Assert.Equal(3, MyConfig.CurrentProfileGetKeyAsInteger("NumTanks"))
      Dim good As Dictionary(Of String, Object) = MyConfig.GetProfileByName("Good")
      Assert.Equal({5, 2, 3}, {good("NumTanks"), good("LastLevel"), good("ShipPerLevel")})
      Assert.True(CBool(good("AstrohelpPresent")))
      Dim fix As Dictionary(Of String, Object) = MyConfig.GetProfileByName("Fix")
      Assert.Equal({3, 10, 25}, {fix("NumTanks"), fix("LastLevel"), fix("ShipPerLevel")})
      Assert.False(CBool(fix("AstrohelpPresent")))
      ' Old holds only a name; the counts it lacks take the same defaults Fix is repaired to.
      Dim old As Dictionary(Of String, Object) = MyConfig.GetProfileByName("Old") ' the counts it lacks take their defaults
      Assert.Equal({3, 10, 25}, {old("NumTanks"), old("LastLevel"), old("ShipPerLevel")})
      MyConfig.Save()
      UseConfig(File.ReadAllText(ConfigFile))
    Next
  End Sub

  <Fact()> Public Sub LoadingSkipsElementsWithoutAKnownType()
    ' A root that is untyped or not a Dictionary is ignored entirely, so only <default> is left
    ' and the named current profile is not used.
    For Each root As String In {"<AlienConfig type=""List(Of Object)"">", "<AlienConfig>"}
      UseConfig(root & "<CurrentProfileName type=""String"">Anna</CurrentProfileName></AlienConfig>")
      Assert.Equal({"<default>"}, ProfileNames())
      Assert.Equal("<default>", MyConfig.GetCurrentProfileName())
    Next
    ' Untyped elements inside a profile and beside Profiles are skipped without losing the profile
    ' around them.
    UseConfig(ConfigXml("Anna", Profile("Anna", 5, 2, 3, "<Note>x</Note>")).Replace("</Profiles>", "</Profiles><Note>y</Note>"))
    Assert.Equal({"<default>", "Anna"}, ProfileNames())
    Assert.Equal(5, MyConfig.CurrentProfileGetKeyAsInteger("NumTanks"))
  End Sub
End Class
