' The library's example caller: prints each Tick of a VSProTimer.Timer, stops after the given count.
Module Program
    ''' <summary>
    ''' WithEvents is what lets timer_Tick attach to the Tick event through its Handles clause.
    ''' </summary>
    Private WithEvents timer As New VSProTimer.Timer
    Private clock As Stopwatch
    Private wanted, count As Integer

    Sub Main(ByVal args() As String)
        If args.Length < 2 OrElse Not IsNumeric(args(0)) OrElse Not IsNumeric(args(1)) Then
            Console.WriteLine("usage: Example.exe <interval ms> <ticks> [once]")
            Return
        End If
        timer.Interval = CInt(args(0))
        wanted = CInt(args(1))
        ' The timer ticks once only when the third argument is exactly "once". Anything else, or
        ' no third argument, keeps it periodic.
        timer.AutoReset = Not (args.Length > 2 AndAlso args(2) = "once")
        timer.StartTimer()
        clock = Stopwatch.StartNew()
        ' Ticks arrive only while this message loop runs. It runs until timer_Tick calls
        ' ExitThread.
        Application.Run()
    End Sub

    Private Sub timer_Tick(ByVal result As VSProTimer.Timer.Status) Handles timer.Tick
        Console.WriteLine("{0} ms {1}", clock.ElapsedMilliseconds, result)
        count += 1
        ' A periodic run first reaches wanted and calls StopTimer. The Cancelled tick that follows
        ' then exits, so "100 3" prints four lines.
        If result = VSProTimer.Timer.Status.Cancelled OrElse Not timer.AutoReset Then
            Application.ExitThread()
        ElseIf count = wanted Then
            timer.StopTimer()
        End If
    End Sub
End Module
