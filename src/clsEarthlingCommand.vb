' Runs the player's side of the game: the tank, its bullets and the Astrohelp ship. The
' constructor loads four embedded bitmaps. ImpostaNemici must supply the alien command before
' MuoviSprite or ControllaCollisioni are used, because both read its Bullets and Bombs arrays.
' MuoviSprite and ControllaCollisioni only set flags and positions, and VisualizzaSprite acts on
' those flags: it draws, picks a sound, removes an exploded tank and frees used bullets.
Option Explicit On 

Imports System.IO

'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
'
' Package of class for Spacewar game
'
' clsEarthlingCommand - static sprites (tank + bullets)
'
'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

Public Class clsEarthlingCommand
  ' dimension of sprite elements
  Private Const MAXBULLETNUM As Integer = 20
  Private Const BULLETDIMX As Integer = 2
  Private Const BULLETDIMY As Integer = 8
  Private Const BULLETVELY As Integer = 16
  ''' <summary>
  ''' BoxFilled receives this value, and GetDOSColor maps index 15 to white (255,255,255).
  ''' </summary>
  Private Const BULLETCOLOR As Integer = 15 ' 4 bits of one pixel

  Private Const ASTROHELPSPEED As Integer = 16
  ''' <summary>
  ''' Astrohelp fires once every this many MuoviSprite calls. The counter runs 1 to 5, and when it
  ''' reaches 5 it resets to 0 and sets isFiring.
  ''' </summary>
  Private Const ASTROHELPFIREGAP As Integer = 5

  Public Score As Integer = 0
  ''' <summary>
  ''' Remaining lives. VisualizzaSprite subtracts one each time the tank explodes, and no new tank
  ''' is built once the count reaches zero.
  ''' </summary>
  Public NumTanks As Integer
  Public Tank As clsAlienSprite
  Public Astrohelp As clsAlienSprite
  ''' <summary>
  ''' The upper bound is 20, so there are 21 slots. Nothing marks a free slot; a slot is filled when
  ''' the player fires and cleared when the bullet leaves the top or has isUsed set.
  ''' </summary>
  Public Bullets(MAXBULLETNUM) As clsAlienSprite

  Private SpaceWidth As Integer
  Private SpaceHeight As Integer
  Private TankImage, ShieldImage, ExplodeImage, AstrohelpImage As Bitmap
  ''' <summary>
  ''' Set when Astrohelp launches and cleared only by PrepareNewLevel, so Astrohelp crosses the
  ''' screen at most once per level.
  ''' </summary>
  Private AstrohelpCome As Boolean
  Private AstrohelpGap As Integer

  Private Const TANKSPEED As Integer = 8

  'PUBLIC function of class
  Public Sub New(ByVal frmwin As frmAlien, _
                 ByVal clsscr As clsScreen, _
                 ByVal grdhgt As Integer)
    Dim myStream As Stream

    NumTanks = MyConfig.CurrentProfileGetKeyAsInteger("NumTanks")
    frmGame = frmwin
    scrGame = clsscr
    SpaceWidth = clsscr.Width
    ' The ground strip of grdhgt pixels is excluded from the play area, so the tank sits on the
    ' strip's top edge. For example, a height of 480 with grdhgt 20 gives 460, and a tank 16
    ' pixels tall is placed at posy 444.
    SpaceHeight = clsscr.Height - grdhgt

    '' load the image of earthling tank
    myStream = My.Application.GetType.Assembly.GetManifestResourceStream("IxvoVo.TANK.bmp")
    TankImage = CType(Image.FromStream(myStream), Bitmap)
    TankImage.MakeTransparent(Color.Black)
    myStream.Close()

    '' load the image of earthling tank shield
    myStream = My.Application.GetType.Assembly.GetManifestResourceStream("IxvoVo.SHIELD.bmp")
    ShieldImage = CType(Image.FromStream(myStream), Bitmap)
    ShieldImage.MakeTransparent(Color.Black)
    myStream.Close()

    '' load the image of earthling tank explosion
    myStream = My.Application.GetType.Assembly.GetManifestResourceStream("IxvoVo.EXPLODE.bmp")
    ExplodeImage = CType(Image.FromStream(myStream), Bitmap)
    ExplodeImage.MakeTransparent(Color.Black)
    myStream.Close()

    '' load the image of earthling Astrohelp
    myStream = My.Application.GetType.Assembly.GetManifestResourceStream("IxvoVo.astrohelp.bmp")
    AstrohelpImage = CType(Image.FromStream(myStream), Bitmap)
    AstrohelpImage.MakeTransparent(Color.Black)
    myStream.Close()

  End Sub

  ''' <summary>
  ''' Stores the alien command whose Bullets, Bombs, ShipDown and target lookup the other methods
  ''' depend on.
  ''' </summary>
  Public Sub ImpostaNemici(ByVal cmd As clsAlienCommand)
    cmdAlieni = cmd
  End Sub

  Public Sub PrepareNewLevel()
    ' Swapping in a fresh array drops every bullet still in flight from the previous level.
    Dim newBullets(MAXBULLETNUM) As clsAlienSprite

    Bullets = newBullets
    ' A tank that survived the previous level keeps its position. A missing tank is rebuilt
    ' centred on the ground only if lives remain; for example, a width of 640 and a tank 32 wide
    ' give posx 304.
    If IsNothing(Tank) And NumTanks > 0 Then
      Tank = New clsAlienSprite(TankImage)
      Tank.posx = (SpaceWidth - Tank.dimx) \ 2
      Tank.posy = (SpaceHeight - Tank.dimy)
      Tank.velx = TANKSPEED
    End If
    AstrohelpCome = False
  End Sub

  Public Sub MuoviSprite(ByVal keyb As clsKeyboard, ByRef esc As Boolean)
    Dim sp As clsAlienSprite
    Dim i As Integer
    Dim pres As Boolean

    ' handle bullets
    For i = 0 To Bullets.Length - 1
      sp = Bullets(i)
      If Not IsNothing(sp) Then ' Nothing means free bullet
        sp.posy = sp.posy - sp.vely
        ' remove out of range
        If (sp.posy <= -sp.dimy) Then
          Bullets(i) = Nothing
        End If
      End If
    Next i

    '' handle keyboard
    esc = False
    ' Escape is reset after it is read, so esc is True only on the call that first sees a press.
    If keyb.IsPressed(clsKeyboard.ESCAPE) Then
      keyb.Reset(clsKeyboard.ESCAPE)
      esc = True
    End If
    If keyb.IsPressed(clsKeyboard.SPACE) Then
      mainAlien.PauseGame()
    End If

    'move tank (static element) inside the screen
    If IsNothing(Tank) Then
      If NumTanks > 0 Then
        ' make a new tank if the last bullet exploded
        For i = 0 To cmdAlieni.Bullets.Length - 1
          If Not IsNothing(cmdAlieni.Bullets(i)) Then Exit For
        Next
        If i = cmdAlieni.Bullets.Length Then
          For i = 0 To cmdAlieni.Bombs.Length - 1
            If Not IsNothing(cmdAlieni.Bombs(i)) Then Exit For
          Next
          If i = cmdAlieni.Bombs.Length Then
            Tank = New clsAlienSprite(TankImage)
            Tank.posx = (SpaceWidth - Tank.dimx) \ 2
            Tank.posy = (SpaceHeight - Tank.dimy)
            Tank.velx = TANKSPEED
          End If
        End If
      End If
    Else
      ' shift the tank
      If (keyb.IsPressed(clsKeyboard.KEYLEFT)) Then Tank.posx = Math.Max(0, Tank.posx - Tank.velx)
      ' Moves are clamped so the tank stays fully on screen. With a width of 640 and a tank 32
      ' wide, posx 604 moving right by 8 becomes min(608, 612) = 608.
      If (keyb.IsPressed(clsKeyboard.KEYRIGHT)) Then Tank.posx = Math.Min(SpaceWidth - Tank.dimx, Tank.posx + Tank.velx)

      ' make-up the tank shield
      Tank.isShielded = False
      If (keyb.IsPressed(clsKeyboard.KEYDOWN)) Then
        Tank.isShielded = True
      End If

      ' add a new bullet
      Tank.isFiring = False
      If (keyb.IsPressed(clsKeyboard.KEYUP)) Then
        ' Resetting Up, together with clsKeyboard's per-key lock, means each physical press fires
        ' at most one bullet even while the key is held.
        keyb.Reset(clsKeyboard.KEYUP)
        ' A shielded tank cannot fire. If all 21 slots are taken, the press is dropped.
        If Not Tank.isShielded Then
          For i = 0 To Bullets.Length - 1
            sp = Bullets(i)
            If IsNothing(sp) Then
              sp = New clsAlienSprite
              sp.dimx = BULLETDIMX : sp.dimy = BULLETDIMY
              ' Centres the bullet on the tank and places it just above: a tank at posx 304 that
              ' is 32 wide, with a bullet 2 wide, gives posx 319.
              sp.posx = Tank.posx + (Tank.dimx - sp.dimx) \ 2
              sp.posy = Tank.posy - sp.dimy
              sp.velx = 0 : sp.vely = BULLETVELY
              Bullets(i) = sp
              Tank.isFiring = True
              Exit For
            End If
          Next i
        End If
      End If
    End If


    '' handle Astrohelp 
    If MyConfig.CurrentProfileGetKeyAsBoolean("AstrohelpPresent") Then
      If Not AstrohelpCome Then
        If Not IsNothing(Tank) Then
          pres = False
          If keyb.IsPressed(clsKeyboard.F1) Then
            pres = True
          ElseIf cmdAlieni.ShipDown > clsAlienCommand.ShipPerLevel \ 2 AndAlso Rnd() > 0.9 Then
            pres = True
          End If
          If pres Then
            Astrohelp = New clsAlienSprite(AstrohelpImage)
            Astrohelp.posx = 0
            Astrohelp.posy = 0
            Astrohelp.velx = ASTROHELPSPEED
            Astrohelp.vely = 0
            AstrohelpCome = True
            mainAlien.PlaySound(mainAlien.enumSound.SNDASTROHELPBEGIN)
            AstrohelpGap = 0
          End If
        End If
      Else
        If Not IsNothing(Astrohelp) Then
          ' Astrohelp crosses the top edge from left to right at 16 pixels per call. It is removed
          ' once its right edge passes SpaceWidth, while AstrohelpCome stays True.
          Astrohelp.posx = Astrohelp.posx + Astrohelp.velx
          If Astrohelp.posx > SpaceWidth - Astrohelp.dimx Then
            mainAlien.PlaySound(mainAlien.enumSound.SNDASTROHELPSTOP)
            Astrohelp = Nothing
          End If
          If Not IsNothing(Astrohelp) Then
            ' handle astrohelp firing gap
            AstrohelpGap = AstrohelpGap + 1
            If AstrohelpGap = ASTROHELPFIREGAP Then
              AstrohelpGap = 0
              Astrohelp.isFiring = True
            End If
          End If
        End If
      End If
    End If

  End Sub

  ''' <summary>
  ''' Uses the bounding-box HitTest, which returns False for Nothing, so empty alien slots are
  ''' skipped. While shielded, every touching projectile is marked exploding and used. While
  ''' unshielded, the first hit marks that projectile used and the tank exploding, and the scan
  ''' stops there.
  ''' </summary>
  Public Sub ControllaCollisioni()
    '' handle collisioni
    Dim bomb, bullet As clsAlienSprite

    '' bombs
    If Not IsNothing(Tank) Then
      For Each bomb In cmdAlieni.Bombs
        If Tank.HitTest(bomb) Then
          If Tank.isShielded Then
            bomb.isExploding = True
            bomb.isUsed = True
          Else
            bomb.isUsed = True
            Tank.isExploding = True
            Exit For
          End If
        End If
      Next
      '' bullets
      If Not Tank.isExploding Then
        ' Bullets are checked only if no bomb has already destroyed the tank this frame.
        For Each bullet In cmdAlieni.Bullets
          If Tank.HitTest(bullet) Then
            If Tank.isShielded Then
              bullet.isExploding = True
              bullet.isUsed = True
            Else
              bullet.isUsed = True
              Tank.isExploding = True
              Exit For
            End If
          End If
        Next
      End If
    End If
  End Sub

  ''' <summary>
  ''' Reports at most one sound through mySound. Explosion has the highest priority, then shield,
  ''' then firing, and the value stays SNDNONE otherwise.
  ''' </summary>
  Public Sub VisualizzaSprite(ByRef mySound As mainAlien.enumSound)
    Dim sp As clsAlienSprite
    Dim i As Integer
    Dim llx, lly As Integer

    'paint tank (static element)
    mySound = mainAlien.enumSound.SNDNONE

    If Not IsNothing(Tank) Then
      If Tank.isExploding Then
        '' draw the explosion in place of the tank
        mySound = mainAlien.enumSound.SNDEXPLODE

        ' Centres the explosion on the tank. A 32x16 tank at (304,444) with a 48x48 explosion
        ' draws at (296,428).
        llx = Tank.posx + (Tank.dimx - ExplodeImage.Width) \ 2
        lly = Tank.posy + (Tank.dimy - ExplodeImage.Height) \ 2
        scrGame.PutImage(llx, lly, ExplodeImage)
        ' The explosion is shown for a single frame, then the tank is dropped and a life is spent;
        ' MuoviSprite's respawn logic takes over from here.
        Tank = Nothing ' erase tank from static element
        NumTanks = NumTanks - 1
      Else
        ' draw the tank as image of tank
        If Tank.isShielded Then
          mySound = mainAlien.enumSound.SNDSHIELD
          scrGame.PutImage(Tank.posx, Tank.posy, TankImage)
          scrGame.PutImage(Tank.posx, Tank.posy, ShieldImage)
        Else
          scrGame.PutImage(Tank.posx, Tank.posy, TankImage)
          ' maybe make a sound
          If Tank.isFiring Then
            mySound = mainAlien.enumSound.SNDFIRE
          End If
        End If
      End If
    End If

    '' paint bullets sprite
    For i = 0 To Bullets.Length - 1
      sp = Bullets(i)
      If Not IsNothing(sp) Then
        ' Bullets flagged isUsed are freed here instead of being drawn.
        If sp.isUsed Then    ' sprite is exploding or just hit a bomb
          Bullets(i) = Nothing ' erase new sprite memory
        Else
          scrGame.BoxFilled(sp.posx, sp.posy, sp.dimx, sp.dimy, BULLETCOLOR)
        End If
      End If
    Next i

    '' paint astrohelp
    If Not IsNothing(Astrohelp) Then
      scrGame.PutImage(Astrohelp.posx, Astrohelp.posy, AstrohelpImage)

      ' fire astrohelp gun at most dangerous alien
      If Astrohelp.isFiring Then
        ' Draws a magenta line from Astrohelp's bottom centre to the chosen alien's centre and
        ' sets that alien's isExploding flag.
        Dim spa As clsAlienSprite = cmdAlieni.GetMoreDangerousAlienSprite(Tank)
        If spa IsNot Nothing Then
          scrGame.Line(Astrohelp.GetMidX(), Astrohelp.GetLowY(), _
                       spa.GetMidX(), spa.GetMidY(), clsScreen.DOSColor.Magenta)
          spa.isExploding = True
        End If
        ' isFiring is cleared whether or not a target was found, so each firing gap yields at most
        ' one shot.
        Astrohelp.isFiring = False
      End If
    End If

  End Sub

  Private frmGame As frmAlien
  Private scrGame As clsScreen
  ''' <summary>
  ''' Set by ImpostaNemici. MuoviSprite, ControllaCollisioni and VisualizzaSprite all dereference
  ''' it.
  ''' </summary>
  Private cmdAlieni As clsAlienCommand
End Class
