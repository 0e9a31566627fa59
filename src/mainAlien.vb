' Runs the whole game: Main nests a program loop, a game loop and a level loop, and each loop ends
' on a shared flag set by EseguiCicloGioco, VisualizzaRisultato or the form's event handlers.
' IniziaProgramma must run first, because it creates the window, screen, keyboard and clock and
' loads the bitmaps and DirectSound buffers that every later routine uses. Each frame moves both
' command objects, checks collisions, redraws, and then plays the enumSound values that the
' drawing and score routines hand back. When a game ends, a closing message chosen from the
' outcome is shown, followed by the high-score table kept in a text file.
Option Explicit On 
Option Strict On

Public Module mainAlien
  ''' <summary>
  ''' Flag bits for the winmm play-sound calls; they are meant to be combined with Or.
  ''' </summary>
  Public Const SND_ALIAS As Integer = &H10000
  Public Const SND_ALIAS_ID As Integer = &H110000
  Public Const SND_ALIAS_START As Integer = 0
  Public Const SND_APPLICATION As Integer = &H80
  Public Const SND_ASYNC As Integer = &H1
  Public Const SND_FILENAME As Integer = &H20000
  Public Const SND_LOOP As Integer = &H8
  Public Const SND_MEMORY As Integer = &H4
  Public Const SND_NODEFAULT As Integer = &H2
  Public Const SND_NOSTOP As Integer = &H10
  Public Const SND_NOWAIT As Integer = &H2000
  Public Const SND_PURGE As Integer = &H40
  Public Const SND_RESERVED As Integer = CInt(&HFF000000)
  Public Const SND_RESOURCE As Integer = &H40004
  Public Const SND_SYNC As Integer = &H0
  Public Const SND_TYPE_MASK As Integer = &H170007
  Public Const SND_VALID As Integer = &H1F
  Public Const SND_VALIDFLAGS As Integer = &H17E01F

  Private Declare Function sndPlaySoundMem Lib "winmm.dll" _
                        Alias "sndPlaySoundA" ( _
                        ByVal lpBuffer() As Byte, _
                        ByVal uFlags As Integer) As Integer

  ''' <summary>
  ''' Height of the brown ground strip that DisegnaSfondo draws along the bottom edge, in the same
  ''' units as GameScreen.Height. Both command objects get the same value, so everyone shares one
  ''' ground line.
  ''' </summary>
  Public Const GROUNDHEIGHT As Integer = 28
  ''' <summary>
  ''' Read from the current profile in Main. EseguiCicloGioco ends the game when the completed level
  ''' equals it, and VisualizzaRisultato tests it to choose the victory text.
  ''' </summary>
  Public LastLevel                  As Integer
  ''' <summary>
  ''' Declared WithEvents so that the Closed and LostFocus handlers at the end of the module can
  ''' attach to it.
  ''' </summary>
  Private WithEvents GameWindow     As frmAlien
  Private GameScreen                As clsScreen
  Private GameKeyboard              As clsKeyboard
  Private GameTimer                 As clsClock
  Private ShipImage                 As System.Drawing.Bitmap
  Private CruiserImage              As System.Drawing.Bitmap
  Private RaiderImage               As System.Drawing.Bitmap
  Private TankImage                 As System.Drawing.Bitmap
  ''' <summary>
  ''' FlagFineSchema ends the level loop in Main, FlagFinePartita ends the game loop, and
  ''' FlagFineProgramma ends the outer program loop.
  ''' </summary>
  Private FlagFineSchema            As Boolean
  Private FlagFinePartita           As Boolean
  Private FlagFineProgramma         As Boolean ' Alla fine il giocatore può interrompere tutto...
  Private ComandoTerrestre          As clsEarthlingCommand
  Private ComandoAlieno             As clsAlienCommand
  ''' <summary>
  ''' One secondary buffer per sound, loaded once from embedded WAV resources in IniziaProgramma and
  ''' played only through PlaySound.
  ''' </summary>
  Private dxRiff As Microsoft.DirectX.DirectSound.SecondaryBuffer
  Private dxBomb As Microsoft.DirectX.DirectSound.SecondaryBuffer
  Private dxDing As Microsoft.DirectX.DirectSound.SecondaryBuffer
  Private dxExplode As Microsoft.DirectX.DirectSound.SecondaryBuffer
  Private dxExplodeBoss As Microsoft.DirectX.DirectSound.SecondaryBuffer
  Private dxAstrohelp As Microsoft.DirectX.DirectSound.SecondaryBuffer
  Private dxFire As Microsoft.DirectX.DirectSound.SecondaryBuffer
  Private dxShield As Microsoft.DirectX.DirectSound.SecondaryBuffer
  Private dxTada As Microsoft.DirectX.DirectSound.SecondaryBuffer

  Sub Main()
    IniziaProgramma()
    ' Read after IniziaProgramma, so it already reflects any configuration the user saved with F4
    ' during the introduction.
    LastLevel = MyConfig.CurrentProfileGetKeyAsInteger("LastLevel")
    Do ' finche' non e' finito il programma...

      ' IniziaPartita builds fresh command objects, so scores and lives start over for each game.
      IniziaPartita()
      Do ' finche' non e' finita la partita... (ricominciata all'inizio dopo GAME OVER)
        IniziaSchema()
        Do ' ciclo che viene ripetuto finchŽ non finisce lo schema
          EseguiCicloGioco()
        Loop Until FlagFineSchema ' cicla attraverso le azioni per ogni aggiornamento dello schermo
      Loop Until FlagFinePartita
      ' This also decides, through the key the user presses there, whether the outer loop runs
      ' another game.
      VisualizzaRisultato()
    Loop Until FlagFineProgramma
    TerminaProgramma()
  End Sub

  Public Sub IniziaProgramma()
    Randomize()
    ' Starting with FlagFinePartita True keeps the LostFocus handler from pausing during the
    ' introduction.
    FlagFinePartita = True ' We start with a Game Over
    GameWindow = New frmAlien()
    GameWindow.Show()
    GameScreen = New clsScreen(GameWindow.picScreen)
    GameKeyboard = New clsKeyboard(GameWindow)
    GameTimer = New clsClock(GameWindow.timerClock)

    Dim MyStream As System.IO.Stream

    ' For each sprite, the bitmap is read from an embedded resource and its black pixels are made
    ' transparent, so PutImage leaves the background visible around the shape.
    MyStream = My.Application.GetType().Assembly.GetManifestResourceStream("IxvoVo.TANK.bmp")
    TankImage = CType(System.Drawing.Image.FromStream(MyStream), System.Drawing.Bitmap)
    TankImage.MakeTransparent(System.Drawing.Color.Black)
    MyStream.Close()

    MyStream = My.Application.GetType().Assembly.GetManifestResourceStream("IxvoVo.SHIP.bmp")
    ShipImage = CType(System.Drawing.Image.FromStream(MyStream), System.Drawing.Bitmap)
    ShipImage.MakeTransparent(System.Drawing.Color.Black)
    MyStream.Close()

    MyStream = My.Application.GetType().Assembly.GetManifestResourceStream("IxvoVo.CRUISER.bmp")
    CruiserImage = CType(System.Drawing.Image.FromStream(MyStream), System.Drawing.Bitmap)
    CruiserImage.MakeTransparent(System.Drawing.Color.Black)
    MyStream.Close()

    MyStream = My.Application.GetType().Assembly.GetManifestResourceStream("IxvoVo.RAIDER.bmp")
    RaiderImage = CType(System.Drawing.Image.FromStream(MyStream), System.Drawing.Bitmap)
    RaiderImage.MakeTransparent(System.Drawing.Color.Black)
    MyStream.Close()

    ' Load sounds
    Dim dxDevice As New Microsoft.DirectX.DirectSound.Device
    ' DirectSound needs a window to tie its cooperative level to, so the device is bound to
    ' GameWindow.
    dxDevice.SetCooperativeLevel(GameWindow, Microsoft.DirectX.DirectSound.CooperativeLevel.Normal)
    ' A single default description is shared by all nine buffers.
    Dim bufferDesc As New Microsoft.DirectX.DirectSound.BufferDescription

    Dim dxAssembly As System.Reflection.Assembly = GameWindow.GetType().Assembly
    ' Pay attention: project properties must be: Wav = FileType, BuildAction = EmbeddedResuorce, else exception at runtime
    Dim dxStream As System.IO.Stream

    dxStream = dxAssembly.GetManifestResourceStream("IxvoVo.riff.wav")
    dxRiff = New Microsoft.DirectX.DirectSound.SecondaryBuffer(dxStream, bufferDesc, dxDevice)
    dxStream.Close()

    dxStream = dxAssembly.GetManifestResourceStream("IxvoVo.bomb.wav")
    dxBomb = New Microsoft.DirectX.DirectSound.SecondaryBuffer(dxStream, bufferDesc, dxDevice)
    dxStream.Close()

    dxStream = dxAssembly.GetManifestResourceStream("IxvoVo.ding.wav")
    dxDing = New Microsoft.DirectX.DirectSound.SecondaryBuffer(dxStream, bufferDesc, dxDevice)
    dxStream.Close()

    dxStream = dxAssembly.GetManifestResourceStream("IxvoVo.explode.wav")
    dxExplode = New Microsoft.DirectX.DirectSound.SecondaryBuffer(dxStream, bufferDesc, dxDevice)
    dxStream.Close()

    dxStream = dxAssembly.GetManifestResourceStream("IxvoVo.ExplodeBoss.wav")
    dxExplodeBoss = New Microsoft.DirectX.DirectSound.SecondaryBuffer(dxStream, bufferDesc, dxDevice)
    dxStream.Close()

    dxStream = dxAssembly.GetManifestResourceStream("IxvoVo.Astrohelp.wav")
    dxAstrohelp = New Microsoft.DirectX.DirectSound.SecondaryBuffer(dxStream, bufferDesc, dxDevice)
    dxStream.Close()

    dxStream = dxAssembly.GetManifestResourceStream("IxvoVo.fire.wav")
    dxFire = New Microsoft.DirectX.DirectSound.SecondaryBuffer(dxStream, bufferDesc, dxDevice)
    dxStream.Close()

    dxStream = dxAssembly.GetManifestResourceStream("IxvoVo.shield.wav")
    dxShield = New Microsoft.DirectX.DirectSound.SecondaryBuffer(dxStream, bufferDesc, dxDevice)
    dxStream.Close()

    dxStream = dxAssembly.GetManifestResourceStream("IxvoVo.tada.wav")
    dxTada = New Microsoft.DirectX.DirectSound.SecondaryBuffer(dxStream, bufferDesc, dxDevice)
    dxStream.Close()

    ' The clock must be running before Presentazione, because its typing loop waits on
    ' GameTimer.AwaitTick.
    GameTimer.Start()
    Presentazione()
  End Sub

  Private Sub GameWindow_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles GameWindow.Closed
    ' After cleanup, End stops the whole program at once, so control never goes back into Main's
    ' loops.
    TerminaProgramma()
    End
  End Sub

  ''' <summary>
  ''' Draws a legend of the four sprites with their labels. It then builds the instructions from the
  ''' profile's name, number of tanks, last level and ships per level, and types them out with F4
  ''' configuration enabled.
  ''' </summary>
  Public Sub Presentazione()
    Dim msg As String
    Dim iLevel As Integer
    Dim profileName As String

    DisegnaSfondo()
    GameScreen.Locate(3, 20)
    GameScreen.Print("ALIEN - info@alien.example - 1995-2011")
    GameScreen.PutImage(43, 68, ShipImage)
    GameScreen.Locate(6, 4)
    GameScreen.Print("Nave spaziale")
    GameScreen.PutImage(57, 137, CruiserImage)
    GameScreen.Locate(10, 4)
    GameScreen.Print("Incrociatore")
    GameScreen.PutImage(51, 205, RaiderImage)
    GameScreen.Locate(14, 5)
    GameScreen.Print("Incursore")
    GameScreen.PutImage(35, 294, TankImage)
    GameScreen.Locate(18, 5)
    GameScreen.Print("Antiaerea")
    GameScreen.Locate(19, 5)
    GameScreen.Print("terrestre")

    GameScreen.Locate(24, 20)
    GameScreen.Print("Premere F4 per la configurazione")
    GameScreen.Update()

    profileName = MyConfig.CurrentProfileGetKeyAsString("Name")
    Dim numTanks As Integer = MyConfig.CurrentProfileGetKeyAsInteger("NumTanks")
    iLevel = MyConfig.CurrentProfileGetKeyAsInteger("LastLevel")
    Dim ShipPerLevel As Integer = MyConfig.CurrentProfileGetKeyAsInteger("ShipPerLevel")

    ' The "<default>" profile gets the impersonal greeting; any other profile is addressed by
    ' name.
    If profileName <> "<default>" Then
      msg = profileName + ", un orribile pericolo minaccia la Terra. Il tuo compito è di "
    Else
      msg = "Un orribile pericolo minaccia la Terra. Il tuo compito è di "
    End If
    msg &= "abbattere le navi spaziali degli invasori Alieni prima "
    msg &= "che arrivino a terra. Devi evitare le bombe che le "
    msg &= "navi lanciano e i proiettili degli incrociatori. "
    msg &= "Gli incursori non sparano ma tentano di atterrare "
    msg &= "rapidamente con una traiettoria verticale. Puoi essere "
    msg &= "colpito " & CStr(numTanks) & " volte, ma né le navi né gli incursori "
    msg &= "devono atterrare, o sarai comunque perduto. "
    msg &= "Il gioco termina dopo " & CStr(iLevel) & " schemi da "
    msg &= CStr(ShipPerLevel) & " navi ciascuno, "
    msg &= "quando appare l'astronave principale, "
    msg &= "che deve essere abbattuta sparando a raffica. "
    msg &= "Usa i tasti SINISTRA e DESTRA per muoverti, SU per sparare,"
    msg &= " GIÙ per lo scudo di energia, ESC per uscire e "
    msg &= "SPAZIO per fermare il gioco. "
    msg &= "Che la Forza sia con te!"

    VisualizzaMessaggioConMusica(msg, True)
  End Sub

  ''' <summary>
  ''' Clears the whole screen to dark blue and redraws the ground. It runs every frame before the
  ''' sprites are drawn, so it also erases the previous frame.
  ''' </summary>
  Public Sub DisegnaSfondo()
    GameScreen.SetColor(clsScreen.DOSColor.Grey, clsScreen.DOSColor.DarkBlue)
    GameScreen.Cls()
    GameScreen.BoxFilled(0, GameScreen.Height - GROUNDHEIGHT, GameScreen.Width, GROUNDHEIGHT, clsScreen.DOSColor.Brown)
  End Sub

  ''' <summary>
  ''' Sound requests handed back ByRef by the drawing routines. SNDNONE is the first member, value
  ''' 0, so a freshly declared variable that no routine touched plays nothing.
  ''' </summary>
  Enum enumSound
    SNDNONE
    SNDFIRE
    SNDBOMB
    SNDSHIELD
    SNDEXPLODE
    SNDEXPLODEBOSS
    SNDASTROHELPBEGIN
    SNDASTROHELPSTOP
    SNDDING
    SNDTADA
    SNDRIFF
    SNDSTOP
  End Enum
  ''' <summary>
  ''' Returns the longest leading piece of at most maxlen characters, cut at its last space.
  ''' Example: "abc def ghi" with maxlen 6 gives "abc de", whose last space is at index 3, so the
  ''' result is "abc". A piece with no space is hard-cut at maxlen, and a string that already fits
  ''' comes back unchanged.
  ''' </summary>
  Private Function NextStringPart(ByVal m As String, ByVal maxlen As Integer) As String
    If m.Length <= maxlen Then Return m
    m = m.Substring(0, maxlen)
    Dim pos As Integer = m.LastIndexOf(" "c)
    If pos = -1 Then Return m
    Return m.Substring(0, pos)
  End Function

  ''' <summary>
  ''' Loops the riff and types the message one character per clock tick, in 50-character lines
  ''' starting at row 5, column 20. Esc, or an F4 dialog that was accepted, stops the typing and
  ''' skips the "press a key" prompt. The riff is stopped on every exit path.
  ''' </summary>
  Public Sub VisualizzaMessaggioConMusica(ByVal msg As String, ByVal enableF4 As Boolean)
    Dim lineInput As String
    Dim testo As String
    Dim k As Integer
    Dim i As Integer
    Dim mustBreak As Boolean

    PlaySound(enumSound.SNDRIFF)
    mustBreak = False
    i = 0
    Do While Len(msg) <> 0
      i += 1
      lineInput = NextStringPart(msg, 50)
      ' NextStringPart returns the whole remainder when it fits, so equality marks the last line.
      If lineInput = msg Then
        msg = "" ' Exit
      Else
        ' TrimStart removes the space where the line was broken, so the next line does not begin
        ' with a blank.
        msg = msg.Substring(lineInput.Length).TrimStart
      End If
      GameScreen.Locate(4 + i, 20)
      For k = 0 To lineInput.Length - 1
        testo = lineInput.Substring(k, 1)
        GameScreen.Print(testo, True)
        GameScreen.Update()
        GameTimer.AwaitTick()
        ' This is True only when the configuration dialog was accepted. A cancelled dialog
        ' restarts the riff and the typing carries on.
        If enableF4 AndAlso CheckForConfigRequest() Then
          mustBreak = True
          Exit Do
        End If
        ' Exit Do leaves both the character loop and the line loop.
        If GameKeyboard.InKey() = ChrW(27) Then
          mustBreak = True
          Exit Do
        End If
      Next
    Loop
    If Not mustBreak Then
      ' The last text row is 4 + i, so the prompt sits one blank row below it.
      GameScreen.Locate(5 + i + 1, 20)
      GameScreen.Print("Premi un tasto per continuare")
      GameScreen.Update()
      Do
        GameTimer.AwaitInstant()
        ' Accepting the configuration dialog also counts as the key press that ends the wait.
        If enableF4 AndAlso CheckForConfigRequest() Then
          Exit Do
        End If
      Loop Until GameKeyboard.InKey() <> ChrW(0)
    End If
    PlaySound(enumSound.SNDSTOP)
  End Sub
  ''' <summary>
  ''' Consumes the F4 press, so one press opens one dialog, and silences the riff while the dialog
  ''' is open. Returns True only when EditConfig reports True; otherwise the riff restarts from the
  ''' beginning, because SNDSTOP rewound it.
  ''' </summary>
  Private Function CheckForConfigRequest() As Boolean
    If GameKeyboard.IsPressed(Keys.F4) Then
      GameKeyboard.Reset(Keys.F4)
      PlaySound(enumSound.SNDSTOP)
      If MyConfigDialog.EditConfig(GameWindow) Then
        Return True
      Else
        PlaySound(enumSound.SNDRIFF)
      End If
    End If
    Return False
  End Function

  ''' <summary>
  ''' Grants an extra tank each time the score crosses a multiple of 10000, detected by the
  ''' remainder falling. Example: lastScore 9900 and score 10100 give 9900 &gt; 100, so one tank is
  ''' added and snd becomes SNDDING. At most one tank is added per call, and snd is left untouched
  ''' when no tank is earned.
  ''' </summary>
  Public Sub VisualizzaPunteggio(ByVal terra As clsEarthlingCommand, ByVal alieni As clsAlienCommand, ByRef snd As enumSound)
    Static lastScore As Integer
    Dim msg As String

    ' A score of 0 means a new game, so the Static value left over from the previous game is
    ' cleared.
    If terra.Score = 0 Then lastScore = 0
    If lastScore Mod 10000 > terra.Score Mod 10000 Then
      terra.NumTanks += 1
      snd = enumSound.SNDDING
    End If
    lastScore = terra.Score
    GameScreen.Locate(24, 1)
    msg = "Level: " & CStr(alieni.Level) & " - Your score: " & CStr(terra.Score) & " - Ship down: " & CStr(alieni.ShipDown) & " Lives: " & CStr(terra.NumTanks)
    msg &= " Profile name: " & MyConfig.GetCurrentProfileName
    ' The status row starts at column 1 and is cut to 78 characters to fit on one screen line.
    If msg.Length > 78 Then msg = msg.Substring(0, 78)
    GameScreen.Print(msg)
  End Sub
  Public Sub IniziaPartita()
    ComandoTerrestre = New clsEarthlingCommand(GameWindow, GameScreen, GROUNDHEIGHT)
    ComandoAlieno = New clsAlienCommand(GameWindow, GameScreen, GROUNDHEIGHT)
    ' Each side needs the other as its enemy before PrepareNewLevel or any frame runs.
    ComandoTerrestre.ImpostaNemici(ComandoAlieno)
    ComandoAlieno.ImpostaNemici(ComandoTerrestre)
    ' Clearing this also re-enables the pause on focus loss.
    FlagFinePartita = False
  End Sub
  Public Sub IniziaSchema()
    Dim snd As enumSound
    FlagFineSchema = False
    DisegnaSfondo()
    ComandoTerrestre.PrepareNewLevel()
    ComandoAlieno.PrepareNewLevel()
    VisualizzaPunteggio(ComandoTerrestre, ComandoAlieno, snd)
    GameScreen.Update()
    ' The sound, if any, comes from VisualizzaPunteggio, which can report an extra tank at the
    ' start of a level.
    PlaySound(snd)
    ' Drops keys pressed during the transition, so they don't act in the new level.
    GameKeyboard.Reset()
  End Sub
  ''' <summary>
  ''' One frame, in this order: move, resolve collisions, clear, draw, show the score, present the
  ''' screen, play sounds, then wait for the next tick.
  ''' </summary>
  Public Sub EseguiCicloGioco()
    Dim snd As enumSound
    Dim snd1 As enumSound
    Dim sprite As clsSprite
    Dim userQuit As Boolean
    Dim snd2 As enumSound

    ComandoTerrestre.MuoviSprite(GameKeyboard, userQuit)
    ' Setting all three flags skips the ending text in VisualizzaRisultato. The records screen
    ' still appears, and it resets FlagFineProgramma, so only Esc there actually leaves the
    ' program.
    If userQuit Then
      FlagFineSchema = True
      FlagFinePartita = True
      FlagFineProgramma = True
      Exit Sub
    End If
    ComandoAlieno.MuoviSprite()
    ComandoTerrestre.ControllaCollisioni()
    ComandoAlieno.ControllaCollisioni()
    DisegnaSfondo()
    ' Each routine reports at most one sound through its own variable. All of them are played only
    ' after the screen update.
    ComandoTerrestre.VisualizzaSprite(snd1)
    ComandoAlieno.VisualizzaSprite(snd)
    VisualizzaPunteggio(ComandoTerrestre, ComandoAlieno, snd2)
    GameScreen.Update()
    PlaySound(snd1)
    PlaySound(snd)
    PlaySound(snd2)
    GameTimer.AwaitTick()
    ' A landing ends both the level and the game.
    If ComandoAlieno.FlagLanded Then
      FlagFineSchema = True
      FlagFinePartita = True
    End If
    ' Cerca fine schema.
    ' Il livello finisce se:
    ' 1) Dall'ultima nave AlienShipPerLevel gli incrociatori e gli incursori
    '    non ci sono piu'
    ' 2) Se e' esploso l'assaltatore o se l'assaltatore e' stato abbattuto
    ' 3) Di tutte le bombe o pallottole che sono state sparate
    '    non ce n'e' piu' una in corso
    ' ...ogni volta che finisce un livello i carri armati guadagnano 200pt (AlienLevel*200)
    If (ComandoAlieno.ShipDown = clsAlienCommand.ShipPerLevel Or (ComandoAlieno.AstrobossExploded = True)) AndAlso
      (ComandoAlieno.CruiserNum = 0 And IsNothing(ComandoAlieno.Raider)) Then
      ' Provisionally finished; an Astrohelp still present, or any live bullet or bomb, vetoes it.
      ' The level then ends on a later frame once they are all gone.
      FlagFineSchema = True
      If Not (ComandoTerrestre.Astrohelp Is Nothing) Then FlagFineSchema = False
      ' controlla che non ci siano proiettili negli array
      For Each sprite In ComandoAlieno.Bullets
        If Not IsNothing(sprite) Then
          FlagFineSchema = False
          Exit For
        End If
      Next
      If FlagFineSchema Then
        ' controlla che non ci siano bombe negli array
        For Each sprite In ComandoAlieno.Bombs
          If Not IsNothing(sprite) Then
            FlagFineSchema = False
            Exit For
          End If
        Next
        If FlagFineSchema Then
          ' se arriva qui ha completato lo schema
          ComandoTerrestre.Score += 200 * ComandoAlieno.Level
          ' Clearing the configured last level ends the game, and VisualizzaRisultato then picks a
          ' victory text.
          If ComandoAlieno.Level = LastLevel Then FlagFinePartita = True
        End If
      End If
    End If
  End Sub

  '=============================================================================
  ' Funzioni che riproducono i files WAV
#Region "Implementazioni sonore con API"
  ''' <summary>
  ''' Each short effect has one buffer. If it is already playing, it is rewound to the start instead
  ''' of being started again. The riff and Astrohelp loop until their own stop cases, which also
  ''' rewind them so the next start begins from the top.
  ''' </summary>
  Public Sub PlaySound(ByVal snd As enumSound)
    Select Case snd
      Case enumSound.SNDNONE : Exit Sub
      Case enumSound.SNDFIRE
        If dxFire.Status.Playing Then
          dxFire.SetCurrentPosition(0)
        Else
          dxFire.Play(0, Microsoft.DirectX.DirectSound.BufferPlayFlags.Default)
        End If
      Case enumSound.SNDBOMB
        If dxBomb.Status.Playing Then
          dxBomb.SetCurrentPosition(0)
        Else
          dxBomb.Play(0, Microsoft.DirectX.DirectSound.BufferPlayFlags.Default)
        End If
      Case enumSound.SNDSHIELD
        If dxShield.Status.Playing Then
          dxShield.SetCurrentPosition(0)
        Else
          dxShield.Play(0, Microsoft.DirectX.DirectSound.BufferPlayFlags.Default)
        End If
      Case enumSound.SNDEXPLODE
        If dxExplode.Status.Playing Then
          dxExplode.SetCurrentPosition(0)
        Else
          dxExplode.Play(0, Microsoft.DirectX.DirectSound.BufferPlayFlags.Default)
        End If
      Case enumSound.SNDEXPLODEBOSS
        If dxExplodeBoss.Status.Playing Then
          dxExplodeBoss.SetCurrentPosition(0)
        Else
          dxExplodeBoss.Play(0, Microsoft.DirectX.DirectSound.BufferPlayFlags.Default)
        End If
      Case enumSound.SNDASTROHELPBEGIN
        ' This keeps looping until SNDASTROHELPSTOP arrives.
        dxAstrohelp.Play(0, Microsoft.DirectX.DirectSound.BufferPlayFlags.Looping)
      Case enumSound.SNDASTROHELPSTOP
        dxAstrohelp.Stop()
        dxAstrohelp.SetCurrentPosition(0)
        Exit Sub
      Case enumSound.SNDDING
        dxDing.Play(0, Microsoft.DirectX.DirectSound.BufferPlayFlags.Default)
      Case enumSound.SNDTADA
        dxTada.Play(0, Microsoft.DirectX.DirectSound.BufferPlayFlags.Default)
      Case enumSound.SNDRIFF
        dxRiff.Play(0, Microsoft.DirectX.DirectSound.BufferPlayFlags.Looping)
      Case enumSound.SNDSTOP
        ' SNDSTOP affects only the riff, not the effects.
        dxRiff.Stop()
        dxRiff.SetCurrentPosition(0)
        Exit Sub
    End Select
  End Sub
