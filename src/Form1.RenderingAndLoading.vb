' Builds and draws each Direct3D frame, and reads the level text files into the form's shared
' arrays. SetupFonts and SetupTimer fill the TextBfr and TimerBfr vertex buffers with screen-space
' glyph quads cut from a font texture. Each Render sub clears the target and fills the map and
' sprite buffers through its matching Setup calls. It then draws map, sprites, timer and text
' between BeginScene and EndScene, then calls Present. The Render subs do not call SetupFonts, so
' TextBfr keeps whatever the last SetupFonts call wrote. The loaders parse space-separated or
' character-coded files into WorldMapIndex, Darksiders and Map; ReloadMap refreshes a map layer
' but keeps cells of certain marker characters.
#Region " Imports "

Imports System.IO
Imports Microsoft.DirectX.Direct3D

#End Region

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Subroutines "

#Region " Direct 3D "

#Region " Fonts "
    ''' <summary>
    ''' Rebuilds TextBfr from the CusLines strings in CusText, as one textured quad per character at
    ''' a fixed 16 by 16 pixel size, tinted by the current Dispmode.
    ''' </summary>
    Private Sub SetupFonts()

        Dim W As Single = 16
        Dim H As Single = 16
        Dim F1, F2 As Single
        F2 = (1 / 8)
        F1 = (1 / 16)

        ' Lock(0, 0) locks the whole buffer; it stays locked until the Unlock below, and the
        ' buffer must not be drawn before that.
        Dim Verts() As CustomVertex.TransformedColoredTextured = TextBfr.Lock(0, 0)
        ' The lines to draw are emptied first, so nothing of a longer text before stays in them.
        Array.Clear(Verts, 0, 540 * CusLines)

        Dim C, CX, CY As Integer
        Dim Sh As Integer

        ' Each line takes 540 vertices: 90 characters (CHARACTERCOUNT) times 6 vertices. C stops
        ' at CHARACTERCOUNT - 1 (89), so longer lines are cut at 90 characters and never spill into
        ' the next line's slots.
        For Sh = 0 To CusLines - 1
            For C = 0 To Math.Min(CHARACTERCOUNT - 1, CusText(Sh).Length - 1)
                CX = Convert.ToInt32(CusText(Sh).Chars(C))
                ' Each character code picks a cell in a 16-column, 8-row font grid: column code
                ' Mod 16, row code \ 16, with F1 and F2 one cell's size in texture units. For 'A'
                ' (65), CX = 1 and CY = 4, so u runs 1/16 to 2/16 and v runs 0.5 to 0.625; codes
                ' of 128 and up give v above 1.
                CY = CX \ 16

                CX = CX Mod 16

                ' Every branch shades a quad from brightest at top-left, through the two middle
                ' corners, to darkest at bottom-right: green on the main menu, cyan on the
                ' continue screen, yellow in control setup and white elsewhere.
                If Dispmode = DispModes.MainMenu Then

                    Verts(540 * Sh + 6 * C) = New CustomVertex.TransformedColoredTextured(W * C, H * Sh + 16, 40, 1, &HFF00FF00, CX / 16, CY / 8)
                    Verts(540 * Sh + 6 * C + 1) = New CustomVertex.TransformedColoredTextured(W * (C + 1), H * Sh + 16, 40, 1, &HFF00DD00, (CX / 16) + F1, CY / 8)
                    Verts(540 * Sh + 6 * C + 2) = New CustomVertex.TransformedColoredTextured(W * C, H * (Sh + 1) + 16, 40, 1, &HFF00DD00, CX / 16, (CY / 8) + F2)
                    Verts(540 * Sh + 6 * C + 3) = New CustomVertex.TransformedColoredTextured(W * (C + 1), H * (Sh + 1) + 16, 40, 1, &HFF008800, (CX / 16) + F1, (CY / 8) + F2)
                    ' Vertices 4 and 5 copy 2 and 1, so the second triangle (3, 2, 1) shares the
                    ' diagonal of the first (0, 1, 2) and the pair covers the quad.
                    Verts(540 * Sh + 6 * C + 4) = Verts(540 * Sh + 6 * C + 2)
                    Verts(540 * Sh + 6 * C + 5) = Verts(540 * Sh + 6 * C + 1)
                ElseIf Dispmode = DispModes.ContinueScreen Then

                    Verts(540 * Sh + 6 * C) = New CustomVertex.TransformedColoredTextured(W * C, H * Sh + 16, 40, 1, &HFF00FFFF, CX / 16, CY / 8)
                    Verts(540 * Sh + 6 * C + 1) = New CustomVertex.TransformedColoredTextured(W * (C + 1), H * Sh + 16, 40, 1, &HFF00DDDD, (CX / 16) + F1, CY / 8)
                    Verts(540 * Sh + 6 * C + 2) = New CustomVertex.TransformedColoredTextured(W * C, H * (Sh + 1) + 16, 40, 1, &HFF00DDDD, CX / 16, (CY / 8) + F2)
                    Verts(540 * Sh + 6 * C + 3) = New CustomVertex.TransformedColoredTextured(W * (C + 1), H * (Sh + 1) + 16, 40, 1, &HFF008888, (CX / 16) + F1, (CY / 8) + F2)
                    Verts(540 * Sh + 6 * C + 4) = Verts(540 * Sh + 6 * C + 2)
                    Verts(540 * Sh + 6 * C + 5) = Verts(540 * Sh + 6 * C + 1)

                ElseIf Dispmode = DispModes.ControlSetup Then
                    If ModifyKey AndAlso Tick > 20 AndAlso Sh - 2 = ControlCursorloc Then

                        Verts(540 * Sh + 6 * C) = New CustomVertex.TransformedColoredTextured(W * C, H * Sh + 16, 40, 1, &HFFFF8000, CX / 16, CY / 8)
                        Verts(540 * Sh + 6 * C + 1) = New CustomVertex.TransformedColoredTextured(W * (C + 1), H * Sh + 16, 40, 1, &HFFDD7000, (CX / 16) + F1, CY / 8)
                        Verts(540 * Sh + 6 * C + 2) = New CustomVertex.TransformedColoredTextured(W * C, H * (Sh + 1) + 16, 40, 1, &HFFDD7000, CX / 16, (CY / 8) + F2)
                        Verts(540 * Sh + 6 * C + 3) = New CustomVertex.TransformedColoredTextured(W * (C + 1), H * (Sh + 1) + 16, 40, 1, &HFF884400, (CX / 16) + F1, (CY / 8) + F2)
                        Verts(540 * Sh + 6 * C + 4) = Verts(540 * Sh + 6 * C + 2)
                        Verts(540 * Sh + 6 * C + 5) = Verts(540 * Sh + 6 * C + 1)
                    Else
                        Verts(540 * Sh + 6 * C) = New CustomVertex.TransformedColoredTextured(W * C, H * Sh + 16, 40, 1, &HFFFFFF00, CX / 16, CY / 8)
                        Verts(540 * Sh + 6 * C + 1) = New CustomVertex.TransformedColoredTextured(W * (C + 1), H * Sh + 16, 40, 1, &HFFDDDD00, (CX / 16) + F1, CY / 8)
                        Verts(540 * Sh + 6 * C + 2) = New CustomVertex.TransformedColoredTextured(W * C, H * (Sh + 1) + 16, 40, 1, &HFFDDDD00, CX / 16, (CY / 8) + F2)
                        Verts(540 * Sh + 6 * C + 3) = New CustomVertex.TransformedColoredTextured(W * (C + 1), H * (Sh + 1) + 16, 40, 1, &HFF888800, (CX / 16) + F1, (CY / 8) + F2)
                        Verts(540 * Sh + 6 * C + 4) = Verts(540 * Sh + 6 * C + 2)
                        Verts(540 * Sh + 6 * C + 5) = Verts(540 * Sh + 6 * C + 1)
                    End If

                Else
                    Verts(540 * Sh + 6 * C) = New CustomVertex.TransformedColoredTextured(W * C, H * Sh + 16, 40, 1, &HFFFFFFFF, CX / 16, CY / 8)
                    Verts(540 * Sh + 6 * C + 1) = New CustomVertex.TransformedColoredTextured(W * (C + 1), H * Sh + 16, 40, 1, &HFFDDDDDD, (CX / 16) + F1, CY / 8)
                    Verts(540 * Sh + 6 * C + 2) = New CustomVertex.TransformedColoredTextured(W * C, H * (Sh + 1) + 16, 40, 1, &HFFDDDDDD, CX / 16, (CY / 8) + F2)
                    Verts(540 * Sh + 6 * C + 3) = New CustomVertex.TransformedColoredTextured(W * (C + 1), H * (Sh + 1) + 16, 40, 1, &HFF888888, (CX / 16) + F1, (CY / 8) + F2)
                    Verts(540 * Sh + 6 * C + 4) = Verts(540 * Sh + 6 * C + 2)
                    Verts(540 * Sh + 6 * C + 5) = Verts(540 * Sh + 6 * C + 1)

                End If

            Next
        Next

        TextBfr.Unlock()

    End Sub
