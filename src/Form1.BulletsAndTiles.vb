' Runs the per-frame bullet pass and the tile-triggered actions of the game, all working on the
' shared Map(x, y, MapID) grid of 20-pixel tiles for the current map. BulletMovement moves
' bullets, lets each bullet's element rewrite the tile under it, spawns explosions in the first
' free ExplosionFrame slot and tests hits on the player and on darksiders. Pickups, events,
' checkpoints and restrictions show a message by setting CusText, CusLines and TextTimer and then
' calling SetupFonts. Map changes go through SGV.Offset followed by MapApplyProperties.
' AssignEvent only records an event number, which ProcessEvent plays out over two calls.
Option Explicit On
Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Visits every slot from 0 to BULLETSMAX. Only active bullets move and interact, but every
    ''' slot's Tick drops by one on each pass. An active bullet ends when its tile leaves the range
    ''' 0..MX by 0..MY or its Tick is exactly 0. Otherwise the tile may turn or redirect it, and its
    ''' element may rewrite the tile. Every element except Extinguisher can then hit the player or
    ''' darksiders.
    ''' </summary>
    Private Sub BulletMovement()
        Dim IX, IY As Integer
        Dim TPPNT As Point
        Dim CI As Integer
        For I As Integer = 0 To BULLETSMAX
            If Bullets(I).Activated = True Then
                Bullets(I).Move()
                ' The tile comes from the bullet's centre, 8 px into its 16 px box. Integer
                ' division truncates toward zero. So X = 52 gives (52 + 8) \ 20 = 3, and X = -20
                ' still gives column 0. IX only goes negative from X = -28 down.
                IX = (Bullets(I).X + 8) \ 20
                IY = (Bullets(I).Y + 8) \ 20
                If IX < 0 Then
                    Bullets(I).Activated = False
                ElseIf IX > MX Then
                    Bullets(I).Activated = False
                ElseIf IY < 0 Then
                    Bullets(I).Activated = False
                ElseIf IY > MY Then
                    Bullets(I).Activated = False
                ElseIf Bullets(I).Tick = 0 Then
                    Bullets(I).Activated = False
                Else
                    If Map(IX, IY, MapID) = "_" Then
                        Bullets(I).AboutFace()
                    ElseIf Map(IX, IY, MapID) = "@" Then
                        ' After RightFace, the bullet moves so that its centre stays in the same
                        ' tile, but its in-tile offset (dx, dy) becomes (dy, 16 - dx). Each
                        ' direction branch applies the same formula. Example: X = 52, Y = 44 lies
                        ' in tile (3, 2) with dx = 0 and dy = 12. It moves to X = 64, Y = 48,
                        ' which is still tile (3, 2).
                        Bullets(I).RightFace()
                        If Bullets(I).Drxn = Direction.West Then
                            TPPNT = New Point(20 * IX - 8 + Bullets(I).Y + 8 - 20 * IY, 20 * IY - 8 + 16 - (Bullets(I).X + 8 - 20 * IX))
                            Bullets(I).Y = TPPNT.Y : Bullets(I).X = TPPNT.X
                        ElseIf Bullets(I).Drxn = Direction.East Then
                            TPPNT = New Point(20 * IX - 8 + Bullets(I).Y + 8 - 20 * IY, 20 * IY - 8 + 16 - (Bullets(I).X + 8 - 20 * IX))
                            Bullets(I).Y = TPPNT.Y : Bullets(I).X = TPPNT.X
                        ElseIf Bullets(I).Drxn = Direction.North Then
                            TPPNT = New Point(20 * IX - 8 + Bullets(I).Y + 8 - 20 * IY, 20 * IY - 8 + 16 - (Bullets(I).X + 8 - 20 * IX))
                            Bullets(I).Y = TPPNT.Y : Bullets(I).X = TPPNT.X
                        ElseIf Bullets(I).Drxn = Direction.South Then
                            TPPNT = New Point(20 * IX - 8 + Bullets(I).Y + 8 - 20 * IY, 20 * IY - 8 + 16 - (Bullets(I).X + 8 - 20 * IX))
                            Bullets(I).Y = TPPNT.Y : Bullets(I).X = TPPNT.X
                        End If
                    End If
                    If Bullets(I).Element = BulletElement.Napalm Then
                        ' A napalm bullet only detonates once its Tick is negative, which the
                        ' blocker branch below sets. A napalm bullet whose Tick counts down to 0
                        ' ends at the earlier check without exploding. Tiles listed in Anapalmic
                        ' get no fire, sound or explosion.
                        If Bullets(I).Tick <= -1 Then
                            Bullets(I).Activated = False
                            If Anapalmic.IndexOf(Map(IX, IY, MapID)) = -1 Then
                                Map(IX, IY, MapID) = "^" : Bbx.PlayWave(1, True)
                                CI = 0
                                ' Finds the first explosion slot whose frame is 0. When all slots
                                ' are busy, CI ends one past EXPLOSIONSMAX and no explosion is
                                ' drawn, although the tile has already become '^' and the sound
                                ' has played.
                                Do While CI <= EXPLOSIONSMAX
                                    If ExplosionFrame(CI) = 0 Then Exit Do Else CI += 1
                                Loop
                                ' The explosion is anchored one tile left of and one tile above
                                ' the hit tile. Detonate uses the same corner for its 3×3 block.
                                If CI <= EXPLOSIONSMAX Then ExplosionFrame(CI) = 1 : Explosions(CI).X = 20 * (IX - 1) : Explosions(CI).Y = 20 * (IY - 1)
                            End If
                        ElseIf WaveBlocker.IndexOf(Map(IX, IY, MapID)) >= 0 Then
                            ' A Tick of -1 gets past the Tick = 0 test on later passes, so the
                            ' next pass reaches the Tick <= -1 branch above. AboutFace first turns
                            ' the bullet back from the blocking tile.
                            Bullets(I).Tick = -1
                            Bullets(I).AboutFace()
                        End If
                    ElseIf Bullets(I).Element = BulletElement.FreezeBeam Then
                        ' Turns a '^' tile into '2'. Otherwise, unless the tile blocks waves or is
                        ' in Unfreezables, it steps '2' to ':', 'Z' to '`' and any other tile to
                        ' 'Z'. This only happens at certain positions: X or Y Mod 20 of at least
                        ' 12 going west or north, and below 8 going east or south. Example: a
                        ' westbound bullet at X = 52 (52 Mod 20 = 12) changes the tile; at X = 49
                        ' it does not.
                        If Map(IX, IY, MapID) = "^" Then
                            Map(IX, IY, MapID) = "2"
                        ElseIf WaveBlocker.IndexOf(Map(IX, IY, MapID)) >= 0 Then
                            Bullets(I).Activated = False
                        ElseIf Unfreezables.IndexOf(Map(IX, IY, MapID)) = -1 Then
                            If Bullets(I).Drxn = Direction.West Then
                                If Bullets(I).X Mod 20 >= 12 Then
                                    Select Case Map(IX, IY, MapID)
                                        Case "Z" : Map(IX, IY, MapID) = "`"
                                        Case "2" : Map(IX, IY, MapID) = ":"
                                        Case Else : Map(IX, IY, MapID) = "Z"
                                    End Select
                                End If
                            ElseIf Bullets(I).Drxn = Direction.North Then
                                If Bullets(I).Y Mod 20 >= 12 Then
                                    Select Case Map(IX, IY, MapID)
                                        Case "Z" : Map(IX, IY, MapID) = "`"
                                        Case "2" : Map(IX, IY, MapID) = ":"
                                        Case Else : Map(IX, IY, MapID) = "Z"
                                    End Select
                                End If
                            ElseIf Bullets(I).Drxn = Direction.East Then
                                If Bullets(I).X Mod 20 < 8 Then
                                    Select Case Map(IX, IY, MapID)
                                        Case "Z" : Map(IX, IY, MapID) = "`"
                                        Case "2" : Map(IX, IY, MapID) = ":"
                                        Case Else : Map(IX, IY, MapID) = "Z"
                                    End Select
                                End If
                            ElseIf Bullets(I).Drxn = Direction.South Then
                                If Bullets(I).Y Mod 20 < 8 Then
                                    Select Case Map(IX, IY, MapID)
                                        Case "Z" : Map(IX, IY, MapID) = "`"
                                        Case "2" : Map(IX, IY, MapID) = ":"
                                        Case Else : Map(IX, IY, MapID) = "Z"
                                    End Select
                                End If
                            End If
                        End If
                    ElseIf Bullets(I).Element = BulletElement.Shockwave Then
                        ' A shockwave turns a '`' tile into '7' and ends there. Like the freeze
                        ' beam and the extinguisher, it ends on any WaveBlocker tile.
                        If Map(IX, IY, MapID) = "`" Then
                            Map(IX, IY, MapID) = "7" : Bullets(I).Activated = False
                        ElseIf WaveBlocker.IndexOf(Map(IX, IY, MapID)) >= 0 Then
                            Bullets(I).Activated = False
                        End If
                    ElseIf Bullets(I).Element = BulletElement.Extinguisher Then
                        ' An extinguisher bullet is spent on the first '^' tile it reaches, which
                        ' becomes '%'.
                        If Map(IX, IY, MapID) = "^" Then
                            Map(IX, IY, MapID) = "%" : Bbx.PlayWave(0, True) : Bullets(I).Activated = False
                        ElseIf WaveBlocker.IndexOf(Map(IX, IY, MapID)) >= 0 Then
                            Bullets(I).Activated = False
                        End If
                    End If
                    If Bullets(I).Element <> BulletElement.Extinguisher Then
                        ' Hits on the player and on enemies count only while Tick is below
                        ' BULLETFLIGHTTIME - 3.
                        If Bullets(I).Tick < BULLETFLIGHTTIME - 3 Then
                            ' Overlap test for two 16 px squares: they touch when, on both axes,
                            ' each one's left edge is less than the other's right edge. Example:
                            ' bullet X = 100 and Self.X = 110 overlap horizontally, because 116 >
                            ' 110 and 126 > 100.
                            If Bullets(I).X + 16 > Self.X Then
                                If Self.X + 16 > Bullets(I).X Then
                                    If Bullets(I).Y + 16 > Self.Y Then
                                        If Self.Y + 16 > Bullets(I).Y Then
                                            Dispmode = DispModes.Death : SecTick = 0
                                        End If
                                    End If
                                End If
                            End If
                            ' The scan starts at DarksideIndexHook and stops at the first entry
                            ' whose MI is above MapID. It therefore sees every darksider of this
                            ' map only when the array is ordered by MI and the hook points at or
                            ' before the map's first entry. A negative hook skips the scan.
                            If DarksideIndexHook >= 0 Then
                                For YA As Integer = DarksideIndexHook To DARKSIDERMAX
                                    If Darksiders(YA).MI > MapID Then Exit For
                                    If Darksiders(YA).Activated Then
                                        If Bullets(I).X + 16 > Darksiders(YA).X Then
                                            If Darksiders(YA).X + 16 > Bullets(I).X Then
                                                If Bullets(I).Y + 16 > Darksiders(YA).Y Then
                                                    If Darksiders(YA).Y + 16 > Bullets(I).Y Then
                                                        ' A darksider that is hit is switched off. Every
                                                        ' star from 0 to STARSMAX starts at its position
                                                        ' with a unit velocity at angle Tick + Z radians, so
                                                        ' the stars fan out one radian apart. The bullet
                                                        ' stays active and can hit further darksiders.
                                                        Darksiders(YA).Activated = False
                                                        For Z As Integer = 0 To STARSMAX
                                                            StarSplash(Z) = New PointF(Darksiders(YA).X, Darksiders(YA).Y)
                                                            StarVelocity(Z) = New PointF(Math.Cos(Tick + Z), Math.Sin(Tick + Z))
                                                        Next
                                                        StarTimer = 90
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            End If
            ' This sits outside the Activated test, so idle slots keep counting down too.
            Bullets(I).Tick -= 1
        Next
    End Sub

    ''' <summary>
    ''' Maps a found item's name onto inventory counters or flags. Each 'SFlag n' sets bit 2^(n - 1)
    ''' of SFlagFlags, stores Tick in TimeSplits(n - 1) and saves to Filename before the message is
    ''' shown. 'SFlag 10' is matched before the points test, so its trailing 0 is never parsed. Any
    ''' other name ending in '0' is read as points: '500' adds 500 to Score and shows 'Found 500
    ''' points!'. Such a name that is not a plain integer makes Integer.Parse throw. Any other name
    ''' changes nothing but is still announced.
    ''' </summary>
    Private Sub ProcessDiscovery(ByVal S As String)
        If S = "Red Key" Then
            RedKeys += 1
        ElseIf S = "Green Key" Then
            GreenKeys += 1
        ElseIf S = "Blue Key" Then
            BlueKeys += 1
        ElseIf S = "Raft" Then
            HasRaft = True
        ElseIf S = "Jump Boots" Then
            HasJumpBoots = True
        ElseIf S = "Pass" Then
            Passes += 1
        ElseIf S = "Icon" Then
            IconCount += 1
        ElseIf S = "CarModel" Then
            CarModels += 1
        ElseIf S = "Extinguisher" Then
            HasExtinguisher = True
        ElseIf S = "Shock Wave" Then
            HasShockWave = True
        ElseIf S = "Napalm" Then
            HasNapalm = True
        ElseIf S = "Freeze Beam" Then
            HasFreezebeam = True
        ElseIf S = "Winter Flag" Then
            Wintertime = True
        ElseIf S = "Spring Flag" Then
            Springtime = True
        ElseIf S = "Summer Flag" Then
            Summertime = True
        ElseIf S = "Autumn Flag" Then
            Autumntime = True
        ElseIf S = "SFlag 1" Then
            SFlagFlags = SFlagFlags Or 1 : TimeSplits(0) = Tick : SaveGame(Filename)
        ElseIf S = "SFlag 2" Then
            SFlagFlags = SFlagFlags Or 2 : TimeSplits(1) = Tick : SaveGame(Filename)
        ElseIf S = "SFlag 3" Then
            SFlagFlags = SFlagFlags Or 4 : TimeSplits(2) = Tick : SaveGame(Filename)
        ElseIf S = "SFlag 4" Then
            SFlagFlags = SFlagFlags Or 8 : TimeSplits(3) = Tick : SaveGame(Filename)
        ElseIf S = "SFlag 5" Then
            SFlagFlags = SFlagFlags Or 16 : TimeSplits(4) = Tick : SaveGame(Filename)
        ElseIf S = "SFlag 6" Then
            SFlagFlags = SFlagFlags Or 32 : TimeSplits(5) = Tick : SaveGame(Filename)
        ElseIf S = "SFlag 7" Then
            SFlagFlags = SFlagFlags Or 64 : TimeSplits(6) = Tick : SaveGame(Filename)
        ElseIf S = "SFlag 8" Then
            SFlagFlags = SFlagFlags Or 128 : TimeSplits(7) = Tick : SaveGame(Filename)
        ElseIf S = "SFlag 9" Then
            SFlagFlags = SFlagFlags Or 256 : TimeSplits(8) = Tick : SaveGame(Filename)
        ElseIf S = "SFlag 10" Then
            SFlagFlags = SFlagFlags Or 512 : TimeSplits(9) = Tick : SaveGame(Filename)
        ElseIf S = "SFlag 11" Then
            SFlagFlags = SFlagFlags Or 1024 : TimeSplits(10) = Tick : SaveGame(Filename)
        ElseIf S = "SFlag 12" Then
            SFlagFlags = SFlagFlags Or 2048 : TimeSplits(11) = Tick : SaveGame(Filename)
        ElseIf S.EndsWith("0") Then
            Score += Integer.Parse(S) : S &= " points"
        End If
        CusText(0) = "Found " & S & "!"
        CusLines = 1
        TextTimer = 300
        SetupFonts()
    End Sub

    ''' <summary>
    ''' Picks the pending event from MapID alone. Maps outside the eight listed cases leave
    ''' EventIndicator as it was.
    ''' </summary>
    Private Sub AssignEvent(ByVal X As Integer, ByVal Y As Integer)
        Select Case MapID
            Case 7 : EventIndicator = 1
            Case 23 : EventIndicator = 2
            Case 43 : EventIndicator = 3
            Case 73 : EventIndicator = 4
            Case 74 : EventIndicator = 5
            Case 83 : EventIndicator = 6
            Case 92 : EventIndicator = 7
            Case 96 : EventIndicator = 8
        End Select
    End Sub
    'Event table.
    'Event 1: Trees fall down causing a passage to unlock.
    'Event 2: Randomizer intro.
    'Event 6: Randomizer 2.
    'Event 8: Bridges open up on the big island.
    Private Sub ProcessEvent()
        ' Each event runs over two calls. With EventCtr = 0 it shows its message, and events 2 and
        ' 6 also randomise tiles. On a later call it applies its map changes, then sets
        ' EventIndicator to 0 and EventCtr to -1, so the increment at the end leaves EventCtr at 0
        ' for the next event. When EventIndicator matches no case, only EventCtr is incremented.
        Select Case EventIndicator
            Case 1
                If EventCtr = 0 Then
                    Map(86, 82, 7) = "." : Map(86, 83, 7) = "." : Map(78, 73, 7) = "."
                    CusText(0) = "Trees have fallen in the woods."
                    CusLines = 1 : TextTimer = 200 : SetupFonts()
                Else
                    EventIndicator = 0 : EventCtr = -1
                End If
            Case 2
                If EventCtr = 0 Then
                    For XA As Integer = 35 To 58
                        For YA As Integer = 18 To 39
                            ' Each cell becomes '0' with a chance of 5 in 8 (RNG.Next(8) yields 0
                            ' to 7) and '1' otherwise, over a 24 by 22 block of map 23.
                            If RNG.Next(8) < 5 Then Map(XA, YA, 23) = "0" Else Map(XA, YA, 23) = "1"
                        Next
                    Next
                    CusText(0) = "Randomizer!" : CusLines = 1 : TextTimer = 200 : SetupFonts()
                Else
                    EventIndicator = 0 : EventCtr = -1
                End If
            Case 3
                If EventCtr = 0 Then
                    CusText(0) = "Welcome to Coineque di Pyreth Swamp!  Ha ha ha ha..." : CusLines = 1 : TextTimer = 200 : SetupFonts()
                Else
                    ' Sets every tenth tile, 7 columns by 8 rows, to '^' on map 43.
                    For XA As Integer = 15 To 75 Step 10
                        For YA As Integer = 15 To 85 Step 10
                            Map(XA, YA, 43) = "^"
                        Next
                    Next
                    Map(117, 80, 43) = "6"
                    Map(115, 84, MapID) = "6"
                    EventIndicator = 0 : EventCtr = -1
                End If
            Case 4
                If EventCtr = 0 Then
                    CusText(0) = "Behold!  Red turns blue!" : CusLines = 1 : TextTimer = 200 : SetupFonts()
                Else
                    ' With 'U' as LH, none of SwapGates' colour branches match. It only exchanges
                    ' the 'U' and 'V' tiles on the current map.
                    SwapGates("U"c, "V"c) : EventIndicator = 0 : EventCtr = -1
                End If
            Case 5
                If EventCtr = 0 Then
                    CusText(0) = "Hiacojira Town has a history filled with secrets..." : CusLines = 1 : TextTimer = 200 : SetupFonts()
                Else
                    Map(73, 65, 74) = "8"
                    Map(63, 35, 74) = " "
                    Map(63, 39, 74) = "0"
                    Map(56, 8, 74) = "@"
                    EventIndicator = 0 : EventCtr = -1
                End If
            Case 6
                If EventCtr = 0 Then
                    For XA As Integer = 51 To 84
                        For YA As Integer = 24 To 45
                            If RNG.Next(8) < 5 Then Map(XA, YA, 83) = "0" Else Map(XA, YA, 83) = "1"
                        Next
                    Next
                    CusText(0) = "Randomizer!" : CusLines = 1 : TextTimer = 200 : SetupFonts()
                Else
                    EventIndicator = 0 : EventCtr = -1
                End If
            Case 7
                If EventCtr = 0 Then
                    CusText(0) = "When the gap becomes shorter, the ride becomes easier." : CusLines = 1 : TextTimer = 200 : SetupFonts()
                Else
                    ' Writes to maps 91 and 92 directly, whichever map is current.
                    Map(62, 41, 91) = "=" : Map(64, 62, 91) = "="
                    Map(54, 45, 92) = "=" : EventIndicator = 0
                    EventCtr = -1
                End If
            Case 8
                If EventCtr = 0 Then
                    CusText(0) = "Now you have access to the big island." : CusLines = 1 : TextTimer = 200 : SetupFonts()
                Else
                    Map(17, 23, 96) = "0" : Map(18, 23, 96) = "0" : Map(58, 34, 96) = "."
                    EventIndicator = 0 : EventCtr = -1
                End If
        End Select
        EventCtr += 1
    End Sub

    ''' <summary>
    ''' Sets the 3×3 block centred on (X, Y) to '8' on the current map, so X and Y need at least one
    ''' tile of margin from the edges of Map. It then plays sound 1 and claims the first free
    ''' explosion slot at the block's top-left corner. With no free slot, the tiles still change but
    ''' no explosion is drawn.
    ''' </summary>
    Private Sub Detonate(ByVal X As Integer, ByVal Y As Integer)
        Map(X - 1, Y - 1, MapID) = "8" : Map(X - 1, Y + 0, MapID) = "8" : Map(X - 1, Y + 1, MapID) = "8"
        Map(X + 0, Y - 1, MapID) = "8" : Map(X + 0, Y + 0, MapID) = "8" : Map(X + 0, Y + 1, MapID) = "8"
        Map(X + 1, Y - 1, MapID) = "8" : Map(X + 1, Y + 0, MapID) = "8" : Map(X + 1, Y + 1, MapID) = "8"
        Bbx.PlayWave(1, True)
        Dim A As Integer = 0
        Do While A <= EXPLOSIONSMAX
            If ExplosionFrame(A) = 0 Then Exit Do Else A += 1
        Loop
        If A <= EXPLOSIONSMAX Then ExplosionFrame(A) = 1 : Explosions(A).X = 20 * (X - 1) : Explosions(A).Y = 20 * (Y - 1)
    End Sub

    ''' <summary>
    ''' Clears the tile at (X, Y) of map MI to '0' and removes the raft, the boots and the four
    ''' weapons. Keys, passes, icons and car models stay.
    ''' </summary>
    Private Sub ProcessRestrict(ByVal X As Integer, ByVal Y As Integer, ByVal MI As Integer)
        Map(X, Y, MI) = "0"
        HasRaft = False : HasJumpBoots = False : HasShockWave = False : HasExtinguisher = False : HasNapalm = False : HasFreezebeam = False
        CusText(0) = "Weapons and transport items consumed by the restriction."
        CusLines = 1 : TextTimer = 300 : SetupFonts()
    End Sub

    ''' <summary>
    ''' Scans column by column from (MX, MY) down to (0, 0) for a tile whose first character is
    ''' FindChar, skipping the one at (SkipX, SkipY). Setting A and B to 0 ends both loops at their
    ''' Next, so the match with the largest column, and within it the largest row, wins. Example:
    ''' with matches at (3, 9) and (12, 2), the player goes to (240, 40). With no match, Self and
    ''' TeleportCooldown are left untouched.
    ''' </summary>
    Private Sub Teleport(ByVal FindChar As Char, ByVal SkipX As Integer, ByVal SkipY As Integer)
        For A As Integer = MX To 0 Step -1
            For B As Integer = MY To 0 Step -1
                If Map(A, B, MapID).Chars(0) = FindChar Then
                    If A <> SkipX OrElse B <> SkipY Then
                        Self.X = A * 20 : Self.Y = B * 20 : A = 0 : B = 0 : TeleportCooldown = 8
                    End If
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Updates the per-map gate states OnRed, OnGreen and OnBlue, then swaps tiles. The state
    ''' picked by LH ('O' for OnRed, 'Q' for OnGreen, 'S' for OnBlue) moves between the low values 1
    ''' and 2 and the high values 101 and 102. Below 50 it becomes 102; otherwise it becomes 2. One
    ''' other colour holding that same top value drops to 101 or 1. If the third colour already
    ''' holds that lower value, its pair is swapped by a recursive call.
    ''' </summary>
    Private Sub SwapGates(ByVal LH As Char, ByVal RH As Char)
        If LH = "O"c Then
            ' Example: red 1, green 102, blue 101. Calling with 'O' drops green to 101. Because
            ' blue is 101, the 'S' call runs, finds neither red nor green at 2, and sets blue to
            ' 2. Red then becomes 102, so the states end at 102, 101 and 2.
            If OnRed(MapID) < 50 Then
                If OnGreen(MapID) = 102 Then
                    OnGreen(MapID) = 101
                    If OnBlue(MapID) = 101 Then
                        SwapGates("S"c, "T"c)
                    End If
                ElseIf OnBlue(MapID) = 102 Then
                    OnBlue(MapID) = 101
                    If OnGreen(MapID) = 101 Then
                        SwapGates("Q"c, "R"c)
                    End If
                End If
                OnRed(MapID) = 102
            Else
                If OnGreen(MapID) = 2 Then
                    OnGreen(MapID) = 1
                    If OnBlue(MapID) = 1 Then
                        SwapGates("S"c, "T"c)
                    End If
                ElseIf OnBlue(MapID) = 2 Then
                    OnBlue(MapID) = 1
                    If OnGreen(MapID) = 1 Then
                        SwapGates("Q"c, "R"c)
                    End If
                End If
                OnRed(MapID) = 2
            End If
        ElseIf LH = "Q"c Then
            If OnGreen(MapID) < 50 Then
                If OnBlue(MapID) = 102 Then
                    OnBlue(MapID) = 101
                    If OnRed(MapID) = 101 Then
                        SwapGates("O"c, "P"c)
                    End If
                ElseIf OnRed(MapID) = 102 Then
                    OnRed(MapID) = 101
                    If OnBlue(MapID) = 101 Then
                        SwapGates("S"c, "T"c)
                    End If
                End If
                OnGreen(MapID) = 102
            Else
                If OnBlue(MapID) = 2 Then
                    OnBlue(MapID) = 1
                    If OnRed(MapID) = 1 Then
                        SwapGates("O"c, "P"c)
                    End If
                ElseIf OnRed(MapID) = 2 Then
                    OnRed(MapID) = 1
                    If OnBlue(MapID) = 1 Then
                        SwapGates("S"c, "T"c)
                    End If
                End If
                OnGreen(MapID) = 2
            End If
        ElseIf LH = "S"c Then
            If OnBlue(MapID) < 50 Then
                If OnRed(MapID) = 102 Then
                    OnRed(MapID) = 101
                    If OnGreen(MapID) = 101 Then
                        SwapGates("Q"c, "R"c)
                    End If
                ElseIf OnGreen(MapID) = 102 Then
                    OnGreen(MapID) = 101
                    If OnRed(MapID) = 101 Then
                        SwapGates("O"c, "P"c)
                    End If
                End If
                OnBlue(MapID) = 102
            Else
                If OnRed(MapID) = 2 Then
                    OnRed(MapID) = 1
                    If OnGreen(MapID) = 1 Then
                        SwapGates("Q"c, "R"c)
                    End If
                ElseIf OnGreen(MapID) = 2 Then
                    OnGreen(MapID) = 1
                    If OnRed(MapID) = 1 Then
                        SwapGates("O"c, "P"c)
                    End If
                End If
                OnBlue(MapID) = 2
            End If
        End If
        ' Exchanges the LH and RH tiles across the current map by their first character, writing
        ' the single character as the whole cell. Any other LH, such as 'U', reaches only this
        ' step.
        For Y As Integer = 0 To MY
            For X As Integer = 0 To MX
                If Map(X, Y, MapID).Chars(0) = LH Then
                    Map(X, Y, MapID) = RH
                ElseIf Map(X, Y, MapID).Chars(0) = RH Then
                    Map(X, Y, MapID) = LH
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns '0' whatever X and Y are.
    ''' </summary>
    Private Function SuitableReplacement(ByVal X As Integer, ByVal Y As Integer) As String
        Dim RV As String = "0"
        Return RV
    End Function

    Private Sub WarpStone()
        ' The save point records the position before any offset below is applied.
        SavePointSelf = Self : SavePointSGV = SGV
        ' Moves SGV by a fixed offset for each map. Several offsets are negatives of each other,
        ' such as map 17 (-2, 1) and map 18 (2, -1). Unlisted maps keep SGV, but the save point is
        ' still taken and MapApplyProperties still runs. On map 1, ProcessRestrict also clears
        ' tile (1, 1) of map 1 and the player's items.
        Select Case MapID
            Case 1 : SGV.Offset(1, 7) : ProcessRestrict(1, 1, 1)
            Case 5 : SGV.Offset(-4, 1)
            Case 10 : SGV.Offset(4, -1)
            Case 17 : SGV.Offset(-2, 1)
            Case 18 : SGV.Offset(2, -1)
            Case 21 : SGV.Offset(-1, -3)
            Case 22 : SGV.Offset(1, 3)
            Case 25 : SGV.Offset(2, -1)
            Case 29 : SGV.Offset(-2, 1)
            Case 30 : SGV.Offset(-4, 1)
            Case 32 : SGV.Offset(4, -1)
            Case 33 : SGV.Offset(4, 3)
            Case 37 : SGV.Offset(1, 4)
            Case 40 : SGV.Offset(-1, -4)
            Case 46 : SGV.Offset(-4, -3)
            Case 47 : SGV.Offset(-7, -6)
            Case 49 : SGV.Offset(7, 6)
            Case 58 : SGV.Offset(0, 2)
            Case 60 : SGV.Offset(0, -2)
            Case 63 : SGV.Offset(-2, -11)
            Case 64 : SGV.Offset(2, 11)
            Case 69 : SGV.Offset(-5, 7)
            Case 70 : SGV.Offset(-5, 7)
            Case 73 : SGV.Offset(5, -7)
            Case 74 : SGV.Offset(5, -7)
            Case 76 : SGV.Offset(3, -7)
            Case 77 : SGV.Offset(-2, 0)
            Case 81 : SGV.Offset(-3, 7)
            Case 83 : SGV.Offset(2, 0)
            Case 102 : SGV.Offset(4, -2)
            Case 103 : SGV.Offset(-4, 2)
            Case 104
                ' On map 104, the player's X picks the outcome. Above 1500 it starts the season
                ' roll and below 800 it applies an offset of (-1, 1). From 800 to 1500 it starts
                ' the flag roll. Neither roll changes SGV.
                If Self.X > 1500 Then
                    Dispmode = DispModes.SeasonRoll : SecTick = 0
                ElseIf Self.X < 800 Then
                    SGV.Offset(-1, 1)
                Else
                    Dispmode = DispModes.FlagRoll : SecTick = 0
                End If
        End Select
        MapApplyProperties()
    End Sub

    Private Sub HoleHandling()
        LandResolve = 5
        ' SDir comes from Self's place in its tile. Y Mod 20 of 0 gives 3 and of 4 gives 1. X Mod
        ' 20 of 0 then gives 2 and of 4 gives 0, overriding the Y result. Other offsets keep the
        ' old SDir. Example: Self at (40, 64) gets 1 from Y, then 2 from X.
        If Self.Y Mod 20 = 0 Then
            SDir = 3
        ElseIf Self.Y Mod 20 = 4 Then
            SDir = 1
        End If
        If Self.X Mod 20 = 0 Then
            SDir = 2
        ElseIf Self.X Mod 20 = 4 Then
            SDir = 0
        End If
        Select Case MapID
            ' Maps 25, 26, 29 and 35 drop to SGV Y + 1, while map 40 and maps 84 to 93 go to Y - 1.
            Case 25, 26, 29, 35
                SGV.Offset(0, 1) : MapApplyProperties()
            Case 40
                SGV.Offset(0, -1) : MapApplyProperties()
            Case 84 To 93
                SGV.Offset(0, -1) : MapApplyProperties()
            ' Map 94 moves SGV by (3, 10). Falling into a hole on any map not listed is fatal.
            Case 94
                SGV.Offset(3, 10) : MapApplyProperties()
            Case Else
                Dispmode = DispModes.Death : SecTick = 0
        End Select
    End Sub

    ''' <summary>
    ''' Records Self and SGV as the save point, the same pair WarpStone stores, and announces it
    ''' without moving the player.
    ''' </summary>
    Private Sub CheckPoint()
        SavePointSelf = Self : SavePointSGV = SGV
        CusText(0) = "Checkpoint Activated!" : CusLines = 1
        TextTimer = 300 : SetupFonts()
    End Sub

    ''' <summary>
    ''' Going up on maps 23 to 31 and on map 34 moves SGV to Y - 1, and on other maps to Y + 1.
    ''' Going down on maps 23 to 31 and on map 35 moves it to Y + 1, and on other maps to Y - 1.
    ''' Example: going up on MapID 30 gives Offset(0, -1), while going up on MapID 40 gives
    ''' Offset(0, 1).
    ''' </summary>
    Private Sub TakeTheStairs(ByVal Upstairs As Boolean)
        If Upstairs Then
            If (MapID > 22 AndAlso MapID < 32) OrElse MapID = 34 Then
                SGV.Offset(0, -1)
            Else
                SGV.Offset(0, 1)
            End If
        Else
            If (MapID > 22 AndAlso MapID < 32) OrElse MapID = 35 Then
                SGV.Offset(0, 1)
            Else
                SGV.Offset(0, -1)
            End If
        End If
        MapApplyProperties()
        ' Uses the same cooldown value that Teleport sets after a jump.
        TeleportCooldown = 8
    End Sub

End Class
