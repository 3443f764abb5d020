' Loads the textures used by the form and fills two Direct3D vertex buffers that describe the
' visible tile map. Each setup routine locks its buffer, writes six pre-transformed vertices per
' tile for a grid anchored at Pyramid and shifted by the sub-tile Ito offset, then unlocks it. A
' tile's character code picks its texture cell: the low six bits choose the column and the high
' bits are added to a row base of Ts*2. The routines differ in where tiles come from and how
' vertices are tinted: the normal view with layer substitution, a sliding transition between the
' previous and current maps, a colour fade, and a background layer or drifting full-screen quad in
' UnderBfr. MapVs and the buffers are shared form state, so the buffer holds whatever the last
' routine to run wrote.
Imports Microsoft.DirectX.Direct3D

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Each texture is loaded from a file beside the executable. Zero width, height and mip count
    ''' take the sizes from the file and build a full mip chain. The last argument is a colour key:
    ''' pixels exactly matching it become transparent, opaque green for the tile sheets and font and
    ''' opaque black for the sprite and cloud images.
    ''' </summary>
    Private Sub InitTextures()
        Tx(0) = TextureLoader.FromFile(D9, Application.StartupPath & "\tst0.bmp", 0, 0, 0, Usage.None, Format.Unknown, Pool.Managed, Filter.None, Filter.None, &HFF00FF00)
        Tx(1) = TextureLoader.FromFile(D9, Application.StartupPath & "\tst1.bmp", 0, 0, 0, Usage.None, Format.Unknown, Pool.Managed, Filter.None, Filter.None, &HFF00FF00)
        Tx(2) = TextureLoader.FromFile(D9, Application.StartupPath & "\tst2.bmp", 0, 0, 0, Usage.None, Format.Unknown, Pool.Managed, Filter.None, Filter.None, &HFF00FF00)
        Tx(3) = TextureLoader.FromFile(D9, Application.StartupPath & "\tst3.bmp", 0, 0, 0, Usage.None, Format.Unknown, Pool.Managed, Filter.None, Filter.None, &HFF00FF00)
        SpriTx = TextureLoader.FromFile(D9, Application.StartupPath & "\picme.bmp", 0, 0, 0, Usage.None, Format.Unknown, Pool.Managed, Filter.None, Filter.None, &HFF000000)
        FontTx = TextureLoader.FromFile(D9, Application.StartupPath & "\files\nofadeb.bmp", 0, 0, 0, Usage.None, Format.Unknown, Pool.Managed, Filter.None, Filter.None, &HFF00FF00)
        CldTx = TextureLoader.FromFile(D9, Application.StartupPath & "\clouds.jpg", 0, 0, 0, Usage.None, Format.Unknown, Pool.Managed, Filter.None, Filter.None, &HFF000000)
    End Sub

    ''' <summary>
    ''' Rebuilds MapBfr for the normal view from layer MapID. When DepthMark is zero or more, a cell
    ''' whose first character is Chr(125) is drawn from the same cell of layer DepthMark with the
    ''' grey &amp;H808080 vertex colour instead of white. VI only grows, so the buffer must hold
    ''' 6*(LoopWide+1)*(LoopHgt+1) vertices for the larger EX extents.
    ''' </summary>
    Private Sub SetupDefaultBuffer()
        Dim C As Char
        Dim VI As Integer
        Dim TV, TY As Single
        Dim I, J, LoopWide, LoopHgt As Integer
        ' Lock with offset 0 and no flags exposes the whole buffer as an array. The writes take
        ' effect at Unlock, so the buffer must not be drawn in between.
        MapVs = MapBfr.Lock(0, 0)
        ' Near the bottom or right edge, when Pyramid plus the EX size reaches MY or MX, the EX
        ' extent replaces the normal one. Both loops are inclusive, so the grid is one tile more
        ' than each bound.
        If Pyramid.Y + SCRTLHGTEX >= MY Then LoopHgt = SCRTLHGTEX Else LoopHgt = SCRTLHGT
        If Pyramid.X + SCRTLWIDEEX >= MX Then LoopWide = SCRTLWIDEEX Else LoopWide = SCRTLWIDE
        For J = 0 To LoopHgt
            For I = 0 To LoopWide
                ' Only the first character of a cell is used; Map is indexed column, row, layer.
                C = Map(Pyramid.X + I, Pyramid.Y + J, MapID).Chars(0)
                If C = Chr(125) AndAlso DepthMark >= 0 Then
                    C = Map(Pyramid.X + I, Pyramid.Y + J, DepthMark).Chars(0)
                    ' Code 130 gives 130 >> 6 = 2 and 130 And 63 = 2, so the cell is column 2 (TY
                    ' = 2*dTX) and row Ts*2+2. TY is the horizontal texture coordinate despite its
                    ' name.
                    TV = (Ts * 2 + (Convert.ToInt32(C) >> 6)) * dTY
                    TY = (Convert.ToInt32(C) And 63) * dTX
                    ' Positions are screen pixels. Subtracting Ito.X/20 shifts the grid by Ito.X
                    ' twentieths of a tile, so an Ito.X of 10 moves every tile left by half a
                    ' stride; the / is floating-point division.
                    MapVs(VI) = New CustomVertex.TransformedColoredTextured((I - Ito.X / 20) * TileStrideX, (J - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &H808080, TY, TV)
                    MapVs(VI + 1) = New CustomVertex.TransformedColoredTextured((I + 1 - Ito.X / 20) * TileStrideX, (J - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &H808080, TY + dTX, TV)
                    MapVs(VI + 2) = New CustomVertex.TransformedColoredTextured((I - Ito.X / 20) * TileStrideX, (J + 1 - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &H808080, TY, TV + dTY)
                    MapVs(VI + 3) = New CustomVertex.TransformedColoredTextured((I + 1 - Ito.X / 20) * TileStrideX, (J + 1 - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &H808080, TY + dTX, TV + dTY)
                    ' Corners go top-left, top-right, bottom-left, bottom-right; bottom-left and
                    ' top-right are then repeated, so the six vertices form the triangles 0-1-2
                    ' and 3-2-1 covering the tile.
                    MapVs(VI + 4) = MapVs(VI + 2)
                    MapVs(VI + 5) = MapVs(VI + 1)
                    VI += 6
                Else
                    TV = (Ts * 2 + (Convert.ToInt32(C) >> 6)) * dTY
                    TY = (Convert.ToInt32(C) And 63) * dTX
                    MapVs(VI) = New CustomVertex.TransformedColoredTextured((I - Ito.X / 20) * TileStrideX, (J - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &HFFFFFF, TY, TV)
                    MapVs(VI + 1) = New CustomVertex.TransformedColoredTextured((I + 1 - Ito.X / 20) * TileStrideX, (J - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &HFFFFFF, TY + dTX, TV)
                    MapVs(VI + 2) = New CustomVertex.TransformedColoredTextured((I - Ito.X / 20) * TileStrideX, (J + 1 - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &HFFFFFF, TY, TV + dTY)
                    MapVs(VI + 3) = New CustomVertex.TransformedColoredTextured((I + 1 - Ito.X / 20) * TileStrideX, (J + 1 - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &HFFFFFF, TY + dTX, TV + dTY)
                    MapVs(VI + 4) = MapVs(VI + 2)
                    MapVs(VI + 5) = MapVs(VI + 1)
                    VI += 6
                End If
            Next
        Next
        MapBfr.Unlock()
    End Sub

    ''' <summary>
    ''' Rebuilds MapBfr during a slide between screens, mixing cells of MapPrev and MapID according
    ''' to ScrollDir and the step count SecTick. All vertices are white and there is no DepthMark
    ''' substitution. A ScrollDir outside 0 to 3 writes no vertices.
    ''' </summary>
    Private Sub SetupScrollDefaultBuffer()
        Dim C As Char
        Dim VI As Integer
        Dim TV, TY As Single
        Dim J, I, LoopWide, LoopHgt As Integer
        MapVs = MapBfr.Lock(0, 0)
        If Pyramid.Y + SCRTLHGTEX >= MY Then LoopHgt = SCRTLHGTEX Else LoopHgt = SCRTLHGT
        If Pyramid.X + SCRTLWIDEEX >= MX Then LoopWide = SCRTLWIDEEX Else LoopWide = SCRTLWIDE
        ' Direction 0 splits the columns at SecTick. Columns left of SecTick come from the right
        ' end of MapID, and the rest come from MapPrev starting at its column 0. With SecTick 3,
        ' screen columns 0 to 2 read MapID columns MX-4 to MX-2, and column 3 reads MapPrev column
        ' 0.
        If ScrollDir = 0 Then
            For J = 0 To LoopHgt
                For I = 0 To LoopWide
                    If I < SecTick Then C = Map(MX + I - SecTick - 1, Pyramid.Y + J, MapID).Chars(0) Else C = Map(I - SecTick, Pyramid.Y + J, MapPrev).Chars(0)
                    TV = (Ts * 2 + (Convert.ToInt32(C) >> 6)) * dTY
                    TY = (Convert.ToInt32(C) And 63) * dTX
                    MapVs(VI) = New CustomVertex.TransformedColoredTextured((I - Ito.X / 20) * TileStrideX, (J - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &HFFFFFF, TY, TV)
                    MapVs(VI + 1) = New CustomVertex.TransformedColoredTextured((I + 1 - Ito.X / 20) * TileStrideX, (J - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &HFFFFFF, TY + dTX, TV)
                    MapVs(VI + 2) = New CustomVertex.TransformedColoredTextured((I - Ito.X / 20) * TileStrideX, (J + 1 - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &HFFFFFF, TY, TV + dTY)
                    MapVs(VI + 3) = New CustomVertex.TransformedColoredTextured((I + 1 - Ito.X / 20) * TileStrideX, (J + 1 - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &HFFFFFF, TY + dTX, TV + dTY)
                    MapVs(VI + 4) = MapVs(VI + 2)
                    MapVs(VI + 5) = MapVs(VI + 1)
                    VI += 6
                Next
            Next
        ElseIf ScrollDir = 1 Then
            For J = 0 To LoopHgt
                For I = 0 To LoopWide
                    If J < SecTick Then C = Map(Pyramid.X + I, MY + J - SecTick - 1, MapID).Chars(0) Else C = Map(Pyramid.X + I, J - SecTick, MapPrev).Chars(0)
                    TV = (Ts * 2 + (Convert.ToInt32(C) >> 6)) * dTY
                    TY = (Convert.ToInt32(C) And 63) * dTX
                    MapVs(VI) = New CustomVertex.TransformedColoredTextured((I - Ito.X / 20) * TileStrideX, (J - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &HFFFFFF, TY, TV)
                    MapVs(VI + 1) = New CustomVertex.TransformedColoredTextured((I + 1 - Ito.X / 20) * TileStrideX, (J - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &HFFFFFF, TY + dTX, TV)
                    MapVs(VI + 2) = New CustomVertex.TransformedColoredTextured((I - Ito.X / 20) * TileStrideX, (J + 1 - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &HFFFFFF, TY, TV + dTY)
                    MapVs(VI + 3) = New CustomVertex.TransformedColoredTextured((I + 1 - Ito.X / 20) * TileStrideX, (J + 1 - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &HFFFFFF, TY + dTX, TV + dTY)
                    MapVs(VI + 4) = MapVs(VI + 2)
                    MapVs(VI + 5) = MapVs(VI + 1)
                    VI += 6
                Next
            Next
        ElseIf ScrollDir = 2 Then
            For J = 0 To LoopHgt
                For I = 0 To LoopWide
                    If I < SCRTLWIDE - SecTick Then C = Map(Pyramid.X + I + SecTick, Pyramid.Y + J, MapPrev).Chars(0) Else C = Map(I + SecTick - SCRTLWIDE + 1, Pyramid.Y + J, MapID).Chars(0)
                    TV = (Ts * 2 + (Convert.ToInt32(C) >> 6)) * dTY
                    TY = (Convert.ToInt32(C) And 63) * dTX
                    MapVs(VI) = New CustomVertex.TransformedColoredTextured((I - Ito.X / 20) * TileStrideX, (J - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &HFFFFFF, TY, TV)
                    MapVs(VI + 1) = New CustomVertex.TransformedColoredTextured((I + 1 - Ito.X / 20) * TileStrideX, (J - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &HFFFFFF, TY + dTX, TV)
                    MapVs(VI + 2) = New CustomVertex.TransformedColoredTextured((I - Ito.X / 20) * TileStrideX, (J + 1 - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &HFFFFFF, TY, TV + dTY)
                    MapVs(VI + 3) = New CustomVertex.TransformedColoredTextured((I + 1 - Ito.X / 20) * TileStrideX, (J + 1 - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &HFFFFFF, TY + dTX, TV + dTY)
                    MapVs(VI + 4) = MapVs(VI + 2)
                    MapVs(VI + 5) = MapVs(VI + 1)
                    VI += 6
                Next
            Next
        ElseIf ScrollDir = 3 Then
            For J = 0 To LoopHgt
                For I = 0 To LoopWide
                    If J < SCRTLHGT - SecTick Then C = Map(Pyramid.X + I, Pyramid.Y + J + SecTick, MapPrev).Chars(0) Else C = Map(Pyramid.X + I, J + SecTick - SCRTLHGT + 1, MapID).Chars(0)
                    TV = (Ts * 2 + (Convert.ToInt32(C) >> 6)) * dTY
                    TY = (Convert.ToInt32(C) And 63) * dTX
                    MapVs(VI) = New CustomVertex.TransformedColoredTextured((I - Ito.X / 20) * TileStrideX, (J - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &HFFFFFF, TY, TV)
                    MapVs(VI + 1) = New CustomVertex.TransformedColoredTextured((I + 1 - Ito.X / 20) * TileStrideX, (J - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &HFFFFFF, TY + dTX, TV)
                    MapVs(VI + 2) = New CustomVertex.TransformedColoredTextured((I - Ito.X / 20) * TileStrideX, (J + 1 - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &HFFFFFF, TY, TV + dTY)
                    MapVs(VI + 3) = New CustomVertex.TransformedColoredTextured((I + 1 - Ito.X / 20) * TileStrideX, (J + 1 - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &HFFFFFF, TY + dTX, TV + dTY)
                    MapVs(VI + 4) = MapVs(VI + 2)
                    MapVs(VI + 5) = MapVs(VI + 1)
                    VI += 6
                Next
            Next
        End If
        MapBfr.Unlock()
    End Sub

    ''' <summary>
    ''' Rebuilds MapBfr from layer MapID alone, with every vertex tinted by SecTick and no Chr(125)
    ''' substitution.
    ''' </summary>
    Private Sub SetupDeathDefaultBuffer()
        Dim C As Char
        Dim VI As Integer
        Dim TV, TY As Single
        Dim I, J, LoopWide, LoopHgt As Integer
        MapVs = MapBfr.Lock(0, 0)
        If Pyramid.Y + SCRTLHGTEX >= MY Then LoopHgt = SCRTLHGTEX Else LoopHgt = SCRTLHGT
        If Pyramid.X + SCRTLWIDEEX >= MX Then LoopWide = SCRTLWIDEEX Else LoopWide = SCRTLWIDE
        For J = 0 To LoopHgt
            For I = 0 To LoopWide
                C = Map(Pyramid.X + I, Pyramid.Y + J, MapID).Chars(0)
                TV = (Ts * 2 + (Convert.ToInt32(C) >> 6)) * dTY
                TY = (Convert.ToInt32(C) And 63) * dTX
                ' 1280 is &H500, so each SecTick step lowers the green byte by 5 while red stays
                ' FF and blue stays 00. SecTick 10 gives &HFFCD00, and SecTick 51 gives &HFF0000.
                ' Past 51 the subtraction borrows from the red byte.
                MapVs(VI) = New CustomVertex.TransformedColoredTextured((I - Ito.X / 20) * TileStrideX, (J - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &HFFFF00 - 1280 * SecTick, TY, TV)
                MapVs(VI + 1) = New CustomVertex.TransformedColoredTextured((I + 1 - Ito.X / 20) * TileStrideX, (J - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &HFFFF00 - 1280 * SecTick, TY + dTX, TV)
                MapVs(VI + 2) = New CustomVertex.TransformedColoredTextured((I - Ito.X / 20) * TileStrideX, (J + 1 - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &HFFFF00 - 1280 * SecTick, TY, TV + dTY)
                MapVs(VI + 3) = New CustomVertex.TransformedColoredTextured((I + 1 - Ito.X / 20) * TileStrideX, (J + 1 - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &HFFFF00 - 1280 * SecTick, TY + dTX, TV + dTY)
                MapVs(VI + 4) = MapVs(VI + 2)
                MapVs(VI + 5) = MapVs(VI + 1)
                VI += 6
            Next
        Next
        MapBfr.Unlock()
    End Sub

    ''' <summary>
    ''' Fills UnderBfr. An MI of -1 writes one full-screen quad of six vertices. Any other MI draws
    ''' that layer's tiles like SetupDefaultBuffer, but all of them use the grey &amp;H808080
    ''' colour.
    ''' </summary>
    Private Sub SetupUnderBuffer(ByVal MI As Integer)
        Dim C As Char
        Dim VI As Integer
        Dim TV, TY As Single
        Dim I, J, LoopWide, LoopHgt As Integer
        MapVs = UnderBfr.Lock(0, 0)
        VI = 0
        If MI = -1 Then
            ' Texture coordinates drift with Tick, by -Tick/512 horizontally and Tick/2048
            ' vertically, so the vertical drift is four times slower. With Tick 256, U runs from
            ' -0.5 to 0.5 and V from 0.125 to 1.125. The quad always spans one texture width and
            ' height, so the image repeats seamlessly only if the sampler wraps coordinates.
            MapVs(0) = New CustomVertex.TransformedColoredTextured(0.0F, 0.0F, 0.0F, 1.0F, &HFFFFFF, (-Tick) / 512.0F, Tick / 2048.0F)
            MapVs(1) = New CustomVertex.TransformedColoredTextured(ScrPxWide, 0.0F, 0.0F, 1.0F, &HFFFFFF, 1.0F - Tick / 512.0F, Tick / 2048.0F)
            MapVs(2) = New CustomVertex.TransformedColoredTextured(0.0F, ScrPxHgt, 0.0F, 1.0F, &HFFFFFF, (-Tick) / 512.0F, 1.0F + Tick / 2048.0F)
            MapVs(3) = New CustomVertex.TransformedColoredTextured(ScrPxWide, ScrPxHgt, 0.0F, 1.0F, &HFFFFFF, 1.0F - Tick / 512.0F, 1.0F + Tick / 2048.0F)
            MapVs(4) = MapVs(2)
            MapVs(5) = MapVs(1)
        Else
            If Pyramid.Y + SCRTLHGTEX >= MY Then LoopHgt = SCRTLHGTEX Else LoopHgt = SCRTLHGT
            If Pyramid.X + SCRTLWIDEEX >= MX Then LoopWide = SCRTLWIDEEX Else LoopWide = SCRTLWIDE
            For J = 0 To LoopHgt
                For I = 0 To LoopWide
                    ' MI must be a valid layer index of Map here.
                    C = Map(Pyramid.X + I, Pyramid.Y + J, MI).Chars(0)
                    TV = (Ts * 2 + (Convert.ToInt32(C) >> 6)) * dTY
                    TY = (Convert.ToInt32(C) And 63) * dTX
                    MapVs(VI) = New CustomVertex.TransformedColoredTextured((I - Ito.X / 20) * TileStrideX, (J - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &H808080, TY, TV)
                    MapVs(VI + 1) = New CustomVertex.TransformedColoredTextured((I + 1 - Ito.X / 20) * TileStrideX, (J - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &H808080, TY + dTX, TV)
                    MapVs(VI + 2) = New CustomVertex.TransformedColoredTextured((I - Ito.X / 20) * TileStrideX, (J + 1 - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &H808080, TY, TV + dTY)
                    MapVs(VI + 3) = New CustomVertex.TransformedColoredTextured((I + 1 - Ito.X / 20) * TileStrideX, (J + 1 - Ito.Y / 20) * TileStrideY, 0.0F, 1.0F, &H808080, TY + dTX, TV + dTY)
                    MapVs(VI + 4) = MapVs(VI + 2)
                    MapVs(VI + 5) = MapVs(VI + 1)
                    VI += 6
                Next
            Next
        End If
        UnderBfr.Unlock()
    End Sub

End Class