#End Region

#Region " Timer "
    ''' <summary>
    ''' Rewrites the 48 vertices of TimerBfr with the eight characters of a clock string built from
    ''' Tick, each 16 pixels square along the top edge of the screen.
    ''' </summary>
    Private Sub SetupTimer()
        Dim Verts() As CustomVertex.TransformedColoredTextured

        Dim TX, C As Integer
        Dim CTx As Single
        Dim CFr As String
        ' Tick is divided by 216000, 3600 and 60, and each result is taken Mod 60 and padded to
        ' two digits. For Tick = 7384, that gives 0, 2 and 123 Mod 60 = 3, so "00:02:03".
        CFr = (Tick \ 216000 Mod 60).ToString("00") & ":" & (Tick \ 3600 Mod 60).ToString("00") & ":" & (Tick \ 60 Mod 60).ToString("00")

        CTx = 16

        Verts = TimerBfr.Lock(0, 0)
        TX = 0
        ' Eight characters of six vertices each give 48 vertices, which are the 16 triangles each
        ' Render sub draws from TimerBfr.
        For C = 0 To 7
            ' Positions 2 and 5 are the colons of CFr; they map to a fixed cell at u 13/16 that is
            ' half a grid cell wide, while the quad stays 16 pixels wide.
            If C = 2 OrElse C = 5 Then
                Verts(TX) = New CustomVertex.TransformedColoredTextured(CTx * (C), 0, 0, 1, &HFFFFFFFF, (13 / 16), 0)
                Verts(TX + 1) = New CustomVertex.TransformedColoredTextured(CTx * (C + 1), 0, 0, 1, &HFFFFFFFF, (13 / 16) + (0.5 / 16), 0)
                Verts(TX + 2) = New CustomVertex.TransformedColoredTextured(CTx * (C), CTx, 0, 1, &HFFFFFFFF, (13 / 16), (1 / 16))
                Verts(TX + 3) = New CustomVertex.TransformedColoredTextured(CTx * (C + 1), CTx, 0, 1, &HFFFFFFFF, (13 / 16) + (0.5 / 16), (1 / 16))
                Verts(TX + 4) = Verts(TX + 2)
                Verts(TX + 5) = Verts(TX + 1)
            Else
                ' Subtracting &H30 turns a digit character into its value, and each digit takes a
                ' 1/32-wide slot in the right half of the texture. '3' maps to u 0.59375 to 0.625,
                ' and v spans 0 to 1/16.
                Dim CCH As Integer = Convert.ToInt32(CFr.Chars(C)) - &H30
                Verts(TX) = New CustomVertex.TransformedColoredTextured(CTx * (C), 0, 0, 1, &HFFFFFFFF, (CCH / 32) + (16 / 32), 0)
                Verts(TX + 1) = New CustomVertex.TransformedColoredTextured(CTx * (C + 1), 0, 0, 1, &HFFFFFFFF, ((CCH + 1) / 32) + (16 / 32), 0)
                Verts(TX + 2) = New CustomVertex.TransformedColoredTextured(CTx * (C), CTx, 0, 1, &HFFFFFFFF, (CCH / 32) + (16 / 32), (1 / 16))
                Verts(TX + 3) = New CustomVertex.TransformedColoredTextured(CTx * (C + 1), CTx, 0, 1, &HFFFFFFFF, ((CCH + 1) / 32) + (16 / 32), (1 / 16))
                Verts(TX + 4) = Verts(TX + 2)
                Verts(TX + 5) = Verts(TX + 1)
            End If
            TX += 6
        Next

        TimerBfr.Unlock()
    End Sub
