Imports System.Runtime.Serialization

Namespace TelviZa.Devices
    ''' <summary>
    ''' Base of every meter model. An instance with an empty packet is only a template that
    ''' describes the model (ApplyInfo); an instance with a packet is one decoded frame (ApplyInfo,
    ''' then ApplyData). The classes are found by name in this namespace and need a public
    ''' constructor taking Byte().
    ''' </summary>
    Public MustInherit Class Device
        ''' <summary>
        ''' Model name with spaces, e.g. "TelviZa 2025". Matches the class name with underscores.
        ''' </summary>
        Public Model As String
        Public Chipset As String
        Public Type As DeviceType
        Public Connection As ConnectionType
        Public VendorID As Integer
        Public ProductID As Integer
        ''' <summary>
        ''' Length of one packet. 0 means the packets are cut by PreProcessData.
        ''' </summary>
        Public PacketSize As Integer
        ''' <summary>
        ''' "baud,bits,parity,stop", e.g. "2400,8,N,1".
        ''' </summary>
        Public ComSettings As String
        ''' <summary>
        ''' "UDP://ip:port".
        ''' </summary>
        Public LanSettings As String
        ''' <summary>
        ''' Driver installer (file or folder) relative to the current directory, or Nothing.
        ''' </summary>
        Public Driver As String
        Public RawData As Byte()

        Public Primary As ValueData
        Public Secondary As ValueData
        Public Third As ValueData
        Public Forth As ValueData

        Public Auto As Boolean
        Public DC As Boolean
        Public AC As Boolean
        Public REL As Boolean
        Public Hold As Boolean
        Public BPN As Boolean
        Public Max As Boolean
        Public Min As Boolean
        Public Batt As Boolean
        Public Beep As Boolean
        Public Diode As Boolean
        Public TRMS As Boolean
        Public APO As Boolean
        Public PMax As Boolean
        Public PMin As Boolean
        Public Avg As Boolean
        Public LPF As Boolean
        Public Bargraph As Integer
        Public BargraphVisible As Boolean

        ''' <summary>
        ''' Data is one packet as returned by PreProcessData. An empty array only fills in the model
        ''' description. PreProcessData is not called here, since subclasses set up their buffers
        ''' after this constructor.
        ''' </summary>
        Public Sub New(ByVal Data() As Byte)
            RawData = Data
            ApplyInfo()
            If Data IsNot Nothing AndAlso Data.Length > 0 Then ApplyData()
        End Sub

        ''' <summary>
        ''' Fills in Model, Chipset, Type, Connection and the connection settings.
        ''' </summary>
        Public MustOverride Sub ApplyInfo()

        ''' <summary>
        ''' Decodes RawData into the values and flags. Throws UnknownDataException on a bad packet.
        ''' </summary>
        Public MustOverride Sub ApplyData()

        ''' <summary>
        ''' Takes the bytes as they arrive and returns one whole packet, or Nothing while none is
        ''' complete. By default every chunk is one packet.
        ''' </summary>
        Public Overridable Function PreProcessData(ByVal Data() As Byte) As Byte()
            Return Data
        End Function

        ''' <summary>
        ''' Bytes written to the meter right after the connection is opened, or Nothing.
        ''' </summary>
        Public Overridable Function CreateInitData() As Byte()
            Return Nothing
        End Function

        ''' <summary>
        ''' Adds the model's remote control items to Root. By default there are none.
        ''' </summary>
        Public Overridable Sub CreateRemoteControlMenu(ByVal Root As System.Windows.Forms.MenuItem)
        End Sub

        ''' <summary>
        ''' Checked after connecting. False means the connected meter is not this model.
        ''' </summary>
        Public Overridable Function ValidateDevice() As Boolean
            Return True
        End Function
    End Class

    ''' <summary>
    ''' One value of a frame. Value is in the shown Range (e.g. 12.34 with "k"), UnitValue in the
    ''' base unit (12340).
    ''' </summary>
    <Serializable()> _
    Public Structure ValueData
        Public Value As Double
        Public UnitValue As Double
        Public RawValue As Long
        Public DecimalPos As Integer
        Public Unit As String
        Public Range As String
        ''' <summary>
        ''' False while the frame does not carry this value.
        ''' </summary>
        Public IsSet As Boolean
    End Structure

    ''' <summary>
    ''' The names are the group keys of the DeviceDialog.
    ''' </summary>
    Public Enum DeviceType
        Unknown
        HandDMM
        TableDMM
    End Enum

    ''' <summary>
    ''' BLE includes the Serial bit, since the BLE dongle is reached over a serial port.
    ''' </summary>
    <Flags()> _
    Public Enum ConnectionType
        UsbHid = 1
        Serial = 2
        UdpNetwork = 4
        BLE = 8 Or Serial
        Simulator = 16
    End Enum

    ''' <summary>
    ''' A packet that does not decode. RawData holds the bytes, if given.
    ''' </summary>
    <Serializable()> _
    Public Class UnknownDataException
        Inherits Exception

        Public ReadOnly RawData As Byte()

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub

        Public Sub New(ByVal Message As String, ByVal Data() As Byte)
            MyBase.New(Message)
            RawData = Data
        End Sub
    End Class

    ''' <summary>
    ''' The connected meter is not the chosen model (Device.ValidateDevice returned False).
    ''' </summary>
    <Serializable()> _
    Public Class InvalidDeviceException
        Inherits Exception

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Public Sub New()
            MyBase.New("The connected device is not the chosen model!")
        End Sub
    End Class
End Namespace
