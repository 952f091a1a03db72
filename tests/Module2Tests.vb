Imports Agilent.AgL453x.Interop

' One class, so that the tests that redirect the console never run at the same time.
Public Class Module2Tests

    ''' <summary>
    ''' Runs a job with the console writing to a buffer and reading from an empty input, then
    ''' returns what it printed with carriage returns removed, so the expected texts match on any
    ''' line ending.
    ''' </summary>
    Private Shared Function Captured(job As Action) As String
        Dim out As New IO.StringWriter
        Console.SetOut(out)
        Console.SetIn(New IO.StringReader(""))
        ' Invariant culture makes doubles print with a dot, as in 0.00025, whatever the machine's
        ' settings.
        Globalization.CultureInfo.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        job()
        Return out.ToString().Replace(vbCr, "")
    End Function

    <Fact>
    Public Sub MainMeasuresTheSineAndClosesTheSession()
        Dim text = Captured(AddressOf Example1.Module2.Main)
        Assert.Contains("Identifier:  DigitizerStandIn  Revision: 1.0", text)
        Assert.Contains("InstrumentModel: Simulated two-channel digitizer  FirmwareRevision: 1.0  Serial#: SIMULATED", text)
        Assert.Contains("Result: 2
RcCode: 0
Ax1: 0.00025
Ay1: 2
Bx1: 0
By1: 0

Result: -2
RcCode: 0
Ax1: 0.00075
Ay1: -2
Bx1: 0
By1: 0

Result: 4
RcCode: 0
Ax1: 0.00025
Ay1: 2
Bx1: 0.00075
By1: -2


ErrorQuery: 0, No error

Closing initialized driver...", text)
    End Sub

    <Fact>
    Public Sub ReadInstruemtErrorPrintsEveryQueuedErrorThenStopsAtZero()
        ' No channel is configured, so Initiate records no samples and each installed measurement
        ' finds an empty window, queuing one -1 error in install order; the last ErrorQuery line
        ' is the stub's answer once the queue is empty.
        Dim scope As New AgL453x
        scope.WaveformMeasurement.MeasurementList.InstallVoltMeasurement("VMAX2", AgL453xMeasurementListInstallVoltMeasurementEnum.AgL453xMeasurementListInstallVoltMeasurementVPMax, 2, 2)
        scope.WaveformMeasurement.MeasurementList.InstallVoltMeasurement("VPP2", AgL453xMeasurementListInstallVoltMeasurementEnum.AgL453xMeasurementListInstallVoltMeasurementVPP, 2, 2)
        scope.Measurement.Initiate()
        scope.WaveformMeasurement.MeasurementList.VerboseResult("ALL", 2)
        Assert.Equal("
ErrorQuery: -1, No samples in the window for measurement VMAX2
ErrorQuery: -1, No samples in the window for measurement VPP2
ErrorQuery: 0, No error
", Captured(Sub() Example1.Module2.ReadInstruemtError(scope)))
    End Sub

End Class
