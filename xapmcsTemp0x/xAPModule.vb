' Routes incoming xAP messages to the device. Messages whose target is neither this plug-in's
' source nor "Unknown" are dropped. BSC queries and commands go to xAPGlobal, and Temp0x command
' messages are reformatted and written out through CommPort.TemperatureSend. Any exception is
' written to the log instead of being passed on to the caller.
Option Strict Off
Option Explicit On
Imports xapHTTPTray
Imports System
Imports Microsoft.VisualBasic


Module xAPModule

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
    Public Const MAX_CHANNEL As Short = 1
    Public Sub ReadMessage(ByVal oXapMessage As XapMessage)
        Dim sClass As String
        Dim sCommand As String
        Dim iRet As Integer
        Dim sMessage As String
        Try
50:         sClass = ""
60:         sCommand = ""
70:         If (oXapMessage.CompareTarget(Common.PLUGIN_XAP_SOURCE) Or oXapMessage.CompareTarget("Unknown")) = False Then
80:             Exit Sub
            End If

            'check for bsc query and send output configs
100:        If oXapMessage.CompareClass("xAPBSC.query") Then
110:            If oXapMessage.CompareTarget(Common.PLUGIN_XAP_SOURCE) Then
120:                xAPGlobal.BSCQuery(oXapMessage.MsgTarget)
                End If

                'check for command 
            ElseIf oXapMessage.CompareClass("xAPBSC.cmd") Then
150:            If oXapMessage.CompareTarget(Common.PLUGIN_XAP_SOURCE) Then
                    Dim bscValue As String
160:                bscValue = ""
                    ' Reads the numbered blocks output.state.1 and output.state.2 in order,
                    ' sending each ID/State pair, and stops at the first block whose ID comes back
                    ' as "Unknown", which is treated as absent.
                    Dim bscCtr As Short
170:                For bscCtr = 1 To 2
180:                    bscValue = oXapMessage.GetItem("output.state." & bscCtr, "ID")
190:                    If bscValue = "Unknown" Then
200:                        Exit For
                        End If
220:                    xAPGlobal.BSCCmd(oXapMessage.MsgTarget, bscValue, oXapMessage.GetItem("output.state." & bscCtr, "State"))
                    Next

                    ' Falls back to a single unnumbered output.state block when the loop ended on
                    ' a missing ID. This is also true when block 1 was sent and block 2 was
                    ' missing. When both numbered blocks exist, bscValue holds the second ID and
                    ' this is skipped.
                    If bscValue = "Unknown" Then
                        bscValue = oXapMessage.GetItem("output.state", "ID")
                        If bscValue <> "Unknown" Then
                            xAPGlobal.BSCCmd(oXapMessage.MsgTarget, bscValue, oXapMessage.GetItem("output.state", "State"))
                        End If
                    End If
                End If
            ElseIf oXapMessage.CompareClass("Temp0x.cmd") Then
                sMessage = oXapMessage.GetItem("output.command", "Command")

                ' An empty or missing command ("Unknown") sends nothing to the device.
                If sMessage <> "" And sMessage <> "Unknown" Then

                    ' InStr is 1-based, so for "SET 21" iRet is 4. The result is "SET", ChrW(2), a
                    ' null, " 21" (the space kept) and a closing null.
                    iRet = InStr(sMessage, " ")
                    If iRet > 0 Then 'we have a commnd with string
                        sMessage = sMessage.Substring(0, iRet - 1) & ChrW(2) & vbNullChar & sMessage.Substring(iRet - 1) & vbNullChar
                    Else
                        ' A command without arguments gets only one trailing null.
                        sMessage = sMessage & vbNullChar
                    End If
                    CommPort.TemperatureSend(sMessage) 'send the message
470:            End If
            End If

        Catch ex As Exception
510:        Common.hsWritelogEx("xapmcsTemp0x", "Readmessage", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' UBound throws for Nothing or a non-array, and the catch turns that into False. An array with
    ''' bounds gives True.
    ''' </summary>
    Public Function IsBounded(ByRef arrTemp As Object) As Boolean

        Try
20:         IsBounded = IsNumeric(UBound(arrTemp))
        Catch ex As Exception

            IsBounded = False
        End Try

    End Function

End Module
