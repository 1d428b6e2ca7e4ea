Imports System.Runtime.InteropServices
Imports Xunit

' Closing Form1 runs End, so the program is tried in a process of its own, as a user starts it.
' In the same collection as Form1Tests, whose forms are hidden by then: the only visible Form1
' window is the program's.
<Collection("Form1 windows")>
Public Class ProgramTests

    <DllImport("libX11.so.6")>
    Private Shared Function XOpenDisplay(ByVal name As IntPtr) As IntPtr
    End Function

    <DllImport("libX11.so.6")>
    Private Shared Function XInternAtom(ByVal display As IntPtr, ByVal name As String, ByVal onlyIfExists As Boolean) As Long
    End Function

    <DllImport("libX11.so.6")>
    Private Shared Function XSendEvent(ByVal display As IntPtr, ByVal window As Long, ByVal propagate As Boolean, ByVal mask As Long, ByVal xevent As Long()) As Integer
    End Function

    <DllImport("libX11.so.6")>
    Private Shared Function XFlush(ByVal display As IntPtr) As Integer
    End Function

    Private Shared Function Xdotool(ByVal args As String) As String
        Dim run = Process.Start(New ProcessStartInfo("timeout", "20 xdotool " & args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim out = run.StandardOutput.ReadToEnd()
        run.WaitForExit()
        Return out.Trim()
    End Function

    <Fact>
    Public Sub ClosingTheWindowMidCountEndsTheProgram()
        Dim program = Process.Start(New ProcessStartInfo("mono", $"""{GetType(Form1).Assembly.Location}""") With {.UseShellExecute = False})
        Dim window = Long.Parse(Xdotool("search --sync --onlyvisible --name ^Form1$"))
        Xdotool($"mousemove --window {window} 50 48 click 1")
        Threading.Thread.Sleep(500)
        ' What a window manager's close button sends: a ClientMessage (33) of WM_PROTOCOLS,
        ' format 32, whose data is WM_DELETE_WINDOW.
        Dim display = XOpenDisplay(IntPtr.Zero)
        Dim xevent(23) As Long
        xevent(0) = 33
        xevent(4) = window
        xevent(5) = XInternAtom(display, "WM_PROTOCOLS", False)
        xevent(6) = 32
        xevent(7) = XInternAtom(display, "WM_DELETE_WINDOW", False)
        XSendEvent(display, window, False, 0, xevent)
        XFlush(display)
        Dim ended = program.WaitForExit(5000)
        If Not ended Then program.Kill()
        Assert.True(ended)
        Assert.Equal(0, program.ExitCode)
    End Sub
End Class