#End Region

    ''' <summary>
    ''' Draws one full gameplay frame with the texture set of Act: an optional cloud layer, then the
    ''' map, sprites, timer, and the text lines while TextTimer is positive.
    ''' </summary>
    Private Sub RenderRegular(ByVal Act As Integer)
        D9.Clear(ClearFlags.Target, Color.Black, 1, 0)
        D9.BeginScene()

        D9.VertexFormat = VertexFormats.Transformed Or VertexFormats.Diffuse Or VertexFormats.Texture1
        ' The cloud underlay is drawn only when HasDepth is set and DepthMark is -1; otherwise
        ' only the map is drawn before the sprites.
        If HasDepth Then

            If DepthMark = -1 Then

                SetupUnderBuffer(-1)
                D9.SetTexture(0, CldTx)
                D9.SetStreamSource(0, UnderBfr, 0)
                D9.DrawPrimitives(PrimitiveType.TriangleList, 0, 2)   'Draw Cloud

                SetupDefaultBuffer()
                D9.SetTexture(0, Tx(Act))
                D9.SetStreamSource(0, MapBfr, 0)
                D9.DrawPrimitives(PrimitiveType.TriangleList, 0, 2542) 'Map

            Else
                D9.SetTexture(0, Tx(Act))
                SetupDefaultBuffer()
                D9.SetStreamSource(0, MapBfr, 0)
                D9.DrawPrimitives(PrimitiveType.TriangleList, 0, 2542)

            End If
        Else

            SetupDefaultBuffer()
            D9.SetTexture(0, Tx(Act))
            D9.SetStreamSource(0, MapBfr, 0)
            D9.DrawPrimitives(PrimitiveType.TriangleList, 0, 2542)

        End If

        SetupSpriteBuffer()
        D9.SetTexture(0, SpriTx)
        D9.SetStreamSource(0, SpriteBfr, 0)
        ' SpriteBfr holds whole triangles, so SpriteVertices \ 3 is the count drawn.
        D9.DrawPrimitives(PrimitiveType.TriangleList, 0, SpriteVertices \ 3)

        ' The timer quads are rebuilt on every frame, so the clock follows Tick without any
        ' separate update.
        SetupTimer()
        D9.SetTexture(0, FontTx)
        D9.SetStreamSource(0, TimerBfr, 0)
        D9.DrawPrimitives(PrimitiveType.TriangleList, 0, 16)

        ' No texture is set for the text, so it reuses FontTx bound for the timer just above. The
        ' count is two triangles per character slot, and slots past a line's end were zeroed by
        ' SetupFonts, so they are degenerate.
        If TextTimer > 0 Then
            D9.SetStreamSource(0, TextBfr, 0)
            D9.DrawPrimitives(PrimitiveType.TriangleList, 0, (CusLines * CHARACTERCOUNT) << 1)
        End If

        D9.EndScene()

        D9.Present()

    End Sub

    ''' <summary>
    ''' Draws a frame on a cyan background with the scroll variants of the map and sprite buffers,
    ''' plus timer and text.
    ''' </summary>
    Private Sub RenderScroll(ByVal Act As Integer)
        D9.Clear(ClearFlags.Target, Color.Cyan, 1, 0)
        D9.BeginScene()

        D9.VertexFormat = VertexFormats.Transformed Or VertexFormats.Diffuse Or VertexFormats.Texture1

        SetupScrollDefaultBuffer()
        D9.SetTexture(0, Tx(Act))
        D9.SetStreamSource(0, MapBfr, 0)
        D9.DrawPrimitives(PrimitiveType.TriangleList, 0, 2542)

        SetupScrollSpriteBuffer()
        D9.SetTexture(0, SpriTx)
        D9.SetStreamSource(0, SpriteBfr, 0)
        ' Only two triangles, the first six sprite vertices, are drawn here, whatever
        ' SpriteVertices holds.
        D9.DrawPrimitives(PrimitiveType.TriangleList, 0, 2)


        SetupTimer()
        D9.SetTexture(0, FontTx)
        D9.SetStreamSource(0, TimerBfr, 0)
        D9.DrawPrimitives(PrimitiveType.TriangleList, 0, 16)

        If TextTimer > 0 Then
            D9.SetStreamSource(0, TextBfr, 0)
            D9.DrawPrimitives(PrimitiveType.TriangleList, 0, (CusLines * CHARACTERCOUNT) << 1)
        End If

        D9.EndScene()

        D9.Present()

    End Sub

    ''' <summary>
    ''' Draws a frame on a cyan background with the death variants of the map and sprite buffers,
    ''' plus timer and text.
    ''' </summary>
    Private Sub RenderDeath(ByVal Act As Integer)
        D9.Clear(ClearFlags.Target, Color.Cyan, 1, 0)
        D9.BeginScene()

        D9.VertexFormat = VertexFormats.Transformed Or VertexFormats.Diffuse Or VertexFormats.Texture1

        SetupDeathDefaultBuffer()
        D9.SetTexture(0, Tx(Act))
        D9.SetStreamSource(0, MapBfr, 0)
        D9.DrawPrimitives(PrimitiveType.TriangleList, 0, 2542)

        SetupDeathSpriteBuffer()
        D9.SetTexture(0, SpriTx)
        D9.SetStreamSource(0, SpriteBfr, 0)
        D9.DrawPrimitives(PrimitiveType.TriangleList, 0, SpriteVertices \ 3)

        SetupTimer()
        D9.SetTexture(0, FontTx)
        D9.SetStreamSource(0, TimerBfr, 0)
        D9.DrawPrimitives(PrimitiveType.TriangleList, 0, 16)

        If TextTimer > 0 Then
            D9.SetStreamSource(0, TextBfr, 0)
            D9.DrawPrimitives(PrimitiveType.TriangleList, 0, (CusLines * CHARACTERCOUNT) << 1)
        End If

        D9.EndScene()

        D9.Present()

    End Sub

    ''' <summary>
    ''' Draws the map, the timer and the text with no sprites; unlike the other Render subs, the
    ''' text here does not depend on TextTimer.
    ''' </summary>
    Private Sub RenderMenu(ByVal Act As Integer)
        D9.Clear(ClearFlags.Target, Color.Cyan, 1, 0)
        D9.BeginScene()

        D9.VertexFormat = VertexFormats.Transformed Or VertexFormats.Diffuse Or VertexFormats.Texture1

        SetupDefaultBuffer()
        D9.SetTexture(0, Tx(Act))
        D9.SetStreamSource(0, MapBfr, 0)
        D9.DrawPrimitives(PrimitiveType.TriangleList, 0, 2542)

        SetupTimer()
        D9.SetTexture(0, FontTx)
        D9.SetStreamSource(0, TimerBfr, 0)
        D9.DrawPrimitives(PrimitiveType.TriangleList, 0, 16)

        D9.SetStreamSource(0, TextBfr, 0)
        D9.DrawPrimitives(PrimitiveType.TriangleList, 0, (CusLines * CHARACTERCOUNT) << 1)    'Text

        D9.EndScene()

        D9.Present()

    End Sub

