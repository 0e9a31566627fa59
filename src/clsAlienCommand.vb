' Runs the alien side of the game: it loads the sprite bitmaps, sets up each level, moves and
' spawns every alien object one step per call, resolves hits from the earthlings' bullets, and
' draws the result while picking a sound to play. Live objects sit in fixed arrays whose empty
' slots are Nothing, or in the single Raider and Astroboss references. Spawning and firing are
' paced by per-step gap counters. Hits found in ControllaCollisioni only set isExploding and
' isUsed flags, and VisualizzaSprite later draws the explosion, clears the slot and adds score.
' ImpostaNemici must supply the earthling command before any of these run, because they read its
' Tank, Bullets and Score.
Imports System.IO
Public Class clsAlienCommand

    ''' <summary>
    ''' Arrays are declared with these values as upper bounds, so each holds one more slot than the
    ''' constant. Spawning caps live ships at MAXSHIPNUM through ShipGenerated - ShipDown, and
    ''' cruisers through CruiserNum.
    ''' </summary>
    Private Const MAXSHIPNUM As Integer = 4
    Private Const MAXCRUISERNUM As Integer = 4
    Private Const MAXBULLETNUM As Integer = 20
    Private Const MAXBOMBNUM As Integer = 20
    ''' <summary>
    ''' Lowest y a cruiser patrols to while it is active; cruisers bounce between 0 and this line.
    ''' </summary>
    Private Const MAXCRUISERLINE As Integer = 267

    Private Const BOMBDIMX As Integer = 6
    Private Const BOMBDIMY As Integer = 6

    Private Const MINSHIPGAP As Integer = 20
    Private Const MINCRUISERGAP As Integer = 20

    Private Const MAXCRUISERSPEEDX As Integer = 8
    Private Const MAXCRUISERSPEEDY As Integer = 5

    ''' <summary>
    ''' Per-type kill values: VisualizzaSprite adds the ALIENSPER value to NumAlienDead and the
    ''' SCOREPER value to the earthling score when that sprite explodes.
    ''' </summary>
    Private Const ALIENSPERASTROBOSS As Integer = 5000
    Private Const ALIENSPERSHIP As Integer = 100
    Private Const ALIENSPERRAIDER As Integer = 10
    Private Const ALIENSPERCRUISER As Integer = 1

    Private Const SCOREPERASTROBOSS As Integer = 1000
    Private Const SCOREPERSHIP As Integer = 150
    Private Const SCOREPERRAIDER As Integer = 100
    Private Const SCOREPERCRUISER As Integer = 50

    Private Const BULLETDIMX As Integer = 2
    Private Const BULLETDIMY As Integer = 8
    Private Const BULLETVELY As Integer = 16

    Private Const BULLETCOLOR As Integer = 13
    Private Const BOMBCOLOR As Integer = 12
    Private Const BURNEDCOLOR As Integer = 15

    ''' <summary>
    ''' Number of frames the boss explosion keeps flashing after the frame in which the boss is
    ''' destroyed.
    ''' </summary>
    Private Const ASTROBOSSEXPLOSIONDURATION As Integer = 7

    Private SpaceWidth As Integer
    Private SpaceHeight As Integer
    ''' <summary>
    ''' Shared fields, so every new instance overwrites them from the current configuration profile.
    ''' </summary>
    Public Shared ShipPerLevel As Integer
    Public Shared AstrobossLevel As Integer

    Public Level As Integer = 0
    Public NumAlienDead As Integer = 0
    Private FlagEndLevel As Boolean

    Public Ships(MAXSHIPNUM) As clsAlienSprite
    Public Cruisers(MAXCRUISERNUM) As clsAlienSprite
    Public Bullets(MAXBULLETNUM) As clsAlienSprite
    Public Bombs(MAXBOMBNUM) As clsAlienSprite
    Public Raider As clsAlienSprite
    Public Astroboss As clsAlienSprite

    ''' <summary>
    ''' Pacing counters: each is incremented once per MuoviSprite call and compared with a
    ''' threshold, then reset to 0 when its spawn or shot happens.
    ''' </summary>
    Public ShipGap As Integer = 0
    ''' <summary>
    ''' ShipGenerated - ShipDown is the number of ships still on screen, landed ones included,
    ''' because only an explosion removes a ship and raises ShipDown.
    ''' </summary>
    Public ShipGenerated As Integer = 0
    Public ShipDown As Integer = 0

    Private ShipImage As Bitmap
    Private CruiserImage As Bitmap
    Private RaiderImage As Bitmap
    Private ExplodeImage As Bitmap
    Private ExplodeBossImage As Bitmap
    Private ExplodeBossImageNeg As Bitmap
    Private AstrobossImage As Bitmap

    Public AstrobossExploded As Boolean = False
    ''' <summary>
    ''' The boss's last position and a frame countdown, kept after Astroboss is set to Nothing, so
    ''' the explosion can still be drawn on later frames.
    ''' </summary>
    Public AstrobossExplosionCount As Integer
    Public AstrobossExplosionPositionX As Integer
    Public AstrobossExplosionPositionY As Integer

    Public BombGap As Integer = 0
    Public CruiserGap As Integer = 0
    Public CruiserNum As Integer = 0
    Public BulletGap As Integer = 0
    Public RaiderGap As Integer = 0
    Public AstrobossGap As Integer = 0

    ''' <summary>
    ''' MaxBombGap starts at ShipPerLevel and drops by one per ship destroyed, so bombs fall more
    ''' often as the level goes on. MaxRaiderGap starts at 0, so a level's first raider appears on
    ''' the first step on which raiders are allowed.
    ''' </summary>
    Private MaxBombGap As Integer
    Private MaxBulletGap As Integer
    Private MaxRaiderGap As Integer

    ''' <summary>
    ''' Set when any ship, the raider or the boss reaches the ground; while it is True, no more
    ''' bombs are dropped.
    ''' </summary>
    Public FlagLanded As Boolean
    Private frmGame As frmAlien
    Private scrGame As clsScreen
    ' comandante nemico
    Private cmdTerrestri As clsEarthlingCommand

    ''' <summary>
    ''' Reads the level settings, records the form and screen, and loads every sprite bitmap before
    ''' the first level is prepared.
    ''' </summary>
    Sub New(ByVal frmwin As frmAlien, ByVal clsscr As clsScreen, ByVal grdhgt As Integer)
        MyBase.New()

        ShipPerLevel = MyConfig.CurrentProfileGetKeyAsInteger("ShipPerLevel")
        AstrobossLevel = MyConfig.CurrentProfileGetKeyAsInteger("LastLevel")
        frmGame = frmwin
        scrGame = clsscr

        SpaceWidth = clsscr.Width
        ' The ground strip of height grdhgt is excluded, so SpaceHeight is the y at which aliens
        ' count as landed.
        SpaceHeight = clsscr.Height - grdhgt

        Dim stream As Stream

        ' Each bitmap is an embedded resource; black is made transparent so only the sprite's
        ' shape is drawn and hit-tested.
        stream = Me.GetType().Assembly.GetManifestResourceStream("IxvoVo.SHIP.bmp")

        ShipImage = CType(Bitmap.FromStream(stream), Bitmap)
        ShipImage.MakeTransparent(Color.Black)

        stream.Close()

        stream = Me.GetType().Assembly.GetManifestResourceStream("IxvoVo.CRUISER.bmp")
        CruiserImage = CType(Bitmap.FromStream(stream), Bitmap)
        CruiserImage.MakeTransparent(Color.Black)
        stream.Close()

        stream = Me.GetType().Assembly.GetManifestResourceStream("IxvoVo.RAIDER.bmp")
        RaiderImage = CType(Bitmap.FromStream(stream), Bitmap)
        RaiderImage.MakeTransparent(Color.Black)
        stream.Close()

        stream = Me.GetType().Assembly.GetManifestResourceStream("IxvoVo.Astroboss.bmp")
        AstrobossImage = CType(Bitmap.FromStream(stream), Bitmap)
        AstrobossImage.MakeTransparent(Color.Black)
        stream.Close()

        stream = Me.GetType().Assembly.GetManifestResourceStream("IxvoVo.EXPLODE.bmp")
        ExplodeImage = CType(Bitmap.FromStream(stream), Bitmap)
        ExplodeImage.MakeTransparent(Color.Black)
        stream.Close()

        stream = Me.GetType().Assembly.GetManifestResourceStream("IxvoVo.ExplodeBoss.bmp")
        ExplodeBossImage = CType(Bitmap.FromStream(stream), Bitmap)
        ExplodeBossImage.MakeTransparent(Color.Black)
        stream.Close()

        stream = Me.GetType().Assembly.GetManifestResourceStream("IxvoVo.ExplodeBossNeg.bmp")
        ExplodeBossImageNeg = CType(Bitmap.FromStream(stream), Bitmap)
        ExplodeBossImageNeg.MakeTransparent(Color.Black)
        stream.Close()

    End Sub

    ''' <summary>
    ''' Stores the earthling command; it must be set before MuoviSprite, ControllaCollisioni or
    ''' VisualizzaSprite run, since they dereference it.
    ''' </summary>
    Public Sub ImpostaNemici(ByVal cmd As clsEarthlingCommand)
        cmdTerrestri = cmd
    End Sub
    ''' <summary>
    ''' Clears every sprite array and counter for the next level. Level is raised first, so the
    ''' first call starts level 1.
    ''' </summary>
    Public Sub PrepareNewLevel()

        Level += 1
        ReDim Ships(MAXSHIPNUM)
        ReDim Bombs(MAXBOMBNUM)
        ReDim Cruisers(MAXCRUISERNUM)
        ReDim Bullets(MAXBULLETNUM)
        Raider = Nothing
        Astroboss = Nothing
        ' With ShipPerLevel = 10, bombs wait more than 10 steps at first and less as ships fall.
        MaxBombGap = ShipPerLevel
        ' Gap between cruiser shots by level: 20 for levels 1–3, 15 for levels 4–8, 10 for level 9
        ' and 5 from level 10 on.
        MaxBulletGap = 20
        If Level > 3 Then MaxBulletGap = 15
        If Level > 8 Then MaxBulletGap = 10
        If Level > 9 Then MaxBulletGap = 5

        ShipGenerated = 0
        ShipDown = 0

        ShipGap = 0
        BombGap = 0
        CruiserGap = 0
        BulletGap = 0
        RaiderGap = 0
        CruiserNum = 0

        ' On the boss level only, the boss starts at the top of a randomly chosen side and drifts
        ' inward 1 pixel per step.
        If Level = AstrobossLevel Then
            Astroboss = New clsAlienSprite(AstrobossImage)
            AstrobossGap = 0
            If Rnd() > 0.5 Then
                Astroboss.posx = 0
                Astroboss.velx = 1
            Else
                Astroboss.posx = SpaceWidth - Astroboss.dimx
                Astroboss.velx = -1
            End If
            Astroboss.posy = 0
            Astroboss.vely = 1
        End If
    End Sub
    ''' <summary>
    ''' Advances the world one step in a fixed order: bombs, ships and ship spawning, bomb drops,
    ''' cruiser bullets, cruisers and their spawning and firing, the raider, and the boss.
    ''' </summary>
    Public Sub MuoviSprite()
        Dim i As Integer
        Dim myShip As clsAlienSprite
        Dim myCruiser As clsAlienSprite
        Dim j, k As Integer, index1 As Integer, index2 As Integer
        Dim thisBomb As clsAlienSprite
        Dim myBullet As clsAlienSprite
        For i = 0 To Bombs.Length - 1
            thisBomb = Bombs(i)
            If Not IsNothing(thisBomb) Then
                ' A bomb is clamped to SpaceHeight - dimy \ 2 (integer division binds first, so
                ' SpaceHeight - 3) when it lands, and it is removed on the following step.
                If thisBomb.posy = SpaceHeight - thisBomb.dimy \ 2 Then
                    Bombs(i) = Nothing
                Else
                    thisBomb.posx += thisBomb.velx
                    ' Bombs accelerate downward: a bomb released with vely 1 falls 2, 3, 4… pixels
                    ' on successive steps, while keeping its sideways speed.
                    thisBomb.vely += 1
                    thisBomb.posy += thisBomb.vely
                    If thisBomb.posy > SpaceHeight - thisBomb.dimy \ 2 Then _
                        thisBomb.posy = SpaceHeight - thisBomb.dimy \ 2
                End If
            End If
        Next

        ' Ships are neither moved nor spawned on the boss level.
        If Level <> AstrobossLevel Then


            For i = 0 To Ships.Length - 1
                myShip = Ships(i)
                If Not IsNothing(myShip) Then
                    myShip.posx += myShip.velx
                    myShip.posy += myShip.vely
                    ' On leaving the play width, the ship reverses and takes one step back in the
                    ' new direction.
                    If myShip.posx < 0 Or myShip.posx > SpaceWidth - myShip.dimx Then
                        myShip.velx = -myShip.velx
                        myShip.posx += myShip.velx
                    End If
                    ' A ship touching the ground stops there, and the whole command is flagged as
                    ' landed.
                    If myShip.posy >= SpaceHeight - myShip.dimy Then
                        myShip.posy = SpaceHeight - myShip.dimy
                        myShip.isLanded = True
                        FlagLanded = True
                    End If
                End If
            Next

            ShipGap += 1
            ' A ship is spawned only if the level quota is not used up, at least MINSHIPGAP steps
            ' have passed, fewer than MAXSHIPNUM ships are live, and a 10% random draw succeeds.
            If ShipGenerated < ShipPerLevel And ShipGap >= MINSHIPGAP And ShipGenerated - ShipDown < MAXSHIPNUM And Rnd() >= 0.9 Then
                For i = 0 To Ships.Length - 1
                    myShip = Ships(i)
                    If IsNothing(myShip) Then
                        myShip = New clsAlienSprite(ShipImage)
                        myShip.posy = 0
                        myShip.vely = 1
                        If Level > 5 Then myShip.vely = 2
                        If Rnd() > 0.5 Then
                            myShip.posx = 0
                            ' Horizontal speed is 4–7 pixels per step, pointed away from the side
                            ' the ship enters from.
                            myShip.velx = Int(Rnd() * 4) + 4
                        Else
                            myShip.posx = SpaceWidth - myShip.dimx
                            myShip.velx = -(Int(Rnd() * 4) + 4)
                        End If
                        Ships(i) = myShip
                        ShipGap = 0
                        ShipGenerated += 1
                        Exit For
                    End If
                Next i
            End If
        End If
        ' isBombing only lasts one step; it is set again below if this ship drops a bomb, and
        ' VisualizzaSprite reads it to pick the bomb sound.
        For i = 0 To Ships.Length - 1
            If Not IsNothing(Ships(i)) Then Ships(i).isBombing = False
        Next

        BombGap += 1

        ' Bombs need a live tank, a ship or the boss on screen, no landing yet, and more than
        ' MaxBombGap steps since the last bomb. Ships do not bomb until at least one ship has been
        ' shot down, but the boss bombs from the start.
        If Not FlagLanded And Not IsNothing(cmdTerrestri.Tank) And (ShipGenerated > ShipDown Or Not IsNothing(Astroboss)) _
            And (ShipDown > 0 Or Not IsNothing(Astroboss)) _
            And BombGap > MaxBombGap Then

            If IsNothing(Astroboss) Then
                ' j picks one of the live ships at random. The loop counts only non-empty slots in
                ' index1, so the j-th live ship drops the bomb, whatever slot it sits in.
                j = Int(Rnd() * (ShipGenerated - ShipDown))
                index1 = 0
                For i = 0 To Ships.Length - 1
                    myShip = Ships(i)
                    If Not IsNothing(myShip) Then
                        If index1 = j Then
                            For index2 = 0 To Bombs.Length - 1
                                thisBomb = Bombs(index2)
                                If IsNothing(thisBomb) Then
                                    thisBomb = New clsAlienSprite
                                    thisBomb.dimx = BOMBDIMX
                                    thisBomb.dimy = BOMBDIMY
                                    ' The bomb is centred under the ship and takes its velocity,
                                    ' so it keeps drifting sideways with the ship.
                                    thisBomb.posx = myShip.posx + (myShip.dimx - thisBomb.dimx) \ 2
                                    thisBomb.posy = myShip.posy + myShip.dimy
                                    thisBomb.velx = myShip.velx
                                    thisBomb.vely = myShip.vely
                                    Bombs(index2) = thisBomb
                                    myShip.isBombing = True
                                    Exit For
                                End If
                            Next
                            Exit For
                        End If
                        index1 += 1
                    End If
                Next i
            Else
                ' The boss drops its bomb from a random x across its width, starting at vely 1.
                k = Int(Rnd() * (Astroboss.dimx - BOMBDIMX))
                index1 = 0
                For index2 = 0 To Bombs.Length - 1
                    thisBomb = Bombs(index2)
                    If IsNothing(thisBomb) Then
                        thisBomb = New clsAlienSprite
                        thisBomb.dimx = BOMBDIMX
                        thisBomb.dimy = BOMBDIMY
                        thisBomb.posx = Astroboss.posx + k
                        thisBomb.posy = Astroboss.posy + Astroboss.dimy
                        thisBomb.velx = Astroboss.velx
                        thisBomb.vely = 1
                        Bombs(index2) = thisBomb
                        Exit For
                    End If
                Next
            End If
            ' The gap resets even when every bomb slot was full and no bomb was placed.
            BombGap = 0
        End If

        ' Cruiser bullets only move downward and are removed once below the play area.
        For j = 0 To Bullets.Length - 1
            myBullet = Bullets(j)
            If Not IsNothing(myBullet) Then
                myBullet.posy += myBullet.vely
                If myBullet.posy > SpaceHeight Then
                    Bullets(j) = Nothing
                End If
            End If
        Next

        For i = 0 To Cruisers.Length - 1
            myCruiser = Cruisers(i)
            If Not IsNothing(myCruiser) Then
                myCruiser.posx += myCruiser.velx
                ' On leaving the width, the reversed velocity is added twice: the first step
                ' undoes the overshoot and the second moves inward. For example, posx -3 with velx
                ' -5 becomes velx 5 and posx 7.
                If myCruiser.posx < 0 Or myCruiser.posx > SpaceWidth - myCruiser.dimx Then
                    myCruiser.velx = -myCruiser.velx
                    myCruiser.posx += myCruiser.velx + myCruiser.velx
                End If
                ' And binds tighter than Or, so cruisers stay active either on a normal level with
                ' ships still to shoot down, or while the boss is alive. Otherwise they leave the
                ' screen.
                If Level <> AstrobossLevel And ShipDown < ShipPerLevel _
                    Or Not IsNothing(Astroboss) Then

                    myCruiser.posy += myCruiser.vely
                    If myCruiser.posy < 0 Or myCruiser.posy > MAXCRUISERLINE Then
                        myCruiser.vely = -myCruiser.vely
                        myCruiser.posy += myCruiser.vely + myCruiser.vely
                    End If

                    ' Random walk: each velocity changes by -1, 0 or +1 per step and is clamped to
                    ' ±MAXCRUISERSPEEDX and ±MAXCRUISERSPEEDY.
                    myCruiser.velx = myCruiser.velx + Int(Rnd() * 3) - 1
                    myCruiser.velx = Math.Max(myCruiser.velx, -MAXCRUISERSPEEDX)
                    myCruiser.velx = Math.Min(myCruiser.velx, MAXCRUISERSPEEDX)
                    myCruiser.vely = myCruiser.vely + Int(Rnd() * 3) - 1
                    myCruiser.vely = Math.Max(myCruiser.vely, -MAXCRUISERSPEEDY)
                    myCruiser.vely = Math.Min(myCruiser.vely, MAXCRUISERSPEEDY)
                Else
                    ' When the level is winding down, cruisers climb 4 pixels per step and free
                    ' their slot once fully above the top edge.
                    myCruiser.vely = -4
                    myCruiser.posy += myCruiser.vely

                    If myCruiser.posy <= -myCruiser.dimy Then
                        Cruisers(i) = Nothing
                        CruiserNum -= 1
                    End If
                End If
            End If
        Next

        ' No cruisers appear on levels 1 and 6. On other levels they spawn under the same active
        ' condition, after at least MINCRUISERGAP steps, below MAXCRUISERNUM live cruisers and
        ' with a 10% chance.
        If Level <> 1 And Level <> 6 And _
            (Level <> AstrobossLevel And ShipDown < ShipPerLevel _
                Or Not IsNothing(Astroboss)) Then

            CruiserGap += 1
            If CruiserGap >= MINCRUISERGAP And CruiserNum < MAXCRUISERNUM And _
                Rnd() > 0.9 Then
                For i = 0 To MAXCRUISERNUM
                    myCruiser = Cruisers(i)
                    If IsNothing(myCruiser) Then
                        myCruiser = New clsAlienSprite(CruiserImage)

                        If Rnd() < 0.5 Then
                            myCruiser.posx = 0
                            ' A new cruiser enters from a random side at 4–8 pixels per step, and
                            ' from either the top or its lowest line moving 2–5 pixels per step
                            ' vertically.
                            myCruiser.velx = Int(Rnd() * 5) + 4
                        Else
                            myCruiser.posx = SpaceWidth - myCruiser.dimx
                            myCruiser.velx = -(Int(Rnd() * 5) + 4)
                        End If
                        If Rnd() < 0.5 Then
                            myCruiser.posy = 0
                            myCruiser.vely = Int(Rnd() * 4) + 2
                        Else
                            myCruiser.posy = MAXCRUISERLINE
                            myCruiser.vely = -(Int(Rnd() * 4) + 2)
                        End If
                        Cruisers(i) = myCruiser
                        CruiserNum += 1
                        CruiserGap = 0
                        Exit For
                    End If
                Next i
            End If
        End If
        ' isFiring is cleared every step and set again only for the cruiser that fires below;
        ' VisualizzaSprite uses it for the fire sound.
        For i = 0 To Cruisers.Length - 1
            If Not IsNothing(Cruisers(i)) Then Cruisers(i).isFiring = False
        Next


        If Level <> 1 And Level <> 6 And _
            (Level <> AstrobossLevel And ShipDown < ShipPerLevel _
                Or Not IsNothing(Astroboss)) _
            And Not IsNothing(cmdTerrestri.Tank) And CruiserNum > 0 Then


            BulletGap += 1
            If BulletGap > MaxBulletGap Then

                ' k chooses one of the CruiserNum live cruisers, found by counting non-empty slots
                ' the same way bomb drops choose a ship.
                k = Int(Rnd() * CruiserNum)
                index1 = 0
                For i = 0 To Cruisers.Length - 1
                    myCruiser = Cruisers(i)
                    If Not IsNothing(myCruiser) Then
                        If index1 = k Then
                            For j = 0 To Bullets.Length - 1
                                myBullet = Bullets(j)
                                If IsNothing(myBullet) Then
                                    myBullet = New clsAlienSprite
                                    myBullet.dimx = BULLETDIMX
                                    myBullet.dimy = BULLETDIMY
                                    myBullet.posx = myCruiser.posx + (myCruiser.dimx - myBullet.dimx) \ 2
                                    myBullet.posy = myCruiser.posy + myCruiser.dimy
                                    myBullet.velx = 0
                                    myBullet.vely = BULLETVELY
                                    Bullets(j) = myBullet
                                    ' BulletGap resets only when a bullet is actually placed, so
                                    ' with every bullet slot full a shot is tried again on the
                                    ' next step.
                                    BulletGap = 0
                                    myCruiser.isFiring = True
                                    Exit For
                                End If
                            Next
                            Exit For
                        End If
                        index1 += 1
                    End If
                Next i
            End If
        End If

        ' While active, the raider only descends and lands like a ship. When the level winds down
        ' it climbs out at 4 pixels per step.
        If Not IsNothing(Raider) Then
            If Level <> AstrobossLevel And ShipDown < ShipPerLevel _
                 Or Not IsNothing(Astroboss) Then


                Raider.posy += Raider.vely
                If Raider.posy >= SpaceHeight - Raider.dimy Then
                    Raider.posy = SpaceHeight - Raider.dimy
                    Raider.isLanded = True
                    FlagLanded = True
                End If
            Else
                ' The off-screen check runs before the move, so the raider is dropped one step
                ' after it passes -dimy.
                If Raider.posy < -Raider.dimy Then
                    Raider = Nothing
                Else
                    Raider.vely = -4
                    Raider.posy += Raider.vely
                End If
            End If

        End If
        ' (Level - 1) Mod 5 > 1 allows raiders on levels 3, 4, 5, 8, 9, 10, 13 and so on. Because
        ' Level - 1 is then at least 2, the divisions below never divide by zero.
        If (Level - 1) Mod 5 > 1 And Not IsNothing(cmdTerrestri.Tank) And IsNothing(Raider) _
                And (Level <> AstrobossLevel And ShipDown < ShipPerLevel _
                    Or Not IsNothing(Astroboss)) Then

            RaiderGap += 1
            If RaiderGap >= MaxRaiderGap Then

                Raider = New clsAlienSprite(RaiderImage)
                Raider.posx = Int(Rnd() * (SpaceWidth - Raider.dimx))
                Raider.posy = 0
                ' Speed is min(Level - 1, 4). Level 3 gives speed 2 and a next-raider gap of 300 \
                ' 2 + 1 = 151 steps; from level 5 on, speed 4 and a gap of 76.
                Raider.vely = Math.Min(Level - 1, 4)
                MaxRaiderGap = 300 \ Math.Min(Level - 1, 4) + 1
                RaiderGap = 0
            End If
        End If
        ' The boss moves sideways every step but drops only 1 pixel every 4th step, bouncing off
        ' the side edges.
        If Not IsNothing(Astroboss) Then


            Astroboss.posx += Astroboss.velx
            AstrobossGap += 1
            If AstrobossGap = 4 Then
                Astroboss.posy += Astroboss.vely
                AstrobossGap = 0
            End If
            If Astroboss.posx < 0 Or Astroboss.posx > SpaceWidth - Astroboss.dimx Then
                Astroboss.velx = -Astroboss.velx
                Astroboss.posx += Astroboss.velx
            End If
            ' On landing, the boss stops completely and sets FlagLanded.
            If Astroboss.posy >= SpaceHeight - Astroboss.dimy Then
                Astroboss.posy = SpaceHeight - Astroboss.dimy
                Astroboss.isLanded = True
                Astroboss.velx = 0
                Astroboss.vely = 0
                FlagLanded = True
            End If

        End If
    End Sub

    ''' <summary>
    ''' Tests every earthling bullet against each cruiser, the raider, each ship and the boss. Hits
    ''' only set flags; VisualizzaSprite removes the sprites and scores them.
    ''' </summary>
    Public Sub ControllaCollisioni()

        Dim myBullet As clsAlienSprite
        Dim myCruiser As clsAlienSprite
        Dim myShip As clsAlienSprite
        Dim deltaX, deltaY As Integer, i, j As Integer

        For Each myBullet In cmdTerrestri.Bullets
            If Not IsNothing(myBullet) Then
                For Each myCruiser In Cruisers
                    ' A bullet is marked used but keeps testing, so one bullet can flag several
                    ' overlapping aliens in the same step.
                    If myBullet.HitTest(myCruiser) Then
                        myCruiser.isExploding = True
                        myBullet.isUsed = True
                    End If
                Next

                If myBullet.HitTest(Raider) Then
                    Raider.isExploding = True
                    myBullet.isUsed = True
                End If

                For Each myShip In Ships
                    If myBullet.HitTest(myShip) Then
                        myShip.isExploding = True
                        myBullet.isUsed = True
                    End If
                Next
                'bullet + astroboss
                If myBullet.HitTestNotTransparent(Astroboss) Then
                    ' The bullet's offset inside the boss image is used to blacken a block of
                    ' (dimx + 8) by (dimy + 12) pixels around it, clipped to the image bounds.
                    deltaX = myBullet.posx - Astroboss.posx
                    deltaY = myBullet.posy - Astroboss.posy
                    For j = -4 To myBullet.dimy + 7
                        For i = -4 To myBullet.dimx + 3
                            If deltaX + i >= 0 And deltaX + i <= Astroboss.dimx - 1 And _
                                deltaY + j >= 0 And deltaY + j <= Astroboss.dimy - 1 Then

                                Astroboss.image.SetPixel(deltaX + i, deltaY + j, Color.Black)

                            End If
                        Next
                    Next
                    ' Turning the blackened pixels transparent carves a hole, so later bullets
                    ' pass through it under the pixel-level test and can dig further into the
                    ' boss.
                    Astroboss.image.MakeTransparent(Color.Black)
                    myBullet.isUsed = True
                    ' The boss is destroyed only when a hit lands within its top 20 rows, which
                    ' needs a hole dug through it from below.
                    If deltaY < 20 Then
                        Astroboss.isExploding = True
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Draws every sprite, finishes flagged explosions (clearing the slot, counting kills and
    ''' adding score), and returns the sound to play through mySound.
    ''' </summary>
    Public Sub VisualizzaSprite(ByRef mySound As mainAlien.enumSound)
        Dim myBullet As clsAlienSprite
        Dim myCruiser As clsAlienSprite
        Dim myShip As clsAlienSprite
        Dim deltaX, deltaY As Integer, i As Integer

        ' Sound priority: explosions always overwrite; the bomb and fire sounds are set only when
        ' the current value is lower, which relies on the enum's value order.
        mySound = mainAlien.enumSound.SNDNONE

        If Not IsNothing(Astroboss) Then
            ' The destroyed boss is drawn exploding once here, its position is saved, and the
            ' flashing countdown starts at ASTROBOSSEXPLOSIONDURATION.
            If Astroboss.isExploding Then
                mySound = mainAlien.enumSound.SNDEXPLODEBOSS
                AstrobossExplosionPositionX = Astroboss.posx
                AstrobossExplosionPositionY = Astroboss.posy
                scrGame.PutImage(AstrobossExplosionPositionX, AstrobossExplosionPositionY, ExplodeBossImage)

                Astroboss = Nothing
                NumAlienDead += ALIENSPERASTROBOSS
                cmdTerrestri.Score += SCOREPERASTROBOSS
                AstrobossExploded = True
                AstrobossExplosionCount = ASTROBOSSEXPLOSIONDURATION
            Else
                scrGame.PutImage(Astroboss.posx, Astroboss.posy, AstrobossImage)
            End If
        Else
            ' On the following frames the explosion image alternates with its negative. With a
            ' duration of 7, counts 7, 5, 3, 1 show the normal image and 6, 4, 2 the negative one,
            ' and then the drawing stops.
            If Level = AstrobossLevel And AstrobossExploded Then
                If AstrobossExplosionCount > 0 Then
                    If AstrobossExplosionCount Mod 2 = 0 Then
                        scrGame.PutImage(AstrobossExplosionPositionX, AstrobossExplosionPositionY, ExplodeBossImageNeg)
                    Else
                        scrGame.PutImage(AstrobossExplosionPositionX, AstrobossExplosionPositionY, ExplodeBossImage)
                    End If
                    AstrobossExplosionCount -= 1
                End If
            End If
        End If

        For i = 0 To Ships.Length - 1
            myShip = Ships(i)
            If Not IsNothing(myShip) Then
                If myShip.isExploding Then
                    mySound = mainAlien.enumSound.SNDEXPLODE
                    ' The explosion image is centred on the sprite. If the sprite were 32 wide and
                    ' the explosion 48, it would be drawn at posx - 8.
                    deltaX = myShip.posx + (myShip.dimx - ExplodeImage.Width) \ 2
                    deltaY = myShip.posy + (myShip.dimy - ExplodeImage.Height) \ 2
                    scrGame.PutImage(deltaX, deltaY, ExplodeImage)
                    Ships(i) = Nothing
                    ShipDown += 1
                    ' Each destroyed ship shortens the bomb interval by one step, never below 0.
                    MaxBombGap = Math.Max(MaxBombGap - 1, 0)
                    NumAlienDead += ALIENSPERSHIP
                    cmdTerrestri.Score += SCOREPERSHIP
                Else
                    scrGame.PutImage(myShip.posx, myShip.posy, ShipImage)
                    If myShip.isBombing Then
                        If mySound < mainAlien.enumSound.SNDBOMB Then mySound = mainAlien.enumSound.SNDBOMB
                    End If
                End If
            End If
        Next

        ' A bomb flagged as used is removed. If it is also flagged as exploding, a burned patch is
        ' drawn just above the tank's top at the bomb's x, instead of the bomb.
        For i = 0 To Bombs.Length - 1
            myBullet = Bombs(i)
            If Not IsNothing(myBullet) Then
                If myBullet.isUsed Then
                    If myBullet.isExploding Then
                        scrGame.BoxFilled(myBullet.posx, cmdTerrestri.Tank.posy - myBullet.dimy, myBullet.dimx, myBullet.dimy, BURNEDCOLOR)
                    End If
                    Bombs(i) = Nothing
                Else
                    scrGame.BoxFilled(myBullet.posx, myBullet.posy, myBullet.dimx, myBullet.dimy, BOMBCOLOR)
                End If
            End If
        Next


        If Not IsNothing(Raider) Then

            If Raider.isExploding Then
                mySound = mainAlien.enumSound.SNDEXPLODE
                deltaX = Raider.posx + (Raider.dimx - ExplodeImage.Width) \ 2
                deltaY = Raider.posy + (Raider.dimy - ExplodeImage.Height) \ 2
                scrGame.PutImage(deltaX, deltaY, ExplodeImage)
                Raider = Nothing
                NumAlienDead += ALIENSPERRAIDER
                cmdTerrestri.Score += SCOREPERRAIDER
            Else
                scrGame.PutImage(Raider.posx, Raider.posy, RaiderImage)
            End If
        End If

        ' Cruisers that explode free their slot and lower CruiserNum, so MuoviSprite can spawn new
        ' ones.
        For Each myCruiser In Cruisers
            For i = 0 To Cruisers.Length - 1
                myCruiser = Cruisers(i)
                If Not IsNothing(myCruiser) Then
                    If myCruiser.isExploding Then
                        mySound = mainAlien.enumSound.SNDEXPLODE
                        deltaX = myCruiser.posx + (myCruiser.dimx - ExplodeImage.Width) \ 2
                        deltaY = myCruiser.posy + (myCruiser.dimy - ExplodeImage.Height) \ 2
                        scrGame.PutImage(deltaX, deltaY, ExplodeImage)
                        Cruisers(i) = Nothing
                        CruiserNum -= 1
                        NumAlienDead += ALIENSPERCRUISER
                        cmdTerrestri.Score += SCOREPERCRUISER
                    Else
                        scrGame.PutImage(myCruiser.posx, myCruiser.posy, CruiserImage)
                        If myCruiser.isFiring Then
                            If mySound < mainAlien.enumSound.SNDFIRE Then
                                mySound = mainAlien.enumSound.SNDFIRE
                            End If
                        End If
                    End If
                End If
            Next i
        Next

        ' Cruiser bullets are handled like bombs: used ones are removed, possibly leaving a burned
        ' patch, and the rest are drawn as filled boxes.
        For i = 0 To Bullets.Length - 1
            myBullet = Bullets(i)
            If Not IsNothing(myBullet) Then

                If myBullet.isUsed Then
                    If myBullet.isExploding Then
                        scrGame.BoxFilled(myBullet.posx, cmdTerrestri.Tank.posy - myBullet.dimy, myBullet.dimx, myBullet.dimy, BURNEDCOLOR)
                    End If
                    Bullets(i) = Nothing
                Else
                    scrGame.BoxFilled(myBullet.posx, myBullet.posy, myBullet.dimx, myBullet.dimy, clsScreen.DOSColor.Yellow)
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Returns the alien the tank should target: the raider or the lowest ship, compared by
    ''' distance to the ground; failing both, the cruiser closest to the tank; failing that,
    ''' Nothing. The boss is never returned.
    ''' </summary>
    Public Function GetMoreDangerousAlienSprite(ByVal tank As clsAlienSprite) _
        As clsAlienSprite
        Dim myMoreDangCruiser As clsAlienSprite = Nothing
        Dim myLowestShip As clsAlienSprite = Nothing
        Dim myMoreDangerous As clsAlienSprite = Nothing
        Dim minQuadDistCruiser As Integer

        For Each myCruiser As clsAlienSprite In Cruisers
            If Not IsNothing(myCruiser) Then
                If IsNothing(myMoreDangCruiser) Then
                    myMoreDangCruiser = myCruiser
                    ' With no tank, the first cruiser found is kept, since no distances can be
                    ' compared.
                    If Not IsNothing(tank) Then
                        minQuadDistCruiser = tank.GetMidDistanceQuadFrom(myCruiser)
                    End If
                Else
                    If Not IsNothing(tank) Then
                        If minQuadDistCruiser > tank.GetMidDistanceQuadFrom(myCruiser) Then
                            myMoreDangCruiser = myCruiser
                            minQuadDistCruiser = tank.GetMidDistanceQuadFrom(myCruiser)
                        End If
                    End If
                End If
            End If
        Next
        For Each myShip As clsAlienSprite In Ships
            If Not IsNothing(myShip) Then
                If IsNothing(myLowestShip) Then
                    myLowestShip = myShip
                Else
                    ' A larger GetLowY means lower on screen, so this keeps the ship nearest the
                    ' ground.
                    If myShip.GetLowY > myLowestShip.GetLowY Then
                        myLowestShip = myShip
                    End If
                End If
            End If
        Next
        ' A cruiser is chosen only when there is neither a raider nor any ship.
        If IsNothing(Raider) Then
            If IsNothing(myLowestShip) Then
                myMoreDangerous = myMoreDangCruiser
            Else
                myMoreDangerous = myLowestShip
            End If
        Else
            If IsNothing(myLowestShip) Then
                myMoreDangerous = Raider
            Else
                ' The raider wins if its remaining drop is less than twice the lowest ship's. For
                ' example, with SpaceHeight 400, a raider at 300 (100 left) beats a ship at 340
                ' (60 left, doubled to 120).
                If SpaceHeight - Raider.GetLowY < 2 * (SpaceHeight - myLowestShip.GetLowY) Then
                    myMoreDangerous = Raider
                Else
                    myMoreDangerous = myLowestShip
                End If
            End If
        End If
        Return myMoreDangerous
    End Function

End Class
