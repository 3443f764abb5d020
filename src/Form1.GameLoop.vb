' Sets up the window, sound, world data, Direct3D device and vertex buffers, then runs the whole
' game as a loop inside the Load handler until Running turns False, and finally disposes the
' graphics resources and closes the form. Each pass checks Dispmode once. Regular play updates the
' world and renders it. The three menu modes rebuild CusText and render it as a menu. Death,
' Scroll, FlagRoll and SeasonRoll are timed sequences driven by SecTick. Tick counts every frame
' in every mode, and StarTimer drives the star burst shared by several modes. Init must run before
' any code that uses D9.
Imports Microsoft.DirectX.Direct3D
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Puts the window at the top-left corner of the primary screen before it is sized and
        ' shown.
        Me.Location = Screen.PrimaryScreen.Bounds.Location

        '+------------------+
        '| Initializations  |
        '+------------------+
        Me.Size = New Size(1280, 960)
        ' Load does not return until the game ends, so the form is shown and focused here to make
        ' it appear and take key input. Under Mono, Load runs before the window is mapped and Show
        ' alone changes nothing, so the form is hidden first.
        Me.Hide()
        Me.Show()
        Me.Focus()

        ' These values come from the client area, which leaves out the border and title bar, so
        ' they are smaller than the 1280 x 960 form size set above. The stride is the pixel width
        ' or height of the client area divided by the number of tiles across or down one screen.
        ScrPxWide = ClientRectangle.Width
        ScrPxHgt = ClientRectangle.Height
        TileStrideX = ScrPxWide / SCRTLWIDE
        TileStrideY = ScrPxHgt / SCRTLHGT

        ' The seed is only the current hour, 0 to 23. Two runs started within the same hour
        ' therefore get the same random sequence.
        RNG = New Random(Date.Now.Hour)

        'Initialize other data
        Dispmode = DispModes.MainMenu
        'Loads resource file
        Dim soundfile(1) As String
        ' The two sound files are passed to Sonic3 in this order, together with the window handle.
        soundfile(0) = Application.StartupPath & "\files\wheeze.wav"
        soundfile(1) = Application.StartupPath & "\files\exposion.wav"
        Bbx = New Sonic3(Handle, soundfile)
        Bbx.SetMusicVolume(10)
        ' Darkside data, key bindings and world data are loaded before the maps, so every map load
        ' can rely on them.
        LoadDarksiders(Application.StartupPath & "\dark.txt")
        LoadControls()
        LoadWorld(Application.StartupPath & "\files\globedat.txt")
        ' The loop is inclusive, so it loads MM + 1 maps from files named by index, such as
        ' "0.qrl" up to MM & ".qrl". Each map starts with OnRed, OnBlue and OnGreen set to 0, 1
        ' and 2.
        For i As Integer = 0 To MM
            LoadMap(Application.StartupPath & "\files\" & i.ToString & ".qrl", i)
            OnRed(i) = 0
            OnBlue(i) = 1
            OnGreen(i) = 2
        Next

        'Init location
        Self = New Point(1168, 876)
        ' SGV is a grid position that Scroll mode moves by one or two steps. Self holds pixel
        ' coordinates inside the current screen.
        SGV = New Point(7, 5)
        Pyramid.X = 30
        Pyramid.Y = 35
        MapID = 0
        ' The save point starts at the initial location. Death mode copies these values back into
        ' Self and SGV after ReloadGame.
        SavePointSelf = Self
        SavePointSGV = SGV
        SelfLift = 255
        Resolute = 1

        'Init device
        Init()

        '+--------------------------+
        '| Init various runstates   |
        '+--------------------------+
        D9.RenderState.CullMode = Cull.CounterClockwise
        ' Standard alpha blending: each drawn pixel becomes source * sourceAlpha + destination *
        ' (1 - sourceAlpha). This lets texture alpha make sprites and text partly or fully
        ' transparent.
        D9.RenderState.AlphaBlendEnable = True
        D9.RenderState.SourceBlend = Blend.SourceAlpha
        D9.RenderState.DestinationBlend = Blend.InvSourceAlpha

        '+--------------------------+
        '| Init texture for square  |
        '+--------------------------+
        InitTextures()

        '+----------------------------------+
        '| Create Reusable vertex buffers   |
        '+----------------------------------+
        MapBfr = New VertexBuffer(GetType(CustomVertex.TransformedColoredTextured), 7626, D9, Usage.WriteOnly, CustomVertex.TransformedColoredTextured.Format, Pool.Managed)
        ' Each count is the buffer's vertex capacity, fixed for the whole run. The Managed pool
        ' keeps a system-memory copy, so Direct3D can restore the contents itself. WriteOnly means
        ' the buffers are filled but not read back.
        SpriteBfr = New VertexBuffer(GetType(CustomVertex.TransformedColoredTextured), 930, D9, Usage.WriteOnly, CustomVertex.TransformedColoredTextured.Format, Pool.Managed)
        TextBfr = New VertexBuffer(GetType(CustomVertex.TransformedColoredTextured), 18900, D9, Usage.WriteOnly, CustomVertex.TransformedColoredTextured.Format, Pool.Managed)
        TimerBfr = New VertexBuffer(GetType(CustomVertex.TransformedColoredTextured), 48, D9, Usage.WriteOnly, CustomVertex.TransformedColoredTextured.Format, Pool.Managed)
        UnderBfr = New VertexBuffer(GetType(CustomVertex.TransformedColoredTextured), 64800, D9, Usage.WriteOnly, CustomVertex.TransformedColoredTextured.Format, Pool.Managed)
        '+----------------------------------+
        '| Check to make sure saves exist   |
        '+----------------------------------+
        For i As Integer = 1 To 4
            ' Creates any missing slot from S1 to S4 by saving the state set above. The continue
            ' screen can then list all four files. A file removed later is simply not listed.
            If Not File.Exists(Application.StartupPath & "\S" & i.ToString & ".qls") Then
                SaveGame(Application.StartupPath & "\S" & i.ToString & ".qls")
            End If
        Next
        '+-----------------------------------+
        '| Begin main loop                   |
        '+-----------------------------------+
        Running = True
        ' Loops until Running becomes False. Nothing in this method sets it False, so that comes
        ' from code reacting to window messages pumped by DoEvents.
        While Running
            ' Integer division makes the animation frame advance once every 4 ticks and wrap after
            ' 16. Ticks 0–3 give 0, 4–7 give 1, 12–15 give 3, and 16 gives 0 again.
            Dim curframe As Integer = (Tick \ 4) Mod 4

            ' In regular play, FireAndGates runs whenever Tick is a multiple of 60, so once every
            ' 60 frames, whether or not an event is active.
            If Dispmode = DispModes.Regular Then
                ' A nonzero EventIndicator means an event is in progress. The event replaces
                ' player movement, bullets and darkside handling for that frame.
                If EventIndicator = 0 Then
                    Movement()
                    BulletMovement()
                    HandleDarkside()
                Else
                    ProcessEvent()
                End If
                'Firing the gate every so often
                If Tick Mod 60 = 0 Then FireAndGates()

                ' The on-screen text counts down one step per regular frame and stops at 0.
                If TextTimer > 0 Then TextTimer -= 1

                'Process self
                SkiPsn()
                'Process Beasts
                BeastPsn()

                If StarTimer > 0 Then
                    For i As Integer = 0 To STARSMAX
                        StarSplash(i).X += 8 * StarVelocity(i).X
                        StarSplash(i).Y += 8 * StarVelocity(i).Y
                        ' The angle is 50 degrees per star plus a slow spin of 0.25 per tick. For
                        ' example, star 2 at Tick 400 gets 100 + 0.25 * 40 = 110. When Tick mod
                        ' 360 wraps to 0, the spin part drops back by 90.
                        SAng(i) = 50 * i + 0.25F * (Tick Mod 360)
                        ' StarTimer drops once per star, so nine per frame. A timer set to 90 lasts
                        ' about 90 / 9 frames and may end below zero, which the > 0 test still
                        ' treats as finished.
                        StarTimer -= 1
                    Next
                End If

                'Explosion
                For i As Integer = 0 To EXPLOSIONSMAX
                    ' A frame of 0 means the slot is idle. An explosion started at 1 counts up
                    ' each frame and is cleared when it reaches 32, so it shows for 31 frames.
                    If ExplosionFrame(i) > 0 Then
                        ExplosionFrame(i) += 1
                        If ExplosionFrame(i) >= 32 Then ExplosionFrame(i) = 0
                    End If
                Next

                RenderRegular(curframe)
            ElseIf Dispmode = DispModes.MainMenu Then
                CusText(0) = "        --QUADRILL 3--"
                CusText(1) = ""
                If Cursorloc = 0 Then
                    CusText(2) = "        * TEST RUN (DO NOT SAVE)"
                    CusText(3) = "          NEW/RESUME"
                    CusText(4) = "          CONTROLS"
                ElseIf Cursorloc = 1 Then
                    CusText(2) = "          TEST RUN (DO NOT SAVE)"
                    CusText(3) = "        * NEW/RESUME"
                    CusText(4) = "          CONTROLS"
                ElseIf Cursorloc = 2 Then
                    CusText(2) = "          TEST RUN (DO NOT SAVE)"
                    CusText(3) = "          NEW/RESUME"
                    CusText(4) = "        * CONTROLS"
                End If

                ' Menus reset Tick once it passes 40, so it stays small while waiting at a
                ' menu.
                If Tick > 40 Then Tick = 0
                ' CusLines tells the font setup how many CusText entries to use. SetupFonts must
                ' run after the text changes and before RenderMenu draws it.
                CusLines = 5
                SetupFonts()
                RenderMenu(curframe)
            ElseIf Dispmode = DispModes.ControlSetup Then
                CusText(0) = "  --CONTROLS (PRESS ENTER TO CHANGE)--"
                CusText(1) = ""
                ' Key names come from each bound key's ToString, so the list always reflects the
                ' current bindings.
                CusText(2) = "  NAVIGATION " & UpKey.ToString & ", " & LeftKey.ToString & ", " & DownKey.ToString & ", and " & RightKey.ToString
                CusText(3) = "  INTERACT " & InteractKey.ToString
                CusText(4) = "  CLEAR TEXT " & ClearKey.ToString
                CusText(5) = "  WALK/RUN " & WalkKey.ToString
                CusText(6) = "  RETRY " & RetryKey.ToString
                CusText(7) = "  SHOW STATUS " & DisplayKey.ToString
                CusText(8) = "  FIRE " & ShootKey.ToString
                CusText(9) = "  CHANGE WEAPON " & ChangeKey.ToString
                CusText(10) = "  DESTROY BULLETS " & DestroyKey.ToString
                CusText(11) = "  < BACK TO MAIN MENU"
                CusText(ControlCursorloc + 2) = "*" & CusText(ControlCursorloc + 2).Substring(1)

                If Tick > 40 Then Tick = 0
                CusLines = 12
                SetupFonts()
                RenderMenu(curframe)
            ElseIf Dispmode = DispModes.ContinueScreen Then
                CusText(0) = "  --LOAD GAME (Press Delete to clear selected file)--"
                CusText(1) = ""
                ' Only slots whose file exists get a line, showing year, abbreviated month, day
                ' and 24-hour time of the last write. For a missing file, that CusText entry keeps
                ' whatever text it held before.
                For i As Integer = 0 To 3
                    If File.Exists(Application.StartupPath & "\S" & (i + 1) & ".qls") Then
                        CusText(i + 2) = "  FILE " & (i + 1).ToString & " " & File.GetLastWriteTime(Application.StartupPath & "\S" & (i + 1) & ".qls").ToString("yyyy MMM dd HH:mm")
                    End If
                Next
                CusText(6) = "  < BACK TO MAIN MENU"
                CusText(ControlCursorloc + 2) = "*" & CusText(ControlCursorloc + 2).Substring(1)

                If Tick > 40 Then Tick = 0
                CusLines = 7
                SetupFonts()
                RenderMenu(curframe)
            ElseIf Dispmode = DispModes.Death Then
                If StarTimer > 0 Then
                    For i As Integer = 0 To STARSMAX
                        StarSplash(i).X += 8 * StarVelocity(i).X
                        StarSplash(i).Y += 8 * StarVelocity(i).Y
                        SAng(i) = 50 * i + 0.25F * (Tick Mod 360)
                        StarTimer -= 1
                    Next
                End If
                RenderDeath(curframe)
                ' SecTick counts frames since the mode began. It is not reset here, so the
                ' sequence assumes it is 0 when Death mode is entered. On the first frame it goes
                ' from 0 to 1 and the star burst starts. At 52 the game reloads and returns to the
                ' save point.
                SecTick += 1
                If SecTick = 52 Then
                    ' The saved position is restored after ReloadGame, so it takes precedence over
                    ' whatever position the reload leaves. MapApplyProperties then uses the
                    ' restored SGV.
                    ReloadGame()
                    Dispmode = DispModes.Regular
                    Self = SavePointSelf
                    SGV = SavePointSGV
                    MapApplyProperties()

                ElseIf SecTick = 1 Then
                    For i As Integer = 0 To STARSMAX
                        StarSplash(i) = New PointF(Self.X, Self.Y)
                        ' Cos and Sin of (Tick + i) radians give each star a unit direction, with
                        ' neighbouring stars about 57 degrees apart. Combined with the 8-pixel
                        ' step above, each star moves 8 pixels per frame.
                        StarVelocity(i) = New PointF(Math.Cos(Tick + i), Math.Sin(Tick + i))
                    Next
                    StarTimer = 90
                End If
            ElseIf Dispmode = DispModes.Scroll Then
                ' The map change happens once, on the first frame of the scroll. ScrollDir 0 moves
                ' SGV by -1 in X, 1 by -1 in Y, 2 by +1 in X and 3 by +1 in Y. Leaving map 28 by
                ' direction 1 or map 31 by direction 3 moves two rows. On maps 101 and 102, SGV is
                ' not moved at all.
                If SecTick = 0 Then
                    MapPrev = MapID
                    If MapID <> 101 AndAlso MapID <> 102 Then
                        If ScrollDir = 0 Then
                            SGV.Offset(-1, 0)
                        ElseIf ScrollDir = 1 Then
                            If MapID = 28 Then
                                SGV.Offset(0, -2)
                            Else
                                SGV.Offset(0, -1)
                            End If
                        ElseIf ScrollDir = 2 Then
                            SGV.Offset(1, 0)
                        ElseIf ScrollDir = 3 Then
                            If MapID = 31 Then
                                SGV.Offset(0, 2)
                            Else
                                SGV.Offset(0, 1)
                            End If
                        End If
                    End If
                    MapApplyProperties()
                End If
                RenderScroll(curframe)
                SecTick += 1
                ' Vertical scrolls last 28 frames and horizontal ones 38. The player is then
                ' placed at the far edge of the new screen: direction 1 lands at Y 1764, 3 at Y
                ' 20, 0 at X 2364 and 2 at X 20. SkiPsn is called so the new position is processed
                ' before the next regular frame. SecTick must be 0 on entry and is not reset here.
                If ScrollDir = 1 Then
                    If SecTick = 28 Then
                        Dispmode = DispModes.Regular
                        Self.Y = 1764
                        SkiPsn()
                    End If
                ElseIf ScrollDir = 3 Then
                    If SecTick = 28 Then
                        Dispmode = DispModes.Regular
                        Self.Y = 20
                        SkiPsn()
                    End If
                ElseIf ScrollDir = 0 Then
                    If SecTick = 38 Then
                        Dispmode = DispModes.Regular
                        Self.X = 2364
                        SkiPsn()
                    End If
                ElseIf ScrollDir = 2 Then
                    If SecTick = 38 Then
                        Dispmode = DispModes.Regular
                        Self.X = 20
                        SkiPsn()
                    End If
                End If

            ElseIf Dispmode = DispModes.FlagRoll Then
                ' FlagRoll runs in slots of 100 frames. At 100k the name of flag k + 1 is shown
                ' for 100 frames. At 100k + 50, bit k of SFlagFlags is tested. For example, at 450
                ' bit value 16 is tested for flag 5.
                If SecTick = 0 Then
                    CusText(0) = "SFlag 1 of Jusk Forest Fire Reserve"
                    CusLines = 1
                    TextTimer = 100
                    SetupFonts()
                ElseIf SecTick = 50 Then
                    ' A set bit turns the flag's tile in map MM into "'" and starts a star burst
                    ' at that tile's pixel position, tile * 20. For flag 1 that is (820, 1300).
                    If SFlagFlags And 1 Then
                        'SFlags won't leave the dead modes, so this will only trigger in regular mode
                        Map(41, 65, MM) = "'"
                        For i As Integer = 0 To STARSMAX
                            StarSplash(i) = New PointF(41 * 20, 65 * 20)
                            StarVelocity(i) = New PointF(Math.Cos(Tick + i), Math.Sin(Tick + i))
                        Next
                        StarTimer = 90
                    End If
                ElseIf SecTick = 100 Then
                    CusText(0) = "SFlag 2 of Port Grier Mines"
                    CusLines = 1
                    TextTimer = 100
                    SetupFonts()
                ElseIf SecTick = 150 Then
                    If SFlagFlags And 2 Then
                        'SFlags won't leave the dead modes, so this will only trigger in regular mode
                        Map(45, 65, MM) = "'"
                        For i As Integer = 0 To STARSMAX
                            StarSplash(i) = New PointF(45 * 20, 65 * 20)
                            StarVelocity(i) = New PointF(Math.Cos(Tick + i), Math.Sin(Tick + i))
                        Next
                        StarTimer = 90
                    End If
                ElseIf SecTick = 200 Then
                    CusText(0) = "SFlag 3 of Wallway Mines Pyrometric Range"
                    CusLines = 1
                    TextTimer = 100
                    SetupFonts()
                ElseIf SecTick = 250 Then
                    If SFlagFlags And 4 Then
                        'SFlags won't leave the dead modes, so this will only trigger in regular mode
                        Map(49, 65, MM) = "'"
                        For i As Integer = 0 To STARSMAX
                            StarSplash(i) = New PointF(49 * 20, 65 * 20)
                            StarVelocity(i) = New PointF(Math.Cos(Tick + i), Math.Sin(Tick + i))
                        Next
                        StarTimer = 90
                    End If
                ElseIf SecTick = 300 Then
                    CusText(0) = "SFlag 4 of Mount Njabroq Crevasse"
                    CusLines = 1
                    TextTimer = 100
                    SetupFonts()
                ElseIf SecTick = 350 Then
                    If SFlagFlags And 8 Then
                        'SFlags won't leave the dead modes, so this will only trigger in regular mode
                        Map(53, 65, MM) = "'"
                        For i As Integer = 0 To STARSMAX
                            StarSplash(i) = New PointF(53 * 20, 65 * 20)
                            StarVelocity(i) = New PointF(Math.Cos(Tick + i), Math.Sin(Tick + i))
                        Next
                        StarTimer = 90
                    End If
                ElseIf SecTick = 400 Then
                    CusText(0) = "SFlag 5 of Lake Hexadiemme Transflow"
                    CusLines = 1
                    TextTimer = 100
                    SetupFonts()
                ElseIf SecTick = 450 Then
                    If SFlagFlags And 16 Then
                        'SFlags won't leave the dead modes, so this will only trigger in regular mode
                        Map(41, 68, MM) = "'"
                        For i As Integer = 0 To STARSMAX
                            StarSplash(i) = New PointF(41 * 20, 68 * 20)
                            StarVelocity(i) = New PointF(Math.Cos(Tick + i), Math.Sin(Tick + i))
                        Next
                        StarTimer = 90
                    End If
                ElseIf SecTick = 500 Then
                    CusText(0) = "SFlag 6 of Coineque di Pyreth Swamp"
                    CusLines = 1
                    TextTimer = 100
                    SetupFonts()
                ElseIf SecTick = 550 Then
                    If SFlagFlags And 32 Then
                        'SFlags won't leave the dead modes, so this will only trigger in regular mode
                        Map(45, 68, MM) = "'"
                        For i As Integer = 0 To STARSMAX
                            StarSplash(i) = New PointF(45 * 20, 68 * 20)
                            StarVelocity(i) = New PointF(Math.Cos(Tick + i), Math.Sin(Tick + i))
                        Next
                        StarTimer = 90
                    End If
                ElseIf SecTick = 600 Then
                    CusText(0) = "SFlag 7 of Sharnell Mountain Base"
                    CusLines = 1
                    TextTimer = 100
                    SetupFonts()
                ElseIf SecTick = 650 Then
                    If SFlagFlags And 64 Then
                        'SFlags won't leave the dead modes, so this will only trigger in regular mode
                        Map(49, 68, MM) = "'"
                        For i As Integer = 0 To STARSMAX
                            StarSplash(i) = New PointF(49 * 20, 68 * 20)
                            StarVelocity(i) = New PointF(Math.Cos(Tick + i), Math.Sin(Tick + i))
                        Next
                        StarTimer = 90
                    End If
                ElseIf SecTick = 700 Then
                    CusText(0) = "SFlag 8 of Bundirec Grassland Fortress"
                    CusLines = 1
                    TextTimer = 100
                    SetupFonts()
                ElseIf SecTick = 750 Then
                    If SFlagFlags And 128 Then
                        'SFlags won't leave the dead modes, so this will only trigger in regular mode
                        Map(53, 68, MM) = "'"
                        For i As Integer = 0 To STARSMAX
                            StarSplash(i) = New PointF(53 * 20, 68 * 20)
                            StarVelocity(i) = New PointF(Math.Cos(Tick + i), Math.Sin(Tick + i))
                        Next
                        StarTimer = 90
                    End If
                ElseIf SecTick = 800 Then
                    CusText(0) = "SFlag 9 of Hiacojira Southeast Park"
                    CusLines = 1
                    ' The tile positions form a grid with columns 41, 45, 49 and 53 and rows 65,
                    ' 68, 71 and 74. Flags 9 and 10 use columns 41 and 53 of row 71, and flags 11
                    ' and 12 use the same columns of row 74.
                    TextTimer = 100
                    SetupFonts()
                ElseIf SecTick = 850 Then
                    If SFlagFlags And 256 Then
                        'SFlags won't leave the dead modes, so this will only trigger in regular mode
                        Map(41, 71, MM) = "'"
                        For i As Integer = 0 To STARSMAX
                            StarSplash(i) = New PointF(41 * 20, 71 * 20)
                            StarVelocity(i) = New PointF(Math.Cos(Tick + i), Math.Sin(Tick + i))
                        Next
                        StarTimer = 90
                    End If
                ElseIf SecTick = 900 Then
                    CusText(0) = "SFlag 10 of Greight-Joye Shipping and Receiving"
                    CusLines = 1
                    TextTimer = 100
                    SetupFonts()
                ElseIf SecTick = 950 Then
                    If SFlagFlags And 512 Then
                        'SFlags won't leave the dead modes, so this will only trigger in regular mode
                        Map(53, 71, MM) = "'"
                        For i As Integer = 0 To STARSMAX
                            StarSplash(i) = New PointF(53 * 20, 71 * 20)
                            StarVelocity(i) = New PointF(Math.Cos(Tick + i), Math.Sin(Tick + i))
                        Next
                        StarTimer = 90
                    End If
                ElseIf SecTick = 1000 Then
                    CusText(0) = "SFlag 11 of Nickel Desert Island Main Tower"
                    CusLines = 1
                    TextTimer = 100
                    SetupFonts()
                ElseIf SecTick = 1050 Then
                    If SFlagFlags And 1024 Then
                        'SFlags won't leave the dead modes, so this will only trigger in regular mode
                        Map(41, 74, MM) = "'"
                        For i As Integer = 0 To STARSMAX
                            StarSplash(i) = New PointF(41 * 20, 74 * 20)
                            StarVelocity(i) = New PointF(Math.Cos(Tick + i), Math.Sin(Tick + i))
                        Next
                        StarTimer = 90
                    End If
                ElseIf SecTick = 1100 Then
                    CusText(0) = "SFlag 12 of Amazing Cavern"
                    CusLines = 1
                    TextTimer = 100
                    SetupFonts()
                ElseIf SecTick = 1150 Then
                    If SFlagFlags And 2048 Then
                        'SFlags won't leave the dead modes, so this will only trigger in regular mode
                        Map(53, 74, MM) = "'"
                        For i As Integer = 0 To STARSMAX
                            StarSplash(i) = New PointF(53 * 20, 74 * 20)
                            StarVelocity(i) = New PointF(Math.Cos(Tick + i), Math.Sin(Tick + i))
                        Next
                        StarTimer = 90
                    End If
                ElseIf SecTick = 1200 Then
                    ' At 1200 the final message depends on whether all flag bits match FULLSFLAGS.
                    ' At 1300 control returns to regular play, so the whole roll lasts 1300
                    ' frames.
                    If SFlagFlags = FULLSFLAGS Then
                        CusText(0) = "You are the winner."
                        CusLines = 1
                        TextTimer = 100
                        SetupFonts()
                    Else
                        CusText(0) = "Congratulations on reaching the end, but there are SFlags out there."
                        CusLines = 1
                        TextTimer = 100
                        SetupFonts()
                    End If
                ElseIf SecTick = 1300 Then
                    Dispmode = DispModes.Regular
                End If
                ' Stars are moved after the sequence step, so a burst started on this frame
                ' already moves before it is drawn.
                If StarTimer > 0 Then
                    For i As Integer = 0 To STARSMAX
                        StarSplash(i).X += 8 * StarVelocity(i).X
                        StarSplash(i).Y += 8 * StarVelocity(i).Y
                        SAng(i) = 50 * i + 0.25F * (Tick Mod 360)
                        StarTimer -= 1
                    Next
                End If
                RenderRegular(curframe)
                ' SecTick is incremented after rendering, so the step for SecTick 0 runs on the
                ' first frame of the roll.
                SecTick += 1
                If TextTimer > 0 Then
                    TextTimer -= 1
                End If
            ElseIf Dispmode = DispModes.SeasonRoll Then
                ' SeasonRoll follows the same 100-frame slot pattern as FlagRoll, with four
                ' seasons tested by the Wintertime, Springtime, Summertime and Autumntime flags.
                ' Their tiles are at columns 95 and 102 of rows 40 and 46. It returns to regular
                ' play at 500.
                If SecTick = 0 Then
                    CusText(0) = "Wintertime in Njabroq"
                    CusLines = 1
                    TextTimer = 100
                    SetupFonts()
                ElseIf SecTick = 50 Then
                    If Wintertime Then
                        'SFlags won't leave the dead modes, so this will only trigger in regular mode
                        Map(95, 40, MM) = "'"
                        For i As Integer = 0 To STARSMAX
                            StarSplash(i) = New PointF(95 * 20, 40 * 20)
                            StarVelocity(i) = New PointF(Math.Cos(Tick + i), Math.Sin(Tick + i))
                        Next
                        StarTimer = 90
                    End If
                ElseIf SecTick = 100 Then
                    CusText(0) = "Springtime in the swamp"
                    CusLines = 1
                    TextTimer = 100
                    SetupFonts()
                ElseIf SecTick = 150 Then
                    If Springtime Then
                        'SFlags won't leave the dead modes, so this will only trigger in regular mode
                        Map(102, 40, MM) = "'"
                        For i As Integer = 0 To STARSMAX
                            StarSplash(i) = New PointF(102 * 20, 40 * 20)
                            StarVelocity(i) = New PointF(Math.Cos(Tick + i), Math.Sin(Tick + i))
                        Next
                        StarTimer = 90
                    End If
                ElseIf SecTick = 200 Then
                    CusText(0) = "Summertime in Hiacojira"
                    CusLines = 1
                    TextTimer = 100
                    SetupFonts()
                ElseIf SecTick = 250 Then
                    If Summertime Then
                        'SFlags won't leave the dead modes, so this will only trigger in regular mode
                        Map(95, 46, MM) = "'"
                        For i As Integer = 0 To STARSMAX
                            StarSplash(i) = New PointF(95 * 20, 46 * 20)
                            StarVelocity(i) = New PointF(Math.Cos(Tick + i), Math.Sin(Tick + i))
                        Next
                        StarTimer = 90
                    End If
                ElseIf SecTick = 300 Then
                    CusText(0) = "Autumntime from the Island Towers"
                    CusLines = 1
                    TextTimer = 100
                    SetupFonts()
                ElseIf SecTick = 350 Then
                    If Autumntime Then
                        'SFlags won't leave the dead modes, so this will only trigger in regular mode
                        Map(102, 46, MM) = "'"
                        For i As Integer = 0 To STARSMAX
                            StarSplash(i) = New PointF(102 * 20, 46 * 20)
                            StarVelocity(i) = New PointF(Math.Cos(Tick + i), Math.Sin(Tick + i))
                        Next
                        StarTimer = 90
                    End If
                ElseIf SecTick = 400 Then
                    ' All four seasons must be set for the success message. With Booleans, And
                    ' gives the same result as AndAlso here.
                    If Wintertime And Springtime And Summertime And Autumntime Then
                        CusText(0) = "You have saved the seasons."
                        CusLines = 1
                        TextTimer = 100
                        SetupFonts()
                        ' The fanfare is started only if it is not already the current music file,
                        ' so it is not restarted from the beginning.
                        If Bbx.Mfn <> (Application.StartupPath & "\fanfare.mid") Then
                            Bbx.PlayMusic((Application.StartupPath & "\fanfare.mid"))
                        End If
                    Else
                        CusText(0) = "The seasons remain silent, watching..."
                        CusLines = 1
                        TextTimer = 100
                        SetupFonts()
                    End If
                ElseIf SecTick = 500 Then
                    Dispmode = DispModes.Regular
                End If
                If StarTimer > 0 Then
                    For i As Integer = 0 To STARSMAX
                        StarSplash(i).X += 8 * StarVelocity(i).X
                        StarSplash(i).Y += 8 * StarVelocity(i).Y
                        SAng(i) = 50 * i + 0.25F * (Tick Mod 360)
                        StarTimer -= 1
                    Next
                End If
                RenderRegular(curframe)
                SecTick += 1
                If TextTimer > 0 Then
                    TextTimer -= 1
                End If
            End If
            ' Processes pending window messages between frames. Without this the window would not
            ' repaint or receive key input, and nothing could change Dispmode or end the loop.
            Application.DoEvents()
            ' Tick advances once per frame in every mode. Only the menu modes reset it, once it
            ' passes 40.
            Tick += 1
        End While

        'Cleanup here
        TimerBfr.Dispose()
        ' The buffers and textures are released before D9, since they were created on that device.
        ' The form is closed after everything is freed.
        TextBfr.Dispose()
        SpriteBfr.Dispose()
        MapBfr.Dispose()
        UnderBfr.Dispose()
        FontTx.Dispose()
        SpriTx.Dispose()
        CldTx.Dispose()
        Tx(0).Dispose()
        Tx(1).Dispose()
        Tx(2).Dispose()
        Tx(3).Dispose()
        D9.Dispose()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Creates a windowed Direct3D device on adapter 0 with hardware rasterization and software
    ''' vertex processing, drawing into this form. Discard lets the driver throw away the back
    ''' buffer after each present. Load calls this before setting render states, creating textures
    ''' or creating vertex buffers, all of which need D9.
    ''' </summary>
    Private Sub Init()
        PsPms = New PresentParameters
        PsPms.SwapEffect = SwapEffect.Discard
        PsPms.DeviceWindow = Me
        PsPms.Windowed = True
        D9 = New Device(0, DeviceType.Hardware, Me, CreateFlags.SoftwareVertexProcessing, New PresentParameters() {PsPms})
    End Sub
End Class
