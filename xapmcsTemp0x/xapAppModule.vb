''' <summary>
''' Holds the plugin's shared string constants; tsoNet's ReadAll logs its debug lines under
''' PLUGIN_DEBUG and its file-not-found line under PLUGIN_NAME.
''' </summary>
Module XapAppModule

	'XAP constants
	Public Const PLUGIN_PROJECT As String = "VB\xapTemp0xBSC"
	Public Const PLUGIN_XAP_UID As String = "FF.0007"
	Public Const PLUGIN_HTTP_PORT As String = "8015"
	''' <summary>
	''' The derived names below are built from PLUGIN_NAME, so changing it changes the debug log
	''' source and both ini file names.
	''' </summary>
	Public Const PLUGIN_NAME As String = "xapmcsTemp0x"
	Public Const PLUGIN_DEBUG As String = PLUGIN_NAME & " Debug"
	''' <summary>
	''' XAP_INI_FILE and DEVICES_INI_FILE both resolve to "xapmcsTemp0x.ini", so the two names refer
	''' to one file.
	''' </summary>
	Public Const XAP_INI_FILE As String = PLUGIN_NAME & ".ini"
	Public Const DEVICES_INI_FILE As String = PLUGIN_NAME & ".ini"
	Public Const XAP_INI_MASTER_FILE As String = "branelorXap.ini"
	Public Const DEVICES_VALUE_GROUP As String = "Devices_Value"
	Public Const DEVICES_OUTPUT_GROUP As String = "Devices_Output"
	Public Const DEVICES_LASTCHANGE_GROUP As String = "Devices_LastChange"
	Public Const DEVICES_CAL_GROUP As String = "Devices_Cal"
	Public Const DEVICES_ERROR_GROUP As String = "Devices_Error"
	Public Const DEVICES_INDEX_GROUP As String = "Devices_Index"
	Public Const DEVICES_NAME_GROUP As String = "Devices_Name"
	Public Const DEVICES_IGNORE_GROUP As String = "Devices_Ignore"
	Public Const DEVICES_REVERSE_GROUP As String = "Devices_ReversePolarity"
	Public Const XAP_GROUP As String = "Xap"
	Public Const XAP_INI_MASTER_GROUP As String = "Interface"
	Public Const GENERAL_GROUP As String = "Temp0x"

End Module
