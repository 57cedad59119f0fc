''' <summary>
''' Measures the time a treatment takes, from its creation when pStart is set.
''' </summary>
Public Class clsChrono

    Private ReadOnly Watch As New Stopwatch

    ''' <summary>pTrace writes the elapsed time to the trace listeners when the chrono is collected.</summary>
    Public Sub New(ByVal pStart As Boolean, ByVal pTrace As Boolean)
        If pStart Then Watch.Start()
        Traced = pTrace
    End Sub

    Private ReadOnly Traced As Boolean

    Protected Overrides Sub Finalize()
        If Traced Then Trace.WriteLine("clsChrono : " & Watch.ElapsedMilliseconds & " ms")
        MyBase.Finalize()
    End Sub

End Class
