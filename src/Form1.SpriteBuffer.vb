' Rebuilds the sprite vertex buffer: it locks SpriteBfr, writes one textured quad per visible
' object into MapVs, then unlocks it. Every quad is six pre-transformed vertices forming two
' triangles that share a diagonal. All quads use the same world-to-screen formula and take their
' texture from sub-rectangles of one atlas. Quads are written in a fixed order: ski lifts, beasts,
' active bullets, the player, darksiders, star splashes, then explosions. The running index ends
' up in SpriteVertices, and the darksider scan also leaves its count in DarksideRange.
Imports Microsoft.DirectX.Direct3D

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads the current state of Skilift, Beasts, Bullets, Self, Darksiders, StarSplash and
    ''' Explosions. Nothing here checks the length of MapVs, so SpriteBfr must hold the largest
    ''' possible total: six vertices for every lift, beast, bullet and star slot, six for the player
    ''' and each darksider, and up to eighteen per explosion.
    ''' </summary>
    Private Sub SetupSpriteBuffer()


        ' Lock hands back the writable vertex array starting at offset 0. Every assignment below
        ' goes into that array, and the Unlock at the end must come after the last write.
        MapVs = SpriteBfr.Lock(0, LockFlags.None)

        ' v is the next free vertex slot. Each quad fills v to v+5 and then advances it by six.
        Dim q As Integer, v As Integer = 0
        ' Every lift slot from 0 to LIFTSMAX is written, with no activity test. Each lift is 20
        ' world units square, and all lifts share the atlas column picked by SDir, in the row band
        ' 0.375 to 0.5.
        For q = 0 To LIFTSMAX

            ' Screen position is (world - Ito) * stride / 20 minus whole tiles of Pyramid. For
            ' example, X=130, Ito.X=100, TileStrideX=32 and Pyramid.X=1 give 30*32/20 - 32 = 16
            ' pixels. Depth is 0 and rhw is 1 because the vertices are already in screen space.
            MapVs(v) = New CustomVertex.TransformedColoredTextured(
            ((Skilift(q).X - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
            ((Skilift(q).Y - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
            1, &HFFFFFFFF, (SDir) / 16, 0.375)

            MapVs(v + 1) = New CustomVertex.TransformedColoredTextured(
            ((Skilift(q).X + 20 - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
            ((Skilift(q).Y - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
            1, &HFFFFFF, (SDir + 1) / 16, 0.375)

            MapVs(v + 2) = New CustomVertex.TransformedColoredTextured(
            ((Skilift(q).X - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
            ((Skilift(q).Y + 20 - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
            1, &HFFFFFF, (SDir) / 16, 0.5)

            MapVs(v + 3) = New CustomVertex.TransformedColoredTextured(
            ((Skilift(q).X + 20 - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
            ((Skilift(q).Y + 20 - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
            1, &HFFFFFF, (SDir + 1) / 16, 0.5)

            ' The second triangle reuses corners 2 and 1, so triangles 0-1-2 and 3-2-1 together
            ' cover the quad. Every quad below closes the same way.
            MapVs(v + 4) = MapVs(v + 2)
            MapVs(v + 5) = MapVs(v + 1)
            v += 6
        Next q

        ' Beasts are also written for every slot. Their atlas column is fixed at u 0.75 to 0.8125,
        ' and BeastSet picks an eighth-height row; for example, BeastSet 3 maps to v 0.375 to 0.5.
        For q = 0 To BEASTSMAX

            MapVs(v) = New CustomVertex.TransformedColoredTextured(
            ((Beasts(q).X - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
            ((Beasts(q).Y - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
            1, &HFFFFFFFF, 0.75, (BeastSet) / 8)

            MapVs(v + 1) = New CustomVertex.TransformedColoredTextured(
            ((Beasts(q).X + 20 - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
            ((Beasts(q).Y - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
            1, &HFFFFFF, 0.8125, (BeastSet) / 8)

            MapVs(v + 2) = New CustomVertex.TransformedColoredTextured(
            ((Beasts(q).X - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
            ((Beasts(q).Y + 20 - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
            1, &HFFFFFF, 0.75, (BeastSet + 1) / 8)

            MapVs(v + 3) = New CustomVertex.TransformedColoredTextured(
            ((Beasts(q).X + 20 - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
            ((Beasts(q).Y + 20 - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
            1, &HFFFFFF, 0.8125, (BeastSet + 1) / 8)

            MapVs(v + 4) = MapVs(v + 2)
            MapVs(v + 5) = MapVs(v + 1)
            v += 6
        Next q

        ' Only bullets with Activated set add vertices, so inactive slots leave no gap in MapVs.
        ' Bullets are 16 units square, use the column Element/16, and use the bottom row from
        ' 0.875 to 1.
        For q = 0 To BULLETSMAX
            If Bullets(q).Activated = True Then
                MapVs(v) = New CustomVertex.TransformedColoredTextured(
            ((Bullets(q).X - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
            ((Bullets(q).Y - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
            1, &HFFFFFF, Bullets(q).Element / 16, 0.875)

                MapVs(v + 1) = New CustomVertex.TransformedColoredTextured(
            ((Bullets(q).X + 16 - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
            ((Bullets(q).Y - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
            1, &HFFFFFF, (Bullets(q).Element + 1) / 16, 0.875)

                MapVs(v + 2) = New CustomVertex.TransformedColoredTextured(
            ((Bullets(q).X - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
            ((Bullets(q).Y + 16 - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
            1, &HFFFFFF, (Bullets(q).Element) / 16, 1)

                MapVs(v + 3) = New CustomVertex.TransformedColoredTextured(
            ((Bullets(q).X + 16 - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
            ((Bullets(q).Y + 16 - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
            1, &HFFFFFF, (Bullets(q).Element + 1) / 16, 1)

                MapVs(v + 4) = MapVs(v + 2)
                MapVs(v + 5) = MapVs(v + 1)
                v += 6
            End If
        Next q

        ' The player quad is always written. It is 16 units square, in column SDir/16 of the top
        ' row from 0 to 0.125.
        MapVs(v) = New CustomVertex.TransformedColoredTextured(
            ((Self.X - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
            ((Self.Y - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
            1, &HFFFFFF, SDir / 16, 0)

        MapVs(v + 1) = New CustomVertex.TransformedColoredTextured(
            ((Self.X + 16 - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
            ((Self.Y - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
            1, &HFFFFFF, (SDir + 1) / 16, 0)

        MapVs(v + 2) = New CustomVertex.TransformedColoredTextured(
            ((Self.X - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
            ((Self.Y + 16 - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
            1, &HFFFFFF, SDir / 16, 0.125)

        MapVs(v + 3) = New CustomVertex.TransformedColoredTextured(
            ((Self.X + 16 - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
            ((Self.Y + 16 - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
            1, &HFFFFFF, (SDir + 1) / 16, 0.125)

        MapVs(v + 4) = MapVs(v + 2)
        MapVs(v + 5) = MapVs(v + 1)
        v += 6


        ' DarksideRange is reset first, so it stays 0 when DarksideIndexHook is -1 and no
        ' darksiders are scanned.
        DarksideRange = 0
        If (DarksideIndexHook > -1) Then
            q = DarksideIndexHook
            ' The scan starts at the hook. It stops at the first entry whose MI exceeds MapID, or
            ' after DARKSIDERMAX, so only the contiguous run from the hook is visited.
            Do While (q <= DARKSIDERMAX) AndAlso (Darksiders(q).MI <= MapID)
                ' Inactive entries are still counted in DarksideRange but add no quad. For
                ' example, with hook 5, entries 5 to 8 qualifying and entry 6 inactive,
                ' DarksideRange becomes 4 and three quads are written.
                If Darksiders(q).Activated Then
                    MapVs(v) = New CustomVertex.TransformedColoredTextured(
        ((Darksiders(q).X - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
        ((Darksiders(q).Y - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
        1, &HFFFFFF, Darksiders(q).Drxn / 16, 0.125)

                    MapVs(v + 1) = New CustomVertex.TransformedColoredTextured(
        ((Darksiders(q).X + 20 - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
        ((Darksiders(q).Y - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
        1, &HFFFFFF, (Darksiders(q).Drxn + 1) / 16, 0.125)

                    MapVs(v + 2) = New CustomVertex.TransformedColoredTextured(
        ((Darksiders(q).X - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
        ((Darksiders(q).Y + 20 - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
        1, &HFFFFFF, Darksiders(q).Drxn / 16, 0.25)

                    MapVs(v + 3) = New CustomVertex.TransformedColoredTextured(
        ((Darksiders(q).X + 20 - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
        ((Darksiders(q).Y + 20 - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
        1, &HFFFFFF, (Darksiders(q).Drxn + 1) / 16, 0.25)

                    MapVs(v + 4) = MapVs(v + 2)
                    MapVs(v + 5) = MapVs(v + 1)
                    v += 6
                End If
                q += 1
                DarksideRange += 1
            Loop
        End If


        ' Star splashes are written only while StarTimer is positive, and then every slot up to
        ' STARSMAX is written.
        If StarTimer > 0 Then
            For q = 0 To STARSMAX
                ' The four corners sit at radius 14 around the point (X+14, Y+14), a quarter turn
                ' apart and rotated by SAng(q). At SAng 0 the offsets are v0 (+14,0), v1 (0,+14),
                ' v2 (0,-14) and v3 (-14,0), a diamond with sides of about 19.8 units. Corners 1
                ' and 2 are opposite each other, so triangles 0-1-2 and 3-2-1 still cover the
                ' shape.
                MapVs(v) = New CustomVertex.TransformedColoredTextured(
            ((StarSplash(q).X + 14 + 14 * Math.Cos(SAng(q)) - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
            ((StarSplash(q).Y + 14 - 14 * Math.Sin(SAng(q)) - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
            1, &HFFFFFF, 0.0625, 0.5)

                MapVs(v + 1) = New CustomVertex.TransformedColoredTextured(
            ((StarSplash(q).X + 14 + 14 * Math.Sin(SAng(q)) - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
            ((StarSplash(q).Y + 14 + 14 * Math.Cos(SAng(q)) - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
            1, &HFFFFFF, 0.125, 0.5)

                MapVs(v + 2) = New CustomVertex.TransformedColoredTextured(
            ((StarSplash(q).X + 14 - 14 * Math.Sin(SAng(q)) - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
            ((StarSplash(q).Y + 14 - 14 * Math.Cos(SAng(q)) - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
            1, &HFFFFFF, 0.0625, 0.625)

                MapVs(v + 3) = New CustomVertex.TransformedColoredTextured(
            ((StarSplash(q).X + 14 - 14 * Math.Cos(SAng(q)) - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
            ((StarSplash(q).Y + 14 + 14 * Math.Sin(SAng(q)) - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
            1, &HFFFFFF, 0.125, 0.625)

                MapVs(v + 4) = MapVs(v + 2)
                MapVs(v + 5) = MapVs(v + 1)
                v += 6
            Next q
        End If

        ' Each explosion with a positive frame adds up to three overlapping 32-unit quads, each in
        ' its own frame window and at its own offset. All three use atlas column 0.25 to 0.3125,
        ' and frame 0 writes nothing.
        For q = 0 To EXPLOSIONSMAX
            If ExplosionFrame(q) > 0 Then
                ' The first layer is drawn for frames 1 to 23 at offset (+20, 0).
                If ExplosionFrame(q) < 24 Then
                    ' The row is (frame \ 4) / 8. Integer division \ binds tighter than +, so the
                    ' bottom edge is (1 + frame\4)/8. For frame 10, 10\4 = 2, so this layer spans
                    ' v 0.25 to 0.375, the second layer 0.375 to 0.5, and the third 0.5 to 0.625.
                    MapVs(v) = New CustomVertex.TransformedColoredTextured(
        ((Explosions(q).X + 20 - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
        ((Explosions(q).Y - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
        1, &HFFFFFF, 0.25, (ExplosionFrame(q) \ 4) / 8)

                    MapVs(v + 1) = New CustomVertex.TransformedColoredTextured(
                    ((Explosions(q).X + 20 + 32 - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
        ((Explosions(q).Y - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
        1, &HFFFFFF, 0.3125, (ExplosionFrame(q) \ 4) / 8)

                    MapVs(v + 2) = New CustomVertex.TransformedColoredTextured(
        ((Explosions(q).X + 20 - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
        ((Explosions(q).Y + 32 - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
        1, &HFFFFFF, 0.25, (1 + ExplosionFrame(q) \ 4) / 8)

                    MapVs(v + 3) = New CustomVertex.TransformedColoredTextured(
                    ((Explosions(q).X + 20 + 32 - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
        ((Explosions(q).Y + 32 - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
        1, &HFFFFFF, 0.3125, (1 + ExplosionFrame(q) \ 4) / 8)

                    MapVs(v + 4) = MapVs(v + 2)
                    MapVs(v + 5) = MapVs(v + 1)
                    v += 6

                End If
                ' The second layer covers frames 5 to 27 at offset (+10, +20), using a row one
                ' step further down the atlas than the first layer.
                If (ExplosionFrame(q) < 28) AndAlso (ExplosionFrame(q) > 4) Then
                    MapVs(v) = New CustomVertex.TransformedColoredTextured(
        ((Explosions(q).X + 10 - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
        ((Explosions(q).Y + 20 - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
        1, &HFFFFFF, 0.25, (1 + ExplosionFrame(q) \ 4) / 8)

                    MapVs(v + 1) = New CustomVertex.TransformedColoredTextured(
                    ((Explosions(q).X + 10 + 32 - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
        ((Explosions(q).Y + 20 - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
        1, &HFFFFFF, 0.3125, (1 + ExplosionFrame(q) \ 4) / 8)

                    MapVs(v + 2) = New CustomVertex.TransformedColoredTextured(
        ((Explosions(q).X + 10 - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
        ((Explosions(q).Y + 20 + 32 - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
        1, &HFFFFFF, 0.25, (2 + ExplosionFrame(q) \ 4) / 8)

                    MapVs(v + 3) = New CustomVertex.TransformedColoredTextured(
                    ((Explosions(q).X + 10 + 32 - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
        ((Explosions(q).Y + 20 + 32 - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
        1, &HFFFFFF, 0.3125, (2 + ExplosionFrame(q) \ 4) / 8)

                    MapVs(v + 4) = MapVs(v + 2)
                    MapVs(v + 5) = MapVs(v + 1)
                    v += 6
                End If
                ' The third layer appears for any frame above 8 at offset (0, +10), two rows below
                ' the first layer. This test sets no upper frame bound.
                If ExplosionFrame(q) > 8 Then
                    MapVs(v) = New CustomVertex.TransformedColoredTextured(
        ((Explosions(q).X - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
        ((Explosions(q).Y + 10 - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
        1, &HFFFFFF, 0.25, (2 + ExplosionFrame(q) \ 4) / 8)

                    MapVs(v + 1) = New CustomVertex.TransformedColoredTextured(
                    ((Explosions(q).X + 32 - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
        ((Explosions(q).Y + 10 - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
        1, &HFFFFFF, 0.3125, (2 + ExplosionFrame(q) \ 4) / 8)

                    MapVs(v + 2) = New CustomVertex.TransformedColoredTextured(
        ((Explosions(q).X - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
        ((Explosions(q).Y + 10 + 32 - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
        1, &HFFFFFF, 0.25, (3 + ExplosionFrame(q) \ 4) / 8)

                    MapVs(v + 3) = New CustomVertex.TransformedColoredTextured(
                    ((Explosions(q).X + 32 - Ito.X) * TileStrideX / 20) - (Pyramid.X * TileStrideX),
        ((Explosions(q).Y + 10 + 32 - Ito.Y) * TileStrideY / 20) - (Pyramid.Y * TileStrideY), 0,
        1, &HFFFFFF, 0.3125, (3 + ExplosionFrame(q) \ 4) / 8)

                    MapVs(v + 4) = MapVs(v + 2)
                    MapVs(v + 5) = MapVs(v + 1)
                    v += 6
                End If
            End If
        Next q

        ' SpriteVertices records how many vertices were written. That is six per quad, so
        ' SpriteVertices / 3 triangles.
        SpriteVertices = v

        ' Unlock releases the buffer after the last write to MapVs.
        SpriteBfr.Unlock()

    End Sub

End Class
