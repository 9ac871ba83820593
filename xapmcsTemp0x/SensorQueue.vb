Option Strict Off
Option Explicit On
Imports Microsoft.Win32
''' <summary>
''' Carries one queued request: target sensor, channel, value, retry count and request type. The
''' class only stores these fields and holds no logic.
''' </summary>
Friend Class SensorQueue
	' local variable(s) to hold property value(s)
	Private oSensor As Sensor 'local copy
	''' <summary>
	''' Typed as Object, so a value of any type can be queued.
	''' </summary>
	Private vValue As Object 'local copy
	Private iChannel As Short 'local copy
	''' <summary>
	''' Only stored here; callers decide how it is counted and when to stop.
	''' </summary>
	Private iRetry As Short 'local copy
	Private iRequestType As Short 'local copy
	Public Property Sensor() As Sensor
		Get
			Sensor = oSensor
		End Get
		Set(ByVal Value As Sensor)
			oSensor = Value
		End Set
    End Property
    Public Property Value() As Object
        Get
            Value = vValue
        End Get
        Set(ByVal Value As Object)
            vValue = Value
        End Set
    End Property
    Public Property Channel() As Short
        Get
            Channel = iChannel
        End Get
        Set(ByVal Value As Short)
            iChannel = Value
        End Set
    End Property
    Public Property Retry() As Short
        Get
            Retry = iRetry
        End Get
        Set(ByVal Value As Short)
            iRetry = Value
        End Set
    End Property
    Public Property RequestType() As Short
        Get
            RequestType = iRequestType
        End Get
        Set(ByVal Value As Short)
            iRequestType = Value
        End Set
    End Property
End Class
