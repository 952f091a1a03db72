' Drives an instrument through the AgL453x IVI driver: it reads driver identity, opens a simulated
' session, configures channels 1 and 2, acquisition and a measurement window, installs three
' voltage measurements on channel 1, starts a measurement, waits for completion only on real
' hardware, prints the verbose results and then drains the error queue. Initialize must come
' before any instrument query or configuration, and the status clear must precede Initiate so the
' wait sees only this run. Any exception skips the remaining steps, but the session is still
' closed after the Catch.
Imports Ivi.Driver.Interop
Imports Agilent.AgL453x.Interop

Module Module2

    Sub Main()

        ' Declared outside the Try so the Initialized check after the Catch can close the session
        ' even when a later step threw.
        Dim myScope As New AgL453x
        Dim meas_Value As AgL453xVerboseResults()
        Dim i As Integer

        Try
            ' ************************************************************************
            '  Get driver identification
            ' ************************************************************************
            Console.Write("Identifier:  " & myScope.Identity.Identifier)
            ' Driver identity is read before Initialize, while instrument identity is read only
            ' afterwards.
            Console.WriteLine("  Revision: " & myScope.Identity.Revision)
            Console.WriteLine("Description: " & myScope.Identity.Description)

            ' ************************************************************************
            '  Initialize the instrument
            ' ************************************************************************
            myScope.Initialize("TCPIP0::<IP or hostname>::INSTR", True, True, "Simulate=true")

            ' ************************************************************************
            '  Get instrument identification
            ' ************************************************************************
            Console.Write("InstrumentModel: " & myScope.Identity.InstrumentModel)
            Console.Write("  FirmwareRevision: " & myScope.Identity.InstrumentFirmwareRevision)
            Console.WriteLine("  Serial#: " & myScope.System.SerialNumber)

            ' ************************************************************************
            '  Vertical 
            ' ************************************************************************
            myScope.Channel.Configure("1,2", 8, AgL453xCouplingEnum.AgL453xCouplingDC, AgL453xChannelFilterEnum.AgL453xChannelFilterOn)

            ' ************************************************************************
            '  Horizontal
            myScope.Acquisition.Configure(2000000.0, 20000, 0, 10, 0, 0)

            ' ************************************************************************
            '  Measure
            ' ************************************************************************
            myScope.WaveformMeasurement.ConfigureMeasurementWindow(0, 20000)

            ' Clearing the list first leaves exactly VMAX1, VMIN1 and VPP1 installed, whatever a
            ' previous run left behind.
            myScope.WaveformMeasurement.MeasurementList.DeleteAll()
            myScope.WaveformMeasurement.MeasurementList.InstallVoltMeasurement("VMAX1", AgL453xMeasurementListInstallVoltMeasurementEnum.AgL453xMeasurementListInstallVoltMeasurementVPMax, 1, 1)
            myScope.WaveformMeasurement.MeasurementList.InstallVoltMeasurement("VMIN1", AgL453xMeasurementListInstallVoltMeasurementEnum.AgL453xMeasurementListInstallVoltMeasurementVPMIN, 1, 1)
            myScope.WaveformMeasurement.MeasurementList.InstallVoltMeasurement("VPP1", AgL453xMeasurementListInstallVoltMeasurementEnum.AgL453xMeasurementListInstallVoltMeasurementVPP, 1, 1)

            ' Abort previous measurement
            myScope.Measurement.Abort()

            ' ************************************************************************
            '  Capture 
            ' ************************************************************************
            myScope.Status.Clear()
            ' Status was cleared just before this, so a bit left set by an earlier run cannot end
            ' the wait below early.
            myScope.Measurement.Initiate()

            ' A simulated session has no hardware to raise the status bit, so the polling loop is
            ' skipped there rather than left waiting.
            If Not myScope.DriverOperation.Simulate Then
                ' ************************************************************************
                '  Wait for acquisition complete
                ' ************************************************************************
                myScope.Status.set_Register(AgL453xStatusRegisterEnum.AgL453xStatusRegisterEnableRegister, AgL453xStatusSubRegisterEnum.AgL453xStatusSubRegisterStatus, 512)      'bit 9
                Do
                Loop Until myScope.Status.SerialPoll >= 128
            End If

            ' ************************************************************************
            '  Get Mesurement Result 
            ' ************************************************************************
            meas_Value = myScope.WaveformMeasurement.MeasurementList.VerboseResult("ALL", 2)
            ' Iterates the returned array by index; an empty array prints nothing, and a Nothing
            ' result throws into the Catch.
            For i = 0 To meas_Value.Length - 1
                Console.WriteLine("Result: " & meas_Value(i).Result)
                Console.WriteLine("RcCode: " & meas_Value(i).Rcode)
                Console.WriteLine("Ax1: " & meas_Value(i).Ax)
                Console.WriteLine("Ay1: " & meas_Value(i).Ay)
                Console.WriteLine("Bx1: " & meas_Value(i).Bx)
                Console.WriteLine("By1: " & meas_Value(i).By)
                Console.WriteLine("")
            Next


            ' Runs after the results, so instrument errors raised during configuration or capture
            ' are reported last.
            ReadInstruemtError(myScope)

        Catch ex2 As Exception
            Console.WriteLine()
            Console.WriteLine("Exception Error:")
            Console.WriteLine("  " & ex2.Message)
        End Try

        ' ************************************************************************
        '  Close down the instrument
        ' ************************************************************************
        If myScope.Initialized = True Then
            Console.WriteLine()
            Console.WriteLine("Closing initialized driver...")
            myScope.Close()
        End If

        Console.WriteLine()
        Console.Write("Done - Press Enter to Exit ")
        Console.ReadLine()

    End Sub


    ''' <summary>
    ''' Takes the general IIviDriver interface, so only the Utility error query is used; it repeats
    ''' ErrorQuery until the returned code is 0.
    ''' </summary>
    Public Sub ReadInstruemtError(ByVal agDrvr As IIviDriver)

        ' Seeded nonzero so the loop runs at least once; with one queued error, the first pass
        ' prints it, the second prints 0 and ends.
        Dim errCode As Object = 999
        Dim errMsg As Object = Nothing

        Console.WriteLine()
        Do While errCode <> 0
            agDrvr.Utility.ErrorQuery(errCode, errMsg)
            Console.WriteLine("ErrorQuery: {0}, {1}", errCode, errMsg)
        Loop

    End Sub

End Module
