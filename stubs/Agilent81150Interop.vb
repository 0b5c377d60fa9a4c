' Stand-in for the Agilent 81150 IVI-COM driver and the IVI shared components, which need COM,
' GPIB and the instrument itself. It simulates one 81150A: no bus is reached.

Namespace Ivi.Driver.Interop

    Public Interface IIviUtility
        Sub ErrorQuery(ByRef ErrorCode As Integer, ByRef ErrorMessage As String)
    End Interface

    Public Interface IIviDriver
        ReadOnly Property Utility As IIviUtility
    End Interface

End Namespace

Namespace Agilent.Agilent81150.Interop

    Public Enum Agilent81150OutputFunctionEnum
        Agilent81150OutputPulse
    End Enum

    Public Enum Agilent81150PWMInternalFunctionEnum
        Agilent81150PWMInternalFuncTriangle
    End Enum

    Public Enum Agilent81150PWMSourceEnum
        Agilent81150PWMSourceInternal
    End Enum

    Public Class Agilent81150Identity
        Public ReadOnly Identifier As String = "Agilent81150"
        Public ReadOnly Revision As String = "1.0"
        Public ReadOnly Description As String = "Stand-in driver for the Agilent 81150 (simulation only)"
        Public InstrumentModel, InstrumentFirmwareRevision As String
    End Class

    Public Class Agilent81150System
        Public SerialNumber As String
    End Class

    Public Class Agilent81150Voltage
        Public Low, High As Double
    End Class

    Public Class Agilent81150Output
        Public Load, Frequency As Double
        Public [Function] As Agilent81150OutputFunctionEnum
        Public ReadOnly Voltage As New Agilent81150Voltage
        Public Enabled As Boolean
    End Class

    Public Class Agilent81150Pulse
        Public DutyCycle As Double
    End Class

    Public Class Agilent81150PWM
        Public InternalFunction As Agilent81150PWMInternalFunctionEnum
        Public InternalFrequency As Double
        Public Source As Agilent81150PWMSourceEnum
        Public Enabled As Boolean
        Private ReadOnly Channel As Agilent81150Channel
        Private Deviation As Double

        Friend Sub New(Channel As Agilent81150Channel)
            Me.Channel = Channel
        End Sub

        ' The instrument refuses a deviation that takes the duty cycle outside 0-100 %.
        Public Property DeviationDutyCycles As Double
            Get
                Return Deviation
            End Get
            Set(Value As Double)
                Dim Duty = Channel.Pulse.DutyCycle
                If Duty - Value < 0 OrElse Duty + Value > 100 Then
                    Channel.Driver.Errors.Enqueue((-221, "Settings conflict"))
                Else
                    Deviation = Value
                End If
            End Set
        End Property
    End Class

    Public Class Agilent81150Channel
        Public ReadOnly Output As New Agilent81150Output
        Public ReadOnly Pulse As New Agilent81150Pulse
        Public ReadOnly PWM As Agilent81150PWM
        Friend ReadOnly Driver As Agilent81150Class

        Friend Sub New(Driver As Agilent81150Class)
            Me.Driver = Driver
            PWM = New Agilent81150PWM(Me)
        End Sub
    End Class

    Public Class Agilent81150Class
        Implements Ivi.Driver.Interop.IIviDriver, Ivi.Driver.Interop.IIviUtility

        Public ReadOnly Identity As New Agilent81150Identity
        Public ReadOnly System As New Agilent81150System
        Public Initialized As Boolean
        Friend ReadOnly Errors As New Queue(Of (Integer, String))
        Private ReadOnly ChannelSettings As New Dictionary(Of String, Agilent81150Channel)

        Public Sub New()
            ChannelSettings("Channel1") = New Agilent81150Channel(Me)
            ChannelSettings("Channel2") = New Agilent81150Channel(Me)
        End Sub

        ''' <summary>
        ''' This ignores IdQuery and Reset and never opens ResourceName. It throws unless the
        ''' comma-separated option string holds Simulate=true, with spaces and case ignored. A real
        ''' IVI driver would connect to the instrument, query its identity when IdQuery is set, and
        ''' reset it when Reset is set.
        ''' </summary>
        Public Sub Initialize(ResourceName As String, IdQuery As Boolean, Reset As Boolean, OptionString As String)
            If Not OptionString.Replace(" ", "").ToLower().Split(","c).Contains("simulate=true") Then
                Throw New Exception("No instrument answers at " & ResourceName)
            End If
            Identity.InstrumentModel = "81150A"
            Identity.InstrumentFirmwareRevision = "1.0 (simulated)"
            System.SerialNumber = "SIM00001"
            Initialized = True
        End Sub

        Public ReadOnly Property Channels(Name As String) As Agilent81150Channel
            Get
                If Not ChannelSettings.ContainsKey(Name) Then Throw New ArgumentException("Unknown channel: " & Name)
                Return ChannelSettings(Name)
            End Get
        End Property

        Public Sub Close()
            Initialized = False
        End Sub

        Public ReadOnly Property Utility As Ivi.Driver.Interop.IIviUtility Implements Ivi.Driver.Interop.IIviDriver.Utility
            Get
                Return Me
            End Get
        End Property

        ' Hands out the queued errors oldest first, one a call.
        Public Sub ErrorQuery(ByRef ErrorCode As Integer, ByRef ErrorMessage As String) Implements Ivi.Driver.Interop.IIviUtility.ErrorQuery
            Dim Entry = If(Errors.Count > 0, Errors.Dequeue(), (0, "No error"))
            ErrorCode = Entry.Item1
            ErrorMessage = Entry.Item2
        End Sub
    End Class

End Namespace
