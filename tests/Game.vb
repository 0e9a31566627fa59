Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the player's part while the game's own loops wait: each tick of a forms timer posts the next
''' step to the message loop (so a box it opens still sees the ticks that answer it), and a step that
''' cannot run yet (its dialog is not open) is tried again on the next tick. With no step left it
''' closes any other window and types ESC, so no test waits on the player.
''' </summary>
Friend Class Player
  Implements IDisposable
  Private ReadOnly steps As List(Of Action)
  Private WithEvents clock As New Timer With {.Interval = 60}
  Private ReadOnly poster As New Control()
  Private nextStep, tries As Integer
  Private posted As Boolean
  Private failure As Exception

  Public Sub New(ByVal ParamArray actions() As Action)
    steps = New List(Of Action)(actions)
    poster.CreateControl()
    clock.Start()
  End Sub

  Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs) Handles clock.Tick
    If posted Then Return
    If nextStep = steps.Count Then
      For Each other As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) TypeOf f IsNot frmAlien).ToList()
        other.Close()
      Next
      If Window() IsNot Nothing Then Type(ChrW(27))
      Return
    End If
    posted = True
    poster.BeginInvoke(New Action(AddressOf RunStep))
  End Sub

  Private Sub RunStep()
    posted = False
    Dim k As Integer = nextStep
    nextStep += 1
    Try
      steps(k)()
    Catch ex As Exception
      If tries < 50 Then nextStep = k Else failure = ex
      tries += 1
    End Try
  End Sub

  ''' <summary>Fails the test when a step never could run.</summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    clock.Dispose()
    poster.Dispose()
    If failure IsNot Nothing OrElse nextStep < steps.Count Then Throw New InvalidOperationException("The player's step " & nextStep & " did not run.", failure)
  End Sub
End Class

''' <summary>
''' The game as mainAlien joins it: its private fields, read as the module keeps them, and the keys a
''' player presses on its window.
''' </summary>
Friend Module Game
  Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Static Or BindingFlags.Instance

  Public Function Field(ByVal name As String) As Object
    Return GetType(mainAlien).GetField(name, Hidden).GetValue(Nothing)
  End Function

  Public Function Window() As frmAlien
    Return CType(Field("_GameWindow"), frmAlien) ' WithEvents keeps it in _GameWindow
  End Function

  Public Function Picture() As PictureBox
    Return CType(Window().Controls("picScreen"), PictureBox)
  End Function

  Public Function Terra() As clsEarthlingCommand
    Return CType(Field("ComandoTerrestre"), clsEarthlingCommand)
  End Function

  Public Function Alieni() As clsAlienCommand
    Return CType(Field("ComandoAlieno"), clsAlienCommand)
  End Function

  Public Function Playing(ByVal buffer As String) As Boolean
    Return Field(buffer).Status.Playing
  End Function

  Private Sub Raise(ByVal method As String, ByVal args As EventArgs)
    GetType(Control).GetMethod(method, Hidden).Invoke(Window(), New Object() {args})
  End Sub

  Public Sub KeyDown(ByVal key As Keys)
    Raise("OnKeyDown", New KeyEventArgs(key))
  End Sub

  Public Sub KeyUp(ByVal key As Keys)
    Raise("OnKeyUp", New KeyEventArgs(key))
  End Sub

  Public Sub Type(ByVal ch As Char)
    Raise("OnKeyPress", New KeyPressEventArgs(ch))
  End Sub

  Public Sub LoseFocus()
    Raise("OnLostFocus", EventArgs.Empty)
  End Sub

  ''' <summary>UP again: the keyboard takes a held key once, so the player lets it go first.</summary>
  Public Sub Fire()
    KeyUp(Keys.Up)
    KeyDown(Keys.Up)
  End Sub

  ''' <summary>IniziaProgramma with the player's steps; by default ESC skips the introduction.</summary>
  Public Sub StartProgram(ByVal ParamArray steps() As Action)
    If steps.Length = 0 Then steps = New Action() {Sub() Type(ChrW(27))}
    Dim previous As frmAlien = Window()
    Using New Player(steps)
      IniziaProgramma()
    End Using
    If previous IsNot Nothing Then previous.Dispose()
  End Sub

  ''' <summary>The first level of a new game, as Main starts it.</summary>
  Public Sub StartGame()
    StartProgram()
    LastLevel = MyConfig.CurrentProfileGetKeyAsInteger("LastLevel")
    IniziaPartita()
    IniziaSchema()
  End Sub

  ''' <summary>Game frames until the condition holds, at most max of them.</summary>
  Public Sub PlayUntil(ByVal condition As Func(Of Boolean), Optional ByVal max As Integer = 60)
    Dim n As Integer = 0
    Do Until condition() OrElse n = max
      EseguiCicloGioco()
      n += 1
    Loop
  End Sub

  Public Function Sprite(ByVal name As String) As Bitmap
    Return New Bitmap(GetType(frmAlien).Assembly.GetManifestResourceStream("IxvoVo." & name & ".bmp"))
  End Function

  ''' <summary>A still alien of the given art whose middle is x, with its top at y.</summary>
  Public Function Alien(ByVal name As String, ByVal x As Integer, ByVal y As Integer) As clsAlienSprite
    Dim a As New clsAlienSprite(Sprite(name))
    a.posx = x - a.dimx \ 2
    a.posy = y
    Return a
  End Function

  ''' <summary>Open forms other than the game's window and its configuration dialog.</summary>
  Public Function Dialogs() As List(Of Form)
    Return Application.OpenForms.Cast(Of Form).Where(Function(f) TypeOf f IsNot frmAlien AndAlso TypeOf f IsNot MyConfigDialog).ToList()
  End Function

  ''' <summary>Answers the open box: types the text, if any, and presses OK.</summary>
  Public Sub Answer(Optional ByVal text As String = Nothing)
    Dim box As Form = Dialogs().Single()
    If text IsNot Nothing Then box.Controls.OfType(Of TextBox)().Single().Text = text
    box.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
  End Sub

  Public ReadOnly ConfigFile As String = Path.Combine(Application.StartupPath, "AlienConfig.xml")

  ''' <summary>
  ''' Puts the given AlienConfig.xml beside the program (none for Nothing) and makes MyConfig load it
  ''' again, as at the next start.
  ''' </summary>
  Public Sub UseConfig(ByVal xml As String)
    If xml Is Nothing Then File.Delete(ConfigFile) Else File.WriteAllText(ConfigFile, xml)
    GetType(MyConfig).GetField("_configSetting", Hidden).SetValue(Nothing, Nothing)
    GetType(MyConfig).GetField("_currentProfileDict", Hidden).SetValue(Nothing, Nothing)
  End Sub

  ''' <summary>A profile as AlienConfig.xml holds it; more is added inside it as it stands.</summary>
  Public Function Profile(ByVal name As String, ByVal tanks As Integer, ByVal levels As Integer, ByVal ships As Integer,
                          Optional ByVal more As String = "") As String
    Return String.Format("<Item type=""Dictionary(Of String, Object)""><Name type=""String"">{0}</Name>" &
      "<NumTanks type=""Integer"">{1}</NumTanks><LastLevel type=""Integer"">{2}</LastLevel>" &
      "<ShipPerLevel type=""Integer"">{3}</ShipPerLevel>{4}</Item>", Security.SecurityElement.Escape(name), tanks, levels, ships, more)
  End Function

  Public Function ConfigXml(ByVal current As String, ByVal ParamArray profiles() As String) As String
    Return "<AlienConfig type=""Dictionary(Of String, Object)""><CurrentProfileName type=""String"">" & current &
      "</CurrentProfileName><Profiles type=""List(Of Object)"">" & String.Concat(profiles) & "</Profiles></AlienConfig>"
  End Function

  Public Function ProfileNames() As String()
    Return MyConfig.RootSettingGetKeyAsList("Profiles").Select(Function(p) MyConfig.UserDictGetKeyAsString(CType(p, Dictionary(Of String, Object)), "Name")).ToArray()
  End Function
End Module
