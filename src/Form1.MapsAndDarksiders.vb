' Sets up each map when it is entered, advances fire and gate tiles, and moves the map's
' darksiders and fires their bullets. MapApplyProperties must run for a new MapID before
' HandleDarkside, because it sets DarksideIndexHook, which HandleDarkside uses as its starting
' index. The darksider lookup skips entries with a smaller MI and stops at the first larger one,
' so it only finds every darksider of a map when Darksiders is grouped in ascending MI order.
' FireAndGates and HandleDarkside gate their actions on Tick remainders, so calling them once per
' tick sets their timing. Bullets are shared: map entry clears them all, and darksiders fill only
' slots from 3 up.
Option Strict On

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub MapApplyProperties()
        ' Every value below is derived from this index, so it must be set before the Select Case
        ' and the darksider search.
        MapID = WorldMapIndex(SGV.X, SGV.Y)
        Dim i As Integer
        ' Clears all wind slots, including any beyond the three the tile scan below can fill.
        For i = 0 To WINDSMAX
            WindLeft(i) = -400
        Next
        HasDepth = False
        WindsEnabled = False
        FogEnable = False
        RainEnable = False
        AlertEnable = False
        ' Cases are contiguous MapID ranges from 0 to 104. A MapID outside them matches no case,
        ' so AreaName, Ts and the music keep their previous values, while the flags above stay
        ' cleared.
        Select Case MapID
            Case 0 To 1
                AreaName = "Initializa Plains"
                Ts = 0
                ' The tune is restarted only when Bbx.Mfn differs from the area's file, so walking
                ' between maps of the same area keeps the music playing.
                If Bbx.Mfn <> Application.StartupPath & "\adventure.mid" Then Bbx.PlayMusic(Application.StartupPath & "\adventure.mid")
            Case 2 To 9
                AreaName = "Jusk Forest"
                Ts = 0
                If Bbx.Mfn <> Application.StartupPath & "\heights.mid" Then Bbx.PlayMusic(Application.StartupPath & "\heights.mid")
                HasDepth = True
                ' This is the only case that calls SetupUnderBuffer, and it is called with
                ' DepthMark already set to -1.
                DepthMark = -1
                SetupUnderBuffer(DepthMark)
            Case 10 To 15
                AreaName = "Port Grier"
                Ts = 7
                If Bbx.Mfn <> Application.StartupPath & "\blizz.mid" Then Bbx.PlayMusic(Application.StartupPath & "\blizz.mid")
            Case 16 To 17
                AreaName = "Port Grier"
                Ts = 5
                If Bbx.Mfn <> Application.StartupPath & "\blizz.mid" Then Bbx.PlayMusic(Application.StartupPath & "\blizz.mid")
            Case 18 To 21
                AreaName = "Wallway Mines"
                Ts = 5
                If Bbx.Mfn <> Application.StartupPath & "\tunnel.mid" Then Bbx.PlayMusic(Application.StartupPath & "\tunnel.mid")
            Case 22 To 31
                AreaName = "Mount Njabroq"
                Ts = 7
                If Bbx.Mfn <> Application.StartupPath & "\snow.mid" Then Bbx.PlayMusic(Application.StartupPath & "\snow.mid")
                ' Within this area only maps 25, 26 and 29 get depth, each with a DepthMark one
                ' below its own MapID.
                If MapID = 25 Then
                    HasDepth = True
                    DepthMark = 24
                ElseIf MapID = 26 Then
                    HasDepth = True
                    DepthMark = 25
                ElseIf MapID = 29 Then
                    HasDepth = True
                    DepthMark = 28
                End If
            Case 32 To 39
                AreaName = "Lake Hexadiemme"
                Ts = 11
                If Bbx.Mfn <> Application.StartupPath & "\icebeach.mid" Then Bbx.PlayMusic(Application.StartupPath & "\icebeach.mid")
                If MapID = 35 Then
                    HasDepth = True
                    DepthMark = 34
                End If
            Case 40 To 48
                AreaName = "Coineque di Pyreth Swamp"
                Ts = 2
                If Bbx.Mfn <> Application.StartupPath & "\jungilis2.mid" Then Bbx.PlayMusic(Application.StartupPath & "\jungilis2.mid")
                ' Here the mark is one above the map, so map 40 gets DepthMark 41.
                If MapID = 40 Then
                    HasDepth = True
                    DepthMark = 41
                End If
            Case 49 To 63
                AreaName = "D'boutit Peaks"
                Ts = 7
                If Bbx.Mfn <> Application.StartupPath & "\boutit peaks2.mid" Then Bbx.PlayMusic(Application.StartupPath & "\boutit peaks2.mid")
            Case 64 To 70
                AreaName = "Bundirec Grassland"
                Ts = 10
                If Bbx.Mfn <> Application.StartupPath & "\rockmagic.mid" Then Bbx.PlayMusic(Application.StartupPath & "\rockmagic.mid")
                HasDepth = True
                DepthMark = -1
            Case 71 To 76
                AreaName = "Hiacojira"
                Ts = 0
                If Bbx.Mfn <> Application.StartupPath & "\japja.mid" Then Bbx.PlayMusic(Application.StartupPath & "\japja.mid")
            Case 77 To 82
                AreaName = "Contraband Farms"
                Ts = 6
                If Bbx.Mfn <> Application.StartupPath & "\zerolith.mid" Then Bbx.PlayMusic(Application.StartupPath & "\zerolith.mid")
            Case 83 To 94
                AreaName = "Nickel Desert Island Towers"
                Ts = 10
                If Bbx.Mfn <> Application.StartupPath & "\crforest.mid" Then Bbx.PlayMusic(Application.StartupPath & "\crforest.mid")
                ' Every map from 83 to 94 has depth. Map 94 uses 96, and the others use the map
                ' below them, so map 90 gets DepthMark 89.
                If MapID = 94 Then
                    HasDepth = True
                    DepthMark = 96
                Else
                    HasDepth = True
                    DepthMark = MapID - 1
                End If
            Case 95 To 102
                AreaName = "Amazing Cavern"
                Ts = 5
                If Bbx.Mfn <> Application.StartupPath & "\basis.mid" Then Bbx.PlayMusic(Application.StartupPath & "\basis.mid")
            Case 103 To 104
                AreaName = "SFlag Shrine"
                Ts = 0
                If Bbx.Mfn <> Application.StartupPath & "\adventure.mid" Then Bbx.PlayMusic(Application.StartupPath & "\adventure.mid")
        End Select
        ' Pads the name with equal dash runs toward 50 characters. "Port Grier" has 10 characters,
        ' so (50-10)\2 = 20 dashes on each side gives 50. "Jusk Forest" has 11, so 39\2 = 19 per
        ' side gives 49.
        CusText(0) = New String("-"c, (50 - AreaName.Length) \ 2) & AreaName & New String("-"c, (50 - AreaName.Length) \ 2)
        CusLines = 1
        TextTimer = 300
        SetupFonts()
        i = 0
        ' AndAlso stops the scan before Darksiders(i) is read past DARKSIDERMAX. The loop leaves i
        ' at the first entry whose MI is not below MapID.
        Do While i <= DARKSIDERMAX AndAlso Darksiders(i).MI < MapID
            i += 1
        Loop
        ' A hook of -1 tells HandleDarkside that this map has no darksiders. That happens when
        ' every MI is lower or when the first remaining entry belongs to a later map.
        If i > DARKSIDERMAX Then
            DarksideIndexHook = -1
        ElseIf Darksiders(i).MI = MapID Then
            DarksideIndexHook = i
        Else
            DarksideIndexHook = -1
        End If
        ' Deactivates all bullets, including those of the player's slots, so no shot carries over
        ' between maps.
        For i = 0 To BULLETSMAX
            Bullets(i).Activated = False
        Next
        Dim row As Integer
        Dim windCount As Integer
        For row = 0 To MY
            For i = 0 To MX
                ' At most three "&" tiles are recorded, in row-major order, so WindLeft(3) always
                ' stays -400. Each value is the tile column times 20. Finding one enables the winds.
                If windCount < 3 Then
                    If Map(i, row, MapID).Chars(0) = "&"c Then
                        WindLeft(windCount) = i * 20
                        windCount += 1
                        WindsEnabled = True
                    End If
                End If
            Next
        Next
        ' Marks this map as changed after all of its properties have been applied.
        MapDirty(MapID) = True
    End Sub

    ''' <summary>
    ''' Called repeatedly. Tiles starting with "X" and "Y" trade places on every call. Fire and
    ''' gates change only on ticks that are multiples of 120 and 60.
    ''' </summary>
    Private Sub FireAndGates()
        Dim col As Integer
        Dim row As Integer
        For row = 0 To MY
            For col = 0 To MX
                ' Only the first character is tested, but the whole tile is replaced by the
                ' one-letter string.
                If Map(col, row, MapID).Chars(0) = "X"c Then
                    Map(col, row, MapID) = "Y"
                ElseIf Map(col, row, MapID).Chars(0) = "Y"c Then
                    Map(col, row, MapID) = "X"
                ElseIf Map(col, row, MapID) = "^" AndAlso Tick Mod 120 = 0 Then
                    If col > 0 AndAlso row > 0 AndAlso col < MX AndAlso row < MY Then
                        ' IndexOf searches Burnables as a string, so a neighbour catches fire
                        ' whenever its whole tile text occurs anywhere in Burnables. Left and
                        ' upper neighbours are already behind the scan, so they can become "^"
                        ' directly.
                        If Burnables.IndexOf(Map(col - 1, row, MapID)) >= 0 Then Map(col - 1, row, MapID) = "^"
                        If Burnables.IndexOf(Map(col, row - 1, MapID)) >= 0 Then Map(col, row - 1, MapID) = "^"
                        ' Right and lower neighbours get Chr26 instead of "^" because the scan
                        ' has not reached them yet; a fresh "^" there would spread again in this
                        ' same pass. The second loop turns Chr26 into "^".
                        If Burnables.IndexOf(Map(col + 1, row, MapID)) >= 0 Then Map(col + 1, row, MapID) = Chr26
                        If Burnables.IndexOf(Map(col, row + 1, MapID)) >= 0 Then Map(col, row + 1, MapID) = Chr26
                    End If
                End If
            Next
        Next
        Dim newTile, oldTile As String
        ' Gates run on a 480-tick cycle with one step every 60 ticks. The first four steps turn
        ' Chr23, Chr25 and Chr24 into "2A", "2B" and "2C". The last four turn them back.
        ' Phases 180 and 420 repeat an earlier pair.
        Dim phase As Integer = Tick Mod 480
        ' Example: Tick 1020 gives phase 60, so every Chr25 tile becomes "2B" in the loop below.
        If phase = 0 Then
            oldTile = Chr23
            newTile = "2A"
        ElseIf phase = 60 Then
            oldTile = Chr25
            newTile = "2B"
        ElseIf phase = 120 Then
            oldTile = Chr24
            newTile = "2C"
        ElseIf phase = 180 Then
            oldTile = Chr23
            newTile = "2A"
        ElseIf phase = 240 Then
            oldTile = "2C"
            newTile = Chr24
        ElseIf phase = 300 Then
            oldTile = "2B"
            newTile = Chr25
        ElseIf phase = 360 Then
            oldTile = "2A"
            newTile = Chr23
        ElseIf phase = 420 Then
            oldTile = "2C"
            newTile = Chr24
        End If
        ' This loop runs on every call. It finishes burning any Chr26 tile and applies the gate
        ' swap chosen above.
        For row = 0 To MY
            For col = 0 To MX
                ' The Chr26 test comes first, so a pending fire tile is always made "^" before any
                ' gate comparison.
                If Map(col, row, MapID) = Chr26 Then
                    Map(col, row, MapID) = "^"
                ElseIf Map(col, row, MapID) = oldTile Then
                    Map(col, row, MapID) = newTile
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Walks the current map's darksiders from DarksideIndexHook. Each active one acts by its
    ''' GeniusLevel: levels 0 and 2 only turn and shoot, level 1 turns and steps, and levels 3 and 4
    ''' track the player along one axis. Other levels do nothing.
    ''' </summary>
    Private Sub HandleDarkside()
        ' Tiles that block darksider steps are the general walls plus the five characters given
        ' here. They are passed to GenCollDet.
        Dim solidTiles As String = GeneralWall & "2vwxy"
        If DarksideIndexHook > -1 Then
            Dim i As Integer = DarksideIndexHook
            ' Starts at the hook, whose MI equals MapID, and stops at the first entry of a later
            ' map.
            Do While i <= DARKSIDERMAX AndAlso Darksiders(i).MI <= MapID
                ' Inactive entries are skipped, but i still advances at the bottom of the loop.
                If Darksiders(i).Activated Then
                    Dim side As Integer
                    ' Level 0 re-aims every 16 ticks and shoots on ticks leaving 71 after division
                    ' by 150. 71 is odd, so those ticks never coincide with the aiming ticks.
                    If Darksiders(i).GeniusLevel = 0 Then
                        If Tick Mod 16 = 0 Then
                            ' The two diagonals through the darksider split the plane into
                            ' quadrants that give Drxn 0 left, 1 up, 2 right and 3 down. With the
                            ' darksider at (100,100), a player at (150,100) gives 100 > 50 (side
                            ' 1) and then 100 > 150 fails, so Drxn is 2. A player exactly on a
                            ' diagonal fails the strict ">".
                            If Self.Y > Darksiders(i).Y - Self.X + Darksiders(i).X Then
                                side = 1
                            Else
                                side = 0
                            End If
                            If Self.Y > Darksiders(i).Y + Self.X - Darksiders(i).X Then
                                If side = 1 Then
                                    Darksiders(i).Drxn = 3
                                Else
                                    Darksiders(i).Drxn = 0
                                End If
                            Else
                                If side = 1 Then
                                    Darksiders(i).Drxn = 2
                                Else
                                    Darksiders(i).Drxn = 1
                                End If
                            End If
                        ElseIf Tick Mod 150 = 71 Then
                            ShootDarksiderBullet(i)
                        End If
                    ElseIf Darksiders(i).GeniusLevel = 1 Then
                        ' Level 1 aims like level 0 every 8 ticks and steps 4 pixels that way. A
                        ' step is undone if GenCollDet finds a solid tile or the matching
                        ' directional check reports a hit.
                        If Tick Mod 8 = 1 Then
                            If Self.Y > Darksiders(i).Y - Self.X + Darksiders(i).X Then
                                side = 1
                            Else
                                side = 0
                            End If
                            If Self.Y > Darksiders(i).Y + Self.X - Darksiders(i).X Then
                                If side = 1 Then
                                    Darksiders(i).Drxn = 3
                                    Darksiders(i).Y += 4
                                    If GenCollDet(solidTiles, Darksiders(i).X, Darksiders(i).Y) Then
                                        Darksiders(i).Y -= 4
                                    ElseIf DownCollDet(Darksiders(i).X, Darksiders(i).Y) Then
                                        Darksiders(i).Y -= 4
                                    End If
                                Else
                                    Darksiders(i).Drxn = 0
                                    Darksiders(i).X -= 4
                                    If GenCollDet(solidTiles, Darksiders(i).X, Darksiders(i).Y) Then
                                        Darksiders(i).X += 4
                                    ElseIf LeftCollDet(Darksiders(i).X, Darksiders(i).Y) Then
                                        Darksiders(i).X += 4
                                    End If
                                End If
                            Else
                                If side = 1 Then
                                    Darksiders(i).Drxn = 2
                                    Darksiders(i).X += 4
                                    If GenCollDet(solidTiles, Darksiders(i).X, Darksiders(i).Y) Then
                                        Darksiders(i).X -= 4
                                    ElseIf RightCollDet(Darksiders(i).X, Darksiders(i).Y) Then
                                        Darksiders(i).X -= 4
                                    End If
                                Else
                                    Darksiders(i).Drxn = 1
                                    Darksiders(i).Y -= 4
                                    If GenCollDet(solidTiles, Darksiders(i).X, Darksiders(i).Y) Then
                                        Darksiders(i).Y += 4
                                    ElseIf UpCollDet(Darksiders(i).X, Darksiders(i).Y) Then
                                        Darksiders(i).Y += 4
                                    End If
                                End If
                            End If
                            ' This sits inside the Tick Mod 8 = 1 block. 256 is a multiple of 8,
                            ' so it fires once every 256 ticks.
                            If Tick Mod 256 = 1 Then ShootDarksiderBullet(i)
                        End If
                    ElseIf Darksiders(i).GeniusLevel = 2 Then
                        ' Level 2 never moves. Every 30 ticks it re-aims and shoots if the player
                        ' is less than 100 away horizontally or vertically.
                        If Tick Mod 30 = 1 Then
                            If Self.Y > Darksiders(i).Y - Self.X + Darksiders(i).X Then
                                side = 1
                            Else
                                side = 0
                            End If
                            If Self.Y > Darksiders(i).Y + Self.X - Darksiders(i).X Then
                                If side = 1 Then
                                    Darksiders(i).Drxn = 3
                                Else
                                    Darksiders(i).Drxn = 0
                                End If
                            Else
                                If side = 1 Then
                                    Darksiders(i).Drxn = 2
                                Else
                                    Darksiders(i).Drxn = 1
                                End If
                            End If
                            ' The two one-sided tests together mean that the absolute X difference
                            ' is below 100.
                            If Self.X - Darksiders(i).X < 100 AndAlso Darksiders(i).X - Self.X < 100 Then
                                ShootDarksiderBullet(i)
                            ElseIf Self.Y - Darksiders(i).Y < 100 AndAlso Darksiders(i).Y - Self.Y < 100 Then
                                ShootDarksiderBullet(i)
                            End If
                        End If
                    ElseIf Darksiders(i).GeniusLevel = 3 Then
                        ' Level 3 moves 4 pixels per call toward the player's Y and faces left or
                        ' right. It makes no move when the Y values are equal.
                        If Self.Y > Darksiders(i).Y Then
                            Darksiders(i).Y += 4
                            If GenCollDet(solidTiles, Darksiders(i).X, Darksiders(i).Y) Then
                                Darksiders(i).Y -= 4
                            ElseIf DownCollDet(Darksiders(i).X, Darksiders(i).Y) Then
                                Darksiders(i).Y -= 4
                            End If
                        ElseIf Self.Y < Darksiders(i).Y Then
                            Darksiders(i).Y -= 4
                            If GenCollDet(solidTiles, Darksiders(i).X, Darksiders(i).Y) Then
                                Darksiders(i).Y += 4
                            ElseIf UpCollDet(Darksiders(i).X, Darksiders(i).Y) Then
                                Darksiders(i).Y += 4
                            End If
                        End If
                        If Self.X > Darksiders(i).X Then
                            Darksiders(i).Drxn = 2
                        Else
                            Darksiders(i).Drxn = 0
                        End If
                        ' Y values must match exactly. Steps are 4 pixels, so alignment needs a Y
                        ' difference that is a multiple of 4.
                        If Tick Mod 90 = 45 AndAlso Darksiders(i).Y = Self.Y Then ShootDarksiderBullet(i)
                    ElseIf Darksiders(i).GeniusLevel = 4 Then
                        ' Level 4 mirrors level 3: it moves horizontally toward the player, faces
                        ' up or down, and shoots only when the X values are equal.
                        If Self.X > Darksiders(i).X Then
                            Darksiders(i).X += 4
                            If GenCollDet(solidTiles, Darksiders(i).X, Darksiders(i).Y) Then
                                Darksiders(i).X -= 4
                            ElseIf RightCollDet(Darksiders(i).X, Darksiders(i).Y) Then
                                Darksiders(i).X -= 4
                            End If
                        ElseIf Self.X < Darksiders(i).X Then
                            Darksiders(i).X -= 4
                            If GenCollDet(solidTiles, Darksiders(i).X, Darksiders(i).Y) Then
                                Darksiders(i).X += 4
                            ElseIf LeftCollDet(Darksiders(i).X, Darksiders(i).Y) Then
                                Darksiders(i).X += 4
                            End If
                        End If
                        If Self.Y > Darksiders(i).Y Then
                            Darksiders(i).Drxn = 3
                        Else
                            Darksiders(i).Drxn = 1
                        End If
                        If Tick Mod 90 = 45 AndAlso Self.X = Darksiders(i).X Then ShootDarksiderBullet(i)
                    End If
                End If
                i += 1
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Puts a new bullet in the first inactive slot from 3 upward, so darksiders never use slots 0
    ''' to 2. If every slot is active, no bullet is fired.
    ''' </summary>
    Private Sub ShootDarksiderBullet(ByVal Idx As Integer)
        Dim slot As Integer = 3
        Do While slot <= BULLETSMAX AndAlso Bullets(slot).Activated
            slot += 1
        Loop
        If slot <= BULLETSMAX Then
            ' The bullet starts at the darksider's position, flies in its Drxn cast to Direction,
            ' carries its Element and lasts BULLETFLIGHTTIME.
            Bullets(slot) = New Bullet(Darksiders(Idx).X, Darksiders(Idx).Y, BULLETFLIGHTTIME, CType(Darksiders(Idx).Drxn, Direction), Darksiders(Idx).Element, False)
        End If
    End Sub

End Class
