' Stand-in for the digitizer's driver interop assembly and the instrument behind it, which can't be had here:
' no connection is opened; it plays a two-channel digitizer whose channels see a 1 kHz sine of a quarter of their range.
Namespace Agilent.AgL453x.Interop

    Public Class AgL453x
        Implements Ivi.Driver.Interop.IIviDriver

        Public ReadOnly Identity As New AgL453xIdentity
        Public ReadOnly System As New AgL453xSystem
        Public ReadOnly DriverOperation As New AgL453xDriverOperation
        Public ReadOnly Channel As New AgL453xChannel
        Public ReadOnly Acquisition As New AgL453xAcquisition
        Public ReadOnly Status As New AgL453xStatus
        Public ReadOnly Measurement As New AgL453xMeasurement With {.Driver = Me}
        Public ReadOnly WaveformMeasurement As New AgL453xWaveformMeasurement With {.MeasurementList = New AgL453xMeasurementList With {.Driver = Me}}
        Public ReadOnly Property Utility As Ivi.Driver.Interop.IIviDriverUtility = New AgL453xUtility With {.Driver = Me} Implements Ivi.Driver.Interop.IIviDriver.Utility
        Public Initialized As Boolean

        ''' <summary>
        ''' ResourceName, IdQuery and Reset are ignored and no I/O session is opened in this stub,
        ''' unlike the IVI driver's Initialize, which connects to the named resource; only a
        ''' simulate=true option, in any letter case, is recorded.
        ''' </summary>
        Public Sub Initialize(ResourceName As String, IdQuery As Boolean, Reset As Boolean, OptionString As String)
            DriverOperation.Simulate = OptionString.ToLower().Contains("simulate=true")
            Initialized = True
        End Sub

        Public Sub Close()
            Initialized = False
        End Sub
    End Class

    Public Class AgL453xIdentity
        ''' <summary>
        ''' These are fixed strings in this stub, where the IVI driver reports its own identity and
        ''' that of the connected instrument.
        ''' </summary>
        Public ReadOnly Identifier As String = "DigitizerStandIn", Revision As String = "1.0",
            Description As String = "Stand-in driver for a simulated two-channel digitizer",
            InstrumentModel As String = "Simulated two-channel digitizer", InstrumentFirmwareRevision As String = "1.0"
    End Class

    Public Class AgL453xSystem
        Public ReadOnly SerialNumber As String = "SIMULATED"
    End Class

    Public Class AgL453xDriverOperation
        Public Simulate As Boolean
    End Class

    Public Class AgL453xChannel
        Friend ReadOnly Ranges As New Dictionary(Of Integer, Double)

        Public Sub Configure(ChannelList As String, Range As Double, Coupling As AgL453xCouplingEnum, Filter As AgL453xChannelFilterEnum)
            For Each c In ChannelList.Split(","c)
                If Not {"1", "2"}.Contains(c.Trim()) Then Throw New ArgumentException("No such channel: " & c)
                Ranges(CInt(c)) = Range
            Next
        End Sub
    End Class

    Public Class AgL453xAcquisition
        Friend Rate As Double, Size As Integer

        Public Sub Configure(SampleRate As Double, RecordSize As Integer, ParamArray Unused() As Object)
            Rate = SampleRate : Size = RecordSize
        End Sub
    End Class

    Public Class AgL453xStatus
        Friend Condition, Mask As Integer
        Friend ReadOnly Errors As New Queue(Of (Integer, String))

        Public Sub Clear()
            Condition = 0 : Mask = 0 : Errors.Clear()
        End Sub

        Public Sub set_Register(Register As AgL453xStatusRegisterEnum, SubRegister As AgL453xStatusSubRegisterEnum, Value As Integer)
            Mask = Value
        End Sub

        Public Function SerialPoll() As Integer
            Return If((Condition And Mask) <> 0, 128, 0)
        End Function
    End Class

    Public Class AgL453xMeasurement
        Friend Driver As AgL453x
        Friend ReadOnly Samples As New Dictionary(Of Integer, Double())

        ' Acquires one record on each configured channel: a 1 kHz sine from t = 0, each period sampled alike.
        Public Sub Initiate()
            Dim rate = Driver.Acquisition.Rate
            For Each c In Driver.Channel.Ranges
                Samples(c.Key) = Enumerable.Range(0, Driver.Acquisition.Size).Select(Function(k) c.Value / 4 * Math.Sin(2 * Math.PI * (k * 1000.0 Mod rate) / rate)).ToArray()
            Next
            Driver.Status.Condition = Driver.Status.Condition Or 512
        End Sub

        Public Sub Abort()
            Samples.Clear()
            Driver.Status.Condition = Driver.Status.Condition And Not 512
        End Sub
    End Class

    Public Class AgL453xWaveformMeasurement
        Public MeasurementList As AgL453xMeasurementList
        Friend Start, Count As Integer

        Public Sub ConfigureMeasurementWindow(StartSample As Integer, Samples As Integer)
            Start = StartSample : Count = Samples
        End Sub
    End Class

    Public Class AgL453xMeasurementList
        Friend Driver As AgL453x
        ReadOnly Installed As New List(Of (Name As String, Type As AgL453xMeasurementListInstallVoltMeasurementEnum, Channel As Integer))

        Public Sub DeleteAll()
            Installed.Clear()
        End Sub

        Public Sub InstallVoltMeasurement(Name As String, Type As AgL453xMeasurementListInstallVoltMeasurementEnum, Channel As Integer, ParamArray Unused() As Object)
            Installed.Add((Name, Type, Channel))
        End Sub

        Public Function VerboseResult(Name As String, ParamArray Unused() As Object) As AgL453xVerboseResults()
            Return Installed.Where(Function(m) Name = "ALL" OrElse m.Name = Name).Select(AddressOf Measure).ToArray()
        End Function

        Function Measure(m As (Name As String, Type As AgL453xMeasurementListInstallVoltMeasurementEnum, Channel As Integer)) As AgL453xVerboseResults
            Dim start = Driver.WaveformMeasurement.Start, rate = Driver.Acquisition.Rate
            Dim s = If(Driver.Measurement.Samples.GetValueOrDefault(m.Channel), {}).Skip(start).Take(Driver.WaveformMeasurement.Count).ToArray()
            If s.Length = 0 Then
                Driver.Status.Errors.Enqueue((-1, "No samples in the window for measurement " & m.Name))
                Return New AgL453xVerboseResults With {.Rcode = -1}
            End If
            Dim hi = Array.IndexOf(s, s.Max()), lo = Array.IndexOf(s, s.Min())
            Dim a = If(m.Type = AgL453xMeasurementListInstallVoltMeasurementEnum.AgL453xMeasurementListInstallVoltMeasurementVPMIN, lo, hi)
            Dim r As New AgL453xVerboseResults With {.Result = s(a), .Ax = (start + a) / rate, .Ay = s(a)}
            If m.Type = AgL453xMeasurementListInstallVoltMeasurementEnum.AgL453xMeasurementListInstallVoltMeasurementVPP Then
                r.Result = s(hi) - s(lo) : r.Bx = (start + lo) / rate : r.By = s(lo)
            End If
            Return r
        End Function
    End Class

    Public Structure AgL453xVerboseResults
        Public Result, Ax, Ay, Bx, By As Double, Rcode As Integer
    End Structure

    Public Class AgL453xUtility
        Implements Ivi.Driver.Interop.IIviDriverUtility
        Friend Driver As AgL453x

        Public Sub ErrorQuery(ByRef ErrorCode As Integer, ByRef ErrorMessage As String) Implements Ivi.Driver.Interop.IIviDriverUtility.ErrorQuery
            Dim e = If(Driver.Status.Errors.Count > 0, Driver.Status.Errors.Dequeue(), (0, "No error"))
            ErrorCode = e.Item1 : ErrorMessage = e.Item2
        End Sub
    End Class

    Public Enum AgL453xCouplingEnum
        AgL453xCouplingDC
    End Enum

    Public Enum AgL453xChannelFilterEnum
        AgL453xChannelFilterOn
    End Enum

    Public Enum AgL453xMeasurementListInstallVoltMeasurementEnum
        AgL453xMeasurementListInstallVoltMeasurementVPMax
        AgL453xMeasurementListInstallVoltMeasurementVPMIN
        AgL453xMeasurementListInstallVoltMeasurementVPP
    End Enum

    Public Enum AgL453xStatusRegisterEnum
        AgL453xStatusRegisterEnableRegister
    End Enum

    Public Enum AgL453xStatusSubRegisterEnum
        AgL453xStatusSubRegisterStatus
    End Enum

End Namespace