#End Region

  ''' <summary>
  ''' Unless the user quit during play, shows an ending. There is victory when the last level was
  ''' cleared, either by shooting all its ships or by destroying the Astroboss on its level, with
  ''' separate texts for surviving or not. Otherwise the landing texts depend on tanks left and
  ''' aliens killed. The records table follows, and the routine waits for Space or Enter to play
  ''' again, or Esc to exit.
  ''' </summary>
  Public Sub VisualizzaRisultato()
    Dim msg As String

    If Not (FlagFineProgramma) Then
      If ComandoAlieno.Level = LastLevel And (ComandoAlieno.ShipDown = clsAlienCommand.ShipPerLevel Or (ComandoAlieno.Level = clsAlienCommand.AstrobossLevel And (ComandoAlieno.AstrobossExploded = True))) Then
        If ComandoTerrestre.NumTanks > 0 Then
          msg = "Sei un GRANDE! Anche gli Alieni riconoscono il tuo valore, "
          msg &= "ed hanno deciso di stipulare la PACE PERPETUA con la "
          msg &= "Terra. A te la riconoscenza di tutto il genere umano, "
          msg &= "Gloria, ricchezza e potere! (Gloria è la bellissima "
          msg &= "figlia del presidente mondiale)."
        Else
          msg = "Sei stato un GRANDE! Anche gli Alieni hanno riconosciuto il tuo "
          msg &= "valore, ed hanno deciso di stipulare la PACE PERPETUA "
          msg &= "con la Terra. Il tuo gesto eroico merita la riconoscenza "
          msg &= "di tutto il genere umano: ti sei immolato per salvare "
          msg &= "l'umanità. Ti faranno un bel monumento alla memoria! "
          msg &= "Non sei contento ?"
        End If
      ElseIf (ComandoTerrestre.NumTanks > 0) Then
        ' With no aliens killed at all, the player is treated as a collaborator.
        If ComandoAlieno.NumAlienDead = 0 Then
          msg = "Atterrano gli Alieni e ti portano in trionfo, ringraziandoti "
          msg &= "dell'eccellente lavoro svolto come infiltrato sul "
          msg &= "pianeta Terra. La tua collaborazione è "
          msg &= "stata determinante per il pieno successo dell'invasione. "
          msg &= "Puoi aspirare a grandi cariche sotto il nuovo dominio "
          msg &= "Alieno. Anche la principessina Aliena vuole la tua mano! "
          msg &= "(Peccato che somigli più a un polipo che a una ragazza)."
        Else
          msg = "Nonostante la tua strenua difesa, gli Alieni sono "
          msg &= "riusciti a sbarcare sulla Terra. Per tua disgrazia "
          msg &= "ti hanno catturato vivo, dopo che ne hai uccisi "
          msg &= CStr(ComandoAlieno.NumAlienDead) & ". Non vorrei proprio essere nei tuoi panni!"
        End If
      Else
        msg = "Nonostante la tua eroica resistenza, gli Alieni sono "
        msg &= "riusciti a sbarcare sulla Terra. Comunque a te "
        msg &= "poco importa, dal momento che sei morto prima di "
        msg &= "assistere allo sbarco!"
      End If

      VisualizzaMessaggioConMusica(msg, False)
    End If

    DisplayRecords()
    GameKeyboard.Reset() ' flush della tastiera
    GameScreen.Locate(20, 15)
    GameScreen.Print("Premi INVIO o SPAZIO per continuare - ESC per uscire")
    GameScreen.Update()

    ' Reset here, so a quit during play does not by itself end the program; only Esc below does.
    FlagFineProgramma = False
    Do
      ' Any key other than Space, Enter or Esc is ignored.
      GameTimer.AwaitInstant()
      Dim pressedKey As Char = GameKeyboard.InKey
      Select Case pressedKey
        Case " "c : Exit Do
        Case ControlChars.Cr : Exit Do
        Case ChrW(27)
          FlagFineProgramma = True
          Exit Do
      End Select
    Loop
  End Sub

  Public Sub TerminaProgramma()
    ' Called from Main after the loops end and from the Closed handler.
    GameTimer.Stop()
    GameScreen.Dispose()
  End Sub

  Public Sub DisplayRecords()
    '
    ' possono essere usati fino a 255 files contemporaneamente, quindi
    ' questa e` una soluzione sicura per il salvataggio dei records:
    ' si apre un file binario in scrittura, e si chiude subito, per
    ' liberare un file-descriptor. Se il file non esiste viene creato.
    '
    Dim records(0 To 10) As Long
    Dim persone(0 To 10) As String
    Dim k As Integer
    Dim i As Integer
    Dim pletter As String

    ' k ends up one past the last entry loaded.
    k = 1

    FileOpen(1, ".\IxvoVo.rec", OpenMode.Binary, OpenAccess.Default, OpenShare.Default, -1)
    FileClose(1)

    ' ora lo apre in lettura e carica il file
    FileOpen(1, ".\IxvoVo.rec", OpenMode.Input, OpenAccess.Default, OpenShare.Default, -1)

    ' Each entry is a score followed by a name on the same line, as written by the save loop
    ' below. Reading stops at a zero score, at end of file right after a score, or after 10
    ' entries.
    Do Until EOF(1)
      Input(1, records(k))
      If records(k) = 0 Or EOF(1) Then Exit Do
      persone(k) = LineInput(1)
      k += 1
      If k > 10 Then Exit Do
    Loop
    FileClose(1)

    DisegnaSfondo()
    GameScreen.Locate(4, 20)
    GameScreen.Print("Everytime Top Best High Score Recordmen:")
    For i = 1 To k - 1
      GameScreen.Locate(5 + i, 20)
      GameScreen.Print(Microsoft.VisualBasic.Right(" " & CStr(i), 2) & ") " & CStr(records(i)), True)
      GameScreen.Locate(5 + i, 40)
      GameScreen.Print(persone(i))
    Next


    ' Prima visualizza i nuovi records
    GameScreen.Locate(5 + i + 1, 20)
    ' The For loop left i equal to k, so this line sits one blank row below the last listed entry.
    GameScreen.Print("Your score: " & CStr(ComandoTerrestre.Score))
    ' Searches for the first slot whose score is lower than the player's. Empty slots hold 0, so a
    ' positive score always fits somewhere among the first 10, while a score of 0 never qualifies.
    ' Example: records 500, 300, 0 and score 400 stop at k = 2.
    k = 1
    Do
      If ComandoTerrestre.Score > records(k) Then
        ' nuovo record
        PlaySound(enumSound.SNDTADA)
        GameScreen.Update()

        ' The box is placed a quarter of the way across the window and three quarters of the way
        ' down. An empty name, as Cancel also returns, abandons saving.
        pletter = InputBox("New record! Input Your Name: ", GameWindow.Text, , GameWindow.Left + GameWindow.Width \ 4, GameWindow.Top + 3 * GameWindow.Height \ 4)
        If pletter = "" Then Exit Do

        ' Moves slots k to 9 down by one, dropping the old tenth entry, to free slot k.
        For i = 10 To k + 1 Step -1
          records(i) = records(i - 1) : persone(i) = persone(i - 1)
        Next i


        records(k) = ComandoTerrestre.Score : persone(k) = pletter

        ' salva sul file
        FileOpen(1, ".\IxvoVo.rec", OpenMode.Output, OpenAccess.Default, OpenShare.Default, -1)
        i = 1
        Do
          PrintLine(1, records(i), persone(i))
          i += 1
        Loop While i <= 10 AndAlso records(i) <> 0
        FileClose(1)

        ' Redraws the table so that it includes the new entry.
        DisegnaSfondo()
        GameScreen.Locate(4, 20)
        GameScreen.Print("Everytime Top Best High Score Recordmen:")
        For i = 1 To 10

          If records(i) = 0 Then Exit For
          GameScreen.Locate(5 + i, 20)
          GameScreen.Print(Microsoft.VisualBasic.Right(" " & CStr(i), 2) & ") " & CStr(records(i)), True)
          GameScreen.Locate(5 + i, 40)
          GameScreen.Print(persone(i))

        Next i
        ' Only one record is inserted per call.
        Exit Do
      End If
      ' richiama il ciclo finchŽ non trova lo spazio dove inserire il Record
      k += 1
    Loop While k <= 10
  End Sub

  '=============================================================================
  'COMMON CODE
  ' Synchronization

  Public Sub PauseGame()
    ' Polls every 10 ms, and DoEvents lets the form process input while this loop holds the
    ' thread. Space is cleared before the wait, so an earlier press does not resume at once, and
    ' after it, so the resuming press is not seen by the game.
    GameScreen.BigMessage("Game paused. Press SPACE to resume.")
    GameKeyboard.Reset(Keys.Space)
    Do
      System.Windows.Forms.Application.DoEvents() ' rescans lost events
      System.Threading.Thread.Sleep(10)
    Loop Until GameKeyboard.IsPressed(Keys.Space)
    GameKeyboard.Reset(Keys.Space)
  End Sub

  Private Sub GameWindow_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles GameWindow.LostFocus
    ' Pauses only while a game is in progress; FlagFinePartita is True during the introduction and
    ' between games.
    If Not FlagFinePartita Then PauseGame()
  End Sub

End Module
