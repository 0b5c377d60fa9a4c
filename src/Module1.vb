Imports System

''' <summary>
''' Runs a console demo that sets up channel 1 of a simulated pulse generator for pulse-width
''' modulation through its IVI driver, then reports and empties the instrument's error queue.
''' </summary>
Module Module1

    <STAThread()> _
    Sub Main()
        ' The driver object is declared and created outside the Try block, so the Initialized
        ' check after the block can still reach it.
        Dim AgilentIo As Agilent.Agilent81150.Interop.Agilent81150Class
        AgilentIo = New Agilent.Agilent81150.Interop.Agilent81150Class

        Try
            '---------------------------------------------------------
            '************** Start of IVI-3 Sample Code *****************
            '---------------------------------------------------------
            Console.Write("Identifier:  " & AgilentIo.Identity.Identifier)
            ' These identity values are read before Initialize, so they describe the driver
            ' software, not the instrument.
            Console.WriteLine("  Revision: " & AgilentIo.Identity.Revision)
            Console.WriteLine("Description: " & AgilentIo.Identity.Description)

            '---------------------------------------------------------
            '**************** Initialize the Instrument ***************
            '---------------------------------------------------------
            AgilentIo.Initialize("GPIB0::20::INSTR", False, False, "QueryInstrStatus=true, Simulate=true")
            ' Model and firmware can be read only after Initialize; the option string turns on
            ' simulation, so no GPIB instrument is needed.
            Console.Write("InstrumentModel: " & AgilentIo.Identity.InstrumentModel)
            Console.Write("  FirmwareRevision: " & AgilentIo.Identity.InstrumentFirmwareRevision)
            Console.WriteLine("  Serial#: " & AgilentIo.System.SerialNumber)

            ' With these settings the output is a 5 kHz, 0 to 5 V pulse at 35% duty cycle. A 2 Hz
            ' triangle moves the duty cycle 15 points each way, from 20% to 50%. The output is
            ' switched on only after every other setting is in place.
            With AgilentIo
                '*****************************
                '* Configure for PWM pulse   *
                '*****************************

                'Set load impedance
                .Channels("Channel1").Output.Load = 50

                'Select function
                .Channels("Channel1").Output.Function = Agilent.Agilent81150.Interop.Agilent81150OutputFunctionEnum.Agilent81150OutputPulse

                'Set frequency
                .Channels("Channel1").Output.Frequency = 5000

                'Set amplitude low 
                .Channels("Channel1").Output.Voltage.Low = 0

                'Set amplitude high
                .Channels("Channel1").Output.Voltage.High = 5

                'Set DutyCycle
                .Channels("Channel1").Pulse.DutyCycle = 35

                'Set PWM internal function
                .Channels("Channel1").PWM.InternalFunction = Agilent.Agilent81150.Interop.Agilent81150PWMInternalFunctionEnum.Agilent81150PWMInternalFuncTriangle

                'Set PWM internal frequency
                .Channels("Channel1").PWM.InternalFrequency = 2

                'Set DeviationDutyCycles
                .Channels("Channel1").PWM.DeviationDutyCycles = 15

                'Set PWM source 
                .Channels("Channel1").PWM.Source = Agilent.Agilent81150.Interop.Agilent81150PWMSourceEnum.Agilent81150PWMSourceInternal

                'Enable PWM
                .Channels("Channel1").PWM.Enabled = True

                'Set output enable
                .Channels("Channel1").Output.Enabled = True

            End With

            ' Runs inside the Try block, so a failed error query also goes to the Catch handler.
            ReadInstruemtError(AgilentIo)

            '---------------------------------------------------------
            '**************** End of IVI-3 Sample Code *****************
            '---------------------------------------------------------

        Catch ex As Exception ' Catch all exceptions
            Console.WriteLine()
            Console.WriteLine("Exception Error:")
            Console.WriteLine("  " & ex.Message)
        End Try

        ' Runs whether or not an exception was caught, and closes only a session that Initialize
        ' opened.
        If AgilentIo.Initialized = True Then
            Console.WriteLine()
            Console.WriteLine("Closing initialized driver...")
            AgilentIo.Close()
        End If

        Console.WriteLine()
        Console.Write("Done - Press Enter to Exit ")
        ' Keeps the console window open until Enter is pressed.
        Console.ReadLine()

    End Sub

    ''' <summary>
    ''' Takes the general IVI driver interface, so it needs nothing specific to this instrument.
    ''' </summary>
    Public Sub ReadInstruemtError(ByVal AgilentIo As Ivi.Driver.Interop.IIviDriver)
        ' Starting at 999 makes the loop run at least once; both values are Object so ErrorQuery
        ' can fill them by reference.
        Dim InstrErrCode As Object = 999
        Dim InstrErrDesc As Object = Nothing
        Console.WriteLine()
        ' Each pass reads and prints one queue entry, including the final code 0 entry that ends
        ' the loop.
        Do While InstrErrCode <> 0 'done when no errors
            AgilentIo.Utility.ErrorQuery(InstrErrCode, InstrErrDesc)
            Console.WriteLine("ErrorQuery: {0}, {1}", InstrErrCode, InstrErrDesc)
        Loop
    End Sub

End Module
