' Controls one channel of an Agilent N67xx power supply through its IVI driver, running in
' simulation. Main prints the driver identity, initializes, takes the output, protection and
' measurement interfaces for one channel, configures and enables the output, then measures DC
' voltage and drains the error queue. Any exception is printed, and the driver is closed
' afterwards if it was initialized.
Imports System
Imports Agilent.AgilentN67xx.Interop

Module Module1
    Private driver As AgilentN67xx
    Public outputPtr As IAgilentN67xxOutput3
    Public protectionPtr As IAgilentN67xxProtection2
    Public measurementPtr As AgilentN67xxMeasurement

    Sub Main()

        ' options 1 - N6745 2 - N6740
        Dim options As String = "1"

        Dim driver As AgilentN67xx = New AgilentN67xxClass()

        Try
            Console.Write("Identifier: {0}" & vbCrLf, driver.Identity.Identifier)
            Console.Write("Revision: {0}" & vbCrLf, driver.Identity.Revision)
            Console.Write("Description: {0}" & vbCrLf, driver.Identity.Description)

            Console.Write("Initializing... ")
            ' The option string requests simulation.
            driver.Initialize("GPIB0::20::INSTR", False, True, "Cache=true,InterchangeCheck=false,QueryInstrStatus=true,Simulate=true")
            Dim isInitialized As Boolean = driver.Initialized  ' This is to clear IVI shared components repository bug 
            Console.Write("Done." & vbCrLf)

            ' Each collection is indexed by the name it reports for the same index, so all three
            ' interfaces refer to one channel.
            outputPtr = driver.Outputs(driver.Outputs.Name(CInt(options)))
            protectionPtr = driver.Protections(driver.Protections.Name(CInt(options)))
            measurementPtr = driver.Measurements(driver.Measurements.Name(CInt(options)))

            outputPtr.VoltageLevel(3, 3)
            protectionPtr.ConfigureOVP(10)
            protectionPtr.CurrentLimitBehavior = AgilentN67xxCurrentLimitBehaviorEnum.AgilentN67xxCurrentLimitBehaviorTrip
            outputPtr.CurrentLimit(1, 1)
            outputPtr.Enabled = True
            ' Waiting here keeps the measurement after the configuration and enable commands.
            driver.Systems.WaitForOperationComplete(5000)

            Dim voltage As Double = measurementPtr.Measure(AgilentN67xxMeasurementTypeEnum.AgilentN67xxMeasurementTypeVoltageDC)
            Console.Write("Measured Voltage is {0} at channel {1}" & vbCrLf, voltage, options)
            ReadInstrumentError(driver)
        Catch ex As Exception
            Console.WriteLine()
            Console.WriteLine("Exception Error:")
            Console.WriteLine("  {0}", ex.Message)
        End Try

        ' This is reached after success or a caught exception, and Close runs only when
        ' initialization completed.
        If driver.Initialized Then
            Console.WriteLine()
            Console.WriteLine("Closing initialized driver...")
            driver.Close()
        End If

        Console.WriteLine()
        Console.Write("Done - Press Enter to Exit ")
        Console.ReadLine()
    End Sub

    Private Sub ReadInstrumentError(ByVal agDrvr As AgilentN67xx)
        ' Starting nonzero forces at least one query, and the loop ends once code 0 is returned
        ' and printed.
        Dim errCode As Long = 999
        Dim errMsg As String = Nothing
        While errCode <> 0
            agDrvr.Utility.ErrorQuery(errCode, errMsg)
            Console.Write(vbCrLf & "ErrorQuery: " & errCode & ", " & errMsg)
        End While
        Console.WriteLine()
    End Sub

End Module
