' Stand-in for Managed DirectX's Direct3D, which Linux lacks. It holds only the types and members
' that the game calls. Nothing is rendered: Present fills the window with the colour last passed to
' Clear and waits for the next 1/60-second step, as a real present waits for the display.

Namespace Microsoft.DirectX
    Public Structure Matrix
    End Structure
End Namespace

Namespace Microsoft.DirectX.Direct3D
    Public Enum DeviceType
        Hardware = 1
    End Enum

    <Flags()> Public Enum CreateFlags
        SoftwareVertexProcessing = &H20
    End Enum

    Public Enum SwapEffect
        Discard = 1
    End Enum

    Public Enum Cull
        CounterClockwise = 3
    End Enum

    Public Enum Blend
        SourceAlpha = 5
        InvSourceAlpha = 6
    End Enum

    <Flags()> Public Enum ClearFlags
        Target = 1
    End Enum

    <Flags()> Public Enum Usage
        None = 0
        [WriteOnly] = 8
    End Enum

    Public Enum Pool
        Managed = 1
    End Enum

    Public Enum Format
        Unknown = 0
    End Enum

    Public Enum Filter
        None = 1
    End Enum

    <Flags()> Public Enum LockFlags
        None = 0
    End Enum

    <Flags()> Public Enum VertexFormats
        Transformed = 4
        Diffuse = &H40
        Texture1 = &H100
    End Enum

    Public Enum PrimitiveType
        TriangleList = 4
    End Enum

    Public Class PresentParameters
        Public SwapEffect As SwapEffect
        Public DeviceWindow As Control
        Public Windowed As Boolean
    End Class

    Public Class RenderStates
        Public CullMode As Cull
        Public AlphaBlendEnable As Boolean
        Public SourceBlend As Blend
        Public DestinationBlend As Blend
    End Class

    Public Class CustomVertex
        Public Structure TransformedColoredTextured
            Public Const Format As VertexFormats = VertexFormats.Transformed Or VertexFormats.Diffuse Or VertexFormats.Texture1
            Public X, Y, Z, Rhw As Single
            Public Color As Integer
            Public Tu, Tv As Single

            Public Sub New(ByVal xvalue As Single, ByVal yvalue As Single, ByVal zvalue As Single, ByVal rhwvalue As Single, ByVal c As Integer, ByVal u As Single, ByVal v As Single)
                X = xvalue : Y = yvalue : Z = zvalue : Rhw = rhwvalue
                Color = c : Tu = u : Tv = v
            End Sub
        End Structure
    End Class

    Public Class Texture
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TextureLoader
        ' The named file must exist, as for the real loader; nothing is decoded.
        Public Shared Function FromFile(ByVal device As Device, ByVal srcFile As String, ByVal width As Integer, ByVal height As Integer, ByVal mipLevels As Integer, ByVal usage As Usage, ByVal format As Format, ByVal pool As Pool, ByVal filter As Filter, ByVal mipFilter As Filter, ByVal colorKey As Integer) As Texture
            If Not File.Exists(srcFile) Then Throw New FileNotFoundException("Texture file not found.", srcFile)
            Return New Texture()
        End Function
    End Class

    ''' <summary>
    ''' Holds an array of the vertex type and length it was made with. Lock returns that same array
    ''' every time, so what was written last frame stays.
    ''' </summary>
    Public Class VertexBuffer
        Implements IDisposable
        Private ReadOnly Vertices As Array

        Public Sub New(ByVal typeVertexType As Type, ByVal numVerts As Integer, ByVal device As Device, ByVal usage As Usage, ByVal vertexFormat As VertexFormats, ByVal pool As Pool)
            Vertices = Array.CreateInstance(typeVertexType, numVerts)
        End Sub

        Public Function Lock(ByVal offsetToLock As Integer, ByVal flags As LockFlags) As Array
            Return Vertices
        End Function

        Public Sub Unlock()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Device
        Implements IDisposable
        Public ReadOnly RenderState As New RenderStates()
        Public VertexFormat As VertexFormats
        Private ReadOnly Window As Control
        Private ReadOnly Clock As Stopwatch = Stopwatch.StartNew()
        Private ClearColor As Color = Color.Black

        ''' <summary>
        ''' Keeps only the window. The adapter, device type, creation flags and presentation
        ''' parameters are ignored here, whereas Direct3D builds its device from them and throws
        ''' when it cannot.
        ''' </summary>
        Public Sub New(ByVal adapter As Integer, ByVal deviceType As DeviceType, ByVal renderWindow As Control, ByVal behaviorFlags As CreateFlags, ByVal presentationParameters() As PresentParameters)
            Window = renderWindow
        End Sub

        Public Sub Clear(ByVal flags As ClearFlags, ByVal color As Color, ByVal zdepth As Single, ByVal stencil As Integer)
            ClearColor = color
        End Sub

        Public Sub BeginScene()
        End Sub

        Public Sub EndScene()
        End Sub

        Public Sub SetTexture(ByVal stage As Integer, ByVal texture As Texture)
        End Sub

        Public Sub SetStreamSource(ByVal streamNumber As Integer, ByVal streamData As VertexBuffer, ByVal offsetInBytes As Integer)
        End Sub

        ''' <summary>
        ''' Draws nothing, unlike Direct3D, which rasterizes the primitives from the bound stream
        ''' source and texture. Tests read what the game wrote into the locked vertex arrays
        ''' instead.
        ''' </summary>
        Public Sub DrawPrimitives(ByVal primitiveType As PrimitiveType, ByVal startVertex As Integer, ByVal primitiveCount As Integer)
        End Sub

        Public Sub Present()
            Using G As Graphics = Window.CreateGraphics()
                G.Clear(ClearColor)
            End Using
            Dim NextStep As Long = Clock.ElapsedTicks * 60 \ Stopwatch.Frequency + 1
            Dim Wait As Long = (NextStep * Stopwatch.Frequency \ 60 - Clock.ElapsedTicks) * 1000 \ Stopwatch.Frequency
            If Wait > 0 Then Thread.Sleep(CInt(Wait))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
