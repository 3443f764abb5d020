Imports System.Reflection
Imports System.Runtime.ExceptionServices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the real program as its Sub Main does (New Form1, Show, which runs Form1_Load's loop) and
''' drives it from a WinForms Timer inside that loop. The script yields how many timer ticks, about
''' one a frame, to wait before it goes on; when it ends, Escape closes the program.
''' </summary>
Friend Class Game
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
    Public ReadOnly Form As New Form1()
    Public Shared ReadOnly Dir As String = Application.StartupPath

    Public Shared Sub Run(ByVal Script As Func(Of Game, IEnumerable(Of Integer)))
        Dim G As New Game()
        Dim Steps As IEnumerator(Of Integer) = Script(G).GetEnumerator()
        Dim Waiting As Integer
        Dim Failure As ExceptionDispatchInfo = Nothing
        Dim Ticker As New Timer() With {.Interval = 1}
        AddHandler Ticker.Tick, Sub()
                                    If Waiting > 0 Then
                                        Waiting -= 1
                                        Return
                                    End If
                                    Try
                                        If Steps.MoveNext() Then
                                            Waiting = Steps.Current
                                            Return
                                        End If
                                    Catch ex As Exception
                                        If TypeOf ex Is TargetInvocationException Then ex = ex.InnerException
                                        Failure = ExceptionDispatchInfo.Capture(ex)
                                    End Try
                                    Ticker.Stop()
                                    G.Press(Keys.Escape)
                                End Sub
        Ticker.Start()
        G.Form.Show()
        Ticker.Dispose()
        G.Form.Dispose()
        If Failure IsNot Nothing Then Failure.Throw()
        Assert.False(Steps.MoveNext(), "The program ended before the script did.")
    End Sub

    ''' <summary>A key pressed and released through the form's key events.</summary>
    Public Sub Press(ByVal Key As Keys)
        Raise("OnKeyDown", Key)
        Raise("OnKeyUp", Key)
    End Sub

    Private Sub Raise(ByVal Name As String, ByVal Key As Keys)
        GetType(Control).GetMethod(Name, Flags).Invoke(Form, New Object() {New KeyEventArgs(Key)})
    End Sub

    Public Function [Get](ByVal Name As String) As Object
        Return GetType(Form1).GetField(Name, Flags).GetValue(Form)
    End Function

    Public Sub [Set](ByVal Name As String, ByVal Value As Object)
        Dim F As FieldInfo = GetType(Form1).GetField(Name, Flags)
        F.SetValue(Form, Convert.ChangeType(Value, F.FieldType))
    End Sub

    Public Function [Call](ByVal Name As String, ByVal ParamArray Args() As Object) As Object
        Return GetType(Form1).GetMethod(Name, Flags).Invoke(Form, Args)
    End Function

    Public Function Mode() As String
        Return [Get]("Dispmode").ToString()
    End Function

    ''' <summary>The cells of every map, by column, row and map.</summary>
    Public Function Map() As String(,,)
        Return CType([Get]("Map"), String(,,))
    End Function
End Class
