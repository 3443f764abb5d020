''' <summary>
''' Play in a test run on the blank map 0. The player starts at (1168, 876), on tiles 58 and 59 of
''' rows 43 and 44; a test sets the cells it needs.
''' </summary>
Public Class PlayTests
    ''' <summary>Puts Cell on tiles 58 and 59 of row 44 and has the player walk right onto them.</summary>
    Private Shared Sub WalkOnto(ByVal G As Game, ByVal Cell As String, Optional ByVal MapID As Integer = 0)
        ' Both tiles of row 44 are set, so the player's 16-pixel box meets Cell whichever of the
        ' two columns it enters first.
        G.Map()(58, 44, MapID) = Cell
        G.Map()(59, 44, MapID) = Cell
        ' At x 1156 the box covers pixels 1156 to 1171, columns 57 and 58, and row 44 from y 880.
        ' Right is left held; each caller releases it after its wait.
        G.Set("Self", New Point(1156, 880))
        G.Hold(Keys.Right)
    End Sub

    <Fact>
    Public Sub WalkingStopsAtWallsTheViewFollowsAndTheWalkKeySlowsThePlayer()
        Game.Run(Iterator Function(G As Game)
                     G.StartTestRun()
                     ' The wall covers rows 42 to 45, so every row the player's box could touch is
                     ' blocked.
                     For Row As Integer = 42 To 45
                         G.Map()(62, Row, 0) = "3"
                     Next
                     G.Hold(Keys.Right)
                     Yield 25
                     G.Release(Keys.Right)
                     ' The player stops with its right edge at pixel 1239, just short of column
                     ' 62, which starts at 1240.
                     Assert.Equal(New Point(1224, 876), G.Pt("Self"))
                     ' Both values follow the stop position. Ito is the offset within a tile (1224
                     ' mod 20 = 4, 876 mod 20 = 16), and Pyramid is 20 columns and 15 rows before
                     ' the player's tile (61, 43).
                     Assert.Equal(New Point(41, 28), G.Pt("Pyramid"))
                     Assert.Equal(New Point(4, 16), G.Pt("Ito"))
                     G.Press(Keys.C)
                     ' C sets Resolute to 4, the walking pace; pressing it again puts back 1.
                     Assert.Equal(4, G.Int("Resolute"))
                     Dim StartTick As Integer = G.Int("Tick")
                     G.Hold(Keys.Left)
                     Yield 20
                     G.Release(Keys.Left)
                     Dim Moved As Integer = 1224 - G.Pt("Self").X
                     Dim Ticks As Integer = G.Int("Tick") - StartTick
                     ' At walking pace the player moves 4 pixels once every four ticks. After 21
                     ' ticks, for example, the move must lie between 16 and 24 pixels, allowing
                     ' one step either way for where in the cycle the key went down.
                     Assert.InRange(Moved, 4 * (Ticks \ 4 - 1), 4 * (Ticks \ 4 + 1))
                     G.Press(Keys.C)
                     Assert.Equal(1, G.Int("Resolute"))
                 End Function)
    End Sub

    <Fact>
    Public Sub WallFacesBlockOnlyTheirOwnSide()
        Game.Run(Iterator Function(G As Game)
                     G.StartTestRun()
                     ' "D" has a wall on its right face: the player inside it cannot walk out to
                     ' the right, but walks out to the left. A box inside one column never collides.
                     G.Set("Self", New Point(1160, 880))
                     ' RightCollDet and LeftCollDet take the box's top-left corner. At 1168 the
                     ' box reaches pixel 1183 in column 59 and so leaves column 58 through the D's
                     ' right face; at 1164 it ends at 1179, still inside.
                     G.Map()(58, 44, 0) = "D"
                     Assert.True(CBool(G.Call("RightCollDet", 1168, 880)))
                     Assert.False(CBool(G.Call("RightCollDet", 1164, 880)))
                     Assert.False(CBool(G.Call("LeftCollDet", 1156, 880)))
                     ' "B" has a wall on its left face: it stops the player coming from the left,
                     ' where open ground does not.
                     Assert.False(CBool(G.Call("RightCollDet", 1208, 880)))
                     ' Column 61 starts at 1220, so a box at 1208 (to 1223) enters it through the
                     ' B's left face.
                     G.Map()(61, 44, 0) = "B"
                     Assert.True(CBool(G.Call("RightCollDet", 1208, 880)))
                     G.Hold(Keys.Right)
                     Yield 10
                     G.Release(Keys.Right)
                     ' From 1160 inside the D, the player walks right only to 1164, the last x at
                     ' which the box still fits in column 58.
                     Assert.Equal(1164, G.Pt("Self").X)
                     Yield 0
                 End Function)
    End Sub

    <Fact>
    Public Sub LeavingAtAnOpenEdgeScrollsToTheNeighbourOnTheWorldGrid()
        Game.Run(Iterator Function(G As Game)
                     G.StartTestRun()
                     ' The start grid cell is (7, 5), so (8, 5) is its right-hand neighbour; map
                     ' 10 is placed there.
                     CType(G.Get("WorldMapIndex"), Integer(,))(8, 5) = 10
                     ' Column 119, the map's last, is made open ground on both rows the player
                     ' covers, so the right edge lets the player leave.
                     G.Map()(119, 43, 0) = "0"
                     G.Map()(119, 44, 0) = "0"
                     ' At x 2376 the box covers pixels 2376 to 2391, columns 118 and 119.
                     G.Set("Self", New Point(2376, 876))
                     G.Hold(Keys.Right)
                     Do Until G.Mode() = "Scroll"
                         Yield 0
                     Loop
                     G.Release(Keys.Right)
                     Yield 1
                     Assert.Equal(New Point(8, 5), G.Pt("SGV"))
                     Assert.Equal(10, G.Int("MapID"))
                     ' The area name banner is padded with 20 dashes on each side.
                     Assert.Equal(New String("-"c, 20) & "Port Grier" & New String("-"c, 20), G.Text())
                     Assert.EndsWith("\blizz.mid", CStr(G.Get("Bbx").Mfn))
                     Do Until G.Mode() = "Regular"
                         Yield 0
                     Loop
                     ' After the scroll the player enters the new map at its left side, x 20.
                     Assert.Equal(20, G.Pt("Self").X)
                 End Function)
    End Sub

    <Fact>
    Public Sub InteractingReadsSignsFlipsSwitchesAndOpensDoorsWithTheirKeys()
        Game.Run(Iterator Function(G As Game)
                     G.StartTestRun()
                     G.Set("Self", New Point(1180, 880))
                     ' With the player at (1180, 880) and SDir 0, Z acts on cell (58, 44), which
                     ' every case below sets.
                     G.Set("SDir", 0)
                     Dim M As String(,,) = G.Map()
                     ' A sign shows the text after its leading "?".
                     M(58, 44, 0) = "?Mind the gap"
                     G.Press(Keys.Z)
                     Assert.Equal("Mind the gap", G.Text())
                     ' Each press toggles a switch between "+" and "-".
                     M(58, 44, 0) = "+"
                     G.Press(Keys.Z)
                     Assert.Equal("-", M(58, 44, 0))
                     G.Press(Keys.Z)
                     Assert.Equal("+", M(58, 44, 0))
                     ' A "/" barrier stays while Passes is 0. With one pass it opens to ground "0"
                     ' and uses the pass up.
                     M(58, 44, 0) = "/"
                     G.Press(Keys.Z)
                     Assert.Equal("/", M(58, 44, 0))
                     G.Set("Passes", 1)
                     G.Press(Keys.Z)
                     Assert.Equal("0", M(58, 44, 0))
                     Assert.Equal(0, G.Int("Passes"))
                     ' Each door char is paired with the key counter it needs. Without a key the
                     ' door stays; with one it opens to "-" and the key is used.
                     For Each Door As String() In {({"(", "RedKeys"}), ({")", "GreenKeys"}), ({"*", "BlueKeys"})}
                         M(58, 44, 0) = Door(0)
                         G.Press(Keys.Z)
                         Assert.Equal(Door(0), M(58, 44, 0))
                         G.Set(Door(1), 1)
                         G.Press(Keys.Z)
                         Assert.Equal("-", M(58, 44, 0))
                         Assert.Equal(0, G.Int(Door(1)))
                     Next
                     ' Riding a lift, the key first puts the player back on it.
                     Dim Lift As Point = CType(G.Get("Skilift"), Point())(1)
                     ' SelfLift 1 marks the player as riding lift 1, standing 6 pixels off it; Z
                     ' snaps the player back to the lift's point.
                     G.Set("SelfLift", CByte(1))
                     G.Set("Self", New Point(Lift.X + 6, Lift.Y))
                     G.Press(Keys.Z)
                     Assert.Equal(Lift, G.Pt("Self"))
                     Yield 0
                 End Function)
    End Sub

    <Fact>
    Public Sub WalkingOverItemsPicksThemUpAndAnSFlagSavesTheSlot()
        Dim SlotFile As String = Path.Combine(Game.Dir, "S4.qls")
        Game.Run(Iterator Function(G As Game)
                     G.StartTestRun()
                     ' Setting Filename gives play a slot file, so picking up an SFlag writes slot
                     ' 4.
                     G.Set("Filename", SlotFile)
                     Dim M As String(,,) = G.Map()
                     ' Items sit every second column ahead of the player. The SFlag comes after
                     ' the key and the score, so the save it triggers already holds both.
                     M(60, 44, 0) = "!Red Key"
                     M(62, 44, 0) = "!150"
                     M(64, 44, 0) = "!SFlag 3"
                     M(66, 44, 0) = "!Jump Boots"
                     G.Hold(Keys.Right)
                     Yield 50
                     G.Release(Keys.Right)
                     Assert.Equal(1, G.Int("RedKeys"))
                     Assert.Equal(150, G.Int("Score"))
                     ' SFlag 3 sets bit 2, giving 4.
                     Assert.Equal(4, G.Int("SFlagFlags"))
                     Assert.True(CBool(G.Get("HasJumpBoots")))
                     Assert.Equal("Found Jump Boots!", G.Text())
                     ' A picked-up item's cell becomes ground "0", and the SFlag stores a time in
                     ' TimeSplits at index 2, one below its number.
                     Assert.Equal("0", M(60, 44, 0))
                     Assert.True(CType(G.Get("TimeSplits"), Integer())(2) > 0)
                 End Function)
        Dim Saved() As String = File.ReadAllLines(SlotFile)
        Assert.Equal({"1", "4", "150"}, {Saved(5), Saved(19), Saved(20)})
    End Sub

    <Fact>
    Public Sub StatusShowsTheTotalsAndTheClearKeyHidesTheText()
        Game.Run(Iterator Function(G As Game)
                     G.StartTestRun()
                     G.Set("Score", 199)
                     G.Set("SFlagFlags", 5)
                     G.Set("Wintertime", True)
                     G.Set("HasRaft", True)
                     G.Press(Keys.Q)
                     Dim Rows() As String = CType(G.Get("CusText"), String())
                     ' 199 of 13700 is 1.45 percent, shown as 1.
                     Assert.Equal("Score: 199/13700, 1%", Rows(0))
                     ' SFlagFlags 5 has bits 0 and 2 set, listed as SFlags 1 and 3.
                     Assert.Equal("SFlags: 1 3 ", Rows(4))
                     Assert.Equal("I am holding a raft.", Rows(5))
                     Assert.Equal("Wintertime has been saved.", Rows(6))
                     ' The status text fills 11 lines and is shown for 300 ticks; X cuts the timer
                     ' to 1, so the text goes away on the next tick.
                     Assert.Equal(11, G.Int("CusLines"))
                     Assert.Equal(300, G.Int("TextTimer"))
                     G.Press(Keys.X)
                     Assert.Equal(1, G.Int("TextTimer"))
                     Yield 0
                 End Function)
    End Sub

    <Fact>
    Public Sub FiringTakesTheThreePlayerSlotsWithTheEquippedWeapon()
        Game.Run(Iterator Function(G As Game)
                     G.StartTestRun()
                     Dim Shots() As Form1.Bullet = G.Shots()
                     ' With no weapon owned, Space fires nothing.
                     G.Press(Keys.Space)
                     Assert.False(Shots(0).Activated)
                     G.Set("HasShockWave", True)
                     ' Back cycles to the next owned weapon, the shockwave here.
                     G.Press(Keys.Back)
                     Assert.Equal("Shockwave equipped.", G.Text())
                     G.Set("SDir", 2)
                     ' The fourth press finds slots 0 to 2 all in use and fires nothing, since
                     ' slot 3 belongs to the enemies.
                     G.Press(Keys.Space, Keys.Space, Keys.Space, Keys.Space)
                     For I As Integer = 0 To 2
                         Assert.True(Shots(I).Activated)
                         Assert.Equal(Form1.BulletElement.Shockwave, Shots(I).Element)
                         Assert.Equal(Form1.Direction.East, Shots(I).Drxn)
                         ' SDir 2 fires east, and each bullet starts near the player's y of 876.
                         Assert.InRange(Shots(I).Y, 873, 878)
                     Next
                     Assert.False(Shots(3).Activated)
                     G.Press(Keys.Delete)
                     Assert.False(Shots(0).Activated OrElse Shots(1).Activated OrElse Shots(2).Activated)
                     Yield 0
                 End Function)
    End Sub

    <Fact>
    Public Sub EachElementActsOnTheTilesItCrosses()
        Game.Run(Iterator Function(G As Game)
                     G.StartTestRun()
                     Dim M As String(,,) = G.Map()
                     Dim Shots() As Form1.Bullet = G.Shots()
                     ' The bullets are placed on rows by y / 20: 200 is row 10, 280 row 14, 360
                     ' row 18 and 440 row 22, each starting in column 20 and going east.
                     M(25, 10, 0) = "0" : M(27, 10, 0) = "^"
                     ' The same "`" tile blocks napalm on row 14 and is broken by the shockwave on
                     ' row 18.
                     M(30, 14, 0) = "`"
                     M(30, 18, 0) = "`"
                     M(30, 22, 0) = "^"
                     Shots(3) = New Form1.Bullet(400, 200, 10800, Form1.Direction.East, Form1.BulletElement.FreezeBeam, True)
                     Shots(4) = New Form1.Bullet(400, 280, 10800, Form1.Direction.East, Form1.BulletElement.Napalm, True)
                     Shots(5) = New Form1.Bullet(400, 360, 10800, Form1.Direction.East, Form1.BulletElement.Shockwave, True)
                     Shots(6) = New Form1.Bullet(400, 440, 10800, Form1.Direction.East, Form1.BulletElement.Extinguisher, True)
                     Yield 40
                     ' The freeze beam freezes plain ground and cools fire to water, then ice.
                     Assert.Equal("Z", M(25, 10, 0))
                     Assert.Equal(":", M(27, 10, 0))
                     ' Napalm turns back at the blocker and bursts into fire where it turned.
                     Assert.Equal("^", M(29, 14, 0))
                     Assert.False(Shots(4).Activated)
                     ' The napalm burst's explosion is recorded in slot 0 of Explosions.
                     Assert.Equal(New Point(560, 260), CType(G.Get("Explosions"), Point())(0))
                     ' The shock wave breaks the ice block and the extinguisher puts fire out.
                     Assert.Equal("7", M(30, 18, 0))
                     Assert.False(Shots(5).Activated)
                     Assert.Equal("%", M(30, 22, 0))
                     Assert.False(Shots(6).Activated)
                 End Function)
    End Sub

    <Fact>
    Public Sub BouncersTurnBullets()
        Game.Run(Iterator Function(G As Game)
                     G.StartTestRun()
                     Dim Shots() As Form1.Bullet = G.Shots()
                     ' "_" sends an east-going bullet back west, and "@" turns it south.
                     G.Map()(30, 10, 0) = "_"
                     G.Map()(30, 14, 0) = "@"
                     Shots(3) = New Form1.Bullet(400, 200, 10800, Form1.Direction.East, Form1.BulletElement.Extinguisher, True)
                     Shots(4) = New Form1.Bullet(400, 280, 10800, Form1.Direction.East, Form1.BulletElement.Extinguisher, True)
                     Yield 40
                     Assert.Equal(Form1.Direction.West, Shots(3).Drxn)
                     ' Column 29 starts at 580 and row 14 ends at 299, so these bounds show each
                     ' bullet moved after turning at column 30.
                     Assert.True(Shots(3).X < 580)
                     Assert.Equal(Form1.Direction.South, Shots(4).Drxn)
                     Assert.True(Shots(4).Y > 300)
                 End Function)
    End Sub

    <Fact>
    Public Sub BulletsKillDarksidersAndThePlayer()
        Game.Run(Iterator Function(G As Game)
                     G.StartTestRun()
                     Dim Shots() As Form1.Bullet = G.Shots()
                     Dim Enemies() As Form1.Darksider = G.Enemies()
                     ' The enemy stands in column 30, row 10 of map 0, on the path of the
                     ' shockwave fired east along y 200.
                     Enemies(0) = New Form1.Darksider(30, 10, 0, "E"c, 0)
                     Shots(3) = New Form1.Bullet(400, 200, 10800, Form1.Direction.East, Form1.BulletElement.Shockwave, True)
                     Do While Enemies(0).Activated
                         Yield 0
                     Loop
                     ' A kill starts StarTimer and leaves play in Regular mode.
                     Assert.True(G.Int("StarTimer") > 0)
                     Assert.Equal("Regular", G.Mode())
                     ' A bullet made with False in its last argument, fired from 68 pixels left of
                     ' the player, kills the player.
                     Shots(4) = New Form1.Bullet(1100, 876, 10800, Form1.Direction.East, Form1.BulletElement.Napalm, False)
                     Yield 15
                     Assert.Equal("Death", G.Mode())
                 End Function)
    End Sub

    <Fact>
    Public Sub TeleportersCheckpointsStairsAndWarpStonesMoveThePlayer()
        Game.Run(Iterator Function(G As Game)
                     G.StartTestRun()
                     ' A second teleporter at (100, 20) gives the one under the player somewhere
                     ' to send it.
                     G.Map()(100, 20, 0) = "o"
                     WalkOnto(G, "o")
                     Yield 1
                     G.Release(Keys.Right)
                     ' The player lands at the other teleporter: y 400 is row 20, and x at least
                     ' 2000 is column 100 or beyond.
                     Assert.Equal(400, G.Pt("Self").Y)
                     Assert.True(G.Pt("Self").X >= 2000)
                     Yield 10
                     WalkOnto(G, "~")
                     Yield 1
                     G.Release(Keys.Right)
                     Assert.Equal("Checkpoint Activated!", G.Text())
                     ' The checkpoint sets the save point to the player's y, 880.
                     Assert.Equal(880, G.Pt("SavePointSelf").Y)
                     ' Stairs wait for the cooldown that the teleporter set, which only runs down
                     ' while the player moves.
                     G.Set("TeleportCooldown", 0)
                     WalkOnto(G, ">")
                     Yield 1
                     G.Release(Keys.Right)
                     ' Stairs move the player from grid cell (7, 5) to (7, 6).
                     Assert.Equal(New Point(7, 6), G.Pt("SGV"))
                     Yield 10
                     CType(G.Get("WorldMapIndex"), Integer(,))(3, 7) = 10
                     ' WalkOnto writes the cells of map 5, so MapID must be 5 first for the player
                     ' to meet them.
                     G.Set("MapID", 5)
                     WalkOnto(G, " ", 5)
                     Yield 1
                     G.Release(Keys.Right)
                     Assert.Equal(New Point(3, 7), G.Pt("SGV"))
                     Assert.Equal(10, G.Int("MapID"))
                     ' The warp moves the player to grid cell (3, 7), map 10, while SavePointSGV
                     ' keeps (7, 6), the cell from before the warp.
                     Assert.Equal(New Point(7, 6), G.Pt("SavePointSGV"))
                 End Function)
    End Sub

    <Fact>
    Public Sub RestrictionsEventsAndDetonatorsChangeTheWorld()
        Game.Run(Iterator Function(G As Game)
                     G.StartTestRun()
                     G.Set("HasRaft", True)
                     G.Set("HasNapalm", True)
                     G.Set("RedKeys", 2)
                     WalkOnto(G, ChrW(18))
                     Yield 1
                     G.Release(Keys.Right)
                     ' The restriction takes weapons and transport items but leaves keys.
                     Assert.False(CBool(G.Get("HasRaft")) OrElse CBool(G.Get("HasNapalm")))
                     Assert.Equal(2, G.Int("RedKeys"))
                     Assert.Equal("Weapons and transport items consumed by the restriction.", G.Text())
                     G.Set("MapID", 7)
                     WalkOnto(G, ChrW(19), 7)
                     Yield 1
                     G.Release(Keys.Right)
                     ' The event on map 7 changes cell (86, 82) to "."; two frames later
                     ' EventIndicator is back at 0.
                     Assert.Equal(".", G.Map()(86, 82, 7))
                     Assert.Equal("Trees have fallen in the woods.", G.Text())
                     Yield 2
                     Assert.Equal(0, G.Int("EventIndicator"))
                     G.Set("MapID", 0)
                     G.Map()(30, 30, 0) = ChrW(20)
                     ' Detonate at (30, 30) turns the cells around it, here checked at the corners
                     ' (29, 29) and (31, 31), to "8", and starts explosion frame 1.
                     G.Call("Detonate", 30, 30)
                     Assert.Equal("8", G.Map()(29, 29, 0))
                     Assert.Equal("8", G.Map()(31, 31, 0))
                     Assert.Equal(1, CType(G.Get("ExplosionFrame"), Integer())(0))
                     Yield 0
                 End Function)
    End Sub

    <Fact>
    Public Sub FireAndHolesKillButJumpBootsCarryThePlayerOver()
        Game.Run(Iterator Function(G As Game)
                     G.StartTestRun()
                     WalkOnto(G, "^")
                     Yield 1
                     G.Release(Keys.Right)
                     Assert.Equal("Death", G.Mode())
                     ' Each death is waited out until play returns to Regular at the save point,
                     ' before the next case.
                     Do Until G.Mode() = "Regular"
                         Yield 0
                     Loop
                     WalkOnto(G, ";")
                     Yield 1
                     G.Release(Keys.Right)
                     Assert.Equal("Death", G.Mode())
                     Do Until G.Mode() = "Regular"
                         Yield 0
                     Loop
                     G.Set("HasJumpBoots", True)
                     WalkOnto(G, ";")
                     ' Only column 58 is a hole; column 59 is made ground, so the boots have
                     ' somewhere to land.
                     G.Map()(59, 44, 0) = "0"
                     Yield 1
                     G.Release(Keys.Right)
                     Yield 10
                     Assert.Equal("Regular", G.Mode())
                     Assert.True(G.Pt("Self").X > 1164)
                     ' The player passes 1164 without dying, and by ten frames later the jump
                     ' cooldown has run down to 0.
                     Assert.Equal(0, G.Int("JumpCooldown"))
                 End Function)
    End Sub

    <Fact>
    Public Sub ConveyorsIceTurnersBouncersAndWindsMoveThePlayer()
        Game.Run(Iterator Function(G As Game)
                     G.StartTestRun()
                     Dim M As String(,,) = G.Map()
                     ' A conveyor acts where two of the four cells under the player are belts
                     ' and one is a crevice.
                     M(58, 44, 0) = ";" : M(59, 44, 0) = ChrW(30)
                     G.Set("Self", New Point(1170, 880))
                     ' Nothing is held; only the conveyor can move the player right.
                     Yield 3
                     Assert.True(G.Pt("Self").X > 1170)
                     M(58, 44, 0) = "0" : M(59, 44, 0) = "0"
                     ' Each case gives the tile, the SDir before, the SDir expected and the sign
                     ' of the x move. Ice keeps direction 2 and slides right, the turner changes 0
                     ' to 1 and moves the player up, and the bouncer keeps 2 but pushes left.
                     For Each Case_ As Object() In {({"Z", 2, 2, 1}), ({"z", 0, 1, 0}), ({"Y", 2, 2, -1})}
                         M(58, 44, 0) = CStr(Case_(0))
                         G.Set("SDir", CInt(Case_(1)))
                         G.Set("Self", New Point(1160, 880))
                         Yield 0
                         Assert.Equal(CInt(Case_(2)), G.Int("SDir"))
                         Dim Moved As Point = G.Pt("Self") - New Size(1160, 880)
                         If CInt(Case_(2)) = 1 Then
                             Assert.True(Moved.Y < 0)
                         Else
                             Assert.Equal(Math.Sign(CInt(Case_(3))), Math.Sign(Moved.X))
                         End If
                         M(58, 44, 0) = "0"
                     Next
                     M(58, 20, 0) = "&"
                     ' MapApplyProperties reads the "&" cell and turns winds on for the map.
                     G.Call("MapApplyProperties")
                     Assert.True(CBool(G.Get("WindsEnabled")))
                     G.Set("Self", New Point(1160, 600))
                     Yield 5
                     ' The wind moves the player down only; x is unchanged.
                     Assert.Equal(1160, G.Pt("Self").X)
                     Assert.True(G.Pt("Self").Y > 600)
                 End Function)
    End Sub

    <Fact>
    Public Sub GateSwitchesSwapTheGatesAndSteppingStonesSinkBehind()
        Game.Run(Iterator Function(G As Game)
                     G.StartTestRun()
                     Dim M As String(,,) = G.Map()
                     M(10, 10, 0) = "O" : M(12, 10, 0) = "P"
                     ' Walking right from 1160 takes the box onto the switch in column 59.
                     M(59, 44, 0) = "U"
                     G.Set("Self", New Point(1160, 880))
                     G.Hold(Keys.Right)
                     Yield 2
                     G.Release(Keys.Right)
                     Assert.Equal("P", M(10, 10, 0))
                     Assert.Equal("O", M(12, 10, 0))
                     ' Stepping on the switch swaps the two gates and sets OnRed(0).
                     Assert.Equal(CByte(102), CType(G.Get("OnRed"), Byte())(0))
                     M(58, 44, 0) = "]"
                     ' The stone is put in column 58, under the player's trailing side. After one
                     ' more frame of walking right it has sunk to "\".
                     G.Set("Self", New Point(1176, 880))
                     G.Hold(Keys.Right)
                     Yield 0
                     G.Release(Keys.Right)
                     Assert.Equal("\", M(58, 44, 0))
                 End Function)
    End Sub

    <Fact>
    Public Sub FireSpreadsAndTimedTilesFlipAndCycle()
        Game.Run(Iterator Function(G As Game)
                     G.StartTestRun()
                     Dim M As String(,,) = G.Map()
                     M(30, 30, 0) = "^"
                     M(29, 30, 0) = "0" : M(31, 30, 0) = "0" : M(30, 29, 0) = "0" : M(30, 31, 0) = "0"
                     M(10, 10, 0) = "X" : M(20, 20, 0) = ChrW(24)
                     ' Tick 119 plus two frames passes 120, where fire spreads to its four
                     ' neighbours and the timed tiles change.
                     G.Set("Tick", 119)
                     Yield 2
                     Assert.True(M(29, 30, 0) = "^" AndAlso M(31, 30, 0) = "^" AndAlso M(30, 29, 0) = "^" AndAlso M(30, 31, 0) = "^")
                     Assert.Equal("Y", M(10, 10, 0))
                     ' ChrW(24) steps to "2C" at tick 120 and is back by tick 240.
                     Assert.Equal("2C", M(20, 20, 0))
                     G.Set("Tick", 239)
                     Yield 2
                     Assert.Equal(ChrW(24), M(20, 20, 0))
                 End Function)
    End Sub

    <Fact>
    Public Sub LiftsCarryThePlayerAndBeastsKillOnTouch()
        Game.Run(Iterator Function(G As Game)
                     G.StartTestRun()
                     ' One frame first lets the lifts take their positions.
                     Yield 1
                     Dim Lifts() As Point = CType(G.Get("Skilift"), Point())
                     Dim Start As Point = Lifts(1)
                     G.Set("Self", Start)
                     ' Lifts keeps the same array the game moves, so this loop sees the lift
                     ' change x.
                     Do Until Lifts(1).X <> Start.X
                         Yield 0
                     Loop
                     Yield 1
                     ' Riding the lift, the player stays on its point after it moves.
                     Assert.Equal(Lifts(1), G.Pt("Self"))
                     G.Set("MapID", 11)
                     Yield 1
                     Dim Beast As Point = CType(G.Get("Beasts"), Point())(0)
                     ' Map 11's first beast is loaded at x 1320, and standing on it kills.
                     Assert.Equal(1320, Beast.X)
                     G.Set("Self", Beast)
                     Yield 1
                     Assert.Equal("Death", G.Mode())
                 End Function)
    End Sub

    <Fact>
    Public Sub DarksidersTurnMoveAndShootByTheirLevel()
        Game.Run(Iterator Function(G As Game)
                     G.StartTestRun()
                     Dim Enemies() As Form1.Darksider = G.Enemies()
                     Dim Shots() As Form1.Bullet = G.Shots()
                     ' The player stands at (1168, 876); each enemy is put where its level shows.
                     For Level As Integer = 0 To 4
                         For I As Integer = 3 To 9
                             ' Enemy slots 3 to 9 are cleared each level, so the wait below ends
                             ' only on a shot from this level.
                             Shots(I).Activated = False
                         Next
                         Select Case Level
                             Case 0, 2 : Enemies(0) = New Form1.Darksider(50, 44, 0, "E"c, Level)
                             Case 1 : Enemies(0) = New Form1.Darksider(50, 43, 0, "E"c, Level)
                             Case 3 : Enemies(0) = New Form1.Darksider(55, 40, 0, "E"c, Level)
                             Case 4
                                 Enemies(0) = New Form1.Darksider(50, 43, 0, "E"c, Level)
                                 Enemies(0).Y = 876
                         End Select
                         Dim From As Point = New Point(Enemies(0).X, Enemies(0).Y)
                         ' Tick is reset, so each level starts from the same point in its timing.
                         G.Set("Tick", 0)
                         Do Until Shots.Skip(3).Any(Function(B) B.Activated AndAlso Not B.UsedBySelf)
                             Yield 0
                         Loop
                         ' Level 4 faces up or down, the others face the player to their right.
                         Assert.Equal(If(Level = 4, 1, 2), Enemies(0).Drxn)
                         Select Case Level
                             ' Levels 1 and 4 walk right toward the player, level 3 moves onto the
                             ' player's y of 876, and levels 0 and 2 stay put.
                             Case 1, 4 : Assert.True(Enemies(0).X > From.X)
                             Case 3 : Assert.Equal(876, Enemies(0).Y)
                             Case Else : Assert.Equal(From, New Point(Enemies(0).X, Enemies(0).Y))
                         End Select
                     Next
                 End Function)
    End Sub

    <Fact>
    Public Sub DeathFadesTheSpritesReloadsDirtyMapsAndResumesAtTheSavePoint()
        Game.Run(Iterator Function(G As Game)
                     G.StartTestRun()
                     ' The last entry of the enemy list, alone on this map, is found and drawn.
                     Dim Enemies() As Form1.Darksider = G.Enemies()
                     For I As Integer = 0 To 106
                         ' MI -1 takes entries 0 to 106 off every map.
                         Enemies(I).MI = -1
                     Next
                     Enemies(107) = New Form1.Darksider(10, 10, 0, "E"c, 0)
                     G.Call("MapApplyProperties")
                     Assert.Equal(107, G.Int("DarksideIndexHook"))
                     ' A change to the map, here a wall, is undone when death reloads the changed
                     ' map.
                     G.Map()(30, 30, 0) = "3"
                     G.Set("SavePointSelf", New Point(400, 400))
                     G.Press(Keys.R)
                     Assert.Equal("Death", G.Mode())
                     Yield 5
                     Dim Sprites = CType(CType(G.Get("SpriteBfr"), VertexBuffer).Lock(0, LockFlags.None), CustomVertex.TransformedColoredTextured())
                     ' The sprite colour fades by 5 per death tick: at SecTick 5 it is &HFFFFFF -
                     ' 20.
                     Assert.Equal(&HFFFFFF - 5 * (G.Int("SecTick") - 1), Sprites(0).Color)
                     Do Until G.Mode() = "Regular"
                         Yield 0
                     Loop
                     ' After the fade the player resumes at SavePointSelf.
                     Assert.Equal(New Point(400, 400), G.Pt("Self"))
                     Assert.NotEqual("3", G.Map()(30, 30, 0))
                 End Function)
    End Sub

    <Fact>
    Public Sub TheShrineWarpStoneRollsTheFlagsAndTheSeasons()
        Game.Run(Iterator Function(G As Game)
                     G.StartTestRun()
                     ' Grid cell (7, 5), the start, is pointed at map 104, and MapApplyProperties
                     ' loads it.
                     CType(G.Get("WorldMapIndex"), Integer(,))(7, 5) = 104
                     G.Call("MapApplyProperties")
                     Assert.Equal(104, G.Int("MapID"))
                     ' 4094 has all twelve flag bits set except bit 0, flag 1.
                     G.Set("SFlagFlags", 4094)
                     WalkOnto(G, " ", 104)
                     Yield 1
                     G.Release(Keys.Right)
                     Assert.Equal("FlagRoll", G.Mode())
                     ' Fifty ticks after its name, an owned flag marks its tile; a missing one does not.
                     G.Set("SecTick", 49)
                     ' Flag 1 comes up at tick 50 with tile (41, 65) and is missing, so that tile
                     ' is not marked. Flag 2 comes at tick 150 with tile (45, 65) and is owned, so
                     ' it is marked.
                     Yield 2
                     Assert.NotEqual("'", G.Map()(41, 65, 104))
                     G.Set("SecTick", 149)
                     Yield 2
                     Assert.Equal("'", G.Map()(45, 65, 104))
                     ' At tick 1200 the roll ends with a message that depends on whether all
                     ' twelve flags are owned.
                     G.Set("SecTick", 1199)
                     Yield 2
                     Assert.Equal("Congratulations on reaching the end, but there are SFlags out there.", G.Text())
                     ' The message is drawn: its "C" (67) is in row 4 of the font sheet.
                     Dim Text = CType(CType(G.Get("TextBfr"), VertexBuffer).Lock(0, LockFlags.None), CustomVertex.TransformedColoredTextured())
                     Assert.Equal(4 / 8, Text(0).Tv, 3)
                     G.Set("SFlagFlags", 4095)
                     G.Set("SecTick", 1199)
                     Yield 2
                     Assert.Equal("You are the winner.", G.Text())
                     ' At tick 1300 play goes back to Regular.
                     G.Set("SecTick", 1299)
                     Yield 2
                     Assert.Equal("Regular", G.Mode())
                     ' With all four seasons saved, the " " cells at columns 80 and 81 of map 104
                     ' start the season roll; from x 1596 one step right reaches them.
                     G.Set("Wintertime", True) : G.Set("Springtime", True) : G.Set("Summertime", True) : G.Set("Autumntime", True)
                     G.Map()(80, 44, 104) = " " : G.Map()(81, 44, 104) = " "
                     G.Set("Self", New Point(1596, 880))
                     G.Hold(Keys.Right)
                     Yield 1
                     G.Release(Keys.Right)
                     Assert.Equal("SeasonRoll", G.Mode())
                     ' The season roll shows its message and changes the music at tick 400, then
                     ' goes back to Regular at tick 500.
                     G.Set("SecTick", 399)
                     Yield 2
                     Assert.Equal("You have saved the seasons.", G.Text())
                     Assert.EndsWith("\fanfare.mid", CStr(G.Get("Bbx").Mfn))
                     G.Set("SecTick", 499)
                     Yield 2
                     Assert.Equal("Regular", G.Mode())
                 End Function)
    End Sub

    <Fact>
    Public Sub EachRenderModeDrawsTheMapTheClockAndTheText()
        Game.Run(Iterator Function(G As Game)
                     ' One frame draws the main menu, so the text buffer holds its title.
                     Yield 1
                     Dim Text = CType(CType(G.Get("TextBfr"), VertexBuffer).Lock(0, LockFlags.None), CustomVertex.TransformedColoredTextured())
                     ' "-" (45) of the title sits at column 13, row 2 of the 16 x 8 font sheet.
                     Assert.Equal(13 / 16, Text(6 * 8).Tu, 3)
                     Assert.Equal(2 / 8, Text(6 * 8).Tv, 3)
                     ' Back from the load screen, whose title is longer, the menu's holds nothing more.
                     G.Press(Keys.Down, Keys.Enter)
                     Yield 1
                     G.Set("ControlCursorloc", 4)
                     G.Press(Keys.Enter, Keys.Up)
                     Yield 1
                     ' Vertex 6 × 30 belongs to glyph 30, beyond the menu's title; coming back
                     ' from the longer load-screen title, it has been emptied.
                     Assert.Equal(New CustomVertex.TransformedColoredTextured(), Text(6 * 30))
                     G.StartTestRun()
                     G.Set("HasDepth", True)
                     G.Set("DepthMark", 24)
                     ' Depth is drawn from this cell and DepthMark for one frame, then DepthMark
                     ' -1 is used for the next.
                     G.Map()(60, 40, 0) = ChrW(125)
                     Yield 1
                     G.Set("DepthMark", -1)
                     ' 7380 ticks at 60 a second is 2 minutes 3 seconds.
                     G.Set("Tick", 3600 * 2 + 60 * 3)
                     Yield 1
                     Dim Clock = CType(CType(G.Get("TimerBfr"), VertexBuffer).Lock(0, LockFlags.None), CustomVertex.TransformedColoredTextured())
                     ' "00:02:03": the fifth digit, 2, at u = (2 + 16) / 32.
                     Assert.Equal(18 / 32, Clock(6 * 4).Tu, 3)
                     Dim Under = CType(CType(G.Get("UnderBfr"), VertexBuffer).Lock(0, LockFlags.None), CustomVertex.TransformedColoredTextured())
                     ' The second vertex of the under buffer sits at the screen's pixel width.
                     Assert.Equal(CSng(G.Get("ScrPxWide")), Under(1).X)
                     G.Set("HasDepth", False)
                     G.Set("Dispmode", Form1.DispModes.Scroll)
                     G.Set("SecTick", 1)
                     G.Set("ScrollDir", 3)
                     Yield 1
                     ' In Scroll mode with ScrollDir 3, the sprite buffer holds one quad, six
                     ' vertices.
                     Assert.Equal(6, G.Int("SpriteVertices"))
                     ' Death mode and then Regular are drawn for a frame each.
                     G.Set("Dispmode", Form1.DispModes.Death)
                     G.Set("SecTick", 2)
                     Yield 1
                     G.Set("Dispmode", Form1.DispModes.Regular)
                     Yield 1
                 End Function)
    End Sub
End Class
