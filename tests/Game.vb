Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Drives Form1 through its own handlers; its private members are reached by reflection.
Public MustInherit Class GameTest
    Implements IDisposable

    Private Const Members As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance
    ''' <summary>
    ''' Each test class instance builds its own game here and releases it in Dispose, so no game
    ''' state passes from one test to the next.
    ''' </summary>
    Protected ReadOnly f As Form1 = NewGame()

    ' Form1 as the program makes it, with init and init2 loading the shipped files.
    Protected Shared Function NewGame() As Form1
        ' Pointing the working directory at the build output makes relative file names such as
        ' hiscore.txt and soundstop.ini resolve there. This setting is process-wide, which is why
        ' test parallelization is turned off.
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        Dim game As New Form1
        ' The form is never shown, so no Load handler and no frame loop run; tests draw frames
        ' only by calling blt themselves.
        game.init()
        game.init2()
        Return game
    End Function

    Protected Shared Function Field(ByVal target As Object, ByVal name As String) As Object
        ' A name that matches no field makes GetField return Nothing, so a misspelt name ends in a
        ' NullReferenceException.
        Return target.GetType().GetField(name, Members).GetValue(target)
    End Function

    Protected Shared Sub SetField(ByVal target As Object, ByVal name As String, ByVal value As Object)
        target.GetType().GetField(name, Members).SetValue(target, value)
    End Sub

    Protected Shared Function Run(ByVal game As Form1, ByVal name As String, ByVal ParamArray args() As Object) As Object
        ' Invoke wraps any exception the handler throws in a TargetInvocationException, and args
        ' must match the method's parameters in count and type.
        Return GetType(Form1).GetMethod(name, Members).Invoke(game, args)
    End Function

    Protected Function Item(ByVal name As String) As Object
        Return Field(f, name)
    End Function

    Protected Function Sound(ByVal buffer As Integer) As DxVBLib.DirectSoundBuffer
        Return CType(Item("DS_Buffer"), DxVBLib.DirectSoundBuffer())(buffer)
    End Function

    Protected Function Playing(ByVal buffer As Integer) As Boolean
        ' These are the stub buffer's private flags, which Play sets and Stop clears, so tests can
        ' check sound state without any audio device.
        Return Field(Sound(buffer), "playing")
    End Function

    Protected Function Looping(ByVal buffer As Integer) As Boolean
        Return Field(Sound(buffer), "looping")
    End Function

    Protected Function TimerOf(ByVal name As String) As Timers.Timer
        Return Item(name)
    End Function

    ' A board with no run: colours 1 to 6 repeat along rows and columns.
    Protected Shared Function Board() As Integer(,)
        Dim b(7, 7) As Integer
        For i = 0 To 7
            For j = 0 To 7
                ' A step of one along the second index adds 2 and a step along the first index
                ' adds 1, both mod 6. For example, i = 0 gives 1,3,5,1,3,5,1,3 and j = 0 gives
                ' 1,2,3,4,5,6,1,2. Neighbours always differ, so no three match in a line, and
                ' values such as 7 and 8 stay free for tests to plant.
                b(i, j) = (i + 2 * j) Mod 6 + 1
            Next
        Next
        Return b
    End Function

    Protected Shared Sub SetBoard(ByVal game As Form1, ByVal b As Integer(,))
        ' Each field gets its own copy, so the game's later changes touch neither the test's array
        ' nor each other.
        SetField(game, "haiti", b.Clone())
        SetField(game, "d_haiti", b.Clone())
    End Sub

    Protected Sub Click(ByVal x As Integer, ByVal y As Integer, Optional ByVal button As MouseButtons = MouseButtons.Left)
        ' A move to the same point comes first, as it would from a real mouse, before the click
        ' itself.
        Run(f, "Table_MouseMove", f, New MouseEventArgs(MouseButtons.None, 0, x, y, 0))
        Run(f, "Table_Click", f, New MouseEventArgs(button, 1, x, y, 0))
    End Sub

    Protected Sub Key(ByVal code As Keys)
        Run(f, "keys_KeyDown", f, New KeyEventArgs(code))
    End Sub

    Protected Sub Type(ByVal text As String)
        For Each c In text
            Run(f, "keys_KeyPress", f, New KeyPressEventArgs(c))
        Next
    End Sub

    ' Draws frames as LoopBlt does until the condition holds.
    Protected Sub FramesUntil(ByVal done As Func(Of Boolean))
        ' The cap of 1000 frames makes a condition that never comes true fail the assertion below
        ' instead of hanging the test.
        For frame = 1 To 1000
            If done() Then Exit Sub
            f.blt()
        Next
        Assert.True(done())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        f.Dispose()
        ' Removes any high-score table a test wrote, so it is not left in the shared output
        ' directory for the next test.
        IO.File.Delete("hiscore.txt")
    End Sub
End Class
