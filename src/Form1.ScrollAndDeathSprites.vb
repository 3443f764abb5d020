' Fills the sprite vertex buffer SpriteBfr with screen-space textured quads for one frame. One
' method builds the player quad alone during a scroll; the other builds lifts, bullets, the
' player, Darksiders and stars for the death sequence. Each method locks the buffer and writes
' quads of six vertices into MapVs from index 0. It then stores the vertex count in SpriteVertices
' and unlocks. All positions use one mapping: the offset from Ito, scaled by TileStride/20, minus
' Pyramid times the tile stride. Texture coordinates pick a cell of one shared sheet, with the
' column taken from a per-sprite value such as SDir, Element or Drxn.
Imports Microsoft.DirectX.Direct3D

Partial Public Class Form1
    Inherits System.Windows.Forms.Form



    'The "hook" to the Darksiders array is there to hijack colours for bullets.

   


    Private Sub SetupScrollSpriteBuffer()
        'This sub is used for calculating vertices and drawing the sprite buffer in a scroll occupying a full map.

        MapVs = SpriteBfr.Lock(0, 0)
        ' i is the next free index in MapVs; VB starts a local Integer at 0, so the single quad
        ' lands at indices 0 to 5.
        Dim i As Integer
        ' Only the Pyramid term differs between cases: SecTick shifts the quad by that many tile
        ' strides, added for 0 and 1 and subtracted for 2 and 3. E.g. with TileStrideX 32, Self.X
        ' - Ito.X 40, Pyramid.X 2 and SecTick 1, case 0 gives x = 40*32/20 - (2-1)*32 = 32, while
        ' case 2 gives 64 - 3*32 = -32. Any other ScrollDir writes nothing and leaves
        ' SpriteVertices at 0.
        Select Case ScrollDir
            ' Vertex 0 is the top-left corner. The quad spans 16 world units, which is 16/20 of a
            ' tile stride. Its texture cell is column SDir of 16 across the top eighth of the
            ' sheet.
            Case 0 'Scroll left: Self's screen position constant, scroll position changes: (draws nonstop, nonscroll-sprite centred in the screen)
                '16x16 SDir sprite for Self...
                MapVs(i) = New CustomVertex.TransformedColoredTextured( _
                (Self.X - Ito.X) * TileStrideX / 20 - (Pyramid.X - SecTick) * TileStrideX, _
                (Self.Y - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
                0, 1, &HFFFFFF, _
                SDir / 16, 0.0)
                ' Top-right corner: x grows by 16 units and u by one sixteenth.
                MapVs(i + 1) = New CustomVertex.TransformedColoredTextured( _
                (Self.X + 16 - Ito.X) * TileStrideX / 20 - (Pyramid.X - SecTick) * TileStrideX, _
                (Self.Y - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
                0, 1, &HFFFFFF, _
                (SDir + 1) / 16, 0)
                ' Bottom-left corner: y grows by 16 units and v reaches 0.125.
                MapVs(i + 2) = New CustomVertex.TransformedColoredTextured( _
                (Self.X - Ito.X) * TileStrideX / 20 - (Pyramid.X - SecTick) * TileStrideX, _
                (Self.Y + 16 - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
                0, 1, &HFFFFFF, _
                SDir / 16, 0.125)
                ' Bottom-right corner, pairing the far x with the far y.
                MapVs(i + 3) = New CustomVertex.TransformedColoredTextured( _
                (Self.X + 16 - Ito.X) * TileStrideX / 20 - (Pyramid.X - SecTick) * TileStrideX, _
                (Self.Y + 16 - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
                0, 1, &HFFFFFF, _
                (SDir + 1) / 16, 0.125)
                ' Repeating corners 2 and 1 makes the second triangle (3, 2, 1) share the 1-2
                ' diagonal with the first (0, 1, 2), so the six vertices cover the whole square.
                MapVs(i + 4) = MapVs(i + 2)
                MapVs(i + 5) = MapVs(i + 1)
                i += 6
            ' Same quad as case 0, with the scroll term moved to y as Pyramid.Y - SecTick.
            Case 1  'Scroll up: Self's screen position constant, scroll position changes:
                MapVs(i) = New CustomVertex.TransformedColoredTextured( _
                (Self.X - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
                (Self.Y - Ito.Y) * TileStrideY / 20 - (Pyramid.Y - SecTick) * TileStrideY, _
                0, 1, &HFFFFFF, _
                SDir / 16, 0.0)
                MapVs(i + 1) = New CustomVertex.TransformedColoredTextured( _
                (Self.X + 16 - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
                (Self.Y - Ito.Y) * TileStrideY / 20 - (Pyramid.Y - SecTick) * TileStrideY, _
                0, 1, &HFFFFFF, _
                (SDir + 1) / 16, 0)
                MapVs(i + 2) = New CustomVertex.TransformedColoredTextured( _
                (Self.X - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
                (Self.Y + 16 - Ito.Y) * TileStrideY / 20 - (Pyramid.Y - SecTick) * TileStrideY, _
                0, 1, &HFFFFFF, _
                SDir / 16, 0.125)
                MapVs(i + 3) = New CustomVertex.TransformedColoredTextured( _
                (Self.X + 16 - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
                (Self.Y + 16 - Ito.Y) * TileStrideY / 20 - (Pyramid.Y - SecTick) * TileStrideY, _
                0, 1, &HFFFFFF, _
                (SDir + 1) / 16, 0.125)
                MapVs(i + 4) = MapVs(i + 2)
                MapVs(i + 5) = MapVs(i + 1)
                i += 6
            ' Subtracting Pyramid.X + SecTick moves the quad the opposite way to case 0 by SecTick
            ' strides.
            Case 2  'Scroll right: 
                MapVs(i) = New CustomVertex.TransformedColoredTextured( _
                (Self.X - Ito.X) * TileStrideX / 20 - (Pyramid.X + SecTick) * TileStrideX, _
                (Self.Y - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
                0, 1, &HFFFFFF, _
                SDir / 16, 0.0)
                MapVs(i + 1) = New CustomVertex.TransformedColoredTextured( _
                (Self.X + 16 - Ito.X) * TileStrideX / 20 - (Pyramid.X + SecTick) * TileStrideX, _
                (Self.Y - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
                0, 1, &HFFFFFF, _
                (SDir + 1) / 16, 0)
                MapVs(i + 2) = New CustomVertex.TransformedColoredTextured( _
                (Self.X - Ito.X) * TileStrideX / 20 - (Pyramid.X + SecTick) * TileStrideX, _
                (Self.Y + 16 - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
                0, 1, &HFFFFFF, _
                SDir / 16, 0.125)
                MapVs(i + 3) = New CustomVertex.TransformedColoredTextured( _
                (Self.X + 16 - Ito.X) * TileStrideX / 20 - (Pyramid.X + SecTick) * TileStrideX, _
                (Self.Y + 16 - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
                0, 1, &HFFFFFF, _
                (SDir + 1) / 16, 0.125)
                MapVs(i + 4) = MapVs(i + 2)
                MapVs(i + 5) = MapVs(i + 1)
                i += 6
            ' Mirror of case 1: SecTick is added to Pyramid.Y, so the quad moves the opposite way
            ' on y.
            Case 3 'Scroll down:
                MapVs(i) = New CustomVertex.TransformedColoredTextured( _
                (Self.X - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
                (Self.Y - Ito.Y) * TileStrideY / 20 - (Pyramid.Y + SecTick) * TileStrideY, _
                0, 1, &HFFFFFF, _
                SDir / 16, 0.0)
                MapVs(i + 1) = New CustomVertex.TransformedColoredTextured( _
                (Self.X + 16 - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
                (Self.Y - Ito.Y) * TileStrideY / 20 - (Pyramid.Y + SecTick) * TileStrideY, _
                0, 1, &HFFFFFF, _
                (SDir + 1) / 16, 0)
                MapVs(i + 2) = New CustomVertex.TransformedColoredTextured( _
                (Self.X - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
                (Self.Y + 16 - Ito.Y) * TileStrideY / 20 - (Pyramid.Y + SecTick) * TileStrideY, _
                0, 1, &HFFFFFF, _
                SDir / 16, 0.125)
                MapVs(i + 3) = New CustomVertex.TransformedColoredTextured( _
                (Self.X + 16 - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
                (Self.Y + 16 - Ito.Y) * TileStrideY / 20 - (Pyramid.Y + SecTick) * TileStrideY, _
                0, 1, &HFFFFFF, _
                (SDir + 1) / 16, 0.125)
                MapVs(i + 4) = MapVs(i + 2)
                MapVs(i + 5) = MapVs(i + 1)
                i += 6
        End Select
        ' Six when a case matched, otherwise zero.
        SpriteVertices = i
        ' A Direct3D vertex buffer has to be unlocked before it can be drawn from.
        SpriteBfr.Unlock()
    End Sub
    ''' <summary>
    ''' Writes the buffer in this order: every lift twice, active bullets, the player, the
    ''' Darksiders for this map and, while StarTimer runs, the stars, all without a scroll offset.
    ''' Every vertex gets colour &amp;HFFFFFF - 5 * SecTick, so the value falls as SecTick grows.
    ''' E.g. SecTick 10 gives &amp;HFFFFCD, which changes only the lowest byte until 5 * SecTick
    ''' passes 255 and borrows from the next byte. SpriteBfr must hold 12 vertices per lift, 6 for
    ''' the player, and 6 per active bullet, active Darksider and star.
    ''' </summary>
    Private Sub SetupDeathSpriteBuffer()
        'This sub is used for calculating vertices and drawing the sprite buffer in its death scroll.
        MapVs = SpriteBfr.Lock(0, 0)

        ' i counts vertices written; j walks each source array in turn and is reused by every loop
        ' below.
        Dim i As Integer, j As Integer
        ' The bound is inclusive, so LIFTSMAX + 1 lifts are drawn, with no Activated check. Lift
        ' quads are 20 units, a full tile stride, and use column SDir in the texture band from 3/8
        ' to 4/8.
        For j = 0 To LIFTSMAX
            MapVs(i) = New CustomVertex.TransformedColoredTextured( _
            (Skilift(j).X - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
            (Skilift(j).Y - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
            0, 1, &HFFFFFF - 5 * SecTick, _
            SDir / 16, 3 / 8)
            MapVs(i + 1) = New CustomVertex.TransformedColoredTextured( _
           (Skilift(j).X + 20 - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
            (Skilift(j).Y - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
            0, 1, &HFFFFFF - 5 * SecTick, _
            (SDir + 1) / 16, 3 / 8)
            MapVs(i + 2) = New CustomVertex.TransformedColoredTextured( _
            (Skilift(j).X - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
            (Skilift(j).Y + 20 - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
            0, 1, &HFFFFFF - 5 * SecTick, _
            SDir / 16, 4 / 8)
            MapVs(i + 3) = New CustomVertex.TransformedColoredTextured( _
           (Skilift(j).X + 20 - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
            (Skilift(j).Y + 20 - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
            0, 1, &HFFFFFF - 5 * SecTick, _
            (SDir + 1) / 16, 4 / 8)
            MapVs(i + 4) = MapVs(i + 2)
            MapVs(i + 5) = MapVs(i + 1)
            '6 CustomVertices for a 1x1 tile
            i += 6
        Next
        ' A second quad at each lift position, written after all the first ones. Its texture cell
        ' is one sixteenth wide starting 6/8 across, and one eighth tall at row BeastSet; e.g.
        ' BeastSet 2 gives v from 0.25 to 0.375.
        For j = 0 To LIFTSMAX
            MapVs(i) = New CustomVertex.TransformedColoredTextured( _
            (Skilift(j).X - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
            (Skilift(j).Y - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
            0, 1, &HFFFFFF - 5 * SecTick, _
            6 / 8, BeastSet / 8)
            MapVs(i + 1) = New CustomVertex.TransformedColoredTextured( _
           (Skilift(j).X + 20 - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
            (Skilift(j).Y - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
            0, 1, &HFFFFFF - 5 * SecTick, _
           6.5 / 8, BeastSet / 8)
            MapVs(i + 2) = New CustomVertex.TransformedColoredTextured( _
            (Skilift(j).X - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
            (Skilift(j).Y + 20 - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
            0, 1, &HFFFFFF - 5 * SecTick, _
            6 / 8, (BeastSet + 1) / 8)
            MapVs(i + 3) = New CustomVertex.TransformedColoredTextured( _
           (Skilift(j).X + 20 - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
            (Skilift(j).Y + 20 - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
            0, 1, &HFFFFFF - 5 * SecTick, _
            6.5 / 8, (BeastSet + 1) / 8)
            MapVs(i + 4) = MapVs(i + 2)
            MapVs(i + 5) = MapVs(i + 1)
            '6 CustomVertices for a 1x1 tile
            i += 6
        Next
        ' Only activated bullets get a quad, so the vertex count varies with them. A bullet is 16
        ' units square and takes column Element of the bottom band, v from 14/16 to 1.
        For j = 0 To BULLETSMAX
            If Bullets(j).Activated Then
                MapVs(i) = New CustomVertex.TransformedColoredTextured( _
                (Bullets(j).X - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
                (Bullets(j).Y - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
                0, 1, &HFFFFFF - 5 * SecTick, _
                Bullets(j).Element / 16, 14 / 16)
                MapVs(i + 1) = New CustomVertex.TransformedColoredTextured( _
               (Bullets(j).X + 16 - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
                (Bullets(j).Y - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
                0, 1, &HFFFFFF - 5 * SecTick, _
                (Bullets(j).Element + 1) / 16, 14 / 16)
                MapVs(i + 2) = New CustomVertex.TransformedColoredTextured( _
                (Bullets(j).X - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
                 (Bullets(j).Y + 16 - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
                0, 1, &HFFFFFF - 5 * SecTick, _
                Bullets(j).Element / 16, 16 / 16)
                MapVs(i + 3) = New CustomVertex.TransformedColoredTextured( _
               (Bullets(j).X + 16 - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
                (Bullets(j).Y + 16 - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
                0, 1, &HFFFFFF - 5 * SecTick, _
                (Bullets(j).Element + 1) / 16, 16 / 16)
                MapVs(i + 4) = MapVs(i + 2)
                MapVs(i + 5) = MapVs(i + 1)
                '6 CustomVertices for a 1x1 tile
                i += 6
            End If
        Next
        ' The player quad has the same 16-unit shape and SDir cell as in the scroll buffer, but no
        ' SecTick scroll term; in this method SecTick only drives the colour.
        MapVs(i) = New CustomVertex.TransformedColoredTextured( _
                (Self.X - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
            (Self.Y - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
            0, 1, &HFFFFFF - 5 * SecTick, _
            SDir / 16, 0.0)
        MapVs(i + 1) = New CustomVertex.TransformedColoredTextured( _
                (Self.X + 16 - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
            (Self.Y - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
                0, 1, &HFFFFFF - 5 * SecTick, _
            (SDir + 1) / 16, 0)
        MapVs(i + 2) = New CustomVertex.TransformedColoredTextured( _
            (Self.X - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
            (Self.Y + 16 - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
            0, 1, &HFFFFFF - 5 * SecTick, _
            SDir / 16, 0.125)
        MapVs(i + 3) = New CustomVertex.TransformedColoredTextured( _
            (Self.X + 16 - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
            (Self.Y + 16 - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
            0, 1, &HFFFFFF - 5 * SecTick, _
            (SDir + 1) / 16, 0.125)
        MapVs(i + 4) = MapVs(i + 2)
        MapVs(i + 5) = MapVs(i + 1)
        i += 6

        ' DarksideRange ends as the number of Darksider entries scanned, active or not, and stays
        ' 0 when there is no hook.
        DarksideRange = 0
        ' A hook of -1 or less means there is no start index, so no Darksiders are drawn.
        If DarksideIndexHook > -1 Then
            j = DarksideIndexHook
            ' Scanning runs upward from the hook and stops at the first entry whose MI exceeds
            ' MapID, so only the run of entries right after the hook with MI not above MapID is
            ' drawn. The bound test comes first, so OrElse never reads Darksiders past
            ' DARKSIDERMAX.
            Do Until j > DARKSIDERMAX OrElse Darksiders(j).MI > MapID
                If Darksiders(j).Activated Then
                    ' Darksider quads are 20 units square but take a texture cell two sixteenths
                    ' tall (v from 2/16 to 4/16) in column Drxn.
                    MapVs(i) = New CustomVertex.TransformedColoredTextured( _
                (Darksiders(j).X - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
               (Darksiders(j).Y - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
               0, 1, &HFFFFFF - 5 * SecTick, _
               Darksiders(j).Drxn / 16, 2 / 16)
                    MapVs(i + 1) = New CustomVertex.TransformedColoredTextured( _
                   (Darksiders(j).X + 20 - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
                    (Darksiders(j).Y - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
                    0, 1, &HFFFFFF - 5 * SecTick, _
                    (Darksiders(j).Drxn + 1) / 16, 2 / 16)
                    MapVs(i + 2) = New CustomVertex.TransformedColoredTextured( _
                    (Darksiders(j).X - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
                     (Darksiders(j).Y + 20 - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
                    0, 1, &HFFFFFF - 5 * SecTick, _
                    Darksiders(j).Drxn / 16, 4 / 16)
                    MapVs(i + 3) = New CustomVertex.TransformedColoredTextured( _
                   (Darksiders(j).X + 20 - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
                    (Darksiders(j).Y + 20 - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
                    0, 1, &HFFFFFF - 5 * SecTick, _
                    (Darksiders(j).Drxn + 1) / 16, 4 / 16)
                    MapVs(i + 4) = MapVs(i + 2)
                    MapVs(i + 5) = MapVs(i + 1)
                    '6 CustomVertices for a 1x1 tile
                    i += 6
                End If
                ' j and DarksideRange advance together for active and inactive entries alike.
                j += 1
                DarksideRange += 1
            Loop
        End If

        ' Stars are drawn only while StarTimer is above zero, and then all STARSMAX + 1 of them
        ' with no Activated check.
        If StarTimer > 0 Then
            For j = 0 To STARSMAX
                ' Each star is a square rotated by SAng(j) about its centre (X + 14, Y + 14), with
                ' every corner 14 units from the centre. At angle 0 the corners are right (0),
                ' below (1), above (2) and left (3). So 1 and 2 are opposite, as in the other
                ' quads, and the shared diagonal still splits the square. The side is 14 * sqrt 2,
                ' about 19.8 units.
                MapVs(i) = New CustomVertex.TransformedColoredTextured( _
                    (StarSplash(j).X + 14 + 14 * Math.Cos(SAng(j)) - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
                   (StarSplash(j).Y + 14 - 14 * Math.Sin(SAng(j)) - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
                   0, 1, &HFFFFFF - 5 * SecTick, _
                   1 / 16, 8 / 16)
                ' Corner 1 sits a quarter turn from corner 0 and takes the top-right texel of the
                ' cell, u 2/16.
                MapVs(i + 1) = New CustomVertex.TransformedColoredTextured( _
                    (StarSplash(j).X + 14 + 14 * Math.Sin(SAng(j)) - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
                    (StarSplash(j).Y + 14 + 14 * Math.Cos(SAng(j)) - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
                    0, 1, &HFFFFFF - 5 * SecTick, _
                    2 / 16, 8 / 16)
                ' Corner 2 is opposite corner 1 and maps to the bottom-left texel, v 10/16.
                MapVs(i + 2) = New CustomVertex.TransformedColoredTextured( _
                    (StarSplash(j).X + 14 - 14 * Math.Sin(SAng(j)) - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
                    (StarSplash(j).Y + 14 - 14 * Math.Cos(SAng(j)) - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
                    0, 1, &HFFFFFF - 5 * SecTick, _
                    1 / 16, 10 / 16)
                ' Corner 3 is opposite corner 0, completing the rotated square with the
                ' bottom-right texel.
                MapVs(i + 3) = New CustomVertex.TransformedColoredTextured( _
                    (StarSplash(j).X + 14 - 14 * Math.Cos(SAng(j)) - Ito.X) * TileStrideX / 20 - Pyramid.X * TileStrideX, _
                    (StarSplash(j).Y + 14 + 14 * Math.Sin(SAng(j)) - Ito.Y) * TileStrideY / 20 - Pyramid.Y * TileStrideY, _
                    0, 1, &HFFFFFF - 5 * SecTick, _
                    2 / 16, 10 / 16)
                MapVs(i + 4) = MapVs(i + 2)
                MapVs(i + 5) = MapVs(i + 1)
                '6 CustomVertices for a 1x1 tile
                i += 6
            Next
        End If
        ' Total vertices written this frame; e.g. with LIFTSMAX 1, two active bullets, one active
        ' Darksider and no stars: 24 + 12 + 6 + 6 = 48.
        SpriteVertices = i
        ' Unlocking releases the buffer so it can be drawn from.
        SpriteBfr.Unlock()
    End Sub

  
End Class
