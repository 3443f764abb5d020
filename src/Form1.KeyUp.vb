' Handles every key release for the form and dispatches on Dispmode. The main menu, the save-slot
' screen and the control setup screen each move a clamped cursor and act on Enter. In any other
' mode the released key is matched against the player's bindings. During play a release can clear
' a movement flag, fire into one of three bullet slots, cycle weapons, fill CusText with a status
' report, or act on the map cells in front of the player. Messages are always shown in the same
' order: fill CusText and CusLines, set TextTimer, then call SetupFonts.
Option Explicit On 

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Because this handles KeyUp, each action fires once, when the key is released, and holding a
    ''' key down does not repeat it.
    ''' </summary>
    Private Sub Form1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp

        ' The menu cursor runs from 0 to 2. Down moves it down, and both ends clamp rather than
        ' wrap.
        If Dispmode = DispModes.MainMenu Then
            If e.KeyCode = Keys.Down Then
                Cursorloc += 1
                If Cursorloc >= 3 Then Cursorloc = 2
                Return
            End If
            If e.KeyCode = Keys.Up Then
                Cursorloc -= 1
                If Cursorloc < 0 Then Cursorloc = 0
                Return
            End If
            ' Right counts as Enter here. Cursor 0 starts play in Regular mode with Tick reset to
            ' 0. Cursor 1 opens the save-slot screen and cursor 2 opens the control setup, and
            ' both of those start their own cursor at 0.
            If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Right Then
                If Cursorloc = 0 Then
                    Dispmode = DispModes.Regular
                    Tick = 0
                    ' PlayMusic is called only when Bbx.Mfn holds a different path, so starting
                    ' play while adventure.mid is already the current file makes no call.
                    If Bbx.Mfn <> Application.StartupPath & "\adventure.mid" Then Bbx.PlayMusic(Application.StartupPath & "\adventure.mid")
                    Return
                ElseIf Cursorloc = 2 Then
                    Dispmode = DispModes.ControlSetup
                    ControlCursorloc = 0
                    Return
                ElseIf Cursorloc = 1 Then
                    Dispmode = DispModes.ContinueScreen
                    ControlCursorloc = 0
                    Return
                End If
            End If
            ' Any other key on the main menu is ignored.
            Return
        End If
        ' ControlCursorloc 0 to 3 select the save slots S1.qls to S4.qls, and 4 is the way back to
        ' the main menu. Both ends clamp, as on the main menu.
        If Dispmode = DispModes.ContinueScreen Then
            If e.KeyCode = Keys.Down Then
                ControlCursorloc += 1
                If ControlCursorloc >= 5 Then ControlCursorloc = 4
                Return
            End If
            If e.KeyCode = Keys.Up Then
                ControlCursorloc -= 1
                If ControlCursorloc < 0 Then ControlCursorloc = 0
                Return
            End If
            If e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Right Then
                ' Entry 4 returns to the main menu without loading anything.
                If ControlCursorloc = 4 Then
                    Dispmode = DispModes.MainMenu
                Else
                    ' The slot number is the cursor plus one, so cursor 2 loads S3.qls from the
                    ' startup folder. MapApplyProperties runs only after LoadGame has filled the
                    ' state. Unlike a new game, play resumes without resetting Tick.
                    Filename = Application.StartupPath & "\S" & (ControlCursorloc + 1) & ".qls"
                    LoadGame(Filename)
                    MapApplyProperties()
                    Dispmode = DispModes.Regular
                End If
                Return
            End If
            ' Delete on the back entry (cursor 4) does nothing.
            If e.KeyCode = Keys.Delete Then
                If ControlCursorloc < 4 Then
                    ' The slot file is copied to Deleted.qls before SaveGame is called on the same
                    ' path, so its earlier contents are kept there. Each delete overwrites the
                    ' previous Deleted.qls. A slot without a file has nothing to keep.
                    If System.IO.File.Exists(Application.StartupPath & "\S" & (ControlCursorloc + 1) & ".qls") Then System.IO.File.Copy(Application.StartupPath & "\S" & (ControlCursorloc + 1) & ".qls", Application.StartupPath & "\Deleted.qls", True)
                    ' The slot is then overwritten with SaveGame's output for the current state
                    ' rather than removed from disk.
                    SaveGame(Application.StartupPath & "\S" & (ControlCursorloc + 1) & ".qls")
                End If
            End If
            ' Keys other than Up, Down, Enter, Right and Delete are ignored on this screen.
            Return
        End If
        ' Entries run from 0 to 9. Entry 0 swaps the movement set, entries 1 to 8 each rebind one
        ' action, and entry 9 saves and leaves.
        If Dispmode = DispModes.ControlSetup Then
            ' While ModifyKey is set, the very next key released becomes the binding for the entry
            ' under the cursor, whatever key it is, even Up, Down or Enter. The Enter release that
            ' set the flag was already handled, so it is not captured.
            If ModifyKey Then
                Select Case ControlCursorloc
                    Case 1
                        InteractKey = e.KeyCode
                    Case 2
                        ClearKey = e.KeyCode
                    Case 3
                        WalkKey = e.KeyCode
                    Case 4
                        RetryKey = e.KeyCode
                    Case 5
                        DisplayKey = e.KeyCode
                    Case 6
                        ShootKey = e.KeyCode
                    Case 7
                        ChangeKey = e.KeyCode
                    Case 8
                        DestroyKey = e.KeyCode
                End Select
                ' The flag clears after a single capture, so each Enter rebinds exactly one
                ' action.
                ModifyKey = False
                Return
            End If
            If e.KeyCode = Keys.Down Then
                ControlCursorloc += 1
                If ControlCursorloc >= 10 Then ControlCursorloc = 9
                Return
            End If
            If e.KeyCode = Keys.Up Then
                ControlCursorloc -= 1
                If ControlCursorloc < 0 Then ControlCursorloc = 0
                Return
            End If
            ' Only Enter acts on this screen; Right does not, unlike the other two screens.
            If e.KeyCode = Keys.Enter Then
                ' Controls are saved only when leaving through entry 9.
                If ControlCursorloc = 9 Then
                    Dispmode = DispModes.MainMenu
                    SaveControls()
                    Return
                End If
                ' Entries 1 to 8 only arm ModifyKey; nothing is rebound until the next release.
                If ControlCursorloc > 0 Then
                    ModifyKey = True
                    Return
                End If
                ' Entry 0 toggles the four movement keys between the WASD set and the arrow set.
                ' Only UpKey is tested: if it is W the arrows are chosen, otherwise WASD, so an
                ' UpKey that is neither also lands on WASD.
                If UpKey = Keys.W Then
                    UpKey = Keys.Up
                    LeftKey = Keys.Left
                    RightKey = Keys.Right
                    DownKey = Keys.Down
                Else
                    UpKey = Keys.W
                    LeftKey = Keys.A
                    RightKey = Keys.D
                    DownKey = Keys.S
                End If
                Return
            End If
            Return
        End If
        ' The tests form a single ElseIf chain, so if two bindings share a key, only the first in
        ' this order acts. The fire, change weapon and destroy bindings are tested after the
        ' movement, clear, walk and retry bindings.
        If e.KeyCode = LeftKey Then
            ' Releasing a movement key clears only its own direction flag, so releasing one key of
            ' a diagonal leaves the other direction set.
            GoLeft = False
        ElseIf e.KeyCode = UpKey Then
            GoUp = False
        ElseIf e.KeyCode = RightKey Then
            GoRight = False
        ElseIf e.KeyCode = DownKey Then
            GoDown = False
        ElseIf e.KeyCode = ClearKey Then
            ' The clear key sets TextTimer to 1, the lowest positive count, rather than 0.
            TextTimer = 1
        ElseIf e.KeyCode = WalkKey Then
            ' Resolute flips between a value and 5 minus it: 2 becomes 3 and 3 becomes 2, and 0
            ' becomes 5 and back, so two presses restore the original value.
            Resolute = (5 - Resolute)
        ElseIf e.KeyCode = RetryKey Then
            ' The retry key switches to the Death mode and restarts SecTick at 0.
            Dispmode = DispModes.Death
            SecTick = 0
        ElseIf e.KeyCode = ShootKey Then
            ' P ends at the first of the three bullet slots whose Activated is False, or at 3 when
            ' all three are in flight.
            Dim P As Integer = 0
            Do While P < 3
                If Not Bullets(P).Activated Then
                    Exit Do
                End If
                P += 1
            Loop

            ' With all three slots busy, nothing is fired. SDir 0 and 2 shoot sideways, so the
            ' random spread goes on Y; otherwise it goes on X. RNG.Next(6) gives 0 to 5, so the
            ' offset runs from -3 to +2 pixels.
            If P < 3 Then
                If SDir = 0 OrElse SDir = 2 Then
                    ' A bullet is made only when WeaponCycler names a weapon that is held;
                    ' otherwise the free slot stays free.
                    If WeaponCycler = 0 AndAlso HasExtinguisher Then
                        Bullets(P) = New Bullet(Self.X, Self.Y + RNG.Next(6) - 3, BULLETFLIGHTTIME, SDir, BulletElement.Extinguisher, True)
                    ElseIf WeaponCycler = 1 AndAlso HasShockWave Then
                        Bullets(P) = New Bullet(Self.X, Self.Y + RNG.Next(6) - 3, BULLETFLIGHTTIME, SDir, BulletElement.Shockwave, True)
                    ElseIf WeaponCycler = 2 AndAlso HasNapalm Then
                        Bullets(P) = New Bullet(Self.X, Self.Y + RNG.Next(6) - 3, BULLETFLIGHTTIME, SDir, BulletElement.Napalm, True)
                    ElseIf WeaponCycler = 3 AndAlso HasFreezeBeam Then
                        Bullets(P) = New Bullet(Self.X, Self.Y + RNG.Next(6) - 3, BULLETFLIGHTTIME, SDir, BulletElement.FreezeBeam, True)
                    End If
                Else
                    ' These are the same four cases for vertical shots, with the spread moved onto
                    ' X.
                    If WeaponCycler = 0 AndAlso HasExtinguisher Then
                        Bullets(P) = New Bullet(Self.X + RNG.Next(6) - 3, Self.Y, BULLETFLIGHTTIME, SDir, BulletElement.Extinguisher, True)
                    ElseIf WeaponCycler = 1 AndAlso HasShockWave Then
                        Bullets(P) = New Bullet(Self.X + RNG.Next(6) - 3, Self.Y, BULLETFLIGHTTIME, SDir, BulletElement.Shockwave, True)
                    ElseIf WeaponCycler = 2 AndAlso HasNapalm Then
                        Bullets(P) = New Bullet(Self.X + RNG.Next(6) - 3, Self.Y, BULLETFLIGHTTIME, SDir, BulletElement.Napalm, True)
                    ElseIf WeaponCycler = 3 AndAlso HasFreezeBeam Then
                        Bullets(P) = New Bullet(Self.X + RNG.Next(6) - 3, Self.Y, BULLETFLIGHTTIME, SDir, BulletElement.FreezeBeam, True)
                    End If
                End If
            End If
        ElseIf e.KeyCode = ChangeKey Then
            ' Within each branch the assignments run backwards through the cycle 0, 1, 2, 3, so
            ' the last one that applies wins and the result is the next held weapon after the
            ' current one. For example, from 1 with only Extinguisher and FreezeBeam held, 0 is
            ' set first and 3 then overwrites it, giving 3. If no other weapon is held,
            ' WeaponCycler keeps its value.
            If WeaponCycler = 1 Then
                If HasExtinguisher Then WeaponCycler = 0
                If HasFreezeBeam Then WeaponCycler = 3
                If HasNapalm Then WeaponCycler = 2
            ElseIf WeaponCycler = 2 Then
                If HasShockWave Then WeaponCycler = 1
                If HasExtinguisher Then WeaponCycler = 0
                If HasFreezeBeam Then WeaponCycler = 3
            ElseIf WeaponCycler = 3 Then
                If HasNapalm Then WeaponCycler = 2
                If HasShockWave Then WeaponCycler = 1
                If HasExtinguisher Then WeaponCycler = 0
            ElseIf WeaponCycler = 0 Then
                If HasFreezeBeam Then WeaponCycler = 3
                If HasNapalm Then WeaponCycler = 2
                If HasShockWave Then WeaponCycler = 1
            End If
            ' The message appears only when the resulting weapon is held, so a player with no
            ' weapons gets no text.
            If WeaponCycler = 0 AndAlso HasExtinguisher Then
                CusText(0) = "Extinguisher equipped."
                CusLines = 1
                TextTimer = 300
                SetupFonts()
            ElseIf WeaponCycler = 1 AndAlso HasShockWave Then
                CusText(0) = "Shockwave equipped."
                CusLines = 1
                TextTimer = 300
                SetupFonts()
            ElseIf WeaponCycler = 2 AndAlso HasNapalm Then
                CusText(0) = "Napalm equipped."
                CusLines = 1
                TextTimer = 300
                SetupFonts()
            ElseIf WeaponCycler = 3 AndAlso HasFreezeBeam Then
                CusText(0) = "Freezebeam equipped."
                CusLines = 1
                TextTimer = 300
                SetupFonts()
            End If
        ElseIf e.KeyCode = DestroyKey Then
            ' Deactivating all three slots frees them, so the next shot can use slot 0 again.
            Bullets(0).Activated = False
            Bullets(1).Activated = False
            Bullets(2).Activated = False
        ElseIf e.KeyCode = DisplayKey Then
            ' The percentage uses integer division and truncates. With Score 37 and a MAXIMUMSCORE
            ' of 150, 3700 \ 150 gives 24.
            CusText(0) = "Score: " & Score.ToString & "/" & MAXIMUMSCORE.ToString & ", " & ((Score * 100) \ MAXIMUMSCORE).ToString & "%"
            CusText(1) = "Red Keys: " & RedKeys.ToString & "   Green Keys: " & GreenKeys.ToString
            CusText(2) = "Blue Keys: " & BlueKeys.ToString & "  Passes: " & Passes.ToString
            ' Time shows the raw Tick count, which starting play from the main menu resets to 0.
            CusText(3) = "Car Models: " & CarModels.ToString & " Icons: " & IconCount.ToString & "   Time: " & Tick.ToString

            ' ADJ starts unassigned, and the & operator treats that as an empty string. Bit P of
            ' SFlagFlags is reported as P + 1 for bits 0 to 11, so a SFlagFlags of 5 (bits 0 and
            ' 2) gives "1 3 ".
            Dim ADJ As String
            Dim P As Integer = 0                        'Iterator
            Do
                If (SFlagFlags And (1 << P)) Then
                    ADJ &= (P + 1).ToString & " "
                End If
                P += 1
            Loop While P <= 11
            CusText(4) = "SFlags: " & ADJ

            If Wintertime Then
                If Springtime Then
                    If Summertime Then
                        If Autumntime Then
                            CusText(6) = "The Four Seasons have been saved."
                        Else
                            CusText(6) = "Wintertime, Springtime, and Summertime have been saved."
                        End If
                    Else
                        If Autumntime Then
                            CusText(6) = "Wintertime, Springtime, and Autumntime have been saved."
                        Else
                            CusText(6) = "Wintertime and Springtime have been saved."
                        End If
                    End If
                Else
                    If Summertime Then
                        If Autumntime Then
                            CusText(6) = "Wintertime, Summertime, and Autumntime have been saved."
                        Else
                            CusText(6) = "Wintertime and Summertime have been saved."
                        End If
                    Else
                        If Autumntime Then
                            CusText(6) = "Wintertime and Autumntime have been saved."
                        Else
                            CusText(6) = "Wintertime has been saved."
                        End If
                    End If
                End If
            Else
                If Springtime Then
                    If Summertime Then
                        If Autumntime Then
                            CusText(6) = "Springtime, Summertime, and Autumntime have been saved."
                        Else
                            CusText(6) = "Springtime, and Summertime have been saved."
                        End If
                    Else
                        If Autumntime Then
                            CusText(6) = "Springtime and Autumntime have been saved."
                        Else
                            CusText(6) = "Springtime has been saved."
                        End If
                    End If
                Else
                    If Summertime Then
                        If Autumntime Then
                            CusText(6) = "Summertime and Autumntime have been saved."
                        Else
                            CusText(6) = "Summertime has been saved."
                        End If
                    Else
                        If Autumntime Then
                            CusText(6) = "Autumntime has been saved."
                        Else
                            CusText(6) = ""
                        End If
                    End If
                End If
            End If
            CusText(7) = ""
            CusText(8) = ""
            CusText(9) = ""
            CusText(10) = ""

            P = 0                   'Iterator
            Do
                If (SFlagFlags And (1 << P)) Then
                    ADJ &= (P + 1).ToString & " "
                    CusText(7 + (P \ 3)) = CusText(7 + (P \ 3)) & "SF " & (P + 1).ToString & ": " & ((TimeSplits(P) \ 216000) Mod 60).ToString("00") & ":" & ((TimeSplits(P) \ 3600) Mod 60).ToString("00") & ":" & ((TimeSplits(P) \ 60) Mod 60).ToString("00") & " "
                End If
                P += 1
            Loop While P <= 11
            If HasRaft Then
                If HasJumpBoots Then
                    CusText(5) = "I am holding a raft and jump boots."
                Else
                    CusText(5) = "I am holding a raft."
                End If
            Else
                If HasJumpBoots Then
                    CusText(5) = "I am holding jump boots."
                Else
                    CusText(5) = ""
                End If
            End If
            CusLines = 11
            TextTimer = 300
            SetupFonts()
        ElseIf e.KeyCode = InteractKey Then
            If SelfLift < 255 Then
                'The Guy is currently riding a skilift.
                If Self.X <> Skilift(SelfLift).X OrElse Self.Y <> Skilift(SelfLift).Y Then
                    'The Guy needs to step back on.
                    Self.X = Skilift(SelfLift).X
                    Self.Y = Skilift(SelfLift).Y
                    ' Returning here means this press only puts the player back on the lift and
                    ' does not touch any map cell.
                    Return
                End If
            End If

            ' Each direction probes the 20-pixel map cell 4 pixels beyond the facing edge, at both
            ' corners 16 pixels apart, so a player straddling two cells reaches either one. SDir 0
            ' looks left, 1 up, 2 right, and any other value down. For SDir 0 at X 45 and Y 30,
            ' the probes are column 41 \ 20 = 2 at rows 30 \ 20 = 1 and 46 \ 20 = 2.
            If SDir = 0 Then
                ' The tests run in a fixed priority and stop at the first match. The order is sign
                ' text on either probe, then '+' to '-', then '/' with a pass, then the '(', ')'
                ' and '*' cells that take a red, green or blue key, and last '-' to '+'. Because
                ' '+' is tested before '-', one press changes a single cell and never undoes that
                ' change in the same press.
                If Map((Self.X - 4) \ 20, (Self.Y) \ 20, MapID)(0) = "?"c Then
                    ' Substring(1) drops the leading '?', and the rest of the cell string becomes
                    ' the message.
                    CusText(0) = Map((Self.X - 4) \ 20, (Self.Y) \ 20, MapID).Substring(1)
                    CusLines = 1
                    TextTimer = 300
                ElseIf Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "?"c Then
                    CusText(0) = Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID).Substring(1)
                    CusLines = 1
                    TextTimer = 300
                ElseIf Map((Self.X - 4) \ 20, (Self.Y) \ 20, MapID)(0) = "+"c Then
                    Map((Self.X - 4) \ 20, (Self.Y) \ 20, MapID) = "-"
                ElseIf Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "+"c Then
                    Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID) = "-"
                ElseIf Map((Self.X - 4) \ 20, (Self.Y) \ 20, MapID)(0) = "/"c AndAlso Passes > 0 Then
                    ' SuitableReplacement receives the cell's column and row, and its result
                    ' replaces the '/' cell at the cost of one pass.
                    Map((Self.X - 4) \ 20, (Self.Y) \ 20, MapID) = SuitableReplacement((Self.X - 4) \ 20, (Self.Y) \ 20)
                    Passes -= 1
                ElseIf Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "/"c AndAlso Passes > 0 Then
                    Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID) = SuitableReplacement((Self.X - 4) \ 20, (Self.Y + 16) \ 20)
                    Passes -= 1
                ElseIf Map((Self.X - 4) \ 20, (Self.Y) \ 20, MapID)(0) = "("c Then
                    If RedKeys > 0 Then
                        RedKeys -= 1
                        Map((Self.X - 4) \ 20, (Self.Y) \ 20, MapID) = "-"
                    End If
                ElseIf Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "("c Then
                    If RedKeys > 0 Then
                        RedKeys -= 1
                        Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID) = "-"
                    End If
                ElseIf Map((Self.X - 4) \ 20, (Self.Y) \ 20, MapID)(0) = ")"c Then
                    If GreenKeys > 0 Then
                        GreenKeys -= 1
                        Map((Self.X - 4) \ 20, (Self.Y) \ 20, MapID) = "-"
                    End If
                ElseIf Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = ")"c Then
                    If GreenKeys > 0 Then
                        GreenKeys -= 1
                        Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID) = "-"
                    End If
                ElseIf Map((Self.X - 4) \ 20, (Self.Y) \ 20, MapID)(0) = "*"c Then
                    If BlueKeys > 0 Then
                        BlueKeys -= 1
                        Map((Self.X - 4) \ 20, (Self.Y) \ 20, MapID) = "-"
                    End If
                ElseIf Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "*"c Then
                    If BlueKeys > 0 Then
                        BlueKeys -= 1
                        Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID) = "-"
                    End If
                ElseIf Map((Self.X - 4) \ 20, (Self.Y) \ 20, MapID)(0) = "-"c Then
                    ' A '-' cell becomes '+', the reverse of the earlier '+' case, so repeated
                    ' presses alternate the cell between the two.
                    Map((Self.X - 4) \ 20, (Self.Y) \ 20, MapID) = "+"
                ElseIf Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "-"c Then
                    Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID) = "+"
                End If
            ElseIf SDir = 1 Then
                ' Facing up, both probes sit 4 pixels above the top edge, at X and X + 16, and the
                ' tests run in the same order as the left-facing case.
                If Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "?"c Then
                    CusText(0) = Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID).Substring(1)
                    CusLines = 1
                    TextTimer = 300
                ElseIf Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "?"c Then
                    CusText(0) = Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID).Substring(1)
                    CusLines = 1
                    TextTimer = 300
                ElseIf Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "+"c Then
                    Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID) = "-"
                ElseIf Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "+"c Then
                    Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID) = "-"
                ElseIf Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "/"c AndAlso Passes > 0 Then
                    Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID) = SuitableReplacement((Self.X) \ 20, (Self.Y - 4) \ 20)
                    Passes -= 1
                ElseIf Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "/"c AndAlso Passes > 0 Then
                    Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID) = SuitableReplacement((Self.X + 16) \ 20, (Self.Y - 4) \ 20)
                    Passes -= 1
                ElseIf Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "("c Then
                    If RedKeys > 0 Then
                        RedKeys -= 1
                        Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID) = "-"
                    End If
                ElseIf Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "("c Then
                    If RedKeys > 0 Then
                        RedKeys -= 1
                        Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID) = "-"
                    End If
                ElseIf Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID)(0) = ")"c Then
                    If GreenKeys > 0 Then
                        GreenKeys -= 1
                        Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID) = "-"
                    End If
                ElseIf Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID)(0) = ")"c Then
                    If GreenKeys > 0 Then
                        GreenKeys -= 1
                        Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID) = "-"
                    End If
                ElseIf Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "*"c Then
                    If BlueKeys > 0 Then
                        BlueKeys -= 1
                        Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID) = "-"
                    End If
                ElseIf Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "*"c Then
                    If BlueKeys > 0 Then
                        BlueKeys -= 1
                        Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID) = "-"
                    End If
                ElseIf Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "-"c Then
                    Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID) = "+"
                ElseIf Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID)(0) = "-"c Then
                    Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID) = "+"
                End If
            ElseIf SDir = 2 Then
                ' Facing right, the column is X + 16 + 4, which is 4 pixels past the right edge.
                ' For example, X 45 gives 65 \ 20 = column 3.
                If Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID)(0) = "?"c Then
                    CusText(0) = Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID).Substring(1)
                    CusLines = 1
                    TextTimer = 300
                ElseIf Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "?"c Then
                    CusText(0) = Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID).Substring(1)
                    CusLines = 1
                    TextTimer = 300
                ElseIf Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID)(0) = "+"c Then
                    Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID) = "-"
                ElseIf Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "+"c Then
                    Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID) = "-"
                ElseIf Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID)(0) = "/"c AndAlso Passes > 0 Then
                    Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID) = SuitableReplacement((Self.X + 16 + 4) \ 20, (Self.Y) \ 20)
                    Passes -= 1
                ElseIf Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "/"c AndAlso Passes > 0 Then
                    Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID) = SuitableReplacement((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20)
                    Passes -= 1
                ElseIf Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID)(0) = "("c Then
                    If RedKeys > 0 Then
                        RedKeys -= 1
                        Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID) = "-"
                    End If
                ElseIf Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "("c Then
                    If RedKeys > 0 Then
                        RedKeys -= 1
                        Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID) = "-"
                    End If
                ElseIf Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID)(0) = ")"c Then
                    If GreenKeys > 0 Then
                        GreenKeys -= 1
                        Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID) = "-"
                    End If
                ElseIf Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = ")"c Then
                    If GreenKeys > 0 Then
                        GreenKeys -= 1
                        Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID) = "-"
                    End If
                ElseIf Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID)(0) = "*"c Then
                    If BlueKeys > 0 Then
                        BlueKeys -= 1
                        Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID) = "-"
                    End If
                ElseIf Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "*"c Then
                    If BlueKeys > 0 Then
                        BlueKeys -= 1
                        Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID) = "-"
                    End If
                ElseIf Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID)(0) = "-"c Then
                    Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID) = "+"
                ElseIf Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID)(0) = "-"c Then
                    Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID) = "+"
                End If
            Else
                ' Facing down, which covers any SDir other than 0, 1 and 2, the row is Y + 16 + 4.
                ' For example, Y 30 gives 50 \ 20 = row 2.
                If Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "?"c Then
                    CusText(0) = Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID).Substring(1)
                    CusLines = 1
                    TextTimer = 300
                ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "?"c Then
                    CusText(0) = Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID).Substring(1)
                    CusLines = 1
                    TextTimer = 300
                ElseIf Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "+"c Then
                    Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "-"
                ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "+"c Then
                    Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "-"
                ElseIf Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "/"c AndAlso Passes > 0 Then
                    Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = SuitableReplacement((Self.X) \ 20, (Self.Y + 16 + 4) \ 20)
                    Passes -= 1
                ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "/"c AndAlso Passes > 0 Then
                    Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = SuitableReplacement((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20)
                    Passes -= 1
                ElseIf Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "("c Then
                    If RedKeys > 0 Then
                        RedKeys -= 1
                        Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "-"
                    End If
                ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "("c Then
                    If RedKeys > 0 Then
                        RedKeys -= 1
                        Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "-"
                    End If
                ElseIf Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = ")"c Then
                    If GreenKeys > 0 Then
                        GreenKeys -= 1
                        Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "-"
                    End If
                ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = ")"c Then
                    If GreenKeys > 0 Then
                        GreenKeys -= 1
                        Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "-"
                    End If
                ElseIf Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "*"c Then
                    If BlueKeys > 0 Then
                        BlueKeys -= 1
                        Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "-"
                    End If
                ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "*"c Then
                    If BlueKeys > 0 Then
                        BlueKeys -= 1
                        Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "-"
                    End If
                ElseIf Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "-"c Then
                    Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "+"
                ElseIf Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID)(0) = "-"c Then
                    Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "+"
                End If
            End If

            ' SetupFonts runs whenever TextTimer is positive, which covers a sign just read and
            ' also an earlier message still counting down.
            If TextTimer > 0 Then SetupFonts()

        End If
    End Sub


End Class
