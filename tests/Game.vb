<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the real program as its Sub Main does (New Form1, Show, which runs Form1_Load's loop) and
''' drives it from a WinForms Timer inside that loop. The script yields how many frames to wait
''' before it goes on; when it ends, Escape closes the program.
''' </summary>
Friend Class Game
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
    Public ReadOnly Form As New Form1()
    Public Shared ReadOnly Dir As String = Application.StartupPath
    Private Steps As IEnumerator(Of Integer)
    Private Waiting, Ticks, LastTick As Integer
    Private Failure As ExceptionDispatchInfo

    Public Shared Sub Run(ByVal Script As Func(Of Game, IEnumerable(Of Integer)))
        Dim G As New Game()
        G.Steps = Script(G).GetEnumerator()
        Using Ticker As New Timer() With {.Interval = 1}
            AddHandler Ticker.Tick, Sub()
                                        If G.NextStep() Then Return
                                        Ticker.Stop()
                                        G.Press(Keys.Escape)
                                    End Sub
            Ticker.Start()
            G.Form.Show()
        End Using
        G.Form.Dispose()
        If G.Failure IsNot Nothing Then G.Failure.Throw()
        Assert.False(G.Steps.MoveNext(), "The program ended before the script did.")
    End Sub

    ''' <summary>Goes on with the script once its wait is over; False when it has ended.</summary>
    Private Function NextStep() As Boolean
        Try
            ' The timer may fire more than once between two frames; only a new frame counts.
            If Int("Tick") = LastTick Then Return True
            LastTick = Int("Tick")
            Ticks += 1
            If Ticks > 3600 Then Throw New TimeoutException("The script ran over a minute.")
            If Waiting > 0 Then
                Waiting -= 1
                Return True
            End If
            If Not Steps.MoveNext() Then Return False
            Waiting = Steps.Current
            Return True
        Catch ex As Exception
            If TypeOf ex Is TargetInvocationException Then ex = ex.InnerException
            Failure = ExceptionDispatchInfo.Capture(ex)
            Return False
        End Try
    End Function

    ''' <summary>Keys pressed and released, one after another, through the form's key events.</summary>
    Public Sub Press(ByVal ParamArray Keys() As Keys)
        For Each K As Keys In Keys
            Hold(K)
            Release(K)
        Next
    End Sub

    Public Sub Hold(ByVal Key As Keys)
        GetType(Control).GetMethod("OnKeyDown", Flags).Invoke(Form, New Object() {New KeyEventArgs(Key)})
    End Sub

    Public Sub Release(ByVal Key As Keys)
        GetType(Control).GetMethod("OnKeyUp", Flags).Invoke(Form, New Object() {New KeyEventArgs(Key)})
    End Sub

    ''' <summary>Picks TEST RUN on the main menu: play starts at the start position.</summary>
    Public Sub StartTestRun()
        Press(Keys.Enter)
        Assert.Equal("Regular", Mode())
    End Sub

    Public Function [Get](ByVal Name As String) As Object
        Return GetType(Form1).GetField(Name, Flags).GetValue(Form)
    End Function

    Public Sub [Set](ByVal Name As String, ByVal Value As Object)
        GetType(Form1).GetField(Name, Flags).SetValue(Form, Value)
    End Sub

    Public Function [Call](ByVal Name As String, ByVal ParamArray Args() As Object) As Object
        Return GetType(Form1).GetMethod(Name, Flags).Invoke(Form, Args)
    End Function

    Public Function Int(ByVal Name As String) As Integer
        Return CInt([Get](Name))
    End Function

    Public Function Pt(ByVal Name As String) As Point
        Return CType([Get](Name), Point)
    End Function

    ''' <summary>The first line of the text on screen.</summary>
    Public Function Text() As String
        Return CType([Get]("CusText"), String())(0)
    End Function

    Public Function Mode() As String
        Return [Get]("Dispmode").ToString()
    End Function

    ''' <summary>The ten bullet slots: 0 to 2 the player's, 3 to 9 the enemies'.</summary>
    Public Function Shots() As Form1.Bullet()
        Return CType([Get]("Bullets"), Form1.Bullet())
    End Function

    Public Function Enemies() As Form1.Darksider()
        Return CType([Get]("Darksiders"), Form1.Darksider())
    End Function

    ''' <summary>The cells of every map, by column, row and map; changes write through.</summary>
    Public Function Map() As String(,,)
        Return CType([Get]("Map"), String(,,))
    End Function
End Class
