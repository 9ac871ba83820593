Imports System.IO.Ports
Imports System.Net.Sockets

''' <summary>
''' The line to a device: a serial port by name, or "host:port" for a serial server reached over
''' TCP. Text received is raised as it arrives, from a reading thread.
''' </summary>
Public Class RS232
    Public Event Connected(ByVal sender As Object, ByVal e As WinsockConnectedEventArgs)
    Public Event Disconnected(ByVal sender As Object, ByVal e As EventArgs)
    Public Event RS232DataArrival(ByVal sender As Object, ByVal e As RS232DataArrivalEventArgs)

    ''' <summary>
    ''' oStream is the line now in use. ReadLoop compares its own stream with it to learn whether it
    ''' has been replaced.
    ''' </summary>
    Private oStream As IO.Stream
    Private oSerial As SerialPort
    Private oClient As TcpClient

    Public Function OpenRS232Port(ByVal sPort As String) As Boolean
        Try
            ' Any earlier line is closed first, and this raises Disconnected if one was open.
            CloseRS232Port()
            Dim i As Integer = InStrRev(sPort, ":")
            If i > 1 AndAlso IsNumeric(Mid(sPort, i + 1)) Then
                oClient = New TcpClient(Left(sPort, i - 1), CInt(Mid(sPort, i + 1)))
                oStream = oClient.GetStream
            Else
                ' The serial line is always 9600 baud, no parity, 8 data bits and 1 stop bit.
                oSerial = New SerialPort(sPort, 9600, Parity.None, 8, StopBits.One)
                oSerial.Open()
                oStream = oSerial.BaseStream
            End If
            Dim oThread As New Threading.Thread(AddressOf ReadLoop)
            oThread.IsBackground = True
            ' The thread gets the stream as its argument, so it keeps its own reference after
            ' oStream changes.
            oThread.Start(oStream)
            RaiseEvent Connected(Me, New WinsockConnectedEventArgs)
            Return True
        Catch ex As Exception
            hsWritelogEx(PLUGIN_NAME, "OpenRS232Port " & sPort, ex.Message)
            ' Anything left half open by the failure is closed, and False is returned.
            CloseRS232Port()
            Return False
        End Try
    End Function

    Public Sub CloseRS232Port()
        Dim oOld As IO.Stream = oStream
        ' oStream is cleared before closing. The reading thread then sees that its stream is no
        ' longer current and does not call CloseRS232Port a second time.
        oStream = Nothing
        Try
            If Not oClient Is Nothing Then oClient.Close()
            If Not oSerial Is Nothing Then oSerial.Close()
        Catch ex As Exception
        End Try
        oClient = Nothing
        oSerial = Nothing
        ' Disconnected is raised only when a line was open, so closing an already closed port
        ' raises nothing.
        If Not oOld Is Nothing Then RaiseEvent Disconnected(Me, EventArgs.Empty)
    End Sub

    Public Sub RS232SendData(ByVal sData As String)
        ' ASCII encoding turns characters outside ASCII into "?". A line must be open, because
        ' oStream is used without a check.
        Dim bytes() As Byte = Text.Encoding.ASCII.GetBytes(sData)
        oStream.Write(bytes, 0, bytes.Length)
    End Sub

    Private Sub ReadLoop(ByVal oObject As Object)
        Dim oMyStream As IO.Stream = oObject
        Dim buffer(1023) As Byte
        Dim iCount As Integer
        Do
            Try
                iCount = oMyStream.Read(buffer, 0, buffer.Length)
            Catch ex As Exception
                iCount = 0
            End Try
            ' The line is gone; a line replaced by a newer open is left alone.
            If iCount <= 0 Then
                If oStream Is oMyStream Then CloseRS232Port()
                Exit Do
            End If
            ' Each chunk is raised on the reading thread exactly as Read returned it, so one line
            ' of text may arrive split across several events.
            RaiseEvent RS232DataArrival(Me, New RS232DataArrivalEventArgs(Text.Encoding.ASCII.GetString(buffer, 0, iCount), 2))
        Loop
    End Sub
End Class

Public Class RS232DataArrivalEventArgs
    Inherits EventArgs
    Public ReadOnly Data As String
    ''' <summary>
    ''' 2: text received.
    ''' </summary>
    Public ReadOnly Status As Short

    Public Sub New(ByVal sData As String, ByVal iStatus As Short)
        Data = sData
        Status = iStatus
    End Sub
End Class
