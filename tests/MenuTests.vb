''' <summary>
''' Drives the program's menus with key presses through Game.Run and checks the screen mode, cursor
''' fields and on-screen rows after each step. The main menu's three rows lead to test play, the
''' load screen and the control setup. The load screen lists save slots 1 to 4, resumes one, or on
''' Delete copies a slot to Deleted.qls and writes a fresh save. The control screen rebinds keys and
''' writes ctrls.txt when it is left. The tests read and write these files in the program's startup
''' folder, so they rely on running one at a time, as the assembly attribute in Game.vb sets.
''' </summary>
Public Class MenuTests
    ''' <summary>
    ''' Builds the path of a numbered save slot in the startup folder; Slot(2), for example, names
    ''' S2.qls there.
    ''' </summary>
    Private Shared Function Slot(ByVal N As Integer) As String
        Return Path.Combine(Game.Dir, "S" & N & ".qls")
    End Function

    <Fact>
    Public Sub MainMenuCursorClampsAndEachRowOpensItsScreen()
        Game.Run(Iterator Function(G As Game)
                     ' Up on row 0 and three Downs from row 0 both stop at the ends, so the cursor
                     ' stays within rows 0 to 2.
                     G.Press(Keys.Up)
                     Assert.Equal(0, G.Int("Cursorloc"))
                     G.Press(Keys.Down, Keys.Down, Keys.Down)
                     Assert.Equal(2, G.Int("Cursorloc"))
                     ' One frame lets the menu text be rebuilt, so CusText shows the marker on the
                     ' CONTROLS row (text row 4) for cursor row 2.
                     Yield 1
                     Assert.Equal("        * CONTROLS", CType(G.Get("CusText"), String())(4))
                     G.Press(Keys.Enter)
                     Assert.Equal("ControlSetup", G.Mode())
                     ' Row 9 of the control screen leads back to the main menu; the same row is
                     ' used by the rebinding test to leave.
                     G.Set("ControlCursorloc", 9)
                     G.Press(Keys.Enter, Keys.Up)
                     Assert.Equal("MainMenu", G.Mode())
                     ' Right, not only Enter, opens the load screen from the main menu in this
                     ' state.
                     G.Press(Keys.Right)
                     Assert.Equal("ContinueScreen", G.Mode())
                     ' On the load screen, cursor rows 0 to 3 are files 1 to 4 and row 4 is BACK
                     ' TO MAIN MENU.
                     G.Set("ControlCursorloc", 4)
                     G.Press(Keys.Enter, Keys.Up)
                     Assert.Equal(0, G.Int("Cursorloc"))
                     G.Press(Keys.Enter)
                     Assert.Equal("Regular", G.Mode())
                     ' Bbx and Mfn are read late-bound; the music file named for test play ends in
                     ' adventure.mid.
                     Assert.EndsWith("adventure.mid", CStr(G.Get("Bbx").Mfn))
                 End Function)
    End Sub

    <Fact>
    Public Sub TestRunPlaysFromTheStartPositionWithoutSaving()
        ' The times are set inside the script, because Game.Run only returns after the program has
        ' closed, so they are in place before the assert after Run.
        Dim Before() As Date = Nothing
        Game.Run(Iterator Function(G As Game)
                     ' For a slot with no file, GetLastWriteTime gives the same placeholder time
                     ' on both reads, so a missing slot still compares equal.
                     Before = Enumerable.Range(1, 4).Select(Function(N) File.GetLastWriteTime(Slot(N))).ToArray()
                     G.StartTestRun()
                     Assert.Equal(New Point(1168, 876), G.Pt("Self"))
                     ' An SFlag item is placed in column 60, two tiles right of the player's tiles
                     ' 58 and 59, so that holding Right for eight frames walks over it.
                     G.Map()(60, 44, 0) = "!SFlag 1"
                     G.Hold(Keys.Right)
                     Yield 8
                     G.Release(Keys.Right)
                     ' SFlag 1 sets bit 0 of SFlagFlags. The later check of the slot times shows
                     ' that a test run does not save at an SFlag, whereas play with a slot file
                     ' set does.
                     Assert.Equal(1, G.Int("SFlagFlags"))
                     Assert.Equal("Found SFlag 1!", G.Text())
                 End Function)
        Assert.Equal(Before, Enumerable.Range(1, 4).Select(Function(N) File.GetLastWriteTime(Slot(N))).ToArray())
    End Sub

    <Fact>
    Public Sub LoadScreenListsTheSlotsAndResumesASaveOnItsMap()
        Game.Run(Iterator Function(G As Game)
                     ' The save is written straight to slot 2 with its own position and grid cell.
                     ' The live values are then put back to other ones, so the later asserts can
                     ' only pass if they come from the file.
                     G.Set("Self", New Point(400, 300))
                     G.Set("SGV", New Point(3, 2))
                     G.Call("SaveGame", Slot(2))
                     G.Set("Self", New Point(1168, 876))
                     G.Set("SGV", New Point(7, 5))
                     ' The map is set on the world grid after saving. It still shows up on load,
                     ' because the load takes MapID from WorldMapIndex at the saved grid cell (3,
                     ' 2); the save itself carries only position, grid and later values.
                     CType(G.Get("WorldMapIndex"), Integer(,))(3, 2) = 10
                     G.Press(Keys.Down, Keys.Enter)
                     Assert.Equal("ContinueScreen", G.Mode())
                     Yield 1
                     Dim Rows() As String = CType(G.Get("CusText"), String())
                     ' Text row 2 is file 1, with the cursor marker and the slot file's write time
                     ' in "yyyy MMM dd HH:mm" form. Rows 3 to 5 are files 2 to 4, and row 6 is the
                     ' way back.
                     Assert.Equal("* FILE 1 " & File.GetLastWriteTime(Slot(1)).ToString("yyyy MMM dd HH:mm"), Rows(2))
                     Assert.StartsWith("  FILE 2 ", Rows(3))
                     Assert.Equal("  < BACK TO MAIN MENU", Rows(6))
                     ' Down then Enter picks file 2. Loading sets the position, the map and its
                     ' area name, and also makes the loaded position the save point.
                     G.Press(Keys.Down, Keys.Enter)
                     Assert.Equal("Regular", G.Mode())
                     Assert.Equal(New Point(400, 300), G.Pt("Self"))
                     Assert.Equal(10, G.Int("MapID"))
                     Assert.Equal("Port Grier", G.Get("AreaName"))
                     Assert.Equal(New Point(400, 300), G.Pt("SavePointSelf"))
                 End Function)
    End Sub

    <Fact>
    Public Sub DeleteCopiesTheSlotToDeletedAndWritesAFreshSave()
        ' The slot is given known content, so the copy in Deleted.qls can be checked by text after
        ' the program closes.
        File.WriteAllText(Slot(3), "an old save")
        Game.Run(Iterator Function(G As Game)
                     ' Down and Enter open the load screen, two Downs move to file 3, and Delete
                     ' acts on that slot.
                     G.Press(Keys.Down, Keys.Enter, Keys.Down, Keys.Down, Keys.Delete)
                     Assert.Equal("ContinueScreen", G.Mode())
                     ' A slot without a file is written fresh; Deleted.qls keeps the last copy.
                     File.Delete(Slot(3))
                     G.Press(Keys.Delete)
                     Yield 1
                 End Function)
        ' The second Delete, on the slot with no file, did not overwrite Deleted.qls, so it still
        ' holds the first copy.
        Assert.Equal("an old save", File.ReadAllText(Path.Combine(Game.Dir, "Deleted.qls")))
        Dim Fresh() As String = File.ReadAllLines(Slot(3))
        ' A fresh save starts with the start position (1168, 876), world grid cell (7, 5) and
        ' False, and has 333 lines in all.
        Assert.Equal({"1168", "876", "7", "5", "False"}, Fresh.Take(5).ToArray())
        Assert.Equal(333, Fresh.Length)
    End Sub

    <Fact>
    Public Sub ControlsRebindSwitchMovementKeysAndSaveForTheNextStart()
        ' The key file is read before the test and written back in Finally, so later tests start
        ' with the same bindings even if an assert fails.
        Dim Defaults As String = File.ReadAllText(Path.Combine(Game.Dir, "ctrls.txt"))
        Try
            Game.Run(Iterator Function(G As Game)
                         G.Press(Keys.Down, Keys.Down, Keys.Enter)
                         Assert.Equal("ControlSetup", G.Mode())
                         ' Enter on row 0 toggles the movement keys between the arrows and W, A,
                         ' S, D; the second Enter toggles them back.
                         G.Press(Keys.Enter)
                         Assert.Equal(Keys.W, G.Get("UpKey"))
                         Assert.Equal(Keys.D, G.Get("RightKey"))
                         G.Press(Keys.Enter)
                         Assert.Equal(Keys.Up, G.Get("UpKey"))
                         ' FIRE, CHANGE WEAPON and DESTROY BULLETS are rows 6 to 8.
                         G.Press(Keys.Down, Keys.Down, Keys.Down, Keys.Down, Keys.Down, Keys.Down, Keys.Enter, Keys.F)
                         ' Each Enter on a rebind row takes the next key pressed as the new
                         ' binding, so F, G and H go to rows 6, 7 and 8.
                         G.Press(Keys.Down, Keys.Enter, Keys.G, Keys.Down, Keys.Enter, Keys.H)
                         Yield 1
                         ' The control screen's text starts two rows below its cursor rows, so
                         ' cursor row 6, FIRE, is text row 8.
                         Assert.Equal("  FIRE F", CType(G.Get("CusText"), String())(8))
                         ' Row 9 leaves for the main menu, which is where ctrls.txt gets written.
                         G.Press(Keys.Down, Keys.Enter)
                         Assert.Equal("MainMenu", G.Mode())
                         ' ShootKey is spoiled on purpose before LoadControls, so getting F back
                         ' proves it came from the file just written.
                         G.Set("ShootKey", Keys.Space)
                         G.Call("LoadControls")
                         Assert.Equal(Keys.F, G.Get("ShootKey"))
                         Assert.Equal(Keys.G, G.Get("ChangeKey"))
                         Assert.Equal(Keys.H, G.Get("DestroyKey"))

                         ' Two Ups bring the main-menu cursor from row 2 back to row 0, TEST RUN.
                         G.Press(Keys.Up, Keys.Up)
                         G.StartTestRun()
                         G.Set("HasExtinguisher", True)
                         G.Set("HasNapalm", True)
                         ' Space was the fire key before the rebind, so it no longer fires; F
                         ' does, with the first weapon owned, the extinguisher.
                         G.Press(Keys.Space)
                         Dim Shots() As Form1.Bullet = G.Shots()
                         Assert.False(Shots(0).Activated)
                         G.Press(Keys.F)
                         Assert.True(Shots(0).Activated)
                         Assert.Equal(Form1.BulletElement.Extinguisher, Shots(0).Element)
                         ' G cycles the weapon to index 2, napalm, and H clears the player's
                         ' bullets in slots 0 to 2.
                         G.Press(Keys.G)
                         Assert.Equal(2, G.Int("WeaponCycler"))
                         Assert.Equal("Napalm equipped.", G.Text())
                         G.Press(Keys.H)
                         Assert.False(Shots(0).Activated)
                     End Function)
            ' The file keeps twelve keys in order: the four movement keys, five unchanged keys,
            ' then fire, change weapon and destroy bullets.
            Assert.Equal({"Up", "Down", "Left", "Right", "Z", "X", "C", "R", "Q", "F", "G", "H"}, File.ReadAllLines(Path.Combine(Game.Dir, "ctrls.txt")))
        Finally
            File.WriteAllText(Path.Combine(Game.Dir, "ctrls.txt"), Defaults)
        End Try
    End Sub
End Class
