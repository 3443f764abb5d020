' Moves the per-map lifts and beasts each frame, and declares the small game types that they and
' the bullets use. SkiPsn asks SelfColWithLift which lift the player overlaps, parks every lift
' far away, places the current MapID's lifts from Tick, and then shifts the player by that lift's
' movement so the player rides along. BeastPsn parks every beast, advances the GoBeast attack
' counter and places the current map's beasts. It then tests the player against each beast,
' starting the counter on horizontal overlap and switching Dispmode to Death on full overlap.
' Pressing Escape and closing the form both clear the shared Running flag.
Imports System.ComponentModel

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Only Escape is handled here, and clearing Running has the same effect as the Closing handler
    ''' below.
    ''' </summary>
    Private Sub Form1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Escape Then Running = False
    End Sub

    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        Running = False
    End Sub

#Region "Animation procedures"

    ''' <summary>
    ''' Screens or phases the form can be in; BeastPsn switches to Death when the player touches a
    ''' beast.
    ''' </summary>
    Public Enum DispModes
        Regular
        Scroll
        Death
        FlagRoll
        MainMenu
        ControlSetup
        ContinueScreen
        SeasonRoll
    End Enum

    ''' <summary>
    ''' A map actor placed on the 20-pixel tile grid, with an element, a maps index and an AI level.
    ''' Its constructor leaves Drxn at zero.
    ''' </summary>
    Public Structure Darksider  'the friendly green buggers.
        Dim X As Integer
        Dim Y As Integer
        Dim Element As BulletElement
        Dim MI As Integer
        Dim GeniusLevel As Integer
        Dim Activated As Boolean
        Dim Drxn As Integer
        ''' <summary>
        ''' Tile coordinates become pixels by multiplying by 20, so tile (3, 5) sits at (60, 100).
        ''' Any letter other than S, E, N or F leaves Element at its default value, which is
        ''' Extinguisher, the first BulletElement member.
        ''' </summary>
        Sub New(ByVal TileX As Integer, ByVal TileY As Integer, ByVal MapsIndex As Integer, ByVal ElemCode As Char, ByVal AI As Integer)
            X = TileX * 20
            Y = TileY * 20
            MI = MapsIndex
            GeniusLevel = AI
            If ElemCode = "S"c Then
                Element = BulletElement.Shockwave
            ElseIf ElemCode = "E"c Then
                Element = BulletElement.Extinguisher
            ElseIf ElemCode = "N"c Then
                Element = BulletElement.Napalm
            ElseIf ElemCode = "F"c Then
                Element = BulletElement.FreezeBeam
            End If
            Activated = True
        End Sub
    End Structure

    ''' <summary>
    ''' Scans the lifts from 0 up to LIFTSMAX and returns the index of the first one whose 20-pixel
    ''' box overlaps the player's 16-pixel box, or 255 when none does. 255 is also the loop's
    ''' not-found marker, so the loop stops at the first hit. Edges count as touching: a lift at X
    ''' 100 and a player at X 84 pass, since 100 &lt;= 84 + 16.
    ''' </summary>
    Private Function SelfColWithLift() As Integer
        Dim I As Integer
        SelfColWithLift = 255
        I = 0
        Do While I <= LIFTSMAX AndAlso SelfColWithLift = 255
            If Skilift(I).X <= Self.X + 16 Then
                If Self.X <= Skilift(I).X + 20 Then
                    If Skilift(I).Y <= Self.Y + 16 Then
                        If Self.Y <= Skilift(I).Y + 20 Then
                            SelfColWithLift = I
                        End If
                    End If
                End If
            End If
            I = I + 1
        Loop
    End Function

    ''' <summary>
    ''' The lift test must happen before the lifts move. The player is matched to a lift at its old
    ''' position, and that lift's old corner is saved so that its displacement can be added to the
    ''' player afterwards.
    ''' </summary>
    Private Sub SkiPsn()
        SelfLift = SelfColWithLift()
        Dim Migrant As Point
        ' A result of 255 from SelfColWithLift fails this test, so Migrant is only filled and used
        ' when the player is on a lift.
        If SelfLift < 5 Then
            Migrant.X = Skilift(SelfLift).X
            Migrant.Y = Skilift(SelfLift).Y
        End If
        Dim I As Byte   'b/c simply setting y to below the water doesn't cut it. it's occasionally visible.
        I = 0
        Do While I <= LIFTSMAX
            ' Lifts that the map below does not place stay parked here. This includes lift 0 on
            ' every map shown, since no case sets it.
            Skilift(I).X = -3200
            Skilift(I).Y = -3200
            SkiHigh(I) = 0
            I += 1
        Loop
        ' Each map sets its lifts around a fixed centre and swings one axis by an amplitude times
        ' a wave of Tick. A larger divisor slows the swing, so Tick / 200 on map 85 moves more
        ' slowly than Tick / 64. Maps with no case keep every lift parked.
        Select Case MapID
            Case 0
                Skilift(1).X = 1100 + (110 * HexagonWave(Tick / 64))
                Skilift(1).Y = 1740
            Case 4
                Skilift(1).X = 1120 + (80 * HexagonWave(Tick / 64))
                Skilift(1).Y = 780
            Case 8
                Skilift(1).X = 1240
                Skilift(1).Y = 520 + (100 * HexagonWave(Tick / 64))
                Skilift(2).X = 500
                Skilift(2).Y = 340 + (30 * HexagonWave(Tick / 64))
            Case 19
                Skilift(1).X = 1820
                Skilift(1).Y = 1420 + (120 * HexagonWave(Tick / 64))
                Skilift(2).X = 1880 + (50 * HexagonWave(Tick / 64))
                Skilift(2).Y = 1140
            Case 20
                Skilift(1).X = 280
                Skilift(1).Y = 1260 + (240 * HexagonWave(Tick / 64))
                Skilift(2).X = 1800
                Skilift(2).Y = 680 + (70 * HexagonWave(Tick / 64))
            Case 25
                Skilift(1).X = 1180 + (120 * HexagonWave(Tick / 64))
                Skilift(1).Y = 240
            Case 32
                Skilift(1).X = 1900 + (70 * HexagonWave(Tick / 64))
                Skilift(1).Y = 80
            Case 33
                Skilift(1).X = 1880
                ' Map 33 is the only lift here that uses TripointWave, with a slow Tick / 512
                ' period. The wave is subtracted, so Y decreases from 1760 as the wave value
                ' grows.
                Skilift(1).Y = 1760 - (400 * TripointWave(Tick / 512))
            Case 35
                Skilift(1).X = 1220 + (110 * HexagonWave(Tick / 64))
                Skilift(1).Y = 740
            Case 40
                Skilift(1).X = 1080
                Skilift(1).Y = 1280 + (120 * HexagonWave(Tick / 96))
                Skilift(2).X = 1620 + (320 * HexagonWave(Tick / 64))
                Skilift(2).Y = 1660
            Case 60
                Skilift(1).X = 1740 + (80 * HexagonWave(Tick / 64))
                Skilift(1).Y = 300
            Case 69
                Skilift(1).X = 1980 + (80 * HexagonWave(Tick / 64))
                Skilift(1).Y = 680
            Case 71
                Skilift(1).X = 1440
                Skilift(1).Y = 1460 + (40 * HexagonWave(Tick / 96))
            Case 78
                Skilift(1).X = 1860 + (40 * HexagonWave(Tick / 64))
                Skilift(1).Y = 1400
            Case 83
                Skilift(1).X = 1560 + (320 * HexagonWave(Tick / 64))
                Skilift(1).Y = 340
            Case 84
                Skilift(1).X = 1500 + (180 * HexagonWave(Tick / 96))
                Skilift(1).Y = 640
            Case 85
                Skilift(1).X = 960 + (330 * HexagonWave(Tick / 200))
                Skilift(1).Y = 1100
            Case 89
                Skilift(1).X = 1120 + (100 * HexagonWave(Tick / 64))
                Skilift(1).Y = 1580
            Case 91
                Skilift(1).X = 1260
                Skilift(1).Y = 820 + (220 * HexagonWave(Tick / 96))
            Case 99
                Skilift(1).X = 2080
                Skilift(1).Y = 1140 + (90 * HexagonWave(Tick / 96))
            Case 100
                Skilift(1).X = 280
                Skilift(1).Y = 1200 + (120 * HexagonWave(Tick / 96))
                Skilift(2).X = 480
                Skilift(2).Y = 1240 + (80 * HexagonWave(Tick / 96))
        End Select
        ' Adds the lift's displacement to the player. If lift 1 moved from X 1100 to 1104 this
        ' frame, Self.X gains 4, so the player is carried along instead of being left behind.
        If SelfLift < 5 Then
            Self.X += Skilift(SelfLift).X - Migrant.X
            Self.Y += Skilift(SelfLift).Y - Migrant.Y
        End If
    End Sub

    ''' <summary>
    ''' Repositions the beasts for the current map each frame and checks the player against them. It
    ''' reads Tick, MapID and GoBeast, and writes Beasts, BeastHigh, BeastSet, GoBeast, Dispmode and
    ''' SecTick.
    ''' </summary>
    Private Sub BeastPsn()
        Dim I As Byte   'b/c simply setting y to below the water doesn't cut it. it's occasionally visible.
        I = 0
        Do While I <= BEASTSMAX
            Beasts(I).X = -3200
            Beasts(I).Y = -3200
            BeastHigh(I) = 0
            I += 1
        Loop
        ' GoBeast is an attack timer where zero means idle. Once the collision loop below sets it
        ' to 1, it counts up on each call until it reaches 120 and drops back to 0. So GoBeast /
        ' 60 climbs from near 0 to just under 2 during an attack.
        If GoBeast > 0 Then
            GoBeast += 1
            If GoBeast = 120 Then GoBeast = 0
        End If
        ' BeastSet is reset on every call, and only maps that assign it keep a nonzero value, for
        ' example 4 on map 32.
        BeastSet = 0
        ' Beasts are placed like the lifts, as a centre plus an amplitude times a wave. The
        ' TripointWave beasts take GoBeast instead of Tick, so they stay still while GoBeast is 0.
        Select Case MapID
            Case 11
                BeastSet = 5
                Beasts(0).X = 1320
                ' The three beasts of map 11 share beast 0's Y, so they move up and down as a row.
                Beasts(0).Y = 350 + (70 * TriangleWave(Tick / 96))
                Beasts(1).X = 1440
                Beasts(1).Y = Beasts(0).Y
                Beasts(2).X = 1500
                Beasts(2).Y = Beasts(0).Y
            Case 25
                Beasts(0).X = 1100
                Beasts(0).Y = 580 + (160 * HexagonWave(1.5 + Tick / 64))
                Beasts(1).X = 1440 + (40 * HexagonWave(Tick / 64))
                Beasts(1).Y = 740 + (30 * HexagonWave(1 + Tick / 64))
                Beasts(2).X = 300
                Beasts(2).Y = 200 + (100 * HexagonWave(Tick / 64))
                Beasts(3).X = 380
                Beasts(3).Y = 200 + (100 * HexagonWave((Tick + 16) / 64))
            Case 28
                Beasts(0).X = 780 + (130 * HexagonWave(Tick / 64))
                Beasts(0).Y = 780
            Case 29
                Beasts(0).X = 1880
                Beasts(0).Y = 200 + (360 * TripointWave(GoBeast / 60))
            Case 31
                Beasts(0).X = 800
                Beasts(0).Y = 1160 + (140 * HexagonWave(Tick / 48))
                Beasts(1).X = 2120
                Beasts(1).Y = 1320 + (100 * HexagonWave(Tick / 48))
            Case 32
                BeastSet = 4
                Beasts(0).X = 1780
                Beasts(0).Y = 500 + (240 * TripointWave(GoBeast / 60))
                Beasts(1).X = 1100
                Beasts(1).Y = 460 + (120 * HexagonWave(Tick / 48))
            Case 33
                BeastSet = 4
                Beasts(0).X = 360 + (760 * HexagonWave(Tick / 128))
                Beasts(0).Y = 560 + (250 * HexagonWave(1 + Tick / 128))
                ' Beast 1 mirrors beast 0 through the point (1120, 810): when beast 0 is at X 360,
                ' beast 1 is at 2240 - 360 = 1880. Beasts 2 and 3 are mirrored the same way
                ' through (1240, 580).
                Beasts(1).X = 2240 - Beasts(0).X
                Beasts(1).Y = 1620 - Beasts(0).Y
                Beasts(2).X = 1020 + (220 * HexagonWave(1 + Tick / 120))
                Beasts(2).Y = 100 + (480 * HexagonWave(Tick / 120))
                Beasts(3).X = 2480 - Beasts(2).X
                Beasts(3).Y = 1160 - Beasts(2).Y
            Case 34
                BeastSet = 3
                Beasts(0).X = 1960
                Beasts(0).Y = 680 + (100 * TripointWave(GoBeast / 60))
            Case 37
                BeastSet = 4
                Beasts(0).X = 660
                Beasts(0).Y = 680 + (70 * HexagonWave(Tick / 64))
                Beasts(1).X = 920
                Beasts(1).Y = 880 + (300 * HexagonWave(Tick / 64))
            Case 46
                BeastSet = 4
                Beasts(0).X = 1620
                Beasts(0).Y = 540 + (50 * HexagonWave(Tick / 128))
                Beasts(1).X = 1800
                Beasts(1).Y = Beasts(0).Y
                Beasts(2).X = 1880
                Beasts(2).Y = Beasts(0).Y
                Beasts(3).X = 1920
                Beasts(3).Y = Beasts(0).Y
            Case 59
                BeastSet = 4
                Beasts(0).X = 780 + (110 * HexagonWave(Tick / 240))
                Beasts(0).Y = 400
            Case 71
                BeastSet = 4
                ' No centre is added, so X is simply 1200 times the wave value. Maps 71 to 76
                ' share this form, and the 2 + term shifts the vertical beast's phase against the
                ' horizontal one.
                Beasts(0).X = 1200 * HexagonWave(Tick / 128)
                Beasts(0).Y = 1220
                Beasts(1).X = 2080
                Beasts(1).Y = 800 * HexagonWave(2 + Tick / 128)
            Case 72
                BeastSet = 4
                Beasts(0).X = 1200 * HexagonWave(Tick / 128)
                Beasts(0).Y = 1220
                Beasts(1).X = 800
                Beasts(1).Y = 800 * HexagonWave(2 + Tick / 128)
            Case 73
                Beasts(0).X = 1200 * HexagonWave(Tick / 128)
                Beasts(0).Y = 300
                Beasts(1).X = 1200 * HexagonWave(Tick / 128)
                Beasts(1).Y = 1000
                Beasts(2).X = 2080
                Beasts(2).Y = 800 * HexagonWave(2 + Tick / 128)
            Case 74
                Beasts(0).X = 1200 * HexagonWave(Tick / 128)
                Beasts(0).Y = 300
                Beasts(1).X = 1200 * HexagonWave(Tick / 128)
                Beasts(1).Y = 1000
                Beasts(2).X = 800
                Beasts(2).Y = 800 * HexagonWave(2 + Tick / 128)
            Case 75
                Beasts(0).X = 1200 * HexagonWave(Tick / 128)
                Beasts(0).Y = 440
                Beasts(1).X = 2080
                Beasts(1).Y = 800 * HexagonWave(2 + Tick / 128)
                Beasts(2).X = 900
                Beasts(2).Y = 880 + (300 * TripointWave(GoBeast / 60))
            Case 76
                Beasts(0).X = 1200 * HexagonWave(Tick / 128)
                Beasts(0).Y = 440
                Beasts(1).X = 800
                Beasts(1).Y = 800 * HexagonWave(2 + Tick / 128)
            Case 78
                Beasts(0).X = 1860
                Beasts(0).Y = 600 + (120 * HexagonWave(Tick / 128))
            Case 79
                Beasts(0).X = 1380
                Beasts(0).Y = 780 + (440 * TripointWave(GoBeast / 60))
            Case 81
                Beasts(0).X = 1340
                Beasts(0).Y = 720 + (620 * TripointWave(GoBeast / 60))
                Beasts(1).X = 1600
                Beasts(1).Y = 100 + (270 * HexagonWave(Tick / 128))
            Case 82
                Beasts(1).X = 1820
                Beasts(1).Y = 880 + (120 * HexagonWave(Tick / 96))
            Case 84
                Beasts(0).X = 1360 + (380 * HexagonWave(Tick / 128))
                Beasts(0).Y = 360
            Case 85
                Beasts(0).X = 1240
                ' Maps 85 and 100 use Math.Sin, so these beasts sway by at most 20 pixels either
                ' side of their base.
                Beasts(0).Y = 1100 + (20 * Math.Sin(Tick / 96))
            Case 86
                Beasts(0).X = 1020 + (420 * HexagonWave(Tick / 96))
                Beasts(0).Y = 600
            Case 95
                Beasts(0).X = 520
                Beasts(0).Y = 1160 + (160 * HexagonWave(Tick / 96))
            Case 100
                Beasts(0).X = 280 + (20 * Math.Sin(Tick / 96))
                Beasts(0).Y = 1320
                ' Beast 1 stays 200 pixels to the right of beast 0 as it sways.
                Beasts(1).X = Beasts(0).X + 200
                Beasts(1).Y = 1320
        End Select
        ' Beasts that were not placed are still at -3200, so they only register a hit if the
        ' player is near that spot.
        I = 0
        Do While I <= BEASTSMAX
            ' Boxes overlap only on strict inequalities here, so touching edges do not count,
            ' unlike in SelfColWithLift. Horizontal overlap alone starts an idle GoBeast attack;
            ' full overlap also sets Death and resets SecTick.
            If Beasts(I).X + 20 > Self.X Then
                If Self.X + 16 > Beasts(I).X Then
                    If GoBeast = 0 Then GoBeast = 1
                    If Beasts(I).Y + 20 > Self.Y Then
                        If Self.Y + 16 > Beasts(I).Y Then
                            Dispmode = DispModes.Death
                            SecTick = 0
                        End If
                    End If
                End If
            End If
            I += 1
        Loop
    End Sub

    ''' <summary>
    ''' Fixed is a fifth value that Bullet.Move leaves in place.
    ''' </summary>
    Public Enum Direction
        West
        North
        East
        South
        Fixed
    End Enum

    ''' <summary>
    ''' UsedBySelf marks bullets fired by the player. Tick is stored as given, and none of the
    ''' methods here change it.
    ''' </summary>
    Public Structure Bullet
        ''' <summary>
        ''' Pixels moved along the current direction on each Move call.
        ''' </summary>
        Const SPD As Integer = 8

        Dim X As Integer
        Dim Y As Integer
        Dim Element As BulletElement
        Dim Tick As Integer
        Dim Drxn As Direction
        Dim UsedBySelf As Boolean
        Dim Activated As Boolean

        Sub New(ByVal LocX As Integer, ByVal LocY As Integer, ByVal HowLongBulletIsOnField As Integer, ByVal BulletDirection As Direction, ByVal ElementOfTheBullet As BulletElement, ByVal IsThisBulletFromYou As Boolean)
            X = LocX
            Y = LocY
            Element = ElementOfTheBullet
            Tick = HowLongBulletIsOnField
            Drxn = BulletDirection
            UsedBySelf = IsThisBulletFromYou
            Activated = True
        End Sub

        ''' <summary>
        ''' Moves SPD pixels on one axis. Fixed matches none of the tests, so a Fixed bullet stays
        ''' where it is.
        ''' </summary>
        Sub Move()
            If Drxn = Direction.West Then
                X -= SPD
            ElseIf Drxn = Direction.East Then
                X += SPD
            End If
            If Drxn = Direction.North Then
                Y -= SPD
            ElseIf Drxn = Direction.South Then
                Y += SPD
            End If
        End Sub

        ''' <summary>
        ''' Reverses the direction. The Else branch catches both West and Fixed, so a Fixed bullet
        ''' turns East.
        ''' </summary>
        Sub AboutFace()
            If Drxn = Direction.East Then
                Drxn = Direction.West
            ElseIf Drxn = Direction.North Then
                Drxn = Direction.South
            ElseIf Drxn = Direction.South Then
                Drxn = Direction.North
            Else
                Drxn = Direction.East
            End If
        End Sub

        ''' <summary>
        ''' Turns a quarter clockwise, from East to South to West to North. Fixed falls into Else
        ''' and becomes North.
        ''' </summary>
        Sub RightFace()
            If Drxn = Direction.East Then
                Drxn = Direction.South
            ElseIf Drxn = Direction.North Then
                Drxn = Direction.East
            ElseIf Drxn = Direction.South Then
                Drxn = Direction.West
            Else
                Drxn = Direction.North
            End If
        End Sub
    End Structure

    ''' <summary>
    ''' Order matters: Extinguisher is 0, so it is the value any new Darksider or Bullet holds until
    ''' an element is set.
    ''' </summary>
    Public Enum BulletElement
        Extinguisher
        Shockwave
        Napalm
        FreezeBeam
    End Enum
#End Region

End Class
