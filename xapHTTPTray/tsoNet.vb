Imports System.IO

''' <summary>
''' Holds one open stream per instance until Close; read/write sharing lets other handles, including
''' ReadAll's own, open the same file.
''' </summary>
Public Class tsoNet

	Dim oFileStream As FileStream
	Dim sFile As String

	Sub New (ByVal sFileName As String)

		sFile = sFileName

		' STANDARD WAY TO OPEN TEXT FILES IN VB
		oFileStream = New FileStream (sFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
		' Lines are added after any text the file already holds.
		oFileStream.Seek (0, SeekOrigin.End)
	End Sub

	Private Sub Class_Terminate_Renamed()
		Me.Close ()
	End Sub
	Public Sub Clear ()

		oFileStream.SetLength (0)
		oFileStream.Seek (0, SeekOrigin.Begin)

	End Sub

	Public Sub Close()
		' Repeated calls return here because the stream is cleared below.
		If oFileStream Is Nothing Then Exit Sub

		' STANDARD WAY TO CLOSE AND DISPOSE TEXT FILES IN VB
		oFileStream.Close ()
		oFileStream.Dispose ()
		oFileStream = Nothing
	End Sub

	' INPUT DOES NOT HAVE NEW LINE CHARACTER AT END, OR IN MIDDLE OF A STRING
	Public Sub Writeline (ByVal s As String)

		' CONVERT FROM UNICODE IN VB TO ASCII IN FILE
		Dim oEnc As New System.Text.ASCIIEncoding ()
		' Characters outside ASCII become "?", e.g. "°C" is written as "?C".
		Dim bytes() As Byte = oEnc.GetBytes (s & vbNewLine)

		' STANDARD WAY TO WRITE TO TEXT FILES IN VB
		oFileStream.Write (bytes, 0, bytes.Length)

		' STANDARD WAY TO FLUSH BUFFER TO DISK
		oFileStream.Flush ()

	End Sub

	Public Function ReadAll() As String

		Dim s As String = ""

		Try
			' STANDARD WAY TO READ TEXT FILES IN VB - NEED TO ADD ANOTHER OBJECT WITH FILE-SHARE STRUCTURE TO STOP 'FILE IN USE' OT 'ALREADY OPEN' COM ERRORS OF MSO
			Dim b(oFileStream.Length - 1) As Byte
			Dim numBytesToRead As Integer = CInt(oFileStream.Length)
			Dim numBytesRead As Integer = 0
			Dim bytesRead As Integer = 0

			' A second stream reads from offset 0 without moving the position Writeline uses on
			' oFileStream.
			Dim oTmpStream As New FileStream (sFile, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)

			While numBytesToRead > 0

				' Read may return anything from 0 to numBytesToRead.
				bytesRead = oTmpStream.Read (b, numBytesRead, numBytesToRead)

				' Break when the end of the file is reached.
				If bytesRead = 0 Then Exit While

				numBytesRead = numBytesRead + bytesRead
				numBytesToRead = numBytesToRead - bytesRead

			End While

			'CONVERT FROM ASCII TO UNICODE IN VB
			numBytesToRead = b.Length
			If DebugLog Then hsWritelogEx (PLUGIN_DEBUG, "ReadAll " & sFile & " ,Length=" & CStr(numBytesToRead) & ", FileLength=" & CStr(oFileStream.Length), "")
			Dim oEnc As New System.Text.ASCIIEncoding ()
			s = oEnc.GetString (b)
			oTmpStream.Close ()
			oTmpStream = Nothing
		Catch ex As FileNotFoundException
			hsWritelogEx(PLUGIN_NAME, "tsoNet ReadAll " & ex.Message, "")
		End Try

		Return s

	End Function

End Class
