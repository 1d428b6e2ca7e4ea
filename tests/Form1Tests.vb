Imports System.Windows.Forms
Imports Xunit

' Each test gets a shown Form1 of its own. It is never closed or disposed: its Disposed handler
' runs End, which would end the test host. Dispose stops its count and hides it instead.
<Collection("Form1 windows")>
Public Class Form1Tests
    Implements IDisposable

    Private ReadOnly form As New Form1()

    Public Sub New()
        form.Show()
        Pump(50)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Hide()
        StopCount()
    End Sub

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

    Private Sub Press(ByVal button As String)
        CType(form.Controls(button), Button).PerformClick()
    End Sub

    Private Function Count() As Integer
        Return CInt(form.Controls("Label1").Text)
    End Function

    Private Function Bar() As Integer
        Return CType(form.Controls("ProgressBar1"), ProgressBar).Value
    End Function

    ' Stop, then pump until the count's last Invoke has run and its thread has ended.
    Private Sub StopCount()
        Press("Button2")
        Pump(200)
    End Sub

    <Fact>
    Public Sub LoadClearsTheLabel()
        Assert.Equal("", form.Controls("Label1").Text)
    End Sub

    <Fact>
    Public Sub StartCountsUpWhileTheBarClimbs()
        Press("Button1")
        Pump(300)
        Dim first = Count()
        Pump(300)
        StopCount()
        Assert.True(Count() > first, $"label {first} then {Count()}")
        Assert.Equal(Count() + 1, Bar())
    End Sub

    <Fact>
    Public Sub StartWhileCountingLeavesOneCount()
        Press("Button1")
        Pump(300)
        Press("Button1")
        Pump(150)
        ' Two counts would write their numbers in turn, so the label would go back; the new count
        ' must go on.
        Dim seen As New List(Of Integer)
        PumpUntil(Function()
                      seen.Add(Count())
                      Return False
                  End Function, 500)
        For n = 1 To seen.Count - 1
            Assert.True(seen(n) >= seen(n - 1), String.Join(" ", seen))
        Next
        Assert.True(seen.Last() > seen.First(), String.Join(" ", seen))
    End Sub

    <Fact>
    Public Sub StopKeepsTheNumberAndStartCountsFromZeroAgain()
        StopCount()
        Assert.Equal("", form.Controls("Label1").Text)
        Press("Button1")
        Pump(400)
        StopCount()
        Dim stopped = Count()
        Pump(300)
        Assert.True(stopped > 0)
        Assert.Equal(stopped, Count())
        Press("Button1")
        PumpUntil(Function() Count() <> stopped, 2000)
        Assert.Equal(0, Count())
    End Sub

    <Fact>
    Public Sub BarDropsToZeroAfterAHundredAndClimbsAgain()
        Press("Button1")
        PumpUntil(Function() form.Controls("Label1").Text <> "" AndAlso Count() >= 102, 20000)
        StopCount()
        Assert.True(Count() >= 102)
        Assert.Equal(Count() - 100, Bar())
    End Sub
End Class
