''' <summary>
''' Times an interval with the Windows high-resolution performance counter: StartTimer and StopTimer
''' record counter readings, and StopTimer turns their difference into ElapsedTime, in seconds or,
''' per RequestType, milliseconds. The counter frequency is read once in the constructor.
''' </summary>
Public Class HpTimer
    Public Enum TIMER_FORMAT
        SECONDS = 0
        MILI_SECONDS = 1
    End Enum

    Private mRequestType As TIMER_FORMAT
    Private msElapsedTime As Double
    Private lStartTime As Long
    Private lStopTime As Long
    Private lFreq As Long

    Declare Function QueryPerformanceCounter Lib "Kernel32" (ByRef X As Long) As Short
    Declare Function QueryPerformanceFrequency Lib "Kernel32" (ByRef X As Long) As Short

    Public Property RequestType() As TIMER_FORMAT
        Get
            RequestType = mRequestType
        End Get
        Set(ByVal Value As TIMER_FORMAT)
            mRequestType = Value
        End Set
    End Property

    Public Property ElapsedTime() As Double
        Get
            ElapsedTime = msElapsedTime
        End Get
        Set(ByVal Value As Double)
            msElapsedTime = Value
        End Set
    End Property

    Public Sub New()
        ' The frequency is in counts per second and is reused by every StopTimer call.
        QueryPerformanceFrequency(lFreq)
    End Sub

    Public Sub StartTimer()
        QueryPerformanceCounter(lStartTime)
    End Sub

    Public Sub StopTimer()
        QueryPerformanceCounter(lStopTime)
        ' VB's / operator gives a Double, so 3,000,000 counts at 10,000,000 per second yield 0.3.
        msElapsedTime = (lStopTime - lStartTime) / lFreq
        ' RequestType defaults to SECONDS; with MILI_SECONDS, 0.3 becomes 300.
        If mRequestType = TIMER_FORMAT.MILI_SECONDS Then
            msElapsedTime = msElapsedTime * 1000
        End If
    End Sub

End Class
