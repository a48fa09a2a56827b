' Stand-in for the power supply's instrument driver and the instrument it drives: a simulated
' mainframe whose state is kept in memory. It serves only the calls that Module1 makes.

Public Enum AgilentN67xxCurrentLimitBehaviorEnum
    AgilentN67xxCurrentLimitBehaviorRegulate
    AgilentN67xxCurrentLimitBehaviorTrip
End Enum

Public Enum AgilentN67xxMeasurementTypeEnum
    AgilentN67xxMeasurementTypeVoltageDC
End Enum

Public Class AgilentN67xx
    Public ReadOnly Property Identifier As String = "SimulatedSupply"
    Public ReadOnly Property Revision As String = "1.0"
    Public ReadOnly Property Description As String = "Simulated power supply driver"
    ' Identity, Systems and Utility are groups of members on the driver itself.
    Public ReadOnly Property Identity As AgilentN67xx = Me
    Public ReadOnly Property Systems As AgilentN67xx = Me
    Public ReadOnly Property Utility As AgilentN67xx = Me
    Public Initialized As Boolean
    Public Outputs, Protections, Measurements As Channels
    Private ReadOnly Errors As New Queue(Of (Integer, String))

    Public Sub Initialize(Resource As String, IdQuery As Boolean, Reset As Boolean, Options As String)
        ' No instrument can be reached here, so only a simulated session opens.
        If Not Options.Contains("Simulate=true") Then Throw New Exception("No instrument found at " & Resource)
        Outputs = New Channels
        For Each Name In {"1", "2"}
            Outputs.Add(Name, New AgilentN67xxMeasurement With {.Errors = Errors})
        Next
        Protections = Outputs
        Measurements = Outputs
        Initialized = True
    End Sub

    Public Sub Close()
        Initialized = False
    End Sub

    ' The simulated instrument completes each operation as it is sent.
    Public Sub WaitForOperationComplete(Timeout As Integer)
    End Sub

    Public Sub ErrorQuery(ByRef Code As Integer, ByRef Message As String)
        Dim Entry = If(Errors.Count > 0, Errors.Dequeue(), (0, "No error"))
        Code = Entry.Item1
        Message = Entry.Item2
    End Sub
End Class

Public Class AgilentN67xxClass
    Inherits AgilentN67xx
End Class

Public Class Channels
    Inherits Dictionary(Of String, AgilentN67xxMeasurement)

    Public Function Name(Index As Integer) As String
        Return Keys.ElementAt(Index - 1)
    End Function
End Class

' One channel: its output settings, the protection on them and the measurement on both.
Public Class IAgilentN67xxOutput3
    Public Errors As Queue(Of (Integer, String))
    Public Enabled As Boolean
    Protected Level, Limit As Double
    Protected Ovp As Double = Double.MaxValue

    ' The instrument refuses a negative value and keeps the one it had.
    Protected Function InRange(Value As Double) As Boolean
        If Value < 0 Then Errors.Enqueue((-222, "Data out of range"))
        Return Value >= 0
    End Function

    Public Sub VoltageLevel(Level As Double, Unused As Double)
        If InRange(Level) Then Me.Level = Level
    End Sub

    Public Sub CurrentLimit(Limit As Double, Unused As Double)
        If InRange(Limit) Then Me.Limit = Limit
    End Sub
End Class

Public Class IAgilentN67xxProtection2
    Inherits IAgilentN67xxOutput3
    Public CurrentLimitBehavior As AgilentN67xxCurrentLimitBehaviorEnum

    Public Sub ConfigureOVP(Level As Double)
        If InRange(Level) Then Ovp = Level
    End Sub
End Class

Public Class AgilentN67xxMeasurement
    Inherits IAgilentN67xxProtection2

    ' Off, or tripped by a level over the over-voltage limit, the output is at 0 V.
    Public Function Measure(Type As AgilentN67xxMeasurementTypeEnum) As Double
        Return If(Enabled AndAlso Level <= Ovp, Level, 0)
    End Function
End Class
