' Stand-in for Managed DirectX's AudioVideoPlayback, which Linux lacks. It holds only the members
' that the game calls. Audio needs its file to exist, as the real one does, and keeps its play
' state, position and volume; nothing is decoded and no sound is played.

Namespace Microsoft.DirectX.AudioVideoPlayback
    Public Class Audio
        Implements IDisposable
        Public Event Ending As EventHandler
        Public Event Pausing As EventHandler
        Public Event Starting As EventHandler
        Public Event Stopping As EventHandler
        Public Event Disposing As EventHandler
        Public CurrentPosition As Double
        Public Volume As Integer
        Private IsPlaying As Boolean
        Private Name As String

        Public Shared Function FromFile(ByVal fileName As String, ByVal autoRun As Boolean) As Audio
            Dim A As New Audio()
            A.Open(fileName, autoRun)
            Return A
        End Function

        Public Sub Open(ByVal fileName As String, ByVal autoRun As Boolean)
            If Not File.Exists(fileName) Then Throw New FileNotFoundException("Audio file not found.", fileName)
            Name = fileName
            CurrentPosition = 0
            IsPlaying = False
            If autoRun Then Play()
        End Sub

        Public ReadOnly Property FileName() As String
            Get
                Return Name
            End Get
        End Property

        Public ReadOnly Property Playing() As Boolean
            Get
                Return IsPlaying
            End Get
        End Property

        Public ReadOnly Property Stopped() As Boolean
            Get
                Return Not IsPlaying
            End Get
        End Property

        Public Sub Play()
            IsPlaying = True
            RaiseEvent Starting(Me, EventArgs.Empty)
        End Sub

        Public Sub [Stop]()
            IsPlaying = False
            RaiseEvent Stopping(Me, EventArgs.Empty)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            RaiseEvent Disposing(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace
