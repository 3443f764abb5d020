''' <summary>
''' Checks start-up and shutdown. A game run must reach the main menu with the expected window size,
''' map size and written slot files, and closing the window must leave the form disposed.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub StartLoadsEverythingWritesTheSlotsAndShowsTheMainMenu()
        ' The slot files are deleted first, so their presence later shows that start-up wrote
        ' them.
        For I As Integer = 1 To 4
            File.Delete(Path.Combine(Game.Dir, "S" & I & ".qls"))
        Next
        Game.Run(Iterator Function(G As Game)
                     Yield 2
                     Assert.Equal("MainMenu", G.Mode())
                     Assert.Equal(New Size(1280, 960), G.Form.Size)
                     Assert.Equal(Point.Empty, G.Form.Location)
                     Assert.Equal(105 * 120 * 90, G.Map().Length)
                     Assert.Equal("3", G.Map()(0, 0, 104))
                     For I As Integer = 1 To 4
                         Assert.True(File.Exists(Path.Combine(Game.Dir, "S" & I & ".qls")))
                     Next
                 End Function)
    End Sub

    <Fact>
    Public Sub ClosingTheWindowEndsTheLoopAndClosesTheProgram()
        Dim F As New Form1()
        ' The one-shot tick closes the form, and the test expects it to be disposed once Show
        ' returns.
        Using Ticker As New Timer() With {.Interval = 1}
            AddHandler Ticker.Tick, Sub()
                                        Ticker.Stop()
                                        F.Close()
                                    End Sub
            Ticker.Start()
            F.Show()
        End Using
        Assert.True(F.IsDisposed)
    End Sub
End Class
