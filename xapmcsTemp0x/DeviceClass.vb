''' <summary>
''' Holds one device's settings in private fields behind public properties. Every setter first
''' stores the new value and then passes a fixed key string and the value's text form to
''' PropertyChange. Non-string values are converted with CStr before that call, so PropertyChange
''' always receives strings. Reading a property never calls PropertyChange; only assignment does.
''' Because the field is written before PropertyChange runs, the new value can already be read even
''' if the call that follows throws.
''' </summary>
Class DeviceClass
    Private sDeviceString As String
    Private iDeviceStatus As Short
    Private iDeviceValue As Int32
    Private dDeviceLastChange As Date
    Private iDeviceTime As Int32
    Private sButtons As String
    Public Property buttons() As String
        Get
            buttons = sButtons
        End Get
        Set(ByVal Value As String)
            sButtons = Value
            ' The string is passed as the value text unchanged. Since sButtons was assigned just
            ' above, anything PropertyChange does to its ByRef argument changes only this setter's
            ' parameter, not the stored field.
            PropertyChange("buttons", Value)
        End Set
    End Property
    Private bCan_dim As Boolean
    Public Property can_dim() As Boolean
        Get
            can_dim = bCan_dim
        End Get
        Set(ByVal Value As Boolean)
            bCan_dim = Value
            ' CStr of a Boolean yields "True" or "False", so the key "can_dim" is always paired
            ' with one of those two strings.
            PropertyChange("can_dim", CStr(Value))
        End Set
    End Property
    Private cCustomStatus As String
    Private sDC As String
    Public Property dc() As String
        Get
            dc = sDC
        End Get
        Set(ByVal Value As String)
            sDC = Value
            PropertyChange("dc", Value)
        End Set
    End Property
    Private sDev_type_string As String
    Public Property dev_type_string() As String
        Get
            dev_type_string = sDev_type_string
        End Get
        Set(ByVal Value As String)
            sDev_type_string = Value
            PropertyChange("dev_type_string", Value)
        End Set
    End Property
    Private sHC As String
    Public Property hc() As String
        Get
            hc = sHC
        End Get
        Set(ByVal Value As String)
            sHC = Value
            PropertyChange("hc", Value)
        End Set
    End Property
    Private sInterface As String
    ''' <summary>
    ''' The property name has a suffix, but the key sent on change is the plain literal "interface".
    ''' Code that reacts to keys must match that string, not the property name.
    ''' </summary>
    Public Property interface_Renamed() As String
        Get
            interface_Renamed = sInterface
        End Get
        Set(ByVal Value As String)
            sInterface = Value
            PropertyChange("interface", Value)
        End Set
    End Property
    Private sIomisc As String
    Public Property iomisc() As String
        Get
            iomisc = sIomisc
        End Get
        Set(ByVal Value As String)
            sIomisc = Value
            PropertyChange("iomisc", Value)
        End Set
    End Property
    Private iIotype As Short
    Public Property iotype() As Short
        Get
            iotype = iIotype
        End Get
        Set(ByVal Value As Short)
            iIotype = Value
            ' A Short such as 3 reaches PropertyChange as "3", and a negative value such as -1
            ' arrives as "-1".
            PropertyChange("iotype", CStr(Value))
        End Set
    End Property
    Private vLocation As Object
    Public Property location() As Object
        Get
            location = vLocation
        End Get
        Set(ByVal Value As Object)
            vLocation = Value
            ' Location is typed Object, so CStr picks the conversion at run time. If the stored
            ' object has no conversion to String, CStr throws, but only after vLocation has
            ' already been replaced.
            PropertyChange("location", CStr(Value))
        End Set
    End Property
    Private iMisc As Integer
    Public Property misc() As Integer
        Get
            misc = iMisc
        End Get
        Set(ByVal Value As Integer)
            iMisc = Value
            PropertyChange("misc", CStr(Value))
        End Set
    End Property
    Private sName As String
    Public Property Name() As String
        Get
            Name = sName
        End Get
        Set(ByVal Value As String)
            sName = Value
            ' The key here is lowercase "name", while Status sends "Status" with a capital. Keys
            ' follow each literal as written, not one casing rule.
            PropertyChange("name", Value)
        End Set
    End Property
    Private iRef As Integer
    Public Property ref() As Integer
        Get
            ref = iRef
        End Get
        Set(ByVal Value As Integer)
            iRef = Value
            PropertyChange("ref", CStr(Value))
        End Set
    End Property
    Private iRes1 As Integer
    Public Property res1() As Integer
        Get
            res1 = iRes1
        End Get
        Set(ByVal Value As Integer)
            iRes1 = Value
            PropertyChange("res1", CStr(Value))
        End Set
    End Property
    Private iSldim As Short
    Public Property sldim() As Short
        Get
            sldim = iSldim
        End Get
        Set(ByVal Value As Short)
            iSldim = Value
            PropertyChange("sldim", CStr(Value))
        End Set
    End Property
    Private iStatus As Short
    Public Property Status() As Short
        Get
            Status = iStatus
        End Get
        Set(ByVal Value As Short)
            iStatus = Value
            ' Status is a Short stored in iStatus. It is separate from the iDeviceStatus field,
            ' which no property here reads or writes.
            PropertyChange("Status", CStr(Value))
        End Set
    End Property
    Private bStatus_support As Boolean
    Public Property status_support() As Boolean
        Get
            status_support = bStatus_support
        End Get
        Set(ByVal Value As Boolean)
            bStatus_support = Value
            PropertyChange("status_support", CStr(Value))
        End Set
    End Property
    Private bStatus_cool_setpoint As Boolean
    Public Property status_cool_setpoint() As Boolean
        Get
            status_cool_setpoint = bStatus_cool_setpoint
        End Get
        Set(ByVal Value As Boolean)
            bStatus_cool_setpoint = Value
            PropertyChange("status_cool_setpoint", CStr(Value))
        End Set
    End Property
    Private iTag As Short
    Public Property tag() As Short
        Get
            tag = iTag
        End Get
        Set(ByVal Value As Short)
            iTag = Value
            PropertyChange("tag", CStr(Value))
        End Set
    End Property
    Private iTag1 As Short
    Public Property tag1() As Short
        Get
            tag1 = iTag1
        End Get
        Set(ByVal Value As Short)
            iTag1 = Value
            PropertyChange("tag1", CStr(Value))
        End Set
    End Property
    Private iTime_off As Int32
    ''' <summary>
    ''' time_on and time_off are 32-bit, unlike the Short properties, so values above 32767 are
    ''' stored and reported; for example, 40000 arrives as "40000".
    ''' </summary>
    Public Property time_off() As Int32
        Get
            time_off = iTime_off
        End Get
        Set(ByVal Value As Int32)
            iTime_off = Value
            PropertyChange("time_off", CStr(Value))
        End Set
    End Property
    Private iTime_on As Int32
    Public Property time_on() As Int32
        Get
            time_on = iTime_on
        End Get
        Set(ByVal Value As Int32)
            iTime_on = Value
            PropertyChange("time_on", CStr(Value))
        End Set
    End Property
    Private sUi_action As String
    Public Property ui_action() As String
        Get
            ui_action = sUi_action
        End Get
        Set(ByVal Value As String)
            sUi_action = Value
            PropertyChange("ui_action", Value)
        End Set
    End Property
    Private sValues As String
    Public Property values() As String
        Get
            values = sValues
        End Get
        Set(ByVal Value As String)
            sValues = Value
            PropertyChange("values", Value)
        End Set
    End Property
    Private iZwave_nodeid As Short
    ''' <summary>
    ''' The four zwave_ properties are Short. Assigning a larger Integer such as 40000 fails while
    ''' converting to the setter's parameter, before the field or PropertyChange is touched.
    ''' </summary>
    Public Property zwave_nodeid() As Short
        Get
            zwave_nodeid = iZwave_nodeid
        End Get
        Set(ByVal Value As Short)
            iZwave_nodeid = Value
            PropertyChange("zwave_nodeid", CStr(Value))
        End Set
    End Property
    Private iZwave_nodetype As Short
    Public Property zwave_nodetype() As Short
        Get
            zwave_nodetype = iZwave_nodetype
        End Get
        Set(ByVal Value As Short)
            iZwave_nodetype = Value
            PropertyChange("zwave_nodetype", CStr(Value))
        End Set
    End Property
    Private iZwave_pollrate As Short
    Public Property zwave_pollrate() As Short
        Get
            zwave_pollrate = iZwave_pollrate
        End Get
        Set(ByVal Value As Short)
            iZwave_pollrate = Value
            PropertyChange("zwave_pollrate", CStr(Value))
        End Set
    End Property
    Private iZwave_polltimer As Short
    Public Property zwave_polltimer() As Short
        Get
            zwave_polltimer = iZwave_polltimer
        End Get
        Set(ByVal Value As Short)
            iZwave_polltimer = Value
            PropertyChange("zwave_polltimer", CStr(Value))
        End Set
    End Property
    ''' <summary>
    ''' Both arguments are ByRef, but every caller passes either a literal key, a CStr result or the
    ''' setter's own parameter. None of these can alter a stored field through the reference.
    ''' </summary>
    Private Sub PropertyChange(ByRef sProperty As String, ByRef sValue As String)
        ' The body only tests gInitialStateLoaded, a flag declared outside this class. No branch
        ' here changes any field, so a property's stored value comes only from its setter's own
        ' assignment.
        If gInitialStateLoaded = True Then
        End If
    End Sub
End Class
