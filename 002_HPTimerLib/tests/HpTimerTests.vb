''' <summary>
''' Checks that HpTimer measures a 200 ms sleep in the requested unit, once in seconds and once in
''' milliseconds.
''' </summary>
Public Class HpTimerTests
    <Theory>
    <InlineData(HpTimer.TIMER_FORMAT.SECONDS, 0.2)>
    <InlineData(HpTimer.TIMER_FORMAT.MILI_SECONDS, 200.0)>
    Public Sub TimesAKnownSleep(ByVal format As HpTimer.TIMER_FORMAT, ByVal sleep As Double)
        Dim timer As New HpTimer()
        timer.RequestType = format
        timer.StartTimer()
        Thread.Sleep(200)
        timer.StopTimer()
        ' Thread.Sleep can overrun, so the expected value up to five times it passes: 200 to 1000
        ' for milliseconds.
        Assert.InRange(timer.ElapsedTime, sleep, sleep * 5)
    End Sub
End Class
