' Runs MouseRestric.exe as its users do, under Mono on this process's X display, one test at a time.
Public Class ProgramTests
    Implements IDisposable

    Private Const Scope As String = "MouseScope00100001000080000600"
    Private ReadOnly Started As New List(Of Process)

    Private Declare Function XOpenDisplay Lib "libX11" (ByVal name As IntPtr) As IntPtr
    Private Declare Function XDefaultRootWindow Lib "libX11" (ByVal display As IntPtr) As IntPtr
    Private Declare Function XQueryTree Lib "libX11" (ByVal display As IntPtr, ByVal window As IntPtr, ByRef root As IntPtr, ByRef parent As IntPtr, ByRef children As IntPtr, ByRef count As Integer) As Integer
    Private Declare Function XGetWindowAttributes Lib "libX11" (ByVal display As IntPtr, ByVal window As IntPtr, ByVal attributes() As Integer) As Integer
    Private Declare Function XInternAtom Lib "libX11" (ByVal display As IntPtr, ByVal name As String, ByVal onlyIfExists As Boolean) As IntPtr
    Private Declare Function XSendEvent Lib "libX11" (ByVal display As IntPtr, ByVal window As IntPtr, ByVal propagate As Boolean, ByVal mask As IntPtr, ByVal message() As Long) As Integer
    Private Declare Function XCloseDisplay Lib "libX11" (ByVal display As IntPtr) As Integer

    Private Function Start(ByVal argument As String) As Process
        ' The executable path is quoted so a base directory containing spaces stays one argument
        ' to mono. UseShellExecute must be False so that "mono" is started as a program found on
        ' the path, not opened as a document.
        Dim program = Process.Start(New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MouseRestric.exe") & """ " & argument) With {.UseShellExecute = False})
        ' Every launched process is recorded here so Dispose can stop any that are still running.
        ' xUnit disposes each test's instance when that test ends.
        Started.Add(program)
        Return program
    End Function

    ' Moves the pointer to (x, y) until it is found at expected, for up to 30 seconds, and returns where it is.
    Private Shared Function PointerAfterMove(ByVal x As Integer, ByVal y As Integer, ByVal expected As Point) As Point
        Dim clock = Stopwatch.StartNew()
        ' The move is retried because the program may not yet be restricting the pointer when the
        ' test starts. The real position is returned, so a failed assertion shows where the
        ' pointer ended up.
        Do
            Cursor.Position = New Point(x, y)
            Threading.Thread.Sleep(100)
        Loop Until Cursor.Position = expected OrElse clock.ElapsedMilliseconds > 30000
        Return Cursor.Position
    End Function

    ' Sends WM_DELETE_WINDOW, as a window manager's close does, to each shown top-level window: the program's form.
    Private Shared Sub CloseShownWindows()
        Dim display = XOpenDisplay(IntPtr.Zero)
        Dim root, parent, children As IntPtr, count As Integer
        XQueryTree(display, XDefaultRootWindow(display), root, parent, children, count)
        ' The message array is 24 Longs, the size of an XEvent union on 64-bit X. Indices 4 to 7
        ' are the window, message_type, format and the first data long of an XClientMessageEvent.
        Dim attributes(35) As Integer, message(23) As Long
        message(0) = 33 ' ClientMessage
        message(5) = XInternAtom(display, "WM_PROTOCOLS", False).ToInt64()
        ' Format 32 tells the receiver to read the data as longs, which is where the
        ' WM_DELETE_WINDOW atom is placed.
        message(6) = 32
        message(7) = XInternAtom(display, "WM_DELETE_WINDOW", False).ToInt64()
        For index = 0 To count - 1
            ' XQueryTree returns the children as a packed array of window IDs, one pointer-size
            ' each.
            Dim window = Marshal.ReadIntPtr(children, index * IntPtr.Size)
            XGetWindowAttributes(display, window, attributes)
            If attributes(23) = 2 Then ' map_state IsViewable
                message(4) = window.ToInt64()
                ' An event mask of zero delivers the event to the client that created the window.
                ' That client is the program under test, not any window manager.
                XSendEvent(display, window, False, IntPtr.Zero, message)
            End If
        Next
        XCloseDisplay(display)
    End Sub

    <Fact>
    Public Sub MalformedArgumentQuitsAtOnce()
        ' The four arguments are empty, one digit short of Scope, misspelled, and containing a
        ' non-digit. Each one must make the program exit on its own with code 0.
        For Each argument In {"", "MouseScope0010000100008000060", "MouseSkope00100001000080000600", "MouseScope00100001000080000x00"}
            Dim program = Start(argument)
            Assert.True(program.WaitForExit(30000), argument)
            Assert.Equal(0, program.ExitCode)
        Next
    End Sub

    <Fact>
    Public Sub PointerIsKeptInsideTheRectangle()
        Start(Scope)
        ' With Scope, (5, 5) is expected to clamp to the top-left corner (100, 100). (1000, 700)
        ' should clamp to (799, 599), and (300, 300) lies inside and stays put.
        Assert.Equal(New Point(100, 100), PointerAfterMove(5, 5, New Point(100, 100)))
        Assert.Equal(New Point(799, 599), PointerAfterMove(1000, 700, New Point(799, 599)))
        Assert.Equal(New Point(300, 300), PointerAfterMove(300, 300, New Point(300, 300)))
    End Sub

    <Fact>
    Public Sub ClosingReleasesThePointer()
        Dim program = Start(Scope)
        Assert.Equal(New Point(100, 100), PointerAfterMove(5, 5, New Point(100, 100)))
        Dim clock = Stopwatch.StartNew() ' the form may be shown a little after the hook is in place
        Do
            ' The close is repeated about once a second because the form may not be viewable yet
            ' on the first tries.
            CloseShownWindows()
        Loop Until program.WaitForExit(1000) OrElse clock.ElapsedMilliseconds > 30000
        Assert.True(program.HasExited)
        Assert.Equal(0, program.ExitCode)
        ' Once the program has exited, the pointer must reach (5, 5) freely.
        Assert.Equal(New Point(5, 5), PointerAfterMove(5, 5, New Point(5, 5)))
    End Sub

    <Fact>
    Public Sub SecondInstanceQuitsAndTheFirstRectangleHolds()
        Start(Scope)
        Assert.Equal(New Point(100, 100), PointerAfterMove(5, 5, New Point(100, 100)))
        ' The second instance asks for a different rectangle. It must exit with code 0 while the
        ' first instance's clamp to (100, 100) still holds.
        Dim second = Start("MouseScope00200002000090000700")
        Assert.True(second.WaitForExit(30000))
        Assert.Equal(0, second.ExitCode)
        Assert.Equal(New Point(100, 100), PointerAfterMove(5, 5, New Point(100, 100)))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each program In Started
            ' A running program is killed and then waited on, so the next test does not begin with
            ' the pointer still restricted.
            If Not program.HasExited Then program.Kill()
            program.WaitForExit()
        Next
    End Sub
End Class
