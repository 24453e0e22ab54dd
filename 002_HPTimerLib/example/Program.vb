''' <summary>
''' Times a 250 ms sleep with HpTimer, choosing milliseconds before starting, then prints the
''' elapsed time to three decimals.
''' </summary>
Module Program
    Sub Main()
        Dim timer As New HpTimer()
        timer.RequestType = HpTimer.TIMER_FORMAT.MILI_SECONDS
        timer.StartTimer()
        Thread.Sleep(250)
        timer.StopTimer()
        Console.WriteLine("Thread.Sleep(250) took {0:F3} ms", timer.ElapsedTime)
    End Sub
End Module
