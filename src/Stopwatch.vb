''' <summary>
''' Times from its creation with the high-resolution performance counter.
''' </summary>
Public Class Stopwatch

    Private mStart As Long = ReadCounter()

    ''' <summary>
    ''' The seconds since this Stopwatch was created.
    ''' </summary>
    Public ReadOnly Property ElapsedTime() As Double
        Get
            Return (ReadCounter() - mStart) / System.Diagnostics.Stopwatch.Frequency
        End Get
    End Property

    Private Shared Function ReadCounter() As Long
        Dim lCount As Long = System.Diagnostics.Stopwatch.GetTimestamp
        If lCount = 0 Then Throw New StopwatchException
        Return lCount
    End Function
End Class