#End Region

#Region " Loaders "
    ''' <summary>
    ''' Fills WorldMapIndex from GY + 1 lines of FN, reading GX + 1 integers per line; J is the
    ''' column and K the row, both starting at 0. Extra tokens are ignored, and a missing line makes
    ''' ReadLine return Nothing, so Split fails.
    ''' </summary>
    Private Sub LoadWorld(ByVal FN As String)

        Dim SR As New StreamReader(FN)
        Dim DS As String
        Dim Cells() As String

        Dim J, I, K As Integer

        Do
            DS = SR.ReadLine
            ' The split is on single spaces, so two spaces in a row yield an empty cell, which
            ' Integer.Parse rejects.
            Cells = DS.Split(New Char() {" "c})

            Do
                DS = Cells(J)
                ' With GX = 2, the line "3 0 12" stores 3, 0 and 12 at columns 0, 1 and 2 of row
                ' K.
                I = Integer.Parse(DS)

                WorldMapIndex(J, K) = I

                J += 1
            Loop While J <= GX
            J = 0

            K += 1
        Loop While K <= GY
        SR.Close()

    End Sub

    ''' <summary>
    ''' Reads DARKSIDERMAX + 1 lines of FN into Darksiders, one object per line, from six
    ''' space-separated fields.
    ''' </summary>
    Private Sub LoadDarksiders(ByVal FN As String)
        Dim SR As New StreamReader(FN)

        Dim I As Integer
        Dim PS As String()
        Dim D As String

        Do While I <= DARKSIDERMAX
            D = SR.ReadLine
            PS = D.Split(New Char() {" "c})

            ' Field 0 is skipped; fields 1, 2, 3 and 5 are integers and field 4 gives its first
            ' character. For "d 4 7 1 R 2", this calls Darksider(4, 7, 1, "R"c, 2).
            Darksiders(I) = New Darksider(Int32.Parse(PS(1)), Int32.Parse(PS(2)), Int32.Parse(PS(3)), PS(4).Chars(0), Int32.Parse(PS(5)))

            I += 1
        Loop
        SR.Close()
    End Sub

    ''' <summary>
    ''' Fills layer MI of Map from MY + 1 lines of FN with MX + 1 cells per line, stored as
    ''' Map(column, row, MI). J indexes characters in the line and K indexes cells, and they drift
    ''' apart once a tagged cell spans several characters.
    ''' </summary>
    Private Sub LoadMap(ByVal FN As String, ByVal MI As Integer)
        Dim J, I, K As Integer
        Dim SS As String

        Dim SR As New StreamReader(FN)

        Dim CH As Char
        Dim R As Integer

        Do
            SS = SR.ReadLine
            Do
                CH = SS.Chars(J)

                ' A cell that starts with '?' or '!' runs up to the next '@', which is consumed
                ' but not stored. In "1?ab@0", column 0 gets "1", column 1 gets "?ab" and J jumps
                ' to 5 for column 2.
                If CH = "?"c OrElse CH = "!"c Then

                    ' Without a later '@', IndexOf returns -1, the length goes negative and
                    ' Substring throws.
                    I = SS.IndexOf("@"c, J)
                    I = I - J

                    Map(K, R, MI) = SS.Substring(J, I)
                    K += 1
                    J += 1 + I
                    ' Continue Do goes to the inner loop's While test, so a tagged cell in the
                    ' last column still ends the row.
                    Continue Do
                End If

                Select Case CH
                    Case "0"
                        ' Next(24) returns 0 to 23, so each '0' cell becomes "6" or "7" with a
                        ' chance of 1 in 24 each, and stays "0" otherwise.
                        I = RNG.Next(24)
                        If I = 0 Then
                            Map(K, R, MI) = "6"
                        ElseIf I = 1 Then
                            Map(K, R, MI) = "7"
                        Else
                            Map(K, R, MI) = "0"
                        End If
                    Case Else
                        Map(K, R, MI) = SS.Substring(J, 1)
                End Select
                K += 1
                J += 1
            Loop While K <= MX
            K = 0
            J = 0
            R += 1
        Loop While R <= MY

        SR.Close()

    End Sub

    ''' <summary>
    ''' Re-parses FN into layer MI like LoadMap, but cells whose character is one of the marker set
    ''' below keep their current Map value. Those cells rely on an earlier load of the layer.
    ''' </summary>
    Private Sub ReloadMap(ByVal FN As String, ByVal MI As Integer)
        Dim J, I, K As Integer
        Dim SS As String

        Dim SR As New StreamReader(FN)

        Dim CH As Char
        Dim R As Integer
        Dim B As Boolean

        Do
            SS = SR.ReadLine
            Do
                B = False
                CH = SS.Chars(J)
                Select Case CH
                    ' B is reset for every cell and marks one whose Map entry is left untouched;
                    ' positions still advance, so later cells stay aligned.
                    Case "/"c, "!"c, "("c, "*"c, ")"c, Chr18
                        B = True
                End Select

                ' '!' is in the marker set, so a '!' tagged cell is skipped up to its '@' without
                ' being written, while a '?' cell is rewritten. Plain '0' cells are rolled again,
                ' so their "6" and "7" picks can change on each reload.
                If CH = "?"c OrElse CH = "!"c Then

                    I = SS.IndexOf("@"c, J)
                    I = I - J
                    If Not B Then Map(K, R, MI) = SS.Substring(J, I)
                    K += 1
                    J += 1 + I
                    Continue Do
                End If

                If Not B Then
                    Select Case CH
                        Case "0"
                            I = RNG.Next(24)
                            If I = 0 Then
                                Map(K, R, MI) = "6"
                            ElseIf I = 1 Then
                                Map(K, R, MI) = "7"
                            Else
                                Map(K, R, MI) = "0"
                            End If
                        Case Else
                            Map(K, R, MI) = SS.Substring(J, 1)
                    End Select
                End If
                K += 1
                J += 1
            Loop While K <= MX
            K = 0
            J = 0
            R += 1
        Loop While R <= MY

        SR.Close()


    End Sub
#End Region

#End Region

End Class
