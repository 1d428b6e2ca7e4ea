Imports System.Windows.Forms
Imports Xunit

' Form1 is never closed or disposed here: its Disposed handler runs End, which would end the
' test host. Each test stops its count and hides its form before it returns.
Public Class Form1Tests

    Private Shared Sub PumpUntil(ByVal done As Func(Of Boolean), ByVal ms As Integer)
        Dim until = Date.Now.AddMilliseconds(ms)
        Do Until done() OrElse Date.Now > until
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
    End Sub

    Private Shared Sub Pump(ByVal ms As Integer)
        PumpUntil(Function() False, ms)
    End Sub

    Private Shared Function Shown() As Form1
        Dim form As New Form1()
        form.Show()
        Pump(50)
        Return form
    End Function

    Private Shared Sub Press(ByVal form As Form1, ByVal button As String)
        CType(form.Controls(button), Button).PerformClick()
    End Sub

    Private Shared Function Count(ByVal form As Form1) As Integer
        Return CInt(form.Controls("Label1").Text)
    End Function

    Private Shared Function Bar(ByVal form As Form1) As Integer
        Return CType(form.Controls("ProgressBar1"), ProgressBar).Value
    End Function

    ' Stop, then pump until the count's last Invoke has run and its thread has ended.
    Private Shared Sub StopCount(ByVal form As Form1)
        Press(form, "Button2")
        Pump(200)
    End Sub

    <Fact>
    Public Sub LoadClearsTheLabel()
        Dim form = Shown()
        Assert.Equal("", form.Controls("Label1").Text)
        form.Hide()
    End Sub

    <Fact>
    Public Sub StartCountsUpWhileTheBarClimbs()
        Dim form = Shown()
        Press(form, "Button1")
        Pump(300)
        Dim first = Count(form)
        Pump(300)
        StopCount(form)
        Assert.True(Count(form) > first, $"label {first} then {Count(form)}")
        Assert.Equal(Count(form) + 1, Bar(form))
        form.Hide()
    End Sub

    <Fact>
    Public Sub StopKeepsTheNumberAndStartCountsFromZeroAgain()
        Dim form = Shown()
        StopCount(form)
        Assert.Equal("", form.Controls("Label1").Text)
        Press(form, "Button1")
        Pump(400)
        StopCount(form)
        Dim stopped = Count(form)
        Pump(300)
        Assert.True(stopped > 0)
        Assert.Equal(stopped, Count(form))
        Press(form, "Button1")
        PumpUntil(Function() Count(form) <> stopped, 2000)
        Assert.Equal(0, Count(form))
        StopCount(form)
        form.Hide()
    End Sub

    <Fact>
    Public Sub BarDropsToZeroAfterAHundredAndClimbsAgain()
        Dim form = Shown()
        Press(form, "Button1")
        PumpUntil(Function() form.Controls("Label1").Text <> "" AndAlso Count(form) >= 102, 20000)
        StopCount(form)
        Assert.True(Count(form) >= 102)
        Assert.Equal(Count(form) - 100, Bar(form))
        form.Hide()
    End Sub
End Class
