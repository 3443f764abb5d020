''' <summary>
''' Tests Sonic3, built directly or taken from a running game, by reading its wave slots and music
''' track through reflection. Buffers and Music fetch the non-public Trx field and Bbx property so
''' the tests can check play status, looping, positions and volumes. The tests cover construction,
''' per-slot wave playback, music start, resume and stop, volume clamping, Silence, and the sounds
''' that explosions, the extinguisher and area changes trigger during play.
''' </summary>
Public Class SoundTests
    ''' <summary>
    ''' Trx and Bbx are not public, so reflection needs the instance and non-public flags together.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
    Private Shared ReadOnly Wave As String = Path.Combine(Game.Dir, "files", "wheeze.wav")
    Private Shared ReadOnly Tune As String = Path.Combine(Game.Dir, "adventure.mid")
    Private Shared ReadOnly Other As String = Path.Combine(Game.Dir, "blizz.mid")

    Private Shared Function Buffers(ByVal S As Sonic3) As SecondaryBuffer()
        Return CType(GetType(Sonic3).GetField("Trx", Flags).GetValue(S), SecondaryBuffer())
    End Function

    Private Shared Function Music(ByVal S As Sonic3) As Audio
        Return CType(GetType(Sonic3).GetProperty("Bbx", Flags).GetValue(S), Audio)
    End Function

    <Fact>
    Public Sub ConstructorsMakeTheSlotsAndSetTheVolumes()
        ' A count of 3 yields four slots, so the array holds count plus one, and every slot is
        ' empty until loaded.
        Dim Empty As New Sonic3(3, IntPtr.Zero)
        Assert.Equal(4, Buffers(Empty).Length)
        Assert.All(Buffers(Empty), Sub(B) Assert.Null(B))
        Assert.Equal({80, 80}, {Empty.WaveVol, Empty.MusicVol})
        Dim Loaded As New Sonic3(IntPtr.Zero, {Wave, Wave})
        Assert.All(Buffers(Loaded), Sub(B) Assert.Equal(-2000, B.Volume))
        ' A missing file makes the file-list constructor throw at once instead of leaving the slot
        ' empty.
        Assert.Throws(Of FileNotFoundException)(Function() New Sonic3(IntPtr.Zero, {Path.Combine(Game.Dir, "missing.wav")}))
    End Sub

    <Fact>
    Public Sub WavesPlayFromFilesAndSlotsLoopedOrNotAndStop()
        Dim S As New Sonic3(2, IntPtr.Zero)
        S.PlayWave(Wave, 0, True)
        Assert.True(Buffers(S)(0).Status.Playing)
        Assert.False(Buffers(S)(0).Status.Looping)
        ' Moving the cursor to 50 and then replaying the slot shows that PlayWave restarts from
        ' position 0.
        Buffers(S)(0).SetCurrentPosition(50)
        S.PlayWave(0, True)
        Assert.Equal(0, Buffers(S)(0).PlayPosition)
        S.PlayWaveLoop(Wave, 1, True)
        Assert.True(Buffers(S)(1).Status.Looping)
        ' Buffers loaded from a file take the wave volume, 80%.
        Assert.Equal({-2000, -2000}, {Buffers(S)(0).Volume, Buffers(S)(1).Volume})
        S.StopWave(1)
        Assert.False(Buffers(S)(1).Status.Playing)
        S.PlayWaveLoop(1, True)
        Assert.True(Buffers(S)(1).Status.Looping)
        ' An empty slot: PlayWave swallows the fault, PlayWaveLoop throws.
        S.PlayWave(2, True)
        Assert.Throws(Of NullReferenceException)(Sub() S.PlayWaveLoop(2, True))
        ' When the last argument is False, the file is loaded into slot 2 but not started.
        S.PlayWave(Wave, 2, False)
        Assert.False(Buffers(S)(2).Status.Playing)
    End Sub

    <Fact>
    Public Sub MusicStartsResumesStopsAndCanBePrevented()
        Dim S As New Sonic3(0, IntPtr.Zero)
        ' StopMusic returns the position where the music stopped, so with no track yet it returns
        ' 0.
        Assert.Equal(0.0, S.StopMusic())
        Assert.Equal(0.0, S.PlayMusic(Tune))
        Assert.Equal(Tune, S.Mfn)
        Assert.True(Music(S).Playing)
        Music(S).CurrentPosition = 12.5
        ' PlayMusic returns the old track's position, 12.5, and then starts the new file at the
        ' given 30.
        Assert.Equal(12.5, S.PlayMusic(Other, 30.0))
        Assert.Equal(Other, Music(S).FileName)
        Assert.Equal(30.0, Music(S).CurrentPosition)
        Assert.True(Music(S).Playing)
        Assert.Equal(30.0, S.StopMusic())
        Assert.True(Music(S).Stopped)
        Assert.Equal(0.0, S.StopMusic())
        ' With Prevent set, PlayMusic neither starts a track nor changes Mfn, which keeps the last
        ' file.
        S.Prevent = True
        S.PlayMusic(Tune)
        Assert.True(Music(S).Stopped)
        Assert.Equal(Other, S.Mfn)
    End Sub

    <Fact>
    Public Sub VolumesClampAndSetTheBuffersAndTheMusicInTheirOwnSteps()
        Dim S As New Sonic3(IntPtr.Zero, {Wave})
        S.PlayMusic(Tune)
        ' 150 clamps to 100, giving buffer volume 0; -5 gives -10000, and 80 gives -2000 for
        ' waves.
        S.SetWaveVolume(150)
        Assert.Equal(100, S.WaveVol)
        Assert.Equal(0, Buffers(S)(0).Volume)
        S.SetWaveVolume(-5)
        Assert.Equal(-10000, Buffers(S)(0).Volume)
        ' Music uses its own scale: 80 gives -200, and -1 clamps to 0, which gives -1000.
        Assert.True(S.SetMusicVolume(80))
        Assert.Equal(-200, Music(S).Volume)
        S.SetMusicVolume(-1)
        Assert.Equal(0, S.MusicVol)
        Assert.Equal(-1000, Music(S).Volume)
    End Sub

    <Fact>
    Public Sub SilenceStopsEveryBufferAndTheMusic()
        Dim S As New Sonic3(IntPtr.Zero, {Wave, Wave})
        S.PlayWaveLoop(0, True)
        S.PlayWave(1, True)
        S.PlayMusic(Tune)
        S.Silence()
        Assert.All(Buffers(S), Sub(B) Assert.False(B.Status.Playing))
        Assert.True(Music(S).Stopped)
    End Sub

    <Fact>
    Public Sub InPlayExplosionsAndTheExtinguisherPlayTheirSlotsAndAnAreaStartsItsMusicOnce()
        Game.Run(Iterator Function(G As Game)
                     G.StartTestRun()
                     Dim S As Sonic3 = CType(G.Get("Bbx"), Sonic3)
                     G.Call("Detonate", 30, 30)
                     Assert.True(Buffers(S)(1).Status.Playing)
                     ' The cell at 30,10 is set to ^ and a bullet is placed in shot slot 3. The
                     ' loop then yields until the cell turns to %, after which slot 0 should be
                     ' playing.
                     G.Map()(30, 10, 0) = "^"
                     Dim Shots() As Form1.Bullet = G.Shots()
                     Shots(3) = New Form1.Bullet(540, 200, 10800, Form1.Direction.East, Form1.BulletElement.Extinguisher, True)
                     Do Until G.Map()(30, 10, 0) = "%"
                         Yield 0
                     Loop
                     Assert.True(Buffers(S)(0).Status.Playing)
                     Dim Track As Audio = Music(S)
                     Track.CurrentPosition = 5
                     ' Reapplying the same area leaves the track at 5. Changing the area index at
                     ' 7,5 to 10 switches to blizz.mid from the start.
                     G.Call("MapApplyProperties")
                     Assert.Equal(5.0, Track.CurrentPosition)
                     CType(G.Get("WorldMapIndex"), Integer(,))(7, 5) = 10
                     G.Call("MapApplyProperties")
                     Assert.EndsWith("\blizz.mid", S.Mfn)
                     Assert.Equal(0.0, Track.CurrentPosition)
                     Assert.True(Track.Playing)
                 End Function)
    End Sub
End Class
