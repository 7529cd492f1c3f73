' Runs a repeating or one-shot tick on a BackgroundWorker and raises Tick with a Status of on
' time, late or cancelled. bgw_doWork mixes short sleeps with a final busy-wait on a Stopwatch and
' hands each result through ReportProgress to bgw_progressChanged, which raises Tick. StopTimer
' only requests cancellation, which the loop sees at its next check.
Imports System.ComponentModel
Imports System.Threading

Public Class Timer
    Public Enum Status
        OK
        Late
        Cancelled
    End Enum

    Event Tick(ByVal Result As Status)

    Private WithEvents bgw As New BackgroundWorker
    Private stp As New Stopwatch
    Private p_Interval As Integer = 100
    Private p_AutoReset As Boolean = True
    ''' <summary>
    ''' This per-instance flag stays False until License receives a matching value.
    ''' </summary>
    Private licensed As Boolean

    Private Declare Function timeBeginPeriod Lib "winmm.dll" (ByVal period As Integer) As Integer
    Private Declare Function timeEndPeriod Lib "winmm.dll" (ByVal period As Integer) As Integer

    Shared Sub New()
        My.Bootstrap.Initialize()
    End Sub

    Public Sub StartTimer()
        If Not licensed Then
            MsgBox(My.Bootstrap.MapCharacters("‹:Ë9Â9†9Â9"))
        End If
        bgw.WorkerReportsProgress = True
        bgw.WorkerSupportsCancellation = True
        If Not bgw.IsBusy Then bgw.RunWorkerAsync()
    End Sub

    Public Sub StopTimer()
        If bgw.IsBusy Then
            bgw.CancelAsync()
        End If
    End Sub

    Private Sub bgw_doWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgw.DoWork
        ' Requests 1 ms timer resolution so Sleep(4) wakes close to 4 ms; the closing
        ' timeEndPeriod(1) pairs with it.
        timeBeginPeriod(1)

        Dim priority As ThreadPriority = Thread.CurrentThread.Priority
        Thread.CurrentThread.Priority = ThreadPriority.Highest
        stp.Reset()
        stp.Start()

        Dim mark As Integer
        While True
            Thread.Sleep(4)
            ' With Interval 100, polling continues until elapsed minus mark reaches 95.
            If (stp.ElapsedMilliseconds - mark < p_Interval - 5) And Not bgw.CancellationPending Then Continue While

            ' The result stays Late unless the busy-wait runs at least once: if the poll first
            ' sees 103 ms against a 100 ms deadline, the loop is skipped.
            Dim result As Status = Status.Late
            While stp.ElapsedMilliseconds - mark < p_Interval And Not bgw.CancellationPending
                result = Status.OK 'Busy Waiting
            End While

            If Not bgw.CancellationPending Then
                ' Stepping mark by a fixed amount keeps ticks on a 100, 200, 300 grid, so lateness
                ' does not shift later deadlines.
                mark += p_Interval
                bgw.ReportProgress(result)
            Else
                bgw.ReportProgress(Status.Cancelled)
            End If
            If bgw.CancellationPending Or Not AutoReset Then Exit While
        End While
        stp.Stop()
        Thread.CurrentThread.Priority = priority

        timeEndPeriod(1)
    End Sub

    Private Sub bgw_progressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bgw.ProgressChanged
        ' ProgressPercentage carries the Status as an integer.
        RaiseEvent Tick(e.ProgressPercentage)
    End Sub

    Public Property Interval() As Object
        Get
            Return p_Interval
        End Get
        Set(ByVal value As Object)
            ' This is a late-bound comparison on Object. The loop rereads p_Interval, so a change
            ' reaches a running timer.
            If value < 10 Then value = 10
            p_Interval = value
        End Set
    End Property

    Public Property AutoReset() As Boolean
        Get
            Return p_AutoReset
        End Get
        Set(ByVal value As Boolean)
            p_AutoReset = value
        End Set
    End Property

    Public WriteOnly Property License() As String
        Set(ByVal value As String)
            ' A non-matching value leaves licensed unchanged, and nothing here resets it to False.
            If value = My.Bootstrap.MapCharacters("") Then licensed = True
        End Set
    End Property

End Class
