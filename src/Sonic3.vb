' Plays sound effects through DirectSound secondary buffers held in numbered slots, and background
' music through a single AudioVideoPlayback Audio object. The winmm PlaySound call is used only to
' purge sounds. A constructor creates the device and sizes the slot array, leaving it either empty
' or filled from a list of files. The filename overloads of PlayWave and PlayWaveLoop replace a
' slot, and the index-only overloads replay it. Volumes are kept as 0-100 percentages in WaveVol
' and MusicVol and converted whenever they are applied, and the Ending handler makes music loop.
Imports Microsoft.DirectX.DirectSound
Imports Microsoft.DirectX.AudioVideoPlayback

Public Class Sonic3

    Private Declare Function PlaySound Lib "winmm.dll" Alias "PlaySoundA" (ByVal lpszName As String, ByVal hModule As Integer, ByVal dwFlags As Integer) As Integer

    ''' <summary>
    ''' Flag values for PlaySound's dwFlags parameter; Silence uses SND_PURGE.
    ''' </summary>
    Public Const SND_APPLICATION As Integer = &H80
    Public Const SND_ALIAS As Integer = &H10000
    Public Const SND_ALIAS_ID As Integer = &H110000
    Public Const SND_ASYNC As Integer = &H1
    Public Const SND_FILENAME As Integer = &H20000
    Public Const SND_LOOP As Integer = &H8
    Public Const SND_MEMORY As Integer = &H4
    Public Const SND_NODEFAULT As Integer = &H2
    Public Const SND_NOSTOP As Integer = &H10
    Public Const SND_NOWAIT As Integer = &H2000
    Public Const SND_PURGE As Integer = &H40
    Public Const SND_RESOURCE As Integer = &H40004
    Public Const SND_SYNC As Integer = &H0

    ''' <summary>
    ''' When True, PlayMusic still stops the current music but starts nothing new.
    ''' </summary>
    Public Prevent As Boolean
    WithEvents Bbx As Microsoft.DirectX.AudioVideoPlayback.Audio
    Private DS As Microsoft.DirectX.DirectSound.Device
    Private Trx() As Microsoft.DirectX.DirectSound.SecondaryBuffer
    Public MusicVol As Integer
    Public WaveVol As Integer
    ''' <summary>
    ''' Filename of the last music that PlayMusic started. It is left unchanged when Prevent blocks
    ''' a call.
    ''' </summary>
    Public Mfn As String = String.Empty

    Public Sub PlayWave(ByVal Filename As String, ByVal Trxnum As Integer, ByVal PlayBool As Boolean)
        ' A new buffer is built on every call and replaces whatever was in the slot, which is
        ' disposed, and takes the wave volume. Trxnum must lie within the array sized by the
        ' constructor.
        If Trx(Trxnum) IsNot Nothing Then Trx(Trxnum).Dispose()
        Trx(Trxnum) = New Microsoft.DirectX.DirectSound.SecondaryBuffer(Filename, DS)
        SetWaveVolume(WaveVol)
        If PlayBool Then
            Trx(Trxnum).Play(0, BufferPlayFlags.Default)
        End If
    End Sub

    ''' <summary>
    ''' Rewinds before playing, so a replay always starts at the beginning. Any exception, such as
    ''' one from an empty slot, is swallowed and nothing plays.
    ''' </summary>
    Public Sub PlayWave(ByVal Trxnum As Integer, ByVal PlayBool As Boolean)
        Try
            If PlayBool Then
                Trx(Trxnum).SetCurrentPosition(0)
                Trx(Trxnum).Play(0, BufferPlayFlags.Default)
            End If
        Catch ex As Exception
            'some random occurrence that we can't explain.
        End Try
    End Sub

    Public Sub PlayWaveLoop(ByVal Filename As String, ByVal Trxnum As Integer, ByVal PlayBool As Boolean)
        If Trx(Trxnum) IsNot Nothing Then Trx(Trxnum).Dispose()
        Trx(Trxnum) = New Microsoft.DirectX.DirectSound.SecondaryBuffer(Filename, DS)
        SetWaveVolume(WaveVol)
        If PlayBool Then
            Trx(Trxnum).Play(0, BufferPlayFlags.Looping)
        End If
    End Sub

    ''' <summary>
    ''' Unlike the index-only PlayWave, this does not rewind, and an empty slot raises an exception.
    ''' </summary>
    Public Sub PlayWaveLoop(ByVal trxnum As Integer, ByVal PlayBool As Boolean)
        If PlayBool Then
            Trx(trxnum).Play(0, BufferPlayFlags.Looping)
        End If
    End Sub

    ''' <summary>
    ''' Stops without rewinding; the index-only PlayWave rewinds on its next call.
    ''' </summary>
    Public Sub StopWave(ByVal Trxnum As Integer)
        Trx(Trxnum).Stop()
    End Sub

    ''' <summary>
    ''' Returns the position where the previous music stopped, or 0 when none was playing, so the
    ''' value can later be passed to the StartAt overload to resume. The first call creates Bbx with
    ''' autoplay, and later calls reopen it with autoplay.
    ''' </summary>
    Public Function PlayMusic(ByVal Filename As String) As Double
        Dim Ok As Double
        Ok = StopMusic()
        If Prevent = True Then Return Ok
        If Bbx Is Nothing Then
            Bbx = Audio.FromFile(Filename, True)
            SetMusicVolume(MusicVol)
        ElseIf Bbx.Playing = False Then
            Bbx.Open(Filename, True)
        End If
        Mfn = Filename
        Return Ok
    End Function

    ''' <summary>
    ''' Opens the file without autoplay so the position can be set before Play; with autoplay the
    ''' track would start from 0.
    ''' </summary>
    Public Function PlayMusic(ByVal Filename As String, ByVal StartAt As Double) As Double
        Dim Ok As Double
        Ok = StopMusic()
        If Prevent = True Then Return Ok
        If Bbx Is Nothing Then
            Bbx = Audio.FromFile(Filename, False)
            SetMusicVolume(MusicVol)
            Bbx.CurrentPosition = StartAt
            Bbx.Play()
        ElseIf Bbx.Playing = False Then
            Bbx.Open(Filename, False)
            Bbx.CurrentPosition = StartAt
            Bbx.Play()
        End If
        Mfn = Filename
        Return Ok
    End Function

    ''' <summary>
    ''' The result stays at Double's default of 0 when there is no music or it is already stopped.
    ''' </summary>
    Public Function StopMusic() As Double
        If Bbx IsNot Nothing Then
            If Bbx.Stopped = False Then
                StopMusic = Bbx.CurrentPosition
                Bbx.Stop()
            End If
        End If
    End Function

    Public Sub SetWaveVolume(ByVal Percent As Integer)
        If Percent > 100 Then
            WaveVol = 100
        ElseIf Percent < 0 Then
            WaveVol = 0
        Else
            WaveVol = Percent
        End If
        Dim DB As Integer
        ' DirectSound volume is in hundredths of a decibel, so 80 percent gives -2000 and 0
        ' percent gives -10000. Empty slots are skipped.
        DB = (WaveVol - 100) * 100
        For A As Integer = 0 To Trx.GetUpperBound(0)
            If Trx(A) IsNot Nothing Then Trx(A).Volume = DB
        Next
    End Sub

    Public Function SetMusicVolume(ByVal Percent As Integer) As Boolean
        Try
            Dim DB As Integer
            If Percent > 100 Then
                MusicVol = 100
            ElseIf Percent < 0 Then
                MusicVol = 0
            Else
                MusicVol = Percent
            End If
            ' This scale is ten times smaller than the one for waves: 80 percent gives -200 and 0
            ' gives -1000. When there is no Bbx yet, only MusicVol is stored, and PlayMusic
            ' applies it once Bbx is created.
            DB = (MusicVol - 100) * 10
            If Not (Bbx Is Nothing) Then Bbx.Volume = DB
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Silence()
        PlaySound(String.Empty, 0, SND_PURGE)
        For A As Integer = 0 To Trx.GetUpperBound(0)
            If Trx(A) IsNot Nothing Then StopWave(A)
        Next
        StopMusic()
    End Sub


    Public Sub New(ByVal NumTraxEx As Integer, ByVal WindowHandle As IntPtr)
        DS = New Microsoft.DirectX.DirectSound.Device
        DS.SetCooperativeLevel(WindowHandle, Microsoft.DirectX.DirectSound.CooperativeLevel.Priority)
        ' ReDim takes an upper bound, so a NumTraxEx of 10 gives 11 empty slots, numbered 0 to 10.
        ' SetWaveVolume then only stores WaveVol, because no buffer exists yet.
        ReDim Trx(NumTraxEx)
        SetWaveVolume(80)
        SetMusicVolume(80)
    End Sub

    Public Sub New(ByVal WindowHandle As IntPtr, ByVal TrackNameList() As String)
        DS = New Microsoft.DirectX.DirectSound.Device
        DS.SetCooperativeLevel(WindowHandle, Microsoft.DirectX.DirectSound.CooperativeLevel.Normal)
        ' Each name is loaded into the slot with the same index, so the list's order fixes the
        ' slot numbers.
        ReDim Trx(TrackNameList.GetUpperBound(0))
        For A As Integer = 0 To Trx.GetUpperBound(0)
            Trx(A) = New Microsoft.DirectX.DirectSound.SecondaryBuffer(TrackNameList(A), DS)
        Next
        SetWaveVolume(80)
        SetMusicVolume(80)
    End Sub

#Region "Shifty redirectory"

    ''' <summary>
    ''' Rewinding and replaying on Ending makes every music track loop.
    ''' </summary>
    Private Sub Bbx_Ending(ByVal sender As Object, ByVal e As System.EventArgs) Handles Bbx.Ending
        'It looped...
        Bbx.CurrentPosition = 0
        Bbx.Play()
    End Sub

    Private Sub Bbx_Pausing(ByVal sender As Object, ByVal e As System.EventArgs) Handles Bbx.Pausing
        'You shouldn't be pausing this...

    End Sub

    Private Sub Bbx_Starting(ByVal sender As Object, ByVal e As System.EventArgs) Handles Bbx.Starting
        'I haven't programmed the thing to hold on to the amount played...

    End Sub

    Private Sub Bbx_Stopping(ByVal sender As Object, ByVal e As System.EventArgs) Handles Bbx.Stopping
        'I haven't programmed the thing to hold on to the amount played...

    End Sub

    Private Sub Bbx_Disposing(ByVal sender As Object, ByVal e As System.EventArgs) Handles Bbx.Disposing
        'Process keeps throwing this at us!
    End Sub

#End Region

End Class
