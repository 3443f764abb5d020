Partial Public Class Form1
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Moves the sprite at most one step per axis and resolves what each step hits. Left wins over
    ''' Right and Up over Down because each pair is an If/ElseIf, but one horizontal and one
    ''' vertical step can happen in the same call. AutoFace sets SDir to the step's direction (0
    ''' left, 1 up, 2 right, 3 down), while False pushes the sprite without turning it. The sprite
    ''' is 16 pixels square on 20-pixel cells, so X + 16 - 1 is its right column and Y + 16 - 1 its
    ''' bottom row.
    ''' </summary>
    Private Sub KeyPressHandling(ByVal ProcLeft As Boolean, ByVal ProcUp As Boolean, ByVal ProcRight As Boolean, ByVal ProcDown As Boolean, ByVal AutoFace As Boolean)
        Dim GenWall As String, tmp As Integer
        ' Without HasRaft the characters "2vwxy" join the wall set, so cells starting with them
        ' block a step like any other wall.
        If HasRaft = True Then GenWall = GeneralWall Else GenWall = GeneralWall & "2vwxy"
        If ProcLeft Then
            If AutoFace Then SDir = 0
            ' Steps always land on multiples of 4. From X = 46 the sprite moves to 44, and from 44
            ' to 40, so an unaligned position is snapped and never carried past the next multiple.
            If Self.X Mod 4 = 0 Then
                Self.X -= 4
            Else
                Self.X -= Self.X Mod 4
            End If
            ' When SelfColWithLift returns anything but 255, that value goes into SelfLift and the
            ' step stands with no wall, border or tile check. A SelfLift of 255 is what lets the
            ' rapids, winds and hole checks in Movement act.
            tmp = SelfColWithLift()
            SelfLift = 255
            If tmp <> 255 Then
                SelfLift = tmp
            Else
                ' Walls are tested before the border, so a wall at the screen edge stops the
                ' sprite instead of starting a scroll.
                If GenCollDet(GenWall, Self.X, Self.Y) Then
                    Self.Offset(4, 0)
                ElseIf LeftCollDet(Self.X, Self.Y) Then
                    Self.Offset(4, 0)
                ElseIf Self.X = 4 Then
                    ' Reaching X = 4 starts a scroll, and ScrollDir uses the SDir numbering.
                    ' Unlike the top and bottom borders, this branch does not check for a scroll
                    ' already under way.
                    Dispmode = DispModes.Scroll : SecTick = 0 : ScrollDir = 0
                Else
                    ' Gate switches U, V and W are looked for in the left column at both the top
                    ' and bottom rows. X Mod 20 = 16 holds only on the first 4-pixel step into a
                    ' cell from the right (X = 56 is in cell 2, after X = 60 in cell 3), so a
                    ' switch fires once per entry, not on every step inside it.
                    If (Map(Self.X \ 20, Self.Y \ 20, MapID)(0) = "U"c OrElse Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "U"c) AndAlso Self.X Mod 20 = 16 Then
                        SwapGates("O"c, "P"c)
                    ElseIf (Map(Self.X \ 20, Self.Y \ 20, MapID)(0) = "V"c OrElse Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "V"c) AndAlso Self.X Mod 20 = 16 Then
                        SwapGates("Q"c, "R"c)
                    ElseIf (Map(Self.X \ 20, Self.Y \ 20, MapID)(0) = "W"c OrElse Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "W"c) AndAlso Self.X Mod 20 = 16 Then
                        SwapGates("S"c, "T"c)
                    ElseIf Map((Self.X + 16) \ 20, Self.Y \ 20, MapID)(0) = "[" AndAlso Self.X Mod 20 = 4 Then
                        ' (X + 16) \ 20 is the cell just left behind. At X = 64, pixel 80 is in
                        ' cell 4 while the right edge, 79, is already in cell 3. Leaving such a
                        ' cell moves it one stage, "]" to "\" to "[" to "2". Since "[" is tested
                        ' before "\" and "]" in an ElseIf chain, a step changes at most one cell
                        ' by one stage, and gate switches take precedence.
                        Map((Self.X + 16) \ 20, Self.Y \ 20, MapID) = "2"
                    ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "[" AndAlso Self.X Mod 20 = 4 Then
                        Map((Self.X + 16) \ 20, (Self.Y + 16 - 1) \ 20, MapID) = "2"
                    ElseIf Map((Self.X + 16) \ 20, Self.Y \ 20, MapID)(0) = "\" AndAlso Self.X Mod 20 = 4 Then
                        Map((Self.X + 16) \ 20, Self.Y \ 20, MapID) = "["
                    ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "\" AndAlso Self.X Mod 20 = 4 Then
                        Map((Self.X + 16) \ 20, (Self.Y + 16 - 1) \ 20, MapID) = "["
                    ElseIf Map((Self.X + 16) \ 20, Self.Y \ 20, MapID)(0) = "]" AndAlso Self.X Mod 20 = 4 Then
                        Map((Self.X + 16) \ 20, Self.Y \ 20, MapID) = "\"
                    ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "]" AndAlso Self.X Mod 20 = 4 Then
                        Map((Self.X + 16) \ 20, (Self.Y + 16 - 1) \ 20, MapID) = "\"
                    End If
                End If
            End If
        ElseIf ProcRight = True Then
            If AutoFace Then SDir = 2
            ' Moving right rounds up: X = 46 goes to 48, and X = 48 goes to 52.
            If Self.X Mod 4 = 0 Then
                Self.X += 4
            Else
                Self.X += 4 - (Self.X Mod 4)
            End If
            tmp = SelfColWithLift()
            SelfLift = 255
            If tmp <> 255 Then
                SelfLift = tmp
            Else
                If GenCollDet(GenWall, Self.X, Self.Y) Then
                    Self.Offset(-4, 0)
                ElseIf RightCollDet(Self.X, Self.Y) Then
                    Self.Offset(-4, 0)
                ElseIf Self.X = RBORDER Then
                    ' RBORDER is the right-hand counterpart of X = 4 on the left edge.
                    Dispmode = DispModes.Scroll : SecTick = 0 : ScrollDir = 2
                Else
                    ' X Mod 20 = 8 puts the right edge, X + 15, 4 pixels into the next cell. X =
                    ' 48 has its right edge at 63 in cell 3, after X = 44 ended at 59 in cell 2,
                    ' so this is the first step into that cell.
                    If (Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0) = "U"c OrElse Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "U"c) AndAlso Self.X Mod 20 = 8 Then
                        SwapGates("O"c, "P"c)
                    ElseIf (Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0) = "V"c OrElse Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "V"c) AndAlso Self.X Mod 20 = 8 Then
                        SwapGates("Q"c, "R"c)
                    ElseIf (Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0) = "W"c OrElse Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "W"c) AndAlso Self.X Mod 20 = 8 Then
                        SwapGates("S"c, "T"c)
                    ElseIf Map((Self.X - 4) \ 20, Self.Y \ 20, MapID)(0) = "[" AndAlso Self.X Mod 20 = 0 Then
                        ' At X Mod 20 = 0 the left edge sits on a cell boundary, so X - 4 lies in
                        ' the cell the sprite has just fully left.
                        Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "2"
                    ElseIf Map((Self.X - 4) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "[" AndAlso Self.X Mod 20 = 0 Then
                        Map((Self.X - 4) \ 20, (Self.Y + 16 - 1) \ 20, MapID) = "2"
                    ElseIf Map((Self.X - 4) \ 20, Self.Y \ 20, MapID)(0) = "\" AndAlso Self.X Mod 20 = 0 Then
                        Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "["
                    ElseIf Map((Self.X - 4) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "\" AndAlso Self.X Mod 20 = 0 Then
                        Map((Self.X - 4) \ 20, (Self.Y + 16 - 1) \ 20, MapID) = "["
                    ElseIf Map((Self.X - 4) \ 20, Self.Y \ 20, MapID)(0) = "]" AndAlso Self.X Mod 20 = 0 Then
                        Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "\"
                    ElseIf Map((Self.X - 4) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "]" AndAlso Self.X Mod 20 = 0 Then
                        Map((Self.X - 4) \ 20, (Self.Y + 16 - 1) \ 20, MapID) = "\"
                    End If
                End If
            End If
        End If
        ' The vertical step is a separate If, so it runs after any horizontal step, and its
        ' SelfColWithLift result replaces the horizontal one in SelfLift.
        If ProcUp Then
            If AutoFace Then SDir = 1
            If Self.Y Mod 4 = 0 Then
                Self.Y -= 4
            Else
                Self.Y -= Self.Y Mod 4
            End If
            tmp = SelfColWithLift()
            SelfLift = 255
            If tmp <> 255 Then
                SelfLift = tmp
            Else
                If GenCollDet(GenWall, Self.X, Self.Y) Then
                    Self.Offset(0, 4)
                ElseIf UpCollDet(Self.X, Self.Y) Then
                    Self.Offset(0, 4)
                ElseIf Self.Y = 4 Then
                    ' At the top border, a scroll already under way pushes the sprite back rather
                    ' than starting another scroll.
                    If Dispmode = DispModes.Scroll Then
                        Self.Offset(0, 4)
                    Else
                        Dispmode = DispModes.Scroll : SecTick = 0 : ScrollDir = 1
                    End If
                Else
                    ' This is the same entry rule as the horizontal case, on Y. Y Mod 20 = 16
                    ' marks the first step up into a cell, checked in the left and right columns
                    ' of the top row.
                    If (Map(Self.X \ 20, Self.Y \ 20, MapID)(0) = "U"c OrElse Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0) = "U"c) AndAlso Self.Y Mod 20 = 16 Then
                        SwapGates("O"c, "P"c)
                    ElseIf (Map(Self.X \ 20, Self.Y \ 20, MapID)(0) = "V"c OrElse Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0) = "V"c) AndAlso Self.Y Mod 20 = 16 Then
                        SwapGates("Q"c, "R"c)
                    ElseIf (Map(Self.X \ 20, Self.Y \ 20, MapID)(0) = "W"c OrElse Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0) = "W"c) AndAlso Self.Y Mod 20 = 16 Then
                        SwapGates("S"c, "T"c)
                    ElseIf Map(Self.X \ 20, (Self.Y + 16) \ 20, MapID)(0) = "[" AndAlso Self.Y Mod 20 = 4 Then
                        ' At Y Mod 20 = 4, Y + 16 falls in the cell row the sprite has just left
                        ' below it.
                        Map(Self.X \ 20, (Self.Y + 16) \ 20, MapID) = "2"
                    ElseIf Map((Self.X + 16 - 1) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "[" AndAlso Self.Y Mod 20 = 4 Then
                        Map((Self.X + 16 - 1) \ 20, (Self.Y + 16) \ 20, MapID) = "2"
                    ElseIf Map(Self.X \ 20, (Self.Y + 16) \ 20, MapID)(0) = "\" AndAlso Self.Y Mod 20 = 4 Then
                        Map(Self.X \ 20, (Self.Y + 16) \ 20, MapID) = "["
                    ElseIf Map((Self.X + 16 - 1) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "\" AndAlso Self.Y Mod 20 = 4 Then
                        Map((Self.X + 16 - 1) \ 20, (Self.Y + 16) \ 20, MapID) = "["
                    ElseIf Map(Self.X \ 20, (Self.Y + 16) \ 20, MapID)(0) = "]" AndAlso Self.Y Mod 20 = 4 Then
                        Map(Self.X \ 20, (Self.Y + 16) \ 20, MapID) = "\"
                    ElseIf Map((Self.X + 16 - 1) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "]" AndAlso Self.Y Mod 20 = 4 Then
                        Map((Self.X + 16 - 1) \ 20, (Self.Y + 16) \ 20, MapID) = "\"
                    End If
                End If
            End If
        ElseIf ProcDown Then
            If AutoFace Then SDir = 3
            If Self.Y Mod 4 = 0 Then
                Self.Y += 4
            Else
                Self.Y += 4 - (Self.Y Mod 4)
            End If
            tmp = SelfColWithLift()
            SelfLift = 255
            If tmp <> 255 Then
                SelfLift = tmp
            Else
                If GenCollDet(GenWall, Self.X, Self.Y) Then
                    Self.Offset(0, -4)
                ElseIf DownCollDet(Self.X, Self.Y) Then
                    Self.Offset(0, -4)
                ElseIf Self.Y = DBORDER Then
                    ' At the bottom border, a scroll already under way pushes the sprite back,
                    ' just as at the top.
                    If Dispmode = DispModes.Scroll Then
                        Self.Offset(0, -4)
                    Else
                        Dispmode = DispModes.Scroll : SecTick = 0 : ScrollDir = 3
                    End If
                Else
                    ' Y Mod 20 = 8 puts the bottom row, Y + 15, 4 pixels into the next cell down.
                    If (Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "U"c OrElse Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "U"c) AndAlso Self.Y Mod 20 = 8 Then
                        SwapGates("O"c, "P"c)
                    ElseIf (Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "V"c OrElse Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "V"c) AndAlso Self.Y Mod 20 = 8 Then
                        SwapGates("Q"c, "R"c)
                    ElseIf (Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "W"c OrElse Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0) = "W"c) AndAlso Self.Y Mod 20 = 8 Then
                        SwapGates("S"c, "T"c)
                    ElseIf Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID)(0) = "[" AndAlso Self.Y Mod 20 = 0 Then
                        ' At Y Mod 20 = 0, Y - 4 lies in the row just left above the sprite.
                        Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID) = "2"
                    ElseIf Map((Self.X + 16 - 1) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "[" AndAlso Self.Y Mod 20 = 0 Then
                        Map((Self.X + 16 - 1) \ 20, (Self.Y - 4) \ 20, MapID) = "2"
                    ElseIf Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID)(0) = "\" AndAlso Self.Y Mod 20 = 0 Then
                        Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID) = "["
                    ElseIf Map((Self.X + 16 - 1) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "\" AndAlso Self.Y Mod 20 = 0 Then
                        Map((Self.X + 16 - 1) \ 20, (Self.Y - 4) \ 20, MapID) = "["
                    ElseIf Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID)(0) = "]" AndAlso Self.Y Mod 20 = 0 Then
                        Map(Self.X \ 20, (Self.Y - 4) \ 20, MapID) = "\"
                    ElseIf Map((Self.X + 16 - 1) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "]" AndAlso Self.Y Mod 20 = 0 Then
                        Map((Self.X + 16 - 1) \ 20, (Self.Y - 4) \ 20, MapID) = "\"
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Works in a fixed order: landing recovery or a keyed or jump step, then rapids and winds,
    ''' then conveyor tiles, then the effects of the cells now under the sprite, and finally the
    ''' camera. Each stage acts on the position the previous one left behind. MvmtOcc records forced
    ''' movement so the tile effects run even with no key held. MvmtIdx ends as 255 when the
    ''' position is unchanged from entry, and 0 otherwise.
    ''' </summary>
    Private Sub Movement()
        ' The four counters are locals, so they start at 0 on every call. Escape keeps the
        ' position at entry for the comparison near the end.
        Dim SelfIcons(3) As Char, Escape As Point, y, UCount, ICount, LCount, DCount As Integer
        Dim MvmtOcc As Boolean
        MvmtIdx = 0 : Escape = Self
        ' While LandResolve is above 0, keys are not read. Each call pushes a sprite stuck in a
        ' wall 4 pixels against its facing; facing left (SDir 0), for example, it moves right. If
        ' the count runs out while the sprite is still stuck, Dispmode switches to death.
        If LandResolve > 0 Then
            Dim GenWall As String : If HasRaft = True Then GenWall = GeneralWall Else GenWall = GeneralWall & "2vwxy"
            If GenCollDet(GenWall, Self.X, Self.Y) Then
                If SDir = 0 Then
                    Self.X += 4
                ElseIf SDir = 1 Then
                    Self.Y += 4
                ElseIf SDir = 2 Then
                    Self.X -= 4
                ElseIf SDir = 3 Then
                    Self.Y -= 4
                End If
                LandResolve -= 1
                If LandResolve = 0 Then
                    JumpCooldown = 0 : Dispmode = DispModes.Death : SecTick = 0
                End If
            Else
                ' Once the sprite is clear of walls the count is dropped, and MvmtOcc makes the
                ' tile checks below run.
                LandResolve = 0 : MvmtOcc = True
            End If
        ElseIf Tick Mod Resolute = 0 Then
            ' Keys and jump steps are taken only on ticks that are multiples of Resolute.
            If JumpCooldown = 0 Then
                KeyPressHandling(GoLeft, GoUp, GoRight, GoDown, True)
            Else
                ' During a jump (JumpCooldown not 0) keys are ignored, and the sprite keeps
                ' stepping along SDir without turning. Each such step raises JumpCooldown by one.
                KeyPressHandling(SDir = 0, SDir = 1, SDir = 2, SDir = 3, False)
                JumpCooldown += 1 : MvmtOcc = True
            End If
            ' Holding any key resets TurnCooldown, so a 'z' tile turns the sprite on its next
            ' contact.
            If GoLeft OrElse GoUp OrElse GoRight OrElse GoDown = True Then TurnCooldown = 0
        End If
        ' These are the first characters of the cells under the four corners: 0 top-left, 1
        ' top-right, 2 bottom-left, 3 bottom-right. Longer cells such as "!..." are judged by
        ' their first character.
        SelfIcons(0) = Map(Self.X \ 20, Self.Y \ 20, MapID)(0)
        SelfIcons(1) = Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0)
        SelfIcons(2) = Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0)
        SelfIcons(3) = Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0)
        ' Rapids and winds act only when SelfLift is 255 and on ticks that are multiples of
        ' RAPIDSRESOLUTION.
        If Tick Mod RAPIDSRESOLUTION = 0 AndAlso SelfLift = 255 Then
            If Crevices.IndexOf(SelfIcons(0)) >= 0 OrElse Crevices.IndexOf(SelfIcons(1)) >= 0 OrElse Crevices.IndexOf(SelfIcons(2)) >= 0 OrElse Crevices.IndexOf(SelfIcons(3)) >= 0 Then
                ' Each corner votes by its character. The counts feed KeyPressHandling's
                ' parameters in order: UCount pushes left, ICount up, DCount right and LCount
                ' down. 'y' and Chr31 jump to the LCount line, so they count together with Chr27.
                For y = 0 To 3
                    If SelfIcons(y) = "v"c OrElse SelfIcons(y) = Chr28 Then UCount += 1
                    If SelfIcons(y) = "w"c OrElse SelfIcons(y) = Chr29 Then ICount += 1
                    If SelfIcons(y) = "x"c OrElse SelfIcons(y) = Chr30 Then DCount += 1
                    If SelfIcons(y) = "y"c OrElse SelfIcons(y) = Chr31 Then GoTo YESKILLIT
                    If SelfIcons(y) = Chr27 Then
YESKILLIT:              LCount += 1
                    End If
                Next
                ' A push needs at least two corners. With corners "v", "v", "0", "0", UCount is 2,
                ' so the sprite moves left and faces left. MvmtOcc is set even when no count
                ' passed 1.
                KeyPressHandling(UCount > 1, ICount > 1, DCount > 1, LCount > 1, True)
                MvmtOcc = True
            End If
            If WindsEnabled = True Then
                ' A wind catches the sprite when its 16 columns overlap the 20 columns starting at
                ' WindLeft(y); with WindLeft = 100 that is X from 85 to 119. Setting y to WINDSMAX
                ' ends the loop, so there is at most one downward push per tick.
                For y = 0 To WINDSMAX
                    If Self.X + 16 > WindLeft(y) AndAlso Self.X < WindLeft(y) + 20 Then
                        KeyPressHandling(False, False, False, True, False)
                        MvmtOcc = True
                        y = WINDSMAX
                    End If
                Next
            End If
        End If
        ' These tiles act on every call, not only on Resolute ticks, and they use the corners read
        ' before rapids and winds moved the sprite. 'Z' carries the sprite on along SDir.
        If SelfIcons(0) = "Z"c OrElse SelfIcons(1) = "Z"c OrElse SelfIcons(2) = "Z"c OrElse SelfIcons(3) = "Z"c Then
            KeyPressHandling(SDir = 0, SDir = 1, SDir = 2, SDir = 3, False) : TurnCooldown = 0 : MvmtOcc = True
        ElseIf SelfIcons(0) = "z"c OrElse SelfIcons(1) = "z"c OrElse SelfIcons(2) = "z"c OrElse SelfIcons(3) = "z"c Then
            ' 'z' turns the sprite to the next direction (SDir 3 to 0, 0 to 1, 1 to 2, 2 to 3) and
            ' steps it. It then carries the sprite straight for four calls while TurnCooldown
            ' counts from 4 down to 0, and turns it again after that.
            If TurnCooldown <= 0 Then
                KeyPressHandling(SDir = 3, SDir = 0, SDir = 1, SDir = 2, True)
                TurnCooldown = 4
            Else
                KeyPressHandling(SDir = 0, SDir = 1, SDir = 2, SDir = 3, False)
                TurnCooldown -= 1
            End If : MvmtOcc = True
        ElseIf SelfIcons(0) = "Y"c OrElse SelfIcons(1) = "Y"c OrElse SelfIcons(2) = "Y"c OrElse SelfIcons(3) = "Y"c Then
            ' 'Y' steps the sprite opposite to SDir without turning it.
            KeyPressHandling(SDir = 2, SDir = 3, SDir = 0, SDir = 1, False) : TurnCooldown = 0 : MvmtOcc = True
        Else : TurnCooldown = 0
        End If
        If Self.X = Escape.X AndAlso Self.Y = Escape.Y Then MvmtIdx = 255
        ' The corners are read again because the moves above may have shifted the sprite. This
        ' block runs only when a key is held or something moved the sprite.
        If GoUp OrElse GoLeft OrElse GoRight OrElse GoDown = True OrElse MvmtOcc = True Then
            SelfIcons(0) = Map(Self.X \ 20, Self.Y \ 20, MapID)(0)
            SelfIcons(1) = Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0)
            SelfIcons(2) = Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0)
            SelfIcons(3) = Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0)
            ' All four corners on Crevices characters is treated as a hole.
            If Crevices.IndexOf(SelfIcons(0)) >= 0 AndAlso Crevices.IndexOf(SelfIcons(3)) >= 0 AndAlso _
            Crevices.IndexOf(SelfIcons(1)) >= 0 AndAlso Crevices.IndexOf(SelfIcons(2)) >= 0 Then
                If SelfLift = 255 Then
                    ' With jump boots, first contact with a hole starts a jump (JumpCooldown = 1)
                    ' instead of a fall. Values 1 to 3 carry the sprite over, and at 4 a hole
                    ' still under it goes to HoleHandling. Without boots the fall happens at once,
                    ' and on a lift JumpCooldown is reset instead.
                    If HasJumpBoots = True Then
                        If JumpCooldown >= 4 Then
                            HoleHandling()
                        ElseIf JumpCooldown = 0 Then
                            JumpCooldown = 1
                        End If
                    Else
                        HoleHandling()
                    End If
                Else : JumpCooldown = 0
                End If
            Else
                ' A jump that reaches 4 over ground ends here. Lower values keep the jump going
                ' even over solid cells.
                If JumpCooldown = 4 Then JumpCooldown = 0
                ' Whole-tile effects need all four corners on the same character. Teleports and
                ' stairs also wait for TeleportCooldown to reach 0.
                If SelfIcons(0) = "o"c AndAlso SelfIcons(1) = "o"c AndAlso SelfIcons(2) = "o"c AndAlso SelfIcons(3) = "o"c Then
                    If TeleportCooldown = 0 Then Teleport("o"c, Self.X \ 20, Self.Y \ 20)
                ElseIf SelfIcons(0) = "p"c AndAlso SelfIcons(1) = "p"c AndAlso SelfIcons(2) = "p"c AndAlso SelfIcons(3) = "p"c Then
                    If TeleportCooldown = 0 Then Teleport("p"c, Self.X \ 20, Self.Y \ 20)
                ElseIf SelfIcons(0) = "q"c AndAlso SelfIcons(1) = "q"c AndAlso SelfIcons(2) = "q"c AndAlso SelfIcons(3) = "q"c Then
                    If TeleportCooldown = 0 Then Teleport("q"c, Self.X \ 20, Self.Y \ 20)
                ElseIf SelfIcons(0) = " "c AndAlso SelfIcons(1) = " "c AndAlso SelfIcons(2) = " "c AndAlso SelfIcons(3) = " "c Then
                    WarpStone()
                ElseIf SelfIcons(0) = "~"c AndAlso SelfIcons(1) = "~"c AndAlso SelfIcons(2) = "~"c AndAlso SelfIcons(3) = "~"c Then
                    CheckPoint()
                ElseIf SelfIcons(0) = "<"c AndAlso SelfIcons(1) = "<"c AndAlso SelfIcons(2) = "<"c AndAlso SelfIcons(3) = "<"c Then
                    If TeleportCooldown = 0 Then TakeTheStairs(False)
                ElseIf SelfIcons(0) = ">"c AndAlso SelfIcons(1) = ">"c AndAlso SelfIcons(2) = ">"c AndAlso SelfIcons(3) = ">"c Then
                    If TeleportCooldown = 0 Then TakeTheStairs(True)
                ElseIf SelfIcons(0) = Chr18 AndAlso SelfIcons(1) = Chr18 AndAlso SelfIcons(2) = Chr18 AndAlso SelfIcons(3) = Chr18 Then
                    ProcessRestrict(Self.X \ 20, Self.Y \ 20, MapID)
                Else
                    ' The remaining effects trigger on any single corner, tried in corner order 0
                    ' to 3, and only the first match acts.
                    Dim DiscoveryString As String
                    ' ProcessDiscovery receives the cell text after its first character. LoadMap
                    ' stores "!12@" as "!12", so the string passed is "12".
                    If SelfIcons(0) = "!"c Then
                        DiscoveryString = Map(Self.X \ 20, Self.Y \ 20, MapID).Substring(1)
                        Map(Self.X \ 20, Self.Y \ 20, MapID) = SuitableReplacement(Self.X \ 20, Self.Y \ 20)
                        ProcessDiscovery(DiscoveryString)
                    ElseIf SelfIcons(1) = "!"c Then
                        DiscoveryString = Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID).Substring(1)
                        Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID) = SuitableReplacement((Self.X + 16 - 1) \ 20, Self.Y \ 20)
                        ProcessDiscovery(DiscoveryString)
                    ElseIf SelfIcons(2) = "!"c Then
                        DiscoveryString = Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID).Substring(1)
                        Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID) = SuitableReplacement(Self.X \ 20, (Self.Y + 16 - 1) \ 20)
                        ProcessDiscovery(DiscoveryString)
                    ElseIf SelfIcons(3) = "!"c Then
                        DiscoveryString = Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID).Substring(1)
                        Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID) = SuitableReplacement((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20)
                        ProcessDiscovery(DiscoveryString)
                    ElseIf SelfIcons(0) = Chr19 Then
                        AssignEvent(Self.X \ 20, Self.Y \ 20)
                    ElseIf SelfIcons(1) = Chr19 Then
                        AssignEvent((Self.X + 16 - 1) \ 20, Self.Y \ 20)
                    ElseIf SelfIcons(2) = Chr19 Then
                        AssignEvent(Self.X \ 20, (Self.Y + 16 - 1) \ 20)
                    ElseIf SelfIcons(3) = Chr19 Then
                        AssignEvent((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20)
                    ElseIf SelfIcons(0) = Chr20 Then
                        Detonate(Self.X \ 20, Self.Y \ 20)
                    ElseIf SelfIcons(1) = Chr20 Then
                        Detonate((Self.X + 16 - 1) \ 20, Self.Y \ 20)
                    ElseIf SelfIcons(2) = Chr20 Then
                        Detonate(Self.X \ 20, (Self.Y + 16 - 1) \ 20)
                    ElseIf SelfIcons(3) = Chr20 Then
                        Detonate((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20)
                    ElseIf SelfIcons(0) = "^"c Then
                        ' Spikes kill only when two or more corners are '^'. The three branches
                        ' together cover every pair of corners, so a single corner on '^' has no
                        ' effect.
                        If SelfIcons(1) = "^"c OrElse SelfIcons(2) = "^"c OrElse SelfIcons(3) = "^"c Then
                            Dispmode = DispModes.Death : SecTick = 0
                        End If
                    ElseIf SelfIcons(1) = "^"c Then
                        If SelfIcons(2) = "^"c OrElse SelfIcons(3) = "^"c Then
                            Dispmode = DispModes.Death : SecTick = 0
                        End If
                    ElseIf SelfIcons(2) = "^"c AndAlso SelfIcons(3) = "^"c Then
                        Dispmode = DispModes.Death : SecTick = 0
                    End If
                End If
                ' TeleportCooldown counts down only on calls that get here: something moved or a
                ' key was held, and the sprite is not over a hole.
                If TeleportCooldown > 0 Then TeleportCooldown -= 1
            End If
        End If
        ' Pyramid is the top-left cell of the view, 20 columns and 15 rows before the sprite's
        ' cell, and Ito is the sprite's pixel offset inside its cell. Self.X = 1046 gives
        ' Pyramid.X = 32 and Ito.X = 6.
        Pyramid.X = Self.X \ 20 - 20 : Pyramid.Y = Self.Y \ 20 - 15
        Ito.X = Self.X Mod 20 : Ito.Y = Self.Y Mod 20
        ' Near the map edges the view is clamped and the pixel offset dropped. The limits 80 and
        ' 60 are 40 columns and 30 rows short of the 120 by 90 cells that LoadMap fills.
        If Pyramid.X < 0 Then
            Pyramid.X = 0 : Ito.X = 0
        ElseIf Pyramid.X >= 80 Then
            Pyramid.X = 80 : Ito.X = 0
        End If
        If Pyramid.Y < 0 Then
            Pyramid.Y = 0 : Ito.Y = 0
        ElseIf Pyramid.Y >= 60 Then
            Pyramid.Y = 60 : Ito.Y = 0
        End If
    End Sub
End Class
