' Counts from 0 to 1000 on a background thread and shows each number on Label1 while stepping
' ProgressBar1, with Start and Stop buttons. The worker passes every UI update to the form's
' thread through Invoke. ThreadActive and CountThread are shared between the UI thread and the
' worker; each new Start replaces CountThread, which retires any older worker.
Imports System
Imports System.Runtime.InteropServices 
Imports System.Threading
Imports System.Threading.Thread

Public Class Form1
    ' declare gloabal variable
    Private ThreadActive As Boolean = False
    ''' <summary>
    ''' Holds the one worker allowed to keep counting; every other worker leaves at its next check.
    ''' </summary>
    Private CountThread As Thread

    'declare DLLImport
    <System.Runtime.InteropServices.DllImportAttribute("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Int32, ByVal wParam As Int32, ByVal lParam As Int32) As Int32
    End Function ' SendMessage.

    Public Sub CountUp()
        Dim PercentDone As Integer = 0
        Dim CountNum As Integer = 0
        Dim IncNum As Integer = 1


        Try
            For i = 0 To 1000
                ' Checked on every pass, so Stop, closing the form or a new Start ends the loop
                ' within about one 50 ms sleep.
                If ThreadActive = False OrElse Thread.CurrentThread IsNot CountThread Then
                    Exit For
                End If
                Dim d = New DelSetLabelNumber(AddressOf SetLabelNumber)
                Dim sd = New DelSetProgressbarValue(AddressOf SetProgressbarValue)
                If Label1.InvokeRequired Then
                    ' Invoke blocks the worker until the UI thread has set the label text.
                    Label1.Invoke(d, New Object() {i.ToString})
                Else
                End If
                PercentDone += 1
                ' The value wraps, so with a Maximum of 100 the 101st pass sets 0 and the bar
                ' refills.
                If PercentDone > ProgressBar1.Maximum Then
                    PercentDone = 0
                End If
                If ProgressBar1.InvokeRequired Then
                    ProgressBar1.Invoke(sd, New Object() {PercentDone})
                Else
                End If


                Thread.Sleep(50)
            Next
            ' Only the current worker clears the flag, so a superseded one finishing cannot stop a
            ' newer run.
            If Thread.CurrentThread Is CountThread Then ThreadActive = False
        Catch ex As InvalidOperationException
            ' The form was closed while an Invoke was waiting on it; the count ends with it.
        End Try
    End Sub

    Private Delegate Sub DelSetLabelNumber(ByVal n As String)
    Private Delegate Sub DelSetProgressbarValue(ByVal i As Integer)

    Private Sub SetProgressbarValue(ByVal i As Integer)
        ProgressBar1.Value = i
    End Sub

    Private Sub SetLabelNumber(ByVal n As String)
        Label1.Text = n
    End Sub

    Private Sub Form1_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' End then terminates the whole process rather than waiting on the worker.
        ThreadActive = False
        End
    End Sub

    Private Sub Form1_load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Label1.Text = ""
        ' Reading Handle makes sure the native progress bar exists before the message is sent to
        ' it.
        SendMessage(ProgressBar1.Handle, &H410, 3, 0)
    End Sub


    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim oThread As New Thread(AddressOf CountUp)
        ThreadActive = True
        ' Set before Start so the new thread passes its own identity check on its first pass.
        CountThread = oThread
        oThread.Start()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ThreadActive = False
    End Sub
End Class
