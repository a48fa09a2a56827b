''' <summary>
''' Runs Main against the simulated driver with console input and output redirected, then checks the
''' printed report and that no exception was printed.
''' </summary>
Public Class Module1Tests
    <Fact>
    Public Sub MainRunsEachJob()
        Dim Output As New IO.StringWriter
        Console.SetOut(Output)
        ' A single line feed lets one console line read return empty instead of waiting.
        Console.SetIn(New IO.StringReader(vbLf))
        Module1.Main()
        Dim Text = Output.ToString()
        ' The simulated channel reads 3 only when enabled with its level at or under the
        ' over-voltage limit, otherwise 0.
        For Each Line In {"Identifier: SimulatedSupply", "Revision: 1.0", "Description: Simulated power supply driver",
                          "Initializing... Done.", "Measured Voltage is 3 at channel 1", "ErrorQuery: 0, No error",
                          "Closing initialized driver..."}
            Assert.Contains(Line, Text)
        Next
        Assert.DoesNotContain("Exception Error:", Text)
    End Sub
End Class
