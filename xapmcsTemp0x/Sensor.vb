Option Strict Off
Option Explicit On

Imports System
Imports Microsoft.Win32
''' <summary>
''' Holds one device's identity and per-channel state. Every per-channel array has exactly two
''' slots, channels 0 and 1.
''' </summary>
Friend Class Sensor
	' local variable(s) to hold property value(s)
	Private sSerialNumber As String 'local copy
	Private iDisplayIndex As Short 'local copy
	Private iSensorIndex As Short 'local copy
	Private sPort As String 'local copy
	Private nHistory As Single 'local copy
	''' <summary>
	''' Backing field for UIDindex.
	''' </summary>
	Private iIndex As Integer
	Private iOutputIndex As Short
	Private iDisIndex As Short
	'Temp05 specific variables
	Private iFunctionType(1) As Short 'local copy 0=temperature,1=humidity,2=DO_Input,3=DO_Ouput
	Private sValue(1) As String ' temp05's reading
	Private bIsOn(1) As Boolean
    Private sName(1) As String
    Private iIgnore(1) As Short
    Private dLastChange(1) As DateTime
    Private nCalibration(1) As Single
    Private bReversePolarity(1) As Boolean
    ''' <summary>
    ''' A new sensor starts as present. It is also marked as ignored through bIgnoreDevice until an
    ''' Ignore assignment recomputes that flag.
    ''' </summary>
    Private bPresent As Boolean
	Private bIgnoreDevice As Boolean

	''' <summary>
	''' All defaults are set in Class_Initialize_Renamed, so a fresh instance has the channel values
	''' set out below.
	''' </summary>
	Public Sub New()
		MyBase.New()
		Class_Initialize_Renamed()
	End Sub

	'UPGRADE_NOTE: Class_Initialize was upgraded to Class_Initialize_Renamed.
	Public Sub Class_Initialize_Renamed()

		sSerialNumber = ""
		iDisplayIndex = 0
		iIndex = 0
		iSensorIndex = 0
		sPort = ""
		' any other variables default to blank
		nHistory = 0
		bPresent = True
		bIgnoreDevice = True
		iOutputIndex = 0
		iDisIndex = 0

        ' Both channels start with function type -1, outside the listed 0 to 3 codes, and with
        ' value "0", off, no calibration offset and Ignore 1. sName and dLastChange keep the
        ' language defaults, Nothing and DateTime.MinValue.
        For iChannel As Integer = 0 To 1
            iFunctionType(iChannel) = -1
            nCalibration(iChannel) = 0
            bReversePolarity(iChannel) = False
            sValue(iChannel) = "0"
            bIsOn(iChannel) = False
            iIgnore(iChannel) = 1
        Next iChannel

    End Sub
	Public Property SerialNumber() As String
		Get
			SerialNumber = sSerialNumber
		End Get
		Set(ByVal Value As String)
			sSerialNumber = Value

		End Set
	End Property

	''' <summary>
	''' Default property, so sensor(0) reads or writes Name(0). The setter ignores channels above 1;
	''' the getter indexes the array directly.
	''' </summary>
	Default Public Property Name(ByVal iChannel As Short) As String
		Get
			Name = sName(iChannel)

		End Get
		Set(ByVal Value As String)
			If iChannel > 1 Then Exit Property
			sName(iChannel) = Value

		End Set
	End Property

	Public Property UIDindex() As Short
		Get
			UIDindex = iIndex

		End Get
		Set(ByVal Value As Short)
			iIndex = Value

		End Set
    End Property

    Public Property DisIndex() As Short
        Get
            Return iDisIndex

        End Get
        Set(ByVal Value As Short)
            iDisIndex = Value

        End Set
    End Property

    Public Property OutputIndex() As Short
        Get
            Return iOutputIndex

        End Get
        Set(ByVal Value As Short)
            iOutputIndex = Value

        End Set
    End Property

    Public Property Value(ByVal iChannel As Short) As String
        Get
            Return sValue(iChannel)

        End Get
        Set(ByVal Value As String)
            If iChannel > 1 Then Exit Property
            sValue(iChannel) = Value

        End Set
    End Property

    Public Property LastChange(ByVal iChannel As Short) As DateTime
        Get
            Return dLastChange(iChannel)

        End Get
        Set(ByVal Value As DateTime)
            If iChannel > 1 Then Exit Property
            dLastChange(iChannel) = Value

        End Set
    End Property

    Public Property Ignore(ByVal iChannel As Short) As Short
        Get
            Return iIgnore(iChannel)

        End Get
        Set(ByVal Value As Short)
            ' A channel above 1 is not stored, but bIgnoreDevice is still recomputed. Only channel
            ' 0 decides it: the device counts as ignored exactly when Ignore(0) is 2.
            If Not iChannel > 1 Then iIgnore(iChannel) = Value
            bIgnoreDevice = (iIgnore(0) = 2)

        End Set
    End Property

    Public Property FunctionType(ByVal iChannel As Short) As Short
        Get
            Return iFunctionType(iChannel)

        End Get
        Set(ByVal Value As Short)
            If iChannel > 1 Then Exit Property
            iFunctionType(iChannel) = Value

        End Set
    End Property

    Public Property Calibration(ByVal iChannel As Short) As Single
        Get
            Return nCalibration(iChannel)

        End Get
        Set(ByVal Value As Single)
            ' This setter has no channel check, unlike Name and Value, so only indexes 0 and 1 fit
            ' the array. The same holds for ReversePolarity and isOn.
            nCalibration(iChannel) = Value

        End Set
    End Property

    Public Property DisplayIndex() As Short
        Get
            DisplayIndex = iDisplayIndex

        End Get
        Set(ByVal Value As Short)
            iDisplayIndex = Value

        End Set
    End Property

    Public Property SensorIndex() As Short
        Get
            SensorIndex = iSensorIndex

        End Get
        Set(ByVal Value As Short)
            iSensorIndex = Value

        End Set
    End Property

    Public Property port() As String
        Get
            port = sPort

        End Get
        Set(ByVal Value As String)
            sPort = Value

        End Set
    End Property

    Public Property History() As Single
        Get
            History = nHistory

        End Get
        Set(ByVal Value As Single)
            nHistory = Value

        End Set
    End Property

    Public Property ReversePolarity(ByVal iChannel As Short) As Boolean
        Get
            Return bReversePolarity(iChannel)

        End Get
        Set(ByVal Value As Boolean)
            bReversePolarity(iChannel) = Value

        End Set
    End Property

    Public Property Present() As Boolean
        Get
            Present = bPresent

        End Get
        Set(ByVal Value As Boolean)
            bPresent = Value

        End Set
    End Property

    Public Property isOn(ByVal iChannel As Short) As Boolean
        Get
            Return bIsOn(iChannel)

        End Get
        Set(ByVal Value As Boolean)
            bIsOn(iChannel) = Value

        End Set
    End Property

    Public ReadOnly Property Display(ByVal iChannel As Short) As String
        Get
            ' Passes the channel's function type and raw value to FormatHTML. A channel that still
            ' has the default type passes -1.
            Return FormatHTML(iFunctionType(iChannel), sValue(iChannel), "")

        End Get
    End Property

    ''' <summary>
    ''' Read-only. It is changed only through the Ignore setter.
    ''' </summary>
    Public ReadOnly Property IgnoreDevice() As Boolean
        Get
            IgnoreDevice = bIgnoreDevice

        End Get
    End Property
End Class
