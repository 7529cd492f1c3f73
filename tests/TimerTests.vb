' One test a job of shared/JOBS.md, each through the real Timer, run unlicensed.
<TestFixture, Apartment(ApartmentState.STA), FixtureLifeCycle(LifeCycle.InstancePerTestCase)>
Public Class TimerTests
    ''' <summary>
    ''' Holds every Tick status in arrival order. InstancePerTestCase gives each test a fresh list.
    ''' </summary>
    Private ticks As New List(Of VSProTimer.Timer.Status)

    Private Function NewTimer() As VSProTimer.Timer
        Dim t As New VSProTimer.Timer
        ' Every timer made here adds to the same list, so a test with two timers sees their ticks
        ' interleaved.
        AddHandler t.Tick, Sub(result) ticks.Add(result)
        Return t
    End Function

    ' Starts the timer and closes the licence message box as a user clicking OK would; tells whether it showed.
    Private Function StartAndClickOK(ByVal t As VSProTimer.Timer) As Boolean
        Dim shown As Boolean
        ' This WinForms timer can tick only while StartTimer pumps messages, as its modal box
        ' does. So shown is True only if a form was open during StartTimer.
        Dim user As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler user.Tick, Sub()
                                  For Each box As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                      shown = True
                                      box.Close()
                                  Next
                              End Sub
        user.Start()
        t.StartTimer()
        ' Disposing stops the helper, so it cannot close forms after StartTimer returns.
        user.Dispose()
        Return shown
    End Function

    ' Pumps messages, so that Ticks arrive, until done or ms have passed.
    Private Sub Pump(ByVal ms As Integer, Optional ByVal done As Func(Of Boolean) = Nothing)
        Dim clock = Stopwatch.StartNew()
        While clock.ElapsedMilliseconds < ms AndAlso (done Is Nothing OrElse Not done())
            ' DoEvents dispatches the timer's Tick messages on this STA thread. Sleep keeps the
            ' wait from spinning a core.
            Application.DoEvents()
            Thread.Sleep(1)
        End While
    End Sub

    <Test>
    Public Sub PeriodicTicksUntilStopThenOneCancelled()
        Dim t = NewTimer()
        t.Interval = 50
        StartAndClickOK(t)
        Dim clock = Stopwatch.StartNew()
        Pump(5000, Function() ticks.Count >= 10)
        Dim elapsed = clock.ElapsedMilliseconds
        StartAndClickOK(t) ' again while it runs: keeps running
        t.StopTimer()
        Pump(2000, Function() ticks.Contains(VSProTimer.Timer.Status.Cancelled))
        ' The extra 300 ms lets any tick that comes after Cancelled arrive, so the Take assertion
        ' would catch it.
        Pump(300)

        Assert.That(ticks.Count, [Is].GreaterThanOrEqualTo(11))
        Assert.That(ticks.Take(ticks.Count - 1), Has.All.Not.EqualTo(VSProTimer.Timer.Status.Cancelled))
        Assert.That(ticks.Last(), [Is].EqualTo(VSProTimer.Timer.Status.Cancelled))
        ' Ten periods of 50 ms come to a nominal 500 ms, and the window allows for timer
        ' granularity.
        Assert.That(elapsed, [Is].InRange(400, 1000), "ten ticks of 50 ms")
    End Sub

    <Test>
    Public Sub OneShotTicksOnceAndEndsByItself()
        Dim t = NewTimer()
        t.Interval = 50
        t.AutoReset = False
        StartAndClickOK(t)
        ' 500 ms spans ten periods. A single tick therefore shows that AutoReset False ended the
        ' timer, and StopTimer afterwards must add no Cancelled.
        Pump(500)
        t.StopTimer()
        Pump(200)

        Assert.That(ticks, Has.Count.EqualTo(1))
        Assert.That(ticks(0), [Is].Not.EqualTo(VSProTimer.Timer.Status.Cancelled))
    End Sub

    <Test>
    Public Sub StopDoesNothingOnATimerNotRunningAndEndsOneJustStarted()
        ' This timer is never started, so stopping it must raise no tick at all.
        NewTimer().StopTimer()
        Pump(200)
        Assert.That(ticks, [Is].Empty)

        Dim t = NewTimer()
        StartAndClickOK(t)
        ' The timer is stopped right after starting, before its first period. Its only tick must
        ' therefore be Cancelled.
        t.StopTimer()
        Pump(500)
        Assert.That(ticks, [Is].EqualTo({VSProTimer.Timer.Status.Cancelled}))
    End Sub

    <Test>
    Public Sub IntervalBelowTenReadsBackTen()
        Dim t As New VSProTimer.Timer
        ' 9 reads back as 10 and 10 stays 10, so 10 is the floor.
        t.Interval = 9
        Assert.That(t.Interval, [Is].EqualTo(10))
        t.Interval = 10
        Assert.That(t.Interval, [Is].EqualTo(10))
    End Sub

    <Test>
    Public Sub LicenceBoxShowsWithNoOrAWrongLicense()
        Dim unlicensed = NewTimer()
        Assert.That(StartAndClickOK(unlicensed), [Is].True)

        Dim wrong = NewTimer()
        ' A licence string the timer does not accept must still bring up the box.
        wrong.License = "wrong"
        Assert.That(StartAndClickOK(wrong), [Is].True)

        Pump(300)
        unlicensed.StopTimer()
        wrong.StopTimer()
        ' Both timers share the list, so a second Cancelled after the first shows that both have
        ' stopped.
        Pump(2000, Function() ticks.LastIndexOf(VSProTimer.Timer.Status.Cancelled) > ticks.IndexOf(VSProTimer.Timer.Status.Cancelled))
    End Sub
End Class
