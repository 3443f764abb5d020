' Stand-in for Managed DirectX's DirectSound, which Linux lacks. It holds only the types and members
' that the game calls. A buffer needs its file to exist, as the real one does, and keeps its volume,
' position and play state; nothing is decoded and no sound is played.

Namespace Microsoft.DirectX.DirectSound
    Public Enum CooperativeLevel
        Normal = 1
        Priority = 2
    End Enum

    <Flags()> Public Enum BufferPlayFlags
        [Default] = 0
        Looping = 1
    End Enum

    Public Structure BufferStatus
        Public Playing As Boolean
        Public Looping As Boolean
    End Structure

    Public Class Device
        Public Sub SetCooperativeLevel(ByVal owner As IntPtr, ByVal level As CooperativeLevel)
        End Sub
    End Class

    Public Class SecondaryBuffer
        Implements IDisposable
        Public Volume As Integer
        Private Position As Integer
        Private State As BufferStatus

        Public Sub New(ByVal fileName As String, ByVal parent As Device)
            If Not File.Exists(fileName) Then Throw New FileNotFoundException("Sound file not found.", fileName)
        End Sub

        Public ReadOnly Property PlayPosition() As Integer
            Get
                Return Position
            End Get
        End Property

        Public ReadOnly Property Status() As BufferStatus
            Get
                Return State
            End Get
        End Property

        Public Sub SetCurrentPosition(ByVal newPosition As Integer)
            Position = newPosition
        End Sub

        Public Sub Play(ByVal priority As Integer, ByVal flags As BufferPlayFlags)
            State.Playing = True
            State.Looping = (flags And BufferPlayFlags.Looping) <> 0
        End Sub

        Public Sub [Stop]()
            State = New BufferStatus()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
