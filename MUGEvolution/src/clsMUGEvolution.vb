Imports System.IO
Imports InTheHand.Net
Imports InTheHand.Net.Sockets
Imports System.Net.Sockets
Imports System.Threading
Imports System.Timers

''' <summary>
''' Links the application to one Bluetooth peer: the nested clsBTComm accepts a client on a service
''' GUID, frames each exchange as start marker, block length, 16-byte header, data and stop marker,
''' ACKs requests and sends keep-alive status probes. StartListening creates it from the path and
''' Debug settings and starts its server thread and timer. Payloads go from that thread through
''' DataReceived into m_oBT_DataReceived, which parses fixed-width ASCII fields and raises events
''' there. Send methods build left-padded ASCII fields, and DataSend blocks until the peer's ACK or
''' NAK. Integer results are 0 for success and 1 otherwise, usually with the reason in LastError.
''' </summary>
Public Class clsMUGEvolution

	''' <summary>
	''' Base directory, given a trailing backslash by SetPath. It reaches clsBTComm only when
	''' StartListening first creates that object, so a later SetPath does not change an existing
	''' clsBTComm.
	''' </summary>
	Private m_sPath As String = String.Empty
	''' <summary>
	''' Gates this class's LogToFile. StartListening copies it into clsBTComm's log and extra-log
	''' switches when it creates the object, so a later change affects only the outer log.
	''' </summary>
	Private m_bDebug As Boolean = False
	''' <summary>
	''' Remote machine name from the latest ClientConnected event; it is kept after a disconnect.
	''' </summary>
	Private m_sClientMachineName As String = String.Empty
	''' <summary>
	''' Link state as seen by this class, changed only by the ClientConnected and ClientDisconnected
	''' handlers below; IsConnected reports it.
	''' </summary>
	Private m_bConnected As Boolean = False
	Private m_oMUGLSUICommon As New clsLSUICommon
	''' <summary>
	''' Reason for the most recent failure, set by the error handlers or copied from
	''' clsBTComm.LastError when a delegated call fails. It is never cleared on success, so read it
	''' only after a result of 1.
	''' </summary>
	Private m_sLastError As String = String.Empty

	''' <summary>
	''' Created lazily by StartListening. WithEvents routes its events to the handlers below, which
	''' run on the clsBTComm thread that raised them: the server thread, or the keep-alive timer's
	''' thread for a forced disconnect.
	''' </summary>
	Private WithEvents m_oBT As clsBTComm

	''' <summary>
	''' Service GUID text handed to StartServer, which must parse it as a Guid before the listener
	''' can be created under it.
	''' </summary>
	Private Const m_sUUID As String = "cf2a044c-cea2-4b80-8766-2029a1720a71"
	''' <summary>
	''' Used without m_sPath, so this log resolves against the process's current directory, while
	''' clsBTComm writes its log under the path.
	''' </summary>
	Private Const LOGFILENAME As String = "MUGEvolution.log"

	''' <summary>
	''' Raised on the server thread after a capture message parses. iNumPrintsTaken equals the
	''' length of both arrays (1 or 2), and position i belongs to image i.
	''' </summary>
	Public Event PrintsComplete(ByVal sSerialNumber As String, ByVal sReferenceId As String, ByVal iNumPrintsTaken As Integer, ByVal iFingerPositions() As Integer, ByRef oFingers()() As Byte)
	''' <summary>
	''' Carries parse failures, buffer-copy failures and errors forwarded from
	''' clsBTComm.PublishError.
	''' </summary>
	Public Event PrintsError(ByVal sErrorMessage As String)
	Public Event PublishMessage(ByVal sMessage As String)
	Public Event BlueIDVersionReceived(ByVal sSerialNumber As String, ByVal iVersion As Integer)

	''' <summary>
	''' Connected and Disconnected alternate, because the disconnect handler below raises
	''' Disconnected only after a Connected has been seen.
	''' </summary>
	Public Event Connected(ByVal sClientMachineName As String)
	Public Event Disconnected()

	Public Function LastError() As String
		LastError = m_sLastError
	End Function

	''' <summary>
	''' Appends a backslash when it is missing, so that concatenations such as clsBTComm's
	''' LogMsgDir\ give valid paths; e.g. Data becomes Data\. Call it before StartListening for the
	''' value to reach clsBTComm.
	''' </summary>
	Public Sub SetPath(ByVal sPath As String)
		m_sPath = sPath

		If Not m_sPath.EndsWith("\") Then
			m_sPath = m_sPath & "\"
		End If
	End Sub

	''' <summary>
	''' A value set after StartListening changes only the outer log, because clsBTComm keeps the
	''' value it was given when it was created.
	''' </summary>
	Public Property Debug() As Boolean
		Get
			Debug = m_bDebug
		End Get
		Set(ByVal value As Boolean)
			m_bDebug = value
		End Set
	End Property

	''' <summary>
	''' Encodes the text as UTF-8 and delegates to the byte overload; the ByRef string itself is not
	''' modified.
	''' </summary>
	Private Function AppendFile(ByVal sFileName As String, ByRef sAppendFileContents As String) As Integer
		Const PROCEDURENAME As String = "AppendFile"

		On Error GoTo ErrHandler

		Dim oByteContents() As Byte

		oByteContents = System.Text.Encoding.UTF8.GetBytes(sAppendFileContents)
		AppendFile = AppendFile(sFileName, oByteContents)

		Exit Function

ErrHandler:
		m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
		AppendFile = 1
	End Function

	''' <summary>
	''' FileMode.Append creates the file if it is absent and positions writes at its end. On an
	''' error the stream is closed if it was opened, and the method returns 1 with the reason in
	''' m_sLastError.
	''' </summary>
	Private Function AppendFile(ByVal sFileName As String, ByRef oAppendFileContents() As Byte) As Integer
		Const PROCEDURENAME As String = "AppendFile"

		On Error GoTo ErrHandler

		Dim oFs As FileStream

		oFs = File.Open(sFileName, FileMode.Append, FileAccess.Write)
		oFs.Write(oAppendFileContents, 0, oAppendFileContents.Length)
		oFs.Flush()
		oFs.Close()

		AppendFile = 0
		Exit Function

ErrHandler:
		m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
		AppendFile = 1
		If Not oFs Is Nothing Then oFs.Close()
	End Function

	''' <summary>
	''' Creates or truncates the file and writes the whole array; UBound - LBound + 1 equals the
	''' length of a zero-based .NET array.
	''' </summary>
	Private Function WriteFile(ByRef FileName As String, ByRef FileData() As Byte) As Integer
		Dim oFs As FileStream

		On Error GoTo ErrHandler

		oFs = File.Open(FileName, FileMode.Create, FileAccess.Write)

		oFs.Write(FileData, 0, UBound(FileData) - LBound(FileData) + 1)

		oFs.Close()

		WriteFile = 0
		Exit Function

ErrHandler:
		m_sLastError = "Unable to write '" & FileName & "' ERROR: " & Err.Description
		WriteFile = 1
		If Not oFs Is Nothing Then oFs.Close()
	End Function

	''' <summary>
	''' Writes a timestamped line only when Debug is on. Once the file passes 5 * 1024 * 1024 =
	''' 5,242,880 bytes, any old .bak is deleted and the log is renamed to .bak, so at most two
	''' files exist and the next call starts a fresh log.
	''' </summary>
	Private Sub LogToFile(ByVal sLogStr As String)
		Const PROCEDURENAME As String = "LogToFile"

		Dim sFileName As String
		Dim oFileInfo As FileInfo

		If Not m_bDebug Then Exit Sub

		sFileName = LOGFILENAME

		sLogStr = Format(Now, "MM/dd/yyyy HH:mm:ss") & " - " & sLogStr & vbCrLf
		' The AppendFile result is not checked, so a failed write only leaves m_sLastError set.
		AppendFile(sFileName, sLogStr)

		' The size is read after the append, so the check already counts the line just written.
		oFileInfo = New FileInfo(sFileName)


		If oFileInfo.Length > 5 * 1024 * 1024 Then
			If File.Exists(sFileName & ".bak") Then
				File.Delete(sFileName & ".bak")
			End If
			File.Move(sFileName, sFileName & ".bak")
		End If
	End Sub

	''' <summary>
	''' Reports the event-driven mirror, so the value changes only when clsBTComm's connect and
	''' disconnect events have been handled.
	''' </summary>
	Public Function IsConnected() As Boolean
		Const PROCEDURENAME As String = "IsConnected"

		IsConnected = m_bConnected
	End Function

	''' <summary>
	''' Creates clsBTComm on the first call with the current path and Debug settings, then starts
	''' its server. Returns 1 without setting m_sLastError if the server is already running, and 1
	''' with clsBTComm's reason if StartServer fails. Returns 0 as soon as the server thread and
	''' timer are running; the client arrives later through the Connected event.
	''' </summary>
	Public Function StartListening() As Integer
		Const PROCEDURENAME As String = "StartListening"

		On Error GoTo ErrHandler

		Dim iRet As Integer

		iRet = 0

		' Only the first call creates the object, so its path and log switches are fixed from then
		' on.
		If m_oBT Is Nothing Then
			m_oBT = New clsBTComm()
			m_oBT.SetPath(m_sPath)

			m_oBT.SetLog(m_bDebug)
			m_oBT.SetExtraLog(m_bDebug)
		End If

		' A repeated call leaves the running server untouched but still reports 1.
		If m_oBT.ServerStarted() Then
			StartListening = 1
			Exit Function
		End If

		iRet = m_oBT.StartServer(m_sUUID)
		If iRet <> 0 Then
			m_sLastError = m_oBT.LastError()
			StartListening = 1
			Exit Function
		End If

		StartListening = 0
		Exit Function

ErrHandler:
		m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
		StartListening = 1
	End Function

	''' <summary>
	''' Returns 0 if nothing was ever started. Otherwise StopServer halts the timer, the server
	''' thread and the link, and its failure reason is copied on error. The clsBTComm object is
	''' kept, so a later StartListening reuses it with its original settings.
	''' </summary>
	Public Function StopListening() As Integer
		Const PROCEDURENAME As String = "StopListening"

		On Error GoTo ErrHandler

		Dim iRet As Integer

		iRet = 0

		If m_oBT Is Nothing Then
			StopListening = 0
			Exit Function
		End If

		iRet = m_oBT.StopServer()
		If iRet <> 0 Then
			m_sLastError = m_oBT.LastError()
			StopListening = 1
			Exit Function
		End If

		StopListening = 0
		Exit Function

ErrHandler:
		m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
		StopListening = 1
	End Function

	''' <summary>
	''' The mirror is set before Connected is raised, so a handler that calls IsConnected sees True.
	''' </summary>
	Private Sub m_oBT_ClientConnected(ByVal sClientMachineName As String) Handles m_oBT.ClientConnected
		m_bConnected = True
		m_sClientMachineName = sClientMachineName
		RaiseEvent Connected(m_sClientMachineName)
	End Sub

	''' <summary>
	''' clsBTComm can report one drop from both its server loop and its keep-alive timer. This guard
	''' turns those reports into a single Disconnected per connection.
	''' </summary>
	Private Sub m_oBT_ClientDisconnected() Handles m_oBT.ClientDisconnected
		If m_bConnected Then
			m_bConnected = False
			RaiseEvent Disconnected()
		End If
	End Sub


	''' <summary>
	''' Parses one payload that clsBTComm has already ACKed. The first 50 bytes hold the left-padded
	''' ACN name, and the remaining fixed-width ASCII fields are walked with iBytesRead as a cursor:
	''' each is copied into a fresh buffer, trimmed and converted. Every failure ends in
	''' PrintsError, with no other event raised. Because this runs on the server thread, no further
	''' input is read until the handlers return.
	''' </summary>
	Private Sub m_oBT_DataReceived(ByVal oData() As Byte) Handles m_oBT.DataReceived
		' Minimum sizes are sums of the fixed fields: BlueIDVersion = 50 + 50 + 10 = 110,
		' OnePrintCaptured = 50 + 50 + 100 + 2 + 10 = 212, and TwoPrintsCaptured adds 2 + 10 more
		' for 224. Image bytes come on top and are checked only by PerformBufferCopy.
		Const iACNLength As Integer = 50
		Const iBlueIDVersionLength As Integer = 110
		Const iOnePrintCapturedLength As Integer = 212
		Const iTwoPrintsCapturedLength As Integer = 224

		On Error GoTo ErrHandler

		Dim sACN As String = String.Empty

		Dim iDataLength As Integer
		Dim iCharsToRead As Integer

		Dim sTemp As String
		Dim sReferenceId As String
		Dim iVersion As Integer = -1
		Dim sSerialNumber As String = String.Empty

		Dim oFieldBuf() As Byte
		Dim oFinger1Buf() As Byte
		Dim oFinger2Buf() As Byte

		Dim iRet As Integer
		Dim iBytesRead As Integer

		Dim iFinger1 As MUGLiveScan.Fingers
		Dim iFinger1Len As Integer
		Dim iFinger2 As MUGLiveScan.Fingers
		Dim iFinger2Len As Integer

		Dim oImagesBuf()() As Byte
		Dim oPositions() As Integer

		iDataLength = 0
		sReferenceId = String.Empty
		sTemp = String.Empty
		sSerialNumber = String.Empty

		iFinger1Len = 0
		iFinger2Len = 0

		iBytesRead = 0
		iCharsToRead = 0
		iRet = 0

		iCharsToRead = iACNLength
		iBytesRead = 0

		' This first check covers only the ACN field; each branch checks its own minimum once the
		' name is known.
		If oData Is Nothing Then
			RaiseEvent PrintsError("Invalid buffer received (null)")
			Exit Sub
		Else
			If oData.Length < iCharsToRead Then RaiseEvent PrintsError("Invalid buffer received (too short)") : Exit Sub
		End If

		iDataLength = iACNLength
		' ReDim takes an upper bound, so n - 1 gives a buffer of exactly n bytes.
		ReDim oFieldBuf(iDataLength - 1)
		' The copy reads from the cursor, and the cursor advances by the field width only after
		' the copy succeeds.
		iRet = PerformBufferCopy("DataReceived acn", oData, oFieldBuf, iBytesRead, 0, iDataLength)
		If iRet <> 0 Then
			RaiseEvent PrintsError(m_sLastError)
			Exit Sub
		End If
		iBytesRead += iDataLength

		' Trim removes the sender's left padding; e.g. 33 spaces followed by TwoPrintsCaptured (17
		' characters) become the bare name. String.Equals below is an exact, case-sensitive match.
		sACN = Trim(System.Text.Encoding.ASCII.GetString(oFieldBuf))
		If sACN.Equals("TwoPrintsCaptured") Then
			iCharsToRead = iTwoPrintsCapturedLength
			If oData.Length < iCharsToRead Then RaiseEvent PrintsError("Invalid buffer received (too short:" & sACN & ")") : Exit Sub

			' Two-print layout after the ACN: serial 50 bytes and reference 100 bytes, then for
			' each finger a 2-byte position, a 10-byte decimal length and that many image bytes.
			iDataLength = 50
			ReDim oFieldBuf(iDataLength - 1)
			iRet = PerformBufferCopy("DataReceived did", oData, oFieldBuf, iBytesRead, 0, iDataLength)
			If iRet <> 0 Then
				RaiseEvent PrintsError(m_sLastError)
				Exit Sub
			End If
			iBytesRead += iDataLength

			sSerialNumber = Trim(System.Text.Encoding.ASCII.GetString(oFieldBuf))

			iDataLength = 100
			ReDim oFieldBuf(iDataLength - 1)
			iRet = PerformBufferCopy("DataReceived ref", oData, oFieldBuf, iBytesRead, 0, iDataLength)
			If iRet <> 0 Then
				RaiseEvent PrintsError(m_sLastError)
				Exit Sub
			End If
			iBytesRead += iDataLength

			sReferenceId = Trim(System.Text.Encoding.ASCII.GetString(oFieldBuf))

			iDataLength = 2
			ReDim oFieldBuf(iDataLength - 1)
			iRet = PerformBufferCopy("DataReceived f1pos", oData, oFieldBuf, iBytesRead, 0, iDataLength)
			If iRet <> 0 Then
				RaiseEvent PrintsError(m_sLastError)
				Exit Sub
			End If
			iBytesRead += iDataLength
			sTemp = Trim(System.Text.Encoding.ASCII.GetString(oFieldBuf))
			' CType from a String parses the trimmed digits as the enum's underlying number.
			' Non-numeric text raises an error, which the handler below reports as PrintsError.
			iFinger1 = CType(sTemp, MUGLiveScan.Fingers)

			iDataLength = 10
			ReDim oFieldBuf(iDataLength - 1)
			iRet = PerformBufferCopy("DataReceived f1len", oData, oFieldBuf, iBytesRead, 0, iDataLength)
			If iRet <> 0 Then
				RaiseEvent PrintsError(m_sLastError)
				Exit Sub
			End If
			iBytesRead += iDataLength
			sTemp = Trim(System.Text.Encoding.ASCII.GetString(oFieldBuf))
			' Implicit conversion of the decimal text; e.g. five spaces followed by 12345 become
			' 12345 image bytes, read from the current cursor.
			iFinger1Len = sTemp

			iDataLength = iFinger1Len
			' A length of 0 gives an empty array (upper bound -1) and copies nothing. A length
			' that runs past the end of the payload fails the bounds check instead of reading
			' beyond it, and a negative length makes ReDim raise an error.
			ReDim oFinger1Buf(iDataLength - 1)
			iRet = PerformBufferCopy("DataReceived f1buff", oData, oFinger1Buf, iBytesRead, 0, iDataLength)
			If iRet <> 0 Then
				RaiseEvent PrintsError(m_sLastError)
				Exit Sub
			End If
			' The second finger's fields start right after the first image, so their offset
			' depends on iFinger1Len.
			iBytesRead += iDataLength

			iDataLength = 2
			ReDim oFieldBuf(iDataLength - 1)
			iRet = PerformBufferCopy("DataReceived f2pos", oData, oFieldBuf, iBytesRead, 0, iDataLength)
			If iRet <> 0 Then
				RaiseEvent PrintsError(m_sLastError)
				Exit Sub
			End If
			iBytesRead += iDataLength
			sTemp = Trim(System.Text.Encoding.ASCII.GetString(oFieldBuf))
			iFinger2 = CType(sTemp, MUGLiveScan.Fingers)

			iDataLength = 10
			ReDim oFieldBuf(iDataLength - 1)
			iRet = PerformBufferCopy("DataReceived f2len", oData, oFieldBuf, iBytesRead, 0, iDataLength)
			If iRet <> 0 Then
				RaiseEvent PrintsError(m_sLastError)
				Exit Sub
			End If
			iBytesRead += iDataLength
			sTemp = Trim(System.Text.Encoding.ASCII.GetString(oFieldBuf))
			iFinger2Len = sTemp

			iDataLength = iFinger2Len
			ReDim oFinger2Buf(iDataLength - 1)
			iRet = PerformBufferCopy("DataReceived f2buff", oData, oFinger2Buf, iBytesRead, 0, iDataLength)
			If iRet <> 0 Then
				RaiseEvent PrintsError(m_sLastError)
				Exit Sub
			End If
			iBytesRead += iDataLength

			' Positions and images are built as parallel arrays in capture order.
			ReDim oPositions(1)
			oPositions(0) = iFinger1
			oPositions(1) = iFinger2

			ReDim oImagesBuf(1)
			oImagesBuf(0) = oFinger1Buf
			oImagesBuf(1) = oFinger2Buf

			' The count of 2 matches both arrays.
			RaiseEvent PrintsComplete(sSerialNumber, sReferenceId, 2, oPositions, oImagesBuf)
		ElseIf sACN.Equals("OnePrintCaptured") Then
			iCharsToRead = iOnePrintCapturedLength
			If oData.Length < iCharsToRead Then RaiseEvent PrintsError("Invalid buffer received (too short:" & sACN & ")") : Exit Sub

			iDataLength = 50
			ReDim oFieldBuf(iDataLength - 1)
			iRet = PerformBufferCopy("DataReceived did", oData, oFieldBuf, iBytesRead, 0, iDataLength)
			If iRet <> 0 Then
				RaiseEvent PrintsError(m_sLastError)
				Exit Sub
			End If
			iBytesRead += iDataLength

			sSerialNumber = Trim(System.Text.Encoding.ASCII.GetString(oFieldBuf))

			iDataLength = 100
			ReDim oFieldBuf(iDataLength - 1)
			iRet = PerformBufferCopy("DataReceived ref", oData, oFieldBuf, iBytesRead, 0, iDataLength)
			If iRet <> 0 Then
				RaiseEvent PrintsError(m_sLastError)
				Exit Sub
			End If
			iBytesRead += iDataLength

			sReferenceId = Trim(System.Text.Encoding.ASCII.GetString(oFieldBuf))

			iDataLength = 2
			ReDim oFieldBuf(iDataLength - 1)
			iRet = PerformBufferCopy("DataReceived f1pos", oData, oFieldBuf, iBytesRead, 0, iDataLength)
			If iRet <> 0 Then
				RaiseEvent PrintsError(m_sLastError)
				Exit Sub
			End If
			iBytesRead += iDataLength
			sTemp = Trim(System.Text.Encoding.ASCII.GetString(oFieldBuf))
			iFinger1 = CType(sTemp, MUGLiveScan.Fingers)

			iDataLength = 10
			ReDim oFieldBuf(iDataLength - 1)
			iRet = PerformBufferCopy("DataReceived f1len", oData, oFieldBuf, iBytesRead, 0, iDataLength)
			If iRet <> 0 Then
				RaiseEvent PrintsError(m_sLastError)
				Exit Sub
			End If
			iBytesRead += iDataLength
			sTemp = Trim(System.Text.Encoding.ASCII.GetString(oFieldBuf))
			iFinger1Len = sTemp

			iDataLength = iFinger1Len
			ReDim oFinger1Buf(iDataLength - 1)
			iRet = PerformBufferCopy("DataReceived f1buff", oData, oFinger1Buf, iBytesRead, 0, iDataLength)
			If iRet <> 0 Then
				RaiseEvent PrintsError(m_sLastError)
				Exit Sub
			End If
			iBytesRead += iDataLength

			ReDim oPositions(0)
			oPositions(0) = iFinger1

			ReDim oImagesBuf(0)
			oImagesBuf(0) = oFinger1Buf

			RaiseEvent PrintsComplete(sSerialNumber, sReferenceId, 1, oPositions, oImagesBuf)
		ElseIf sACN.Equals("BlueIDVersion") Then
			iCharsToRead = iBlueIDVersionLength
			If oData.Length < iCharsToRead Then RaiseEvent PrintsError("Invalid buffer received (too short:" & sACN & ")") : Exit Sub

			iDataLength = 50
			ReDim oFieldBuf(iDataLength - 1)
			iRet = PerformBufferCopy("DataReceived did", oData, oFieldBuf, iBytesRead, 0, iDataLength)
			If iRet <> 0 Then
				RaiseEvent PrintsError(m_sLastError)
				Exit Sub
			End If
			iBytesRead += iDataLength

			sSerialNumber = Trim(System.Text.Encoding.ASCII.GetString(oFieldBuf))

			iDataLength = 10
			ReDim oFieldBuf(iDataLength - 1)
			iRet = PerformBufferCopy("DataReceived ver", oData, oFieldBuf, iBytesRead, 0, iDataLength)
			If iRet <> 0 Then
				RaiseEvent PrintsError(m_sLastError)
				Exit Sub
			End If
			iBytesRead += iDataLength
			sTemp = Trim(System.Text.Encoding.ASCII.GetString(oFieldBuf))
			iVersion = CInt(sTemp)

			RaiseEvent BlueIDVersionReceived(sSerialNumber, iVersion)
		Else
			m_sLastError = "Invalid buffer received (Unknown ACN: " & sACN & ")"
			RaiseEvent PrintsError(m_sLastError)
			Exit Sub
		End If

		Exit Sub

' Runtime errors such as a failed conversion end here, with the method name and error number in
' the message.
ErrHandler:

		m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
		RaiseEvent PrintsError(m_sLastError)
	End Sub

	''' <summary>
	''' clsBTComm's fatal link errors reach callers through the same PrintsError event as parse
	''' errors.
	''' </summary>
	Private Sub m_oBT_PublishError(ByVal sErrorStr As String) Handles m_oBT.PublishError
		RaiseEvent PrintsError(sErrorStr)
	End Sub

	Private Sub m_oBT_PublishMessage(ByVal sMessage As String) Handles m_oBT.PublishMessage
		RaiseEvent PublishMessage(sMessage)
	End Sub

	''' <summary>
	''' Builds a 160-byte payload (50 ACN + 100 reference + 10 hit count) and hands it to DataSend.
	''' That call blocks this thread until the peer ACKs or NAKs, or about 30 s pass, so 0 means the
	''' peer acknowledged the response.
	''' </summary>
	Public Function SendSimpleResponse(ByVal sReferenceId As String, iNumHits As Integer) As Integer
		Const PROCEDURENAME As String = "SendSimpleResponse"

		On Error GoTo ErrHandler

		Dim oMessage() As Byte
		Dim oData() As Byte

		Dim sACN As String = "SimpleResponse"

		Dim sTempData As String = String.Empty
		Dim iDataLength As Integer

		Dim iRet As Integer
		Dim iMsgIndex As Integer
		Dim iMsgLen As Integer

		oData = Nothing
		iDataLength = 0
		oMessage = Nothing
		iMsgIndex = 0
		iMsgLen = 0
		iRet = 0

		iMsgLen = 50 + 100 + 10
		' The three fields below overwrite every byte of the buffer.
		ReDim oMessage(iMsgLen - 1)

		iMsgIndex = 0

		sTempData = sACN
		iDataLength = 50
		' PadLeft right-aligns the text with leading spaces; e.g. SimpleResponse (14 characters)
		' gets 36 spaces in front. PadLeft never truncates, so longer text is cut only because
		' just iDataLength bytes are copied.
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		' ASCII encoding gives one byte per character and turns non-ASCII characters into '?', so
		' the byte count equals the padded length.
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " acn", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendSimpleResponse = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		sTempData = sReferenceId
		iDataLength = 100
		' A reference id longer than 100 characters loses its tail. A Nothing id makes PadLeft
		' throw, which the handler returns as 1.
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " ref", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendSimpleResponse = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		' Numbers go out as right-aligned decimal text; e.g. 7 becomes nine spaces followed by 7.
		sTempData = iNumHits.ToString()
		iDataLength = 10
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " numhits", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendSimpleResponse = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		' Written only when Debug is on, and before the send, so a log entry does not mean the
		' message was delivered.
		LogToFile(sACN & ": " & iNumHits)

		' m_oBT is Nothing until StartListening has run; a call before then raises an error that
		' the handler returns as 1.
		iRet = m_oBT.DataSend(oMessage)
		If iRet <> 0 Then
			m_sLastError = m_oBT.LastError()
			SendSimpleResponse = 1
			Exit Function
		End If

		SendSimpleResponse = 0
		Exit Function

ErrHandler:
		m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
		SendSimpleResponse = 1
	End Function

	''' <summary>
	''' Same as SendSimpleResponse with a fourth 10-byte field for the possible-hit count, 170 bytes
	''' in all.
	''' </summary>
	Public Function SendSimpleResponse2(ByVal sReferenceId As String, iNumHits As Integer, iNumPossibleHits As Integer) As Integer
		Const PROCEDURENAME As String = "SendSimpleResponse2"

		On Error GoTo ErrHandler

		Dim oMessage() As Byte
		Dim oData() As Byte

		Dim sACN As String = "SimpleResponse2"

		Dim sTempData As String = String.Empty
		Dim iDataLength As Integer

		Dim iRet As Integer
		Dim iMsgIndex As Integer
		Dim iMsgLen As Integer

		oData = Nothing
		iDataLength = 0
		oMessage = Nothing
		iMsgIndex = 0
		iMsgLen = 0
		iRet = 0

		iMsgLen = 50 + 100 + 10 + 10
		ReDim oMessage(iMsgLen - 1)

		iMsgIndex = 0

		sTempData = sACN
		iDataLength = 50
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " acn", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendSimpleResponse2 = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		sTempData = sReferenceId
		iDataLength = 100
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " ref", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendSimpleResponse2 = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		sTempData = iNumHits.ToString()
		iDataLength = 10
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " numhits", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendSimpleResponse2 = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		LogToFile(sACN & ": " & iNumHits)

		sTempData = iNumPossibleHits.ToString()
		iDataLength = 10
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " numposshits", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendSimpleResponse2 = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		LogToFile(sACN & ": " & iNumPossibleHits)

		iRet = m_oBT.DataSend(oMessage)
		If iRet <> 0 Then
			m_sLastError = m_oBT.LastError()
			SendSimpleResponse2 = 1
			Exit Function
		End If

		SendSimpleResponse2 = 0
		Exit Function

ErrHandler:
		m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
		SendSimpleResponse2 = 1
	End Function

	''' <summary>
	''' Payload: 50 ACN, 100 reference, 10 hit count, 10 image length, then the raw image, i.e. 170
	''' + n bytes; e.g. a 30,000-byte image gives 30,170.
	''' </summary>
	Public Function SendImageResponse(ByVal sReferenceId As String, iNumHits As Integer, ByVal oImage() As Byte) As Integer
		Const PROCEDURENAME As String = "SendImageResponse"

		On Error GoTo ErrHandler

		Dim oMessage() As Byte
		Dim oData() As Byte

		Dim sACN As String = "ImageResponse"
		Dim sTempData As String = String.Empty
		Dim iDataLength As Integer

		Dim iRet As Integer
		Dim iMsgIndex As Integer
		Dim iMsgLen As Integer

		oData = Nothing
		iDataLength = 0
		oMessage = Nothing
		iMsgIndex = 0
		iMsgLen = 0
		iRet = 0

		' oImage must not be Nothing: reading .Length raises an error, which the handler returns
		' as 1.
		iMsgLen = 50 + 100 + 10 + 10 + oImage.Length
		ReDim oMessage(iMsgLen - 1)

		iMsgIndex = 0

		sTempData = sACN
		iDataLength = 50
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " acn", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendImageResponse = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		sTempData = sReferenceId
		iDataLength = 100
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " ref", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendImageResponse = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		sTempData = iNumHits.ToString()
		iDataLength = 10
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " numhits", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendImageResponse = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		' The image length is sent as decimal text in 10 columns; e.g. 30000 becomes five spaces
		' followed by 30000.
		sTempData = oImage.Length.ToString()
		iDataLength = 10
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " imglen", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendImageResponse = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		' The image bytes follow the fixed fields unchanged.
		iRet = PerformBufferCopy(sACN & " img", oImage, oMessage, 0, iMsgIndex, oImage.Length)
		If iRet <> 0 Then
			SendImageResponse = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		LogToFile(sACN & ": " & iNumHits)

		iRet = m_oBT.DataSend(oMessage)
		If iRet <> 0 Then
			m_sLastError = m_oBT.LastError()
			SendImageResponse = 1
			Exit Function
		End If

		SendImageResponse = 0
		Exit Function

ErrHandler:
		m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
		SendImageResponse = 1
	End Function

	''' <summary>
	''' Like SendImageResponse, with the possible-hit count inserted before the image length, for
	''' 180 + n bytes.
	''' </summary>
	Public Function SendImageResponse2(ByVal sReferenceId As String, iNumHits As Integer, iNumPossibleHits As Integer, ByVal oImage() As Byte) As Integer
		Const PROCEDURENAME As String = "SendImageResponse2"

		On Error GoTo ErrHandler

		Dim oMessage() As Byte
		Dim oData() As Byte

		Dim sACN As String = "ImageResponse2"
		Dim sTempData As String = String.Empty
		Dim iDataLength As Integer

		Dim iRet As Integer
		Dim iMsgIndex As Integer
		Dim iMsgLen As Integer

		oData = Nothing
		iDataLength = 0
		oMessage = Nothing
		iMsgIndex = 0
		iMsgLen = 0
		iRet = 0

		iMsgLen = 50 + 100 + 10 + 10 + 10 + oImage.Length
		ReDim oMessage(iMsgLen - 1)

		iMsgIndex = 0

		sTempData = sACN
		iDataLength = 50
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " acn", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendImageResponse2 = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		sTempData = sReferenceId
		iDataLength = 100
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " ref", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendImageResponse2 = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		sTempData = iNumHits.ToString()
		iDataLength = 10
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " numhits", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendImageResponse2 = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		sTempData = iNumPossibleHits.ToString()
		iDataLength = 10
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " numposshits", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendImageResponse2 = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		sTempData = oImage.Length.ToString()
		iDataLength = 10
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " imglen", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendImageResponse2 = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		iRet = PerformBufferCopy(sACN & " img", oImage, oMessage, 0, iMsgIndex, oImage.Length)
		If iRet <> 0 Then
			SendImageResponse2 = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		LogToFile(sACN & ": " & iNumHits)

		iRet = m_oBT.DataSend(oMessage)
		If iRet <> 0 Then
			m_sLastError = m_oBT.LastError()
			SendImageResponse2 = 1
			Exit Function
		End If

		SendImageResponse2 = 0
		Exit Function

ErrHandler:
		m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
		SendImageResponse2 = 1
	End Function

	''' <summary>
	''' Payload of 405 bytes: 50 ACN, 100 reference and 255 error text.
	''' </summary>
	Public Function SendErrorResponse(ByVal sReferenceId As String, ByVal sErrorText As String) As Integer
		Const PROCEDURENAME As String = "SendErrorResponse"

		On Error GoTo ErrHandler

		Dim oMessage() As Byte
		Dim oData() As Byte

		Dim sACN As String = "ErrorResponse"
		Dim sTempData As String = String.Empty
		Dim iDataLength As Integer

		Dim iRet As Integer
		Dim iMsgIndex As Integer
		Dim iMsgLen As Integer

		oData = Nothing
		iDataLength = 0
		oMessage = Nothing
		iMsgIndex = 0
		iMsgLen = 0
		iRet = 0

		iMsgLen = 50 + 100 + 255
		ReDim oMessage(iMsgLen - 1)

		iMsgIndex = 0

		sTempData = sACN
		iDataLength = 50
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " acn", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendErrorResponse = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		sTempData = sReferenceId
		iDataLength = 100
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " ref", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendErrorResponse = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		' Mid keeps at most the first 255 characters so the field cannot overflow; shorter text is
		' left-padded to 255.
		sTempData = Mid(sErrorText, 1, 255)
		iDataLength = 255
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " str", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendErrorResponse = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		LogToFile(sACN & ": " & sErrorText)

		iRet = m_oBT.DataSend(oMessage)
		If iRet <> 0 Then
			m_sLastError = m_oBT.LastError()
			SendErrorResponse = 1
			Exit Function
		End If

		SendErrorResponse = 0
		Exit Function

ErrHandler:
		m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
		SendErrorResponse = 1
	End Function

	''' <summary>
	''' Payload of 107 bytes: 50 ACN, 2 minimum prints, 2 maximum prints, 50 for the comma-joined
	''' finger list and 3 for the auto-shutoff minutes.
	''' </summary>
	Public Function SendConfig(ByVal iMinNumPrints As Integer, ByVal iMaxNumPrints As Integer, ByVal sFingersAllowed() As String, ByVal iAutoShutoffMinutes As Integer) As Integer
		Const PROCEDURENAME As String = "SendConfig"

		On Error GoTo ErrHandler

		Dim oMessage() As Byte
		Dim oData() As Byte

		Dim sACN As String = "SendConfig"

		Dim sTempData As String = String.Empty
		Dim iDataLength As Integer

		Dim iRet As Integer
		Dim iMsgIndex As Integer
		Dim iMsgLen As Integer
		Dim i As Integer

		oData = Nothing
		iDataLength = 0
		oMessage = Nothing
		iMsgIndex = 0
		iMsgLen = 0
		iRet = 0
		i = 0


		iMsgLen = 50 + 2 + 2 + 50 + 3
		ReDim oMessage(iMsgLen - 1)

		iMsgIndex = 0

		sTempData = sACN
		iDataLength = 50
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " acn", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendConfig = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		' A two-column field holds 0 to 99. Only the first two characters of a longer number are
		' copied; e.g. 100 is sent as 10.
		sTempData = iMinNumPrints.ToString()
		iDataLength = 2
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " minnp", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendConfig = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		sTempData = iMaxNumPrints.ToString()
		iDataLength = 2
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " maxnp", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendConfig = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		' Joins the entries in array order with bare commas; e.g. {"1","2","6"} gives 1,2,6. An
		' empty array (UBound -1) sends 50 spaces, and a Nothing array raises an error that
		' returns 1.
		sTempData = ""
		For i = 0 To UBound(sFingersAllowed)
			If i = 0 Then
				sTempData = sFingersAllowed(i).ToString()
			Else
				sTempData = sTempData & "," & sFingersAllowed(i).ToString()
			End If
		Next
		iDataLength = 50
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " fngall", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendConfig = 1
			Exit Function
		End If
		iMsgIndex += iDataLength
		' The logged text is the padded list.
		LogToFile(sACN & ": " & sTempData)

		' Three columns fit 0 to 999 minutes whole.
		sTempData = iAutoShutoffMinutes.ToString()
		iDataLength = 3
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " autooff", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendConfig = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		' The config senders also log the failure reason when Debug is on.
		iRet = m_oBT.DataSend(oMessage)
		If iRet <> 0 Then
			m_sLastError = m_oBT.LastError()
			LogToFile(sACN & ": err - " & m_sLastError)
			SendConfig = 1
			Exit Function
		End If

		SendConfig = 0
		Exit Function

ErrHandler:
		m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
		SendConfig = 1
	End Function

	Public Function SendConfigShowNameColumn(ByVal bShowNameColumn As Boolean) As Integer
		Const PROCEDURENAME As String = "SendConfigShowNameColumn"

		On Error GoTo ErrHandler

		Dim oMessage() As Byte
		Dim oData() As Byte

		Dim sACN As String = "SendConfigShowNameColumn"

		Dim sTempData As String = String.Empty
		Dim iDataLength As Integer

		Dim iRet As Integer
		Dim iMsgIndex As Integer
		Dim iMsgLen As Integer
		Dim i As Integer

		oData = Nothing
		iDataLength = 0
		oMessage = Nothing
		iMsgIndex = 0
		iMsgLen = 0
		iRet = 0
		i = 0


		' 70 = 50 ACN + 20 value columns.
		iMsgLen = 50 + 20
		ReDim oMessage(iMsgLen - 1)

		iMsgIndex = 0

		sTempData = sACN
		iDataLength = 50
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " acn", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendConfigShowNameColumn = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		' Boolean.ToString gives True or False, right-aligned in 20 columns.
		sTempData = bShowNameColumn.ToString()
		iDataLength = 20
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " shnam", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendConfigShowNameColumn = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		iRet = m_oBT.DataSend(oMessage)
		If iRet <> 0 Then
			m_sLastError = m_oBT.LastError()
			LogToFile(sACN & ": err - " & m_sLastError)
			SendConfigShowNameColumn = 1
			Exit Function
		End If

		SendConfigShowNameColumn = 0
		Exit Function

ErrHandler:
		m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
		SendConfigShowNameColumn = 1
	End Function

	''' <summary>
	''' Same 70-byte layout, with the threshold as decimal text in the 20-column field.
	''' </summary>
	Public Function SendConfigSetNFIQThreshold(ByVal iNFIQThreshold As Integer) As Integer
		Const PROCEDURENAME As String = "SendConfigSetNFIQThreshold"

		On Error GoTo ErrHandler

		Dim oMessage() As Byte
		Dim oData() As Byte

		Dim sACN As String = "SendConfigSetNFIQThreshold"

		Dim sTempData As String = String.Empty
		Dim iDataLength As Integer

		Dim iRet As Integer
		Dim iMsgIndex As Integer
		Dim iMsgLen As Integer
		Dim i As Integer

		oData = Nothing
		iDataLength = 0
		oMessage = Nothing
		iMsgIndex = 0
		iMsgLen = 0
		iRet = 0
		i = 0


		iMsgLen = 50 + 20
		ReDim oMessage(iMsgLen - 1)

		iMsgIndex = 0

		sTempData = sACN
		iDataLength = 50
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " acn", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendConfigSetNFIQThreshold = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		sTempData = iNFIQThreshold.ToString()
		iDataLength = 20
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " setnfiq", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendConfigSetNFIQThreshold = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		iRet = m_oBT.DataSend(oMessage)
		If iRet <> 0 Then
			m_sLastError = m_oBT.LastError()
			LogToFile(sACN & ": err - " & m_sLastError)
			SendConfigSetNFIQThreshold = 1
			Exit Function
		End If

		SendConfigSetNFIQThreshold = 0
		Exit Function

ErrHandler:
		m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
		SendConfigSetNFIQThreshold = 1
	End Function

	''' <summary>
	''' Same 70-byte layout, with the flag as True or False.
	''' </summary>
	Public Function SendConfigSetResponseToDevice(ByVal bResponseToDevice As Boolean) As Integer
		Const PROCEDURENAME As String = "SendConfigSetResponseToDevice"

		On Error GoTo ErrHandler

		Dim oMessage() As Byte
		Dim oData() As Byte

		Dim sACN As String = "SendConfigSetResponseToDevice"

		Dim sTempData As String = String.Empty
		Dim iDataLength As Integer

		Dim iRet As Integer
		Dim iMsgIndex As Integer
		Dim iMsgLen As Integer
		Dim i As Integer

		oData = Nothing
		iDataLength = 0
		oMessage = Nothing
		iMsgIndex = 0
		iMsgLen = 0
		iRet = 0
		i = 0


		iMsgLen = 50 + 20
		ReDim oMessage(iMsgLen - 1)

		iMsgIndex = 0

		sTempData = sACN
		iDataLength = 50
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " acn", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendConfigSetResponseToDevice = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		sTempData = bResponseToDevice.ToString()
		iDataLength = 20
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " restod", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendConfigSetResponseToDevice = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		iRet = m_oBT.DataSend(oMessage)
		If iRet <> 0 Then
			m_sLastError = m_oBT.LastError()
			LogToFile(sACN & ": err - " & m_sLastError)
			SendConfigSetResponseToDevice = 1
			Exit Function
		End If

		SendConfigSetResponseToDevice = 0
		Exit Function

ErrHandler:
		m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
		SendConfigSetResponseToDevice = 1
	End Function

	''' <summary>
	''' Same layout as SendConfigShowNameColumn under its own ACN; the shared 'shnam' copy label
	''' only affects error text.
	''' </summary>
	Public Function SendConfigShowColors(ByVal bShowColors As Boolean) As Integer
		Const PROCEDURENAME As String = "SendConfigShowColors"

		On Error GoTo ErrHandler

		Dim oMessage() As Byte
		Dim oData() As Byte

		Dim sACN As String = "SendConfigShowColors"

		Dim sTempData As String = String.Empty
		Dim iDataLength As Integer

		Dim iRet As Integer
		Dim iMsgIndex As Integer
		Dim iMsgLen As Integer
		Dim i As Integer

		oData = Nothing
		iDataLength = 0
		oMessage = Nothing
		iMsgIndex = 0
		iMsgLen = 0
		iRet = 0
		i = 0


		iMsgLen = 50 + 20
		ReDim oMessage(iMsgLen - 1)

		iMsgIndex = 0

		sTempData = sACN
		iDataLength = 50
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " acn", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendConfigShowColors = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		sTempData = bShowColors.ToString()
		iDataLength = 20
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " shnam", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendConfigShowColors = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		iRet = m_oBT.DataSend(oMessage)
		If iRet <> 0 Then
			m_sLastError = m_oBT.LastError()
			LogToFile(sACN & ": err - " & m_sLastError)
			SendConfigShowColors = 1
			Exit Function
		End If

		SendConfigShowColors = 0
		Exit Function

ErrHandler:
		m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
		SendConfigShowColors = 1
	End Function

	''' <summary>
	''' Payload: 50 ACN and a 10-column decimal length, then the file bytes, i.e. 60 + n. Once the
	''' framed packet exceeds 1,000,000 bytes (n above 999,912), DataSend waits up to five minutes
	''' for the ACK instead of 30 seconds.
	''' </summary>
	Public Function SendFirmwareUpdate(ByVal oFirmwareFileContents() As Byte) As Integer
		Const PROCEDURENAME As String = "SendFirmwareUpdate"

		On Error GoTo ErrHandler

		Dim oMessage() As Byte
		Dim oData() As Byte

		Dim sACN As String = "SendFirmwareUpdate"
		Dim sTempData As String = String.Empty
		Dim iDataLength As Integer

		Dim iRet As Integer
		Dim iMsgIndex As Integer
		Dim iMsgLen As Integer

		oData = Nothing
		iDataLength = 0
		oMessage = Nothing
		iMsgIndex = 0
		iMsgLen = 0
		iRet = 0

		iMsgLen = 50 + 10 + oFirmwareFileContents.Length
		ReDim oMessage(iMsgLen - 1)

		iMsgIndex = 0

		sTempData = sACN
		iDataLength = 50
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " acn", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendFirmwareUpdate = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		' E.g. 250000 is sent as four spaces followed by 250000.
		sTempData = oFirmwareFileContents.Length.ToString()
		iDataLength = 10
		sTempData = sTempData.PadLeft(iDataLength, " "c)
		oData = System.Text.Encoding.ASCII.GetBytes(sTempData)
		iRet = PerformBufferCopy(sACN & " fclen", oData, oMessage, 0, iMsgIndex, iDataLength)
		If iRet <> 0 Then
			SendFirmwareUpdate = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		' The firmware bytes follow the two fixed fields unchanged.
		iRet = PerformBufferCopy(sACN & " fc", oFirmwareFileContents, oMessage, 0, iMsgIndex, oFirmwareFileContents.Length)
		If iRet <> 0 Then
			SendFirmwareUpdate = 1
			Exit Function
		End If
		iMsgIndex += iDataLength

		iRet = m_oBT.DataSend(oMessage)
		If iRet <> 0 Then
			m_sLastError = m_oBT.LastError()
			SendFirmwareUpdate = 1
			Exit Function
		End If

		SendFirmwareUpdate = 0
		Exit Function

ErrHandler:
		m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
		SendFirmwareUpdate = 1
	End Function

	''' <summary>
	''' Pushes the file with an OBEX put instead of a framed packet, so no ACK wait applies; it
	''' needs a connected client.
	''' </summary>
	Public Function SendFirmwareUpdateFile(ByVal sFileName As String) As Integer
		Const PROCEDURENAME As String = "SendFirmwareUpdateFile"

		On Error GoTo ErrHandler

		Dim iRet As Integer
		iRet = 0

		' m_oBT must already exist: before StartListening the call fails through the handler with
		' 1.
		iRet = m_oBT.SendOBEX(sFileName)
		If iRet <> 0 Then
			m_sLastError = m_oBT.LastError()
			SendFirmwareUpdateFile = 1
			Exit Function
		End If

		SendFirmwareUpdateFile = 0
		Exit Function

ErrHandler:
		m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
		SendFirmwareUpdateFile = 1
	End Function

	''' <summary>
	''' Bounds-checked byte copy shared by the parser and the builders. Both checks compare upper
	''' bounds; e.g. a 40-byte source (UBound 39) with start 0 and length 50 needs 49, so the copy
	''' fails with found 39, need 49 and nothing is copied. Arrays are references, so writes to
	''' oDstBuff land in the caller's array despite ByVal.
	''' </summary>
	Private Function PerformBufferCopy(ByVal sCallDesc As String, ByVal oSrcBuff() As Byte, ByVal oDstBuff() As Byte, ByVal iSrcStart As Integer, ByVal iDstStart As Integer, ByVal iLength As Integer) As Integer
		Const PROCEDURENAME As String = "PerformBufferCopy"

		On Error GoTo ErrHandler

		Dim i As Integer

		If UBound(oSrcBuff) < iSrcStart + (iLength - 1) Then
			m_sLastError = "Source Buffer is not large enough for Buffer Copy (" & sCallDesc & " - found " & UBound(oSrcBuff) & ", need " & iSrcStart + (iLength - 1) & ")."
			PerformBufferCopy = 1
			Exit Function
		End If
		If UBound(oDstBuff) < iDstStart + (iLength - 1) Then
			m_sLastError = "Destination Buffer is not large enough for Buffer Copy (" & sCallDesc & " - found " & UBound(oDstBuff) & ", need " & iDstStart + (iLength - 1) & ")."
			PerformBufferCopy = 1
			Exit Function
		End If

		' A zero length passes both checks and copies nothing.
		For i = 0 To iLength - 1
			oDstBuff(iDstStart + i) = oSrcBuff(iSrcStart + i)
		Next

		PerformBufferCopy = 0
		Exit Function

ErrHandler:
		m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
		PerformBufferCopy = 1
	End Function

	Partial Private Class clsBTComm
		''' <summary>
		''' Runs ServerConnectedThread while the server is up. StopServer aborts it unless
		''' StopServer is itself running on this thread.
		''' </summary>
		Private m_oConnectServerThread As Thread
		''' <summary>
		''' Recreated by each DoConnect and stopped by DoDisconnect, so it listens only while
		''' waiting for or holding a connection.
		''' </summary>
		Private m_oBluetoothListener As BluetoothListener
		Private m_sUUID As String = String.Empty
		''' <summary>
		''' Parsed service GUID, set by StartServer before the thread that uses it starts.
		''' </summary>
		Private m_oUUID As Guid
		''' <summary>
		''' The single accepted client. It is Nothing between connections, which the server loop
		''' treats as a dropped link.
		''' </summary>
		Private m_oBluetoothClient As BluetoothClient
		''' <summary>
		''' Client stream with 5-second read and write timeouts. Only the server thread reads it;
		''' any thread writes to it under m_oWriteLock.
		''' </summary>
		Private m_oStream As NetworkStream

		''' <summary>
		''' Cleared by StopServer; the connect wait and the server loop both poll it so they can
		''' exit.
		''' </summary>
		Private m_bServerStarted As Boolean = False
		''' <summary>
		''' Set by DoConnect on accept and cleared on each disconnect path; the keep-alive timer
		''' probes only while it is True.
		''' </summary>
		Private m_bConnected As Boolean = False

		''' <summary>
		''' Milliseconds slept between server-loop passes and before each reconnect attempt.
		''' </summary>
		Private m_iPollDelay As Integer = 1000

		Private m_sPath As String = String.Empty
		''' <summary>
		''' SetPath replaces this with the path followed by LogMsgDir\; message dumps are written
		''' there only when m_bLog is on.
		''' </summary>
		Private m_sLogMsgDir As String = m_sPath & "LogMsgDir"
		''' <summary>
		''' Adds per-poll trace lines, but they are written only when m_bLog is also on, because
		''' LogToFile checks that flag.
		''' </summary>
		Private m_bExtraLog As Boolean = False
		Private m_bLog As Boolean = False
		''' <summary>
		''' Sequence number shared by incoming and outgoing dumps, so the file names keep the order
		''' of the exchange; it is formatted with at least three digits.
		''' </summary>
		Private m_iLogMsgDirCount As Integer = 0
		''' <summary>
		''' One-second keep-alive timer; as a System.Timers.Timer without a synchronizing object,
		''' its Elapsed handler runs on a thread-pool thread.
		''' </summary>
		Friend WithEvents m_oKeepAliveTimer As Timers.Timer

		''' <summary>
		''' Time of the last sign of life from the peer. Requests, status messages and awaited ACKs
		''' or NAKs refresh it, and DoConnect sets it on connect, so the fixed initial date is
		''' replaced before any probe check.
		''' </summary>
		Private m_dLastStatusResponsePing As Date = CDate("1/1/2016")
		''' <summary>
		''' Seconds of silence after which the timer sends a status request.
		''' </summary>
		Private m_iStatusResponseSecondsInterval As Integer = 20
		''' <summary>
		''' Set by SendStatusRequestMessage and cleared by the server thread when a status response
		''' arrives; DataSend waits while it is set.
		''' </summary>
		Private m_bWaitingForStatusResponse As Boolean = False
		''' <summary>
		''' Set by DataSend while a request awaits its reply. It is cleared by HandleInputMessage
		''' when the matching code arrives, or by DataSend on a timeout or failed write. The timer
		''' sends no probe while it is set.
		''' </summary>
		Private m_bWaitingForACK As Boolean = False
		''' <summary>
		''' Set when the awaited reply is a NAK; DataSend reads it after its wait ends.
		''' </summary>
		Private m_bNAKReceived As Boolean = False
		''' <summary>
		''' Validation code of the request DataSend is waiting on; replies carrying other codes are
		''' only logged as messages.
		''' </summary>
		Private m_iValidationCode As UInt32 = 0
		''' <summary>
		''' Serializes stream writes from the server thread (ACKs, NAKs, status replies), the timer
		''' (status requests) and DataSend callers, so packets do not interleave.
		''' </summary>
		Private m_oWriteLock As New Object

		''' <summary>
		''' Kept under m_sPath; holds the last validation code used, as decimal text, so numbering
		''' continues across restarts.
		''' </summary>
		Private Const VALIDATIONCODEFILENAME As String = "LastValidationCode.ini"
		Private Const LOGFILENAME As String = "MUGEvolution.log"

		Private m_sLastError As String = String.Empty

		Public Event ClientConnected(ByVal sClientMachineName As String)
		Public Event ClientDisconnected()
		Public Event PublishMessage(ByVal sMessage As String)
		Public Event PublishError(ByVal sErrorStr As String)
		Public Event DataReceived(ByVal oData As Byte())

		''' <summary>
		''' Also creates the LogMsgDir folder at once, whether or not logging is on, so later
		''' message dumps need no checks.
		''' </summary>
		Public Sub SetPath(ByVal sPath As String)
			m_sPath = sPath

			If Not m_sPath.EndsWith("\") Then
				m_sPath = m_sPath & "\"
			End If

			m_sLogMsgDir = m_sPath & "LogMsgDir\"
			If Not IO.Directory.Exists(m_sLogMsgDir) Then IO.Directory.CreateDirectory(m_sLogMsgDir)
		End Sub

		''' <summary>
		''' Gates LogToFile and the raw message dumps in LogMsgDir.
		''' </summary>
		Public Sub SetLog(ByVal bLog As Boolean)
			m_bLog = bLog
		End Sub

		Public Sub SetExtraLog(ByVal bExtraLog As Boolean)
			m_bExtraLog = bExtraLog
		End Sub

		Public Function ServerStarted() As Boolean
			ServerStarted = m_bServerStarted
		End Function

		''' <summary>
		''' Reports the link flag kept by this class, not the socket's own state.
		''' </summary>
		Public Function Connected() As Boolean
			Connected = m_bConnected
		End Function

		Public Function LastError() As String
			LastError = m_sLastError
		End Function

		Private Sub LogToFile(ByVal sLogStr As String)
			Const PROCEDURENAME As String = "LogToFile"

			Dim sFileName As String
			Dim oFileInfo As FileInfo

			If Not m_bLog Then Exit Sub

			' Unlike the outer log, this file sits under m_sPath; rotation at 5 MiB works the same
			' way.
			sFileName = m_sPath & LOGFILENAME

			sLogStr = Format(Now, "MM/dd/yyyy HH:mm:ss") & " - " & sLogStr & vbCrLf
			AppendFile(sFileName, sLogStr)

			oFileInfo = New FileInfo(sFileName)


			If oFileInfo.Length > 5 * 1024 * 1024 Then
				If File.Exists(sFileName & ".bak") Then
					File.Delete(sFileName & ".bak")
				End If
				File.Move(sFileName, sFileName & ".bak")
			End If
		End Sub

		''' <summary>
		''' UTF-8 text overload that delegates to the byte overload.
		''' </summary>
		Private Function AppendFile(ByVal sFileName As String, ByRef sAppendFileContents As String) As Integer
			Const PROCEDURENAME As String = "AppendFile"

			On Error GoTo ErrHandler

			Dim oByteContents() As Byte

			oByteContents = System.Text.Encoding.UTF8.GetBytes(sAppendFileContents)
			AppendFile = AppendFile(sFileName, oByteContents)

			Exit Function

ErrHandler:
			m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
			AppendFile = 1
		End Function

		''' <summary>
		''' Append-mode write that creates the file if absent; the stream is closed on both the
		''' success path and the error path.
		''' </summary>
		Private Function AppendFile(ByVal sFileName As String, ByRef oAppendFileContents() As Byte) As Integer
			Const PROCEDURENAME As String = "AppendFile"

			On Error GoTo ErrHandler

			Dim oFs As FileStream

			oFs = File.Open(sFileName, FileMode.Append, FileAccess.Write)
			oFs.Write(oAppendFileContents, 0, oAppendFileContents.Length)
			oFs.Flush()
			oFs.Close()

			AppendFile = 0
			Exit Function

ErrHandler:
			m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
			AppendFile = 1
			If Not oFs Is Nothing Then oFs.Close()
		End Function


		''' <summary>
		''' Text overload, written as UTF-8 through the byte overload; the validation-code file uses
		''' it.
		''' </summary>
		Private Function WriteFile(ByVal sFileName As String, ByRef sFileContents As String) As Integer
			Const PROCEDURENAME As String = "WriteFile"

			On Error GoTo ErrHandler

			Dim oByteContents() As Byte

			oByteContents = System.Text.Encoding.UTF8.GetBytes(sFileContents)
			WriteFile = WriteFile(sFileName, oByteContents)

			Exit Function

ErrHandler:
			m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
			WriteFile = 1
		End Function

		''' <summary>
		''' Creates or truncates the file and writes every byte.
		''' </summary>
		Private Function WriteFile(ByVal sFileName As String, ByRef oFileContents() As Byte) As Integer
			Const PROCEDURENAME As String = "WriteFile"

			On Error GoTo ErrHandler

			Dim oFs As FileStream

			oFs = New FileStream(sFileName, FileMode.Create, FileAccess.Write)
			oFs.Write(oFileContents, 0, oFileContents.Length)
			oFs.Flush()
			oFs.Close()

			WriteFile = 0
			Exit Function

ErrHandler:
			m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
			WriteFile = 1
		End Function

		''' <summary>
		''' Decodes the whole file as UTF-8; if the read fails, the ByRef string stays as it was
		''' passed.
		''' </summary>
		Private Function ReadFile(ByVal sFileName As String, ByRef sFileContents As String) As Integer
			Const PROCEDURENAME As String = "ReadFile"

			On Error GoTo ErrHandler

			Dim oByteContents() As Byte

			oByteContents = Nothing
			ReadFile = ReadFile(sFileName, oByteContents)
			If ReadFile <> 0 Then Exit Function

			sFileContents = System.Text.Encoding.UTF8.GetString(oByteContents)

			Exit Function

ErrHandler:
			m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
			ReadFile = 1
		End Function

		''' <summary>
		''' Sizes the array to the file length and reads it in one call; an empty file gives an
		''' empty array.
		''' </summary>
		Private Function ReadFile(ByVal sFileName As String, ByRef oFileContents() As Byte) As Integer
			Const PROCEDURENAME As String = "ReadFile"

			On Error GoTo ErrHandler

			Dim oFs As FileStream

			oFs = New FileStream(sFileName, FileMode.Open, FileAccess.Read)
			ReDim oFileContents(CInt(oFs.Length) - 1)
			oFs.Read(oFileContents, 0, oFs.Length)
			oFs.Close()

			ReadFile = 0
			Exit Function

ErrHandler:
			m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
			ReadFile = 1
			If Not oFs Is Nothing Then oFs.Close()
		End Function

		''' <summary>
		''' Parses the GUID, marks the server started, then starts the server thread and a
		''' one-second keep-alive timer, and returns at once; the connection is made on the thread.
		''' The flag is set before the thread starts because ServerConnectedThread and DoConnect
		''' exit as soon as they see it False.
		''' </summary>
		Public Function StartServer(ByVal sUUID As String) As Integer
			Const PROCEDURENAME As String = "StartServer"

			On Error GoTo ErrHandler


			' Text shorter than two characters is rejected before parsing.
			If sUUID.Length < 2 Then
				m_sLastError = "Invalid UUID"
				StartServer = 1
				Exit Function
			End If

			' m_oUUID, which DoConnect gives to the listener, is filled only by a successful
			' GuidTryParse.
			If Not GuidTryParse(sUUID, m_oUUID) Then
				m_sLastError = "Invalid UUID"
				StartServer = 1
				Exit Function
			End If

			m_bServerStarted = True

			m_oConnectServerThread = New Thread(AddressOf Me.ServerConnectedThread)
			m_oConnectServerThread.Start()

			' Each start makes a new timer; Enabled is set last so the interval is in place before
			' the first tick.
			m_oKeepAliveTimer = New Timers.Timer()
			m_oKeepAliveTimer.Enabled = False
			m_oKeepAliveTimer.Interval = 1000
			m_oKeepAliveTimer.Enabled = True

			StartServer = 0
			Exit Function

ErrHandler:
			m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
			StartServer = 1
		End Function

		''' <summary>
		''' Order matters: the timer stops first so no probe starts during teardown, and the flag
		''' clears so the loops exit. The thread is then aborted unless this call runs on it, as
		''' when ServerConnectedThread stops itself after a fatal link error; aborting the current
		''' thread would skip the cleanup below.
		''' </summary>
		Public Function StopServer() As Integer
			Const PROCEDURENAME As String = "StopServer"

			On Error GoTo ErrHandler

			m_oKeepAliveTimer.Enabled = False

			m_bServerStarted = False

			If Not m_oConnectServerThread Is Nothing AndAlso Not m_oConnectServerThread Is Thread.CurrentThread Then m_oConnectServerThread.Abort()

			' Cleared before teardown so the timer, which checks this flag, does not probe the
			' closing link.
			m_bConnected = False
			' Closes the stream, client and listener; the timer stays allocated but disabled.
			Call DoDisconnect()

			StopServer = 0
			Exit Function

ErrHandler:
			m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
			StopServer = 1
		End Function

		''' <summary>
		''' Holds the server thread until a client connects or StopServer clears m_bServerStarted.
		''' On accept it raises ClientConnected and opens the stream. An early return on stop or
		''' error leaves m_oBluetoothClient or m_oStream Nothing, and the server loop checks for
		''' that next.
		''' </summary>
		Private Sub DoConnect()
			Const PROCEDURENAME As String = "DoConnect"

			On Error GoTo ErrHandler

			RaiseEvent PublishMessage("Waiting for connection")

			' A fresh listener for each attempt; DoDisconnect has stopped and dropped the previous
			' one.
			m_oBluetoothListener = New BluetoothListener(m_oUUID)
			m_oBluetoothListener.Start()

			' Pending is polled every 100 ms so the loop can notice StopServer;
			' AcceptBluetoothClient is called only when a connection is waiting, so it does not
			' block.
			While Not m_bConnected
				If Not m_bServerStarted Then
					Exit Sub
				End If

				If m_oBluetoothListener.Pending() Then
					m_oBluetoothClient = m_oBluetoothListener.AcceptBluetoothClient()
					m_bConnected = True
				Else
					Thread.Sleep(100)
				End If
			End While
			' Resetting the ping time gives the new peer the full 20-second interval before the
			' first status request.
			m_dLastStatusResponsePing = Now()

			' These events are raised before the stream is opened, so a send made inside a
			' Connected handler fails: m_oStream is still Nothing.
			RaiseEvent PublishMessage("Client " & m_oBluetoothClient.RemoteMachineName & " connected")
			RaiseEvent ClientConnected(m_oBluetoothClient.RemoteMachineName)

			m_oStream = m_oBluetoothClient.GetStream()
			' The 5-second timeouts make a stalled read or write raise an error instead of hanging
			' the server thread or a sending thread.
			m_oStream.ReadTimeout = 5000
			m_oStream.WriteTimeout = 5000

			Exit Sub

' Errors are only published as messages; the caller finds the missing client or stream itself.
ErrHandler:
			RaiseEvent PublishMessage(Err.Description)
		End Sub

		''' <summary>
		''' Tears down stream, client and listener in that order and sets each to Nothing. On Error
		''' Resume Next lets every step run even if an earlier one throws, so the method can be
		''' called repeatedly and on partly built state.
		''' </summary>
		Private Sub DoDisconnect()
			On Error Resume Next

			If Not m_oStream Is Nothing Then
				m_oStream.Close()
				m_oStream.Flush()
				m_oStream.Dispose()
				m_oStream = Nothing
			End If

			If Not m_oBluetoothClient Is Nothing Then
				m_oBluetoothClient.Close()
				m_oBluetoothClient.Dispose()
				m_oBluetoothClient = Nothing
			End If

			If Not m_oBluetoothListener Is Nothing Then
				m_oBluetoothListener.Stop()
				m_oBluetoothListener = Nothing
			End If

			Exit Sub
		End Sub

		''' <summary>
		''' Server thread body: connects once, then each pass checks the client, its connection and
		''' the stream. When one is missing or closed it reports the disconnect, tears down, pauses
		''' and reconnects; it stops the server when a reconnect still gives no client or no usable
		''' stream. A healthy pass handles at most one input message and then sleeps m_iPollDelay.
		''' When the flag clears, it ends with a teardown.
		''' </summary>
		Private Sub ServerConnectedThread()
			Const PROCEDURENAME As String = "ServerConnectedThread"

			Dim bInputMessage As Boolean = False
			Dim iRet As Integer

			' If StopServer runs while this first connect waits, the loop below is skipped and the
			' final teardown runs.
			DoConnect()

			While m_bServerStarted
				Try
					' A missing client or stream, e.g. after a caught IOException, triggers one
					' reconnect attempt.
					If ((m_oBluetoothClient Is Nothing) Or (m_oStream Is Nothing)) Then
						m_bConnected = False
						RaiseEvent PublishMessage("Client disconnected*; attempting to reconnect")
						RaiseEvent ClientDisconnected()
						DoDisconnect()
						Thread.Sleep(m_iPollDelay)
						DoConnect()
					End If

					' DoConnect returns without a client only on a stop or an error; either way
					' the server is stopped and the thread exits.
					If m_oBluetoothClient Is Nothing Then
						RaiseEvent PublishError("Could not obtain bluetooth client; stopping connection")
						StopServer()
						Exit Sub
					End If

					' Catches a peer that dropped while the objects still exist.
					If m_oBluetoothClient.Connected = False Then
						m_bConnected = False
						RaiseEvent PublishMessage("Client disconnected**; attempting to reconnect")
						RaiseEvent ClientDisconnected()
						DoDisconnect()
						Thread.Sleep(m_iPollDelay)
						DoConnect()
					End If

					If m_oStream Is Nothing Then
						RaiseEvent PublishError("Could not obtain data stream*; stopping connection")
						StopServer()
						Exit Sub
					End If

					' A stream that can no longer read or write counts as a dropped link.
					If (Not m_oStream.CanRead) Or (Not m_oStream.CanWrite) Then
						m_bConnected = False
						RaiseEvent PublishMessage("Client disconnected***; attempting to reconnect")
						RaiseEvent ClientDisconnected()
						DoDisconnect()
						Thread.Sleep(m_iPollDelay)
						DoConnect()
					End If

					If m_oStream Is Nothing Then
						RaiseEvent PublishError("Could not obtain data stream**; stopping connection")
						StopServer()
						Exit Sub
					End If

					' A reconnected stream that is still unusable stops the server instead of
					' looping.
					If (Not m_oStream.CanRead) Or (Not m_oStream.CanWrite) Then
						RaiseEvent PublishError("Could not obtain usable data stream*; stopping connection")
						StopServer()
						Exit Sub
					End If

					' A nonzero result means a read, parse or reply failed. The link is dropped
					' and reopened rather than resynchronised within the byte stream.
					iRet = HandleInputMessage(bInputMessage)
					If iRet <> 0 Then
						m_bConnected = False
						RaiseEvent ClientDisconnected()
						DoDisconnect()
						Thread.Sleep(m_iPollDelay)
						DoConnect()
					End If
				Catch ioex As IOException
					' The link is torn down, and the next pass sees Nothing and reconnects.
					DoDisconnect()
				End Try
				' With ReadForSTAP's own waiting, an idle pass takes about 1.25 s + 1 s = 2.25 s.
				Thread.Sleep(m_iPollDelay)
			End While

			' Final teardown once the server flag has cleared.
			DoDisconnect()
		End Sub

		''' <summary>
		''' Reads one framed packet if it arrives in time, validates its header and dispatches on
		''' the function code. Header faults are answered with a NAK that echoes the sender's
		''' validation code, and they count as handled (0). Only read, copy, reply-write or runtime
		''' errors return 1, which makes the server loop reconnect. bInputMessage becomes True only
		''' after a valid packet is dispatched.
		''' </summary>
		Private Function HandleInputMessage(ByRef bInputMessage As Boolean) As Integer
			Const PROCEDURENAME As String = "HandleInputMessage"

			On Error GoTo ErrHandler

			Dim oReceivedMessage() As Byte
			Dim oSendMessage() As Byte
			Dim oData() As Byte

			Dim iMessageHeaderLength As Integer
			Dim iMessageFC As Integer
			Dim iMessageValidationCode As UInt32
			Dim iMessageDataLength As Integer
			Dim iMessageSC As Integer
			Dim iMessageDestination As Integer

			Dim bExistMessage As Boolean = False
			Dim bValidMessage As Boolean = False
			Dim iRet As Integer

			ReDim oReceivedMessage(0)
			ReDim oSendMessage(0)
			ReDim oData(0)

			iMessageHeaderLength = 0
			iMessageFC = 0
			iMessageSC = 0
			iMessageValidationCode = 0
			iMessageDataLength = 0
			iMessageDestination = 0

			bExistMessage = False
			bValidMessage = False
			bInputMessage = False

			If m_bExtraLog Then LogToFile("HandleInputMessage")

			' A nonzero result means an error while reading; when no packet arrived in time, the
			' branch below returns 0.
			iRet = CheckForMessageIn(bExistMessage, oReceivedMessage)
			If iRet <> 0 Then
				HandleInputMessage = 1
				Exit Function
			End If

			If Not bExistMessage Then
				If m_bExtraLog Then LogToFile("HandleInputMessage - nothing to handle")
				HandleInputMessage = 0
				Exit Function
			End If

			RaiseEvent PublishMessage("Input received (" & oReceivedMessage.Length & ") ... ")
			If (m_bLog) Then LogToFile("Input received (oReceivedMessage size = " & oReceivedMessage.Length & ")")

			bValidMessage = False

			ReDim oData(1)
			' Layout after the 4-byte start marker and 4-byte block length: header length at
			' offset 8, function code at 10, validation code at 12, data length at 16, status code
			' at 20, destination at 22 and data from 24. All integers use BitConverter's byte
			' order, the same order BuildDMPP2020Packet writes.
			iRet = PerformBufferCopy("Message HeaderLength", oReceivedMessage, oData, 8, 0, 2)
			If iRet <> 0 Then
				HandleInputMessage = 1
				Exit Function
			End If
			iMessageHeaderLength = System.BitConverter.ToInt16(oData, 0)

			ReDim oData(1)
			iRet = PerformBufferCopy("Message FC", oReceivedMessage, oData, 10, 0, 2)
			If iRet <> 0 Then
				HandleInputMessage = 1
				Exit Function
			End If
			iMessageFC = System.BitConverter.ToInt16(oData, 0)

			ReDim oData(3)
			iRet = PerformBufferCopy("Message ValidationCode", oReceivedMessage, oData, 12, 0, 4)
			If iRet <> 0 Then
				HandleInputMessage = 1
				Exit Function
			End If
			' CType to UInt32 overflows when the top bit is set; the handler turns that into 1,
			' and the server loop reconnects.
			iMessageValidationCode = CType(System.BitConverter.ToInt32(oData, 0), UInt32)

			ReDim oData(3)
			iRet = PerformBufferCopy("Message DataLength", oReceivedMessage, oData, 16, 0, 4)
			If iRet <> 0 Then
				HandleInputMessage = 1
				Exit Function
			End If
			iMessageDataLength = System.BitConverter.ToInt32(oData, 0)

			ReDim oData(1)
			iRet = PerformBufferCopy("Message SC", oReceivedMessage, oData, 20, 0, 2)
			If iRet <> 0 Then
				HandleInputMessage = 1
				Exit Function
			End If
			iMessageSC = System.BitConverter.ToInt16(oData, 0)

			ReDim oData(1)
			iRet = PerformBufferCopy("Message Destination", oReceivedMessage, oData, 22, 0, 2)
			If iRet <> 0 Then
				HandleInputMessage = 1
				Exit Function
			End If
			iMessageDestination = System.BitConverter.ToInt16(oData, 0)

			LogToFile("Input Header Length = " & iMessageHeaderLength)
			LogToFile("Input FC = " & iMessageFC)
			LogToFile("Input Validation Code = " & iMessageValidationCode)
			LogToFile("Input Data Length = " & iMessageDataLength)
			LogToFile("Input SC = " & iMessageSC)
			LogToFile("Input Destination = " & iMessageDestination)

			' The checks run in order, and the first failure chooses the NAK status. The declared
			' data length must equal total - 16 header - 12 framing bytes (start marker, block
			' length, stop marker); e.g. a 40-byte packet must declare 12.
			If iMessageHeaderLength <> 16 Then
				iRet = BuildDMPP2020Packet(iMessageValidationCode, EnumFC.FC18_NAK, EnumSC.SC51_InvalidHeader, Nothing, 0, oSendMessage)
				If iRet <> 0 Then
					HandleInputMessage = 1
					Exit Function
				End If
			Else
				If Not IsValidFC(iMessageFC) Then
					iRet = BuildDMPP2020Packet(iMessageValidationCode, EnumFC.FC18_NAK, EnumSC.SC49_InvalidFC, Nothing, 0, oSendMessage)
					If iRet <> 0 Then
						HandleInputMessage = 1
						Exit Function
					End If
				Else
					If Not IsValidSC(iMessageSC) Then
						iRet = BuildDMPP2020Packet(iMessageValidationCode, EnumFC.FC18_NAK, EnumSC.SC51_InvalidHeader, Nothing, 0, oSendMessage)
						If iRet <> 0 Then
							HandleInputMessage = 1
							Exit Function
						End If
					Else
						' Only destination 1 is accepted, the value BuildDMPP2020Packet writes
						' into outgoing packets.
						If iMessageDestination <> 1 Then
							iRet = BuildDMPP2020Packet(iMessageValidationCode, EnumFC.FC18_NAK, EnumSC.SC51_InvalidHeader, Nothing, 0, oSendMessage)
							If iRet <> 0 Then
								HandleInputMessage = 1
								Exit Function
							End If
						Else
							If iMessageDataLength <> (oReceivedMessage.Length - iMessageHeaderLength - 12) Then
								iRet = BuildDMPP2020Packet(iMessageValidationCode, EnumFC.FC18_NAK, EnumSC.SC51_InvalidHeader, Nothing, 0, oSendMessage)
								If iRet <> 0 Then
									HandleInputMessage = 1
									Exit Function
								End If
							Else
								bValidMessage = True
							End If
						End If
					End If
				End If
			End If

			' The NAK built above goes out under the 'invh' dump name, and 0 is returned so the
			' link stays up.
			If Not bValidMessage Then
				RaiseEvent PublishMessage("Invalid header in input message.")

				iRet = WriteMessageOut(oSendMessage, "invh")
				If iRet <> 0 Then
					HandleInputMessage = 1
					Exit Function
				End If
				HandleInputMessage = 0
				Exit Function
			End If

			Select Case iMessageFC
				' A request with SC33_AvailableAndReady is ACKed before DataReceived fires, so the
				' peer's ACK does not wait for the outer parser. A request with any other status
				' gets no reply and is still counted as parsed.
				Case EnumFC.FC2_Request
					If (iMessageSC = EnumSC.SC33_AvailableAndReady) Then
						m_dLastStatusResponsePing = Now()

						' oData is replaced by the payload bytes, which become the DataReceived
						' argument.
						iRet = ReadMessageData(oReceivedMessage, oData)
						If iRet <> 0 Then
							HandleInputMessage = 1
							Exit Function
						End If
						RaiseEvent PublishMessage("Message received.")

						RaiseEvent PublishMessage("Sending ACK ...")

						' A failed ACK returns 1 without raising DataReceived, and the loop
						' reconnects.
						iRet = SendACKMessage(iMessageValidationCode)
						If iRet <> 0 Then
							RaiseEvent PublishMessage("Send ACK Error: " & m_sLastError)
							HandleInputMessage = 1
							Exit Function
						End If

						' DataReceived handlers run synchronously on this thread, so no more input
						' is read until they return.
						RaiseEvent DataReceived(oData)
					End If

				' An ACK is ignored, without refreshing the ping time, unless DataSend is waiting;
				' only a reply carrying m_iValidationCode ends the wait.
				Case EnumFC.FC17_ACK
					If m_bWaitingForACK Then
						m_dLastStatusResponsePing = Now()

						If m_iValidationCode = iMessageValidationCode Then
							RaiseEvent PublishMessage("ACK received for request (SC = " & iMessageSC & ").")
							m_bWaitingForACK = False
						Else
							RaiseEvent PublishMessage("ACK received for ?other? request (SC = " & iMessageSC & ").")
						End If
					End If

				' Matching works as for an ACK. m_bNAKReceived is set before the wait flag clears,
				' so DataSend sees the NAK when its loop exits.
				Case EnumFC.FC18_NAK
					If m_bWaitingForACK Then
						m_dLastStatusResponsePing = Now()

						If m_iValidationCode = iMessageValidationCode Then
							RaiseEvent PublishMessage("NAK received from NCIC for request (SC = " & iMessageSC & ").")
							m_bNAKReceived = True
							m_bWaitingForACK = False
						Else
							RaiseEvent PublishMessage("NAK received from NCIC for ?other? request (SC = " & iMessageSC & ").")
						End If
					End If

				' A peer's keep-alive probe is answered with a status response that echoes its
				' validation code.
				Case EnumFC.FC33_StatusRequest
					If iMessageSC = EnumSC.SC33_AvailableAndReady Then
						LogToFile("StatusRequest received")

						m_dLastStatusResponsePing = Now()

						RaiseEvent PublishMessage("Sending status response ...")
						iRet = SendStatusResponseMessage(iMessageValidationCode)
						If iRet <> 0 Then
							HandleInputMessage = 1
							Exit Function
						End If
					End If

				' Clears the flag SendStatusRequestMessage polls, whatever validation code the
				' response carries.
				Case EnumFC.FC34_StatusResponse
					LogToFile("StatusResponse received")

					m_dLastStatusResponsePing = Now()
					RaiseEvent PublishMessage("Status response received.")
					m_bWaitingForStatusResponse = False

				Case Else
					m_sLastError = "Invalid FC received: " & iMessageFC
					HandleInputMessage = 1
					Exit Function
			End Select

			bInputMessage = True
			RaiseEvent PublishMessage("Input message parsed.")
			HandleInputMessage = 0
			Exit Function

ErrHandler:
			m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
			HandleInputMessage = 1
		End Function





		''' <summary>
		''' Assembles one packet in three timed stages (start marker, 4-byte block length, rest of
		''' block), growing oMessageBytes at each stage, then checks the 4-byte stop marker at its
		''' end. A stage that times out, or a missing stop marker, returns 0 with bExist False and
		''' drops the bytes read so far; only runtime errors return 1.
		''' </summary>
		Private Function CheckForMessageIn(ByRef bExist As Boolean, ByRef oMessageBytes() As Byte) As Integer
			Const PROCEDURENAME As String = "CheckForMessageIn"

			On Error GoTo ErrHandler

			Dim bFoundSync As Boolean = False
			Dim bFoundBlockLength As Boolean = False

			Dim iBlockLength As Integer = -1

			Dim bBlockLengthRead As Boolean = False
			Dim bFoundSTOP As Boolean = False

			Dim iRet As Integer

			bExist = False
			iRet = ReadForSTAP(bFoundSync, oMessageBytes)
			If iRet <> 0 Then
				CheckForMessageIn = 1
				Exit Function
			End If
			' No start marker within the polls is the normal idle case.
			If Not bFoundSync Then
				CheckForMessageIn = 0
				Exit Function
			End If

			iRet = ReadBlockLength(bFoundBlockLength, iBlockLength, oMessageBytes)
			If iRet <> 0 Then
				CheckForMessageIn = 1
				Exit Function
			End If
			If Not bFoundBlockLength Then
				CheckForMessageIn = 0
				Exit Function
			End If

			' The block length is taken as the total packet size; ReadRestOfMessage rejects values
			' smaller than the 8 bytes already held.
			iRet = ReadRestOfMessage(iBlockLength, oMessageBytes, bBlockLengthRead)
			If iRet <> 0 Then
				CheckForMessageIn = 1
				Exit Function
			End If
			If Not bBlockLengthRead Then
				LogToFile("Rest of Message NOT Found.")
				CheckForMessageIn = 0
				Exit Function
			End If

			' The block length counts the whole packet, so the stop marker sits at iBlockLength -
			' 4 to iBlockLength - 1; e.g. indexes 24 to 27 in a 28-byte packet without data.
			If (oMessageBytes((iBlockLength - 4)) = &H55 And _
				oMessageBytes((iBlockLength - 3)) = &HAA And _
				oMessageBytes((iBlockLength - 2)) = &H0 And _
				oMessageBytes((iBlockLength - 1)) = &HFF) Then

				bFoundSTOP = True
				LogToFile("Found STOP.")
			End If

			' Bytes already consumed are dropped, and the next scan starts from whatever follows
			' in the stream.
			If Not bFoundSTOP Then
				LogToFile("No STOP found.")
				CheckForMessageIn = 0
				Exit Function
			End If

			bExist = True

			'file write here
			If m_bLog Then
				m_iLogMsgDirCount += 1
				' Dumps the raw packet as a numbered, timestamped .in file in LogMsgDir; the
				' result of the write does not affect the return value.
				iRet = WriteFile(m_sLogMsgDir & Format(m_iLogMsgDirCount, "000") & "_" & Format(Now, "yyyyMMddHHmmss") & ".in", oMessageBytes)
			End If

			CheckForMessageIn = 0
			Exit Function

ErrHandler:
			m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
			CheckForMessageIn = 1
		End Function

		''' <summary>
		''' Scans the available bytes one at a time for the start marker FF 00 AA 55 and drops
		''' everything before it, over up to five polls 250 ms apart (about 1.25 s on an idle line).
		''' Reading stops as soon as the marker completes, leaving later bytes in the stream for
		''' ReadBlockLength. Returns 0 whether or not the marker was found.
		''' </summary>
		Private Function ReadForSTAP(ByRef bFoundSTAP As Boolean, ByRef oMessageBytes() As Byte) As Integer
			Const PROCEDURENAME As String = "ReadForSTAP"

			On Error GoTo ErrHandler

			Dim iCurrentReadAttempt As Integer = 1
			Dim iMaxNumTries As Integer = 5
			Dim iNumBytesAvailable As Integer = -1
			Dim i As Integer = 0
			Dim iExpectedSTAPCharValue As Byte = &HFF
			Dim oData() As Byte

			bFoundSTAP = False

			While (iCurrentReadAttempt <= iMaxNumTries) And Not bFoundSTAP


				' Check to see if any bytes are in the stream
				iNumBytesAvailable = m_oBluetoothClient.Available

				If iNumBytesAvailable > 0 Then
					If m_bExtraLog Then LogToFile("ReadForSTAP #" & iCurrentReadAttempt.ToString() & ": " & iNumBytesAvailable.ToString() & " bytes available ...")

					ReDim oData(0)
					For i = 0 To iNumBytesAvailable - 1
						m_oStream.Read(oData, 0, 1)

						' Expected-byte state machine that steps FF, 00, AA, 55 and sets the found
						' flag on the last one.
						If oData(0) = iExpectedSTAPCharValue Then
							If iExpectedSTAPCharValue = &HFF Then
								iExpectedSTAPCharValue = &H0
							ElseIf iExpectedSTAPCharValue = &H0 Then
								iExpectedSTAPCharValue = &HAA
							ElseIf iExpectedSTAPCharValue = &HAA Then
								iExpectedSTAPCharValue = &H55
							ElseIf iExpectedSTAPCharValue = &H55 Then
								bFoundSTAP = True
							End If
						Else
							' A mismatch restarts the matcher, but a mismatched FF is itself a
							' valid first byte, so e.g. FF FF 00 AA 55 is still recognised.
							iExpectedSTAPCharValue = &HFF
							If oData(0) = &HFF Then iExpectedSTAPCharValue = &H0
						End If

						If bFoundSTAP Then
							Exit For
						End If
					Next
				End If

				' The attempt counter advances only when a pass ends without the marker; the sleep
				' also follows the fifth failed attempt.
				If Not bFoundSTAP And iCurrentReadAttempt <= iMaxNumTries Then
					System.Threading.Thread.Sleep(250)
					iCurrentReadAttempt += 1
				End If
			End While

			If bFoundSTAP Then
				' On success the buffer is rebuilt to exactly the four marker bytes, so the later
				' stages can append at fixed offsets.
				ReDim oMessageBytes(3)
				oMessageBytes(0) = &HFF
				oMessageBytes(1) = &H0
				oMessageBytes(2) = &HAA
				oMessageBytes(3) = &H55

				LogToFile("Found STAP.")
			End If

			ReadForSTAP = 0
			Exit Function

ErrHandler:
			m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
			ReadForSTAP = 1
		End Function

		''' <summary>
		''' Waits, for up to five polls 250 ms apart, until at least four bytes are available, then
		''' reads them as an Int32 block length and appends them, growing oMessageBytes from 4 to 8
		''' bytes.
		''' </summary>
		Private Function ReadBlockLength(ByRef bFoundBlockLength As Boolean, ByRef iBlockLength As Integer, ByRef oMessageBytes() As Byte) As Integer
			Const PROCEDURENAME As String = "ReadBlockLength"

			On Error GoTo ErrHandler

			Const BLOCKLENGTHSIZE As Integer = 4
			Dim iCurrentReadAttempt As Integer = 1
			Dim iMaxNumTries As Integer = 5
			Dim iNumBytesAvailable As Integer = -1
			Dim oBlockLengthBytes As Byte()
			Dim iRet As Integer

			oBlockLengthBytes = Nothing

			bFoundBlockLength = False

			While (iCurrentReadAttempt <= iMaxNumTries) And Not bFoundBlockLength

				' Check to see if any bytes are in the stream
				iNumBytesAvailable = m_oBluetoothClient.Available

				If m_bExtraLog Then LogToFile("ReadBlockLength #" & iCurrentReadAttempt.ToString() & ": " & iNumBytesAvailable.ToString() & " bytes available ...")
				' With fewer than four bytes buffered it keeps waiting; the length is never
				' assembled from partial reads.
				If iNumBytesAvailable >= BLOCKLENGTHSIZE Then
					' Read four bytes
					ReDim oBlockLengthBytes(BLOCKLENGTHSIZE - 1)
					m_oStream.Read(oBlockLengthBytes, 0, BLOCKLENGTHSIZE)

					bFoundBlockLength = True
				End If

				If Not bFoundBlockLength And iCurrentReadAttempt <= iMaxNumTries Then
					System.Threading.Thread.Sleep(250)
					iCurrentReadAttempt += 1
				End If
			End While

			If bFoundBlockLength Then
				' BitConverter uses the same byte order that BuildDMPP2020Packet writes with.
				iBlockLength = System.BitConverter.ToInt32(oBlockLengthBytes, 0)

				' Destination offset 4 relies on ReadForSTAP having left exactly four bytes.
				ReDim Preserve oMessageBytes(UBound(oMessageBytes) + BLOCKLENGTHSIZE)
				iRet = PerformBufferCopy("ReadBlockLength", oBlockLengthBytes, oMessageBytes, 0, 4, BLOCKLENGTHSIZE)
				If iRet <> 0 Then
					ReadBlockLength = 1
					Exit Function
				End If

				LogToFile("Found BlockLength (" & iBlockLength & ").")
			End If

			ReadBlockLength = 0
			Exit Function

ErrHandler:
			m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
			ReadBlockLength = 1
		End Function

		''' <summary>
		''' Reads iBlockLength minus the bytes already held (e.g. 28 - 8 = 20 for a packet without
		''' data) in chunks of at most 1024, collecting them in a MemoryStream. The attempt counter
		''' resets whenever more data is waiting, so the ten 250 ms polls (about 2.5 s) measure
		''' silence since the last byte, and a large packet can take as long as its bytes keep
		''' arriving.
		''' </summary>
		Private Function ReadRestOfMessage(ByVal iBlockLength As Integer, ByRef oMessageBytes() As Byte, ByRef bBlockLengthRead As Boolean) As Integer
			Const PROCEDURENAME As String = "ReadRestOfMessage"

			On Error GoTo ErrHandler

			Dim iMaxNumTries As Integer = 10
			Dim iCurrentReadAttempt As Integer = 1
			Dim iNumBytesAvailable As Integer = -1
			Dim iChunkSize As Integer = 1024
			Dim iBytesRead As Integer = 0
			Dim iNumBytesReallyNeeded As Integer = 0
			Dim iNumBytesLeftNeeded As Integer = 0
			Dim iNumBytesActuallyRead As Integer = 0
			Dim oData() As Byte
			Dim oChunk() As Byte
			Dim oReceived As MemoryStream
			Dim iRet As Integer

			oData = Nothing

			bBlockLengthRead = False

			iNumBytesReallyNeeded = iBlockLength - oMessageBytes.Length
			iNumBytesLeftNeeded = iNumBytesReallyNeeded
			' Fewer bytes than already held, e.g. a block length of 5 giving -3, is rejected.
			If iNumBytesReallyNeeded < 0 Then
				m_sLastError = "Invalid block length (" & iBlockLength & ")."
				ReadRestOfMessage = 1
				Exit Function
			End If
			ReDim oChunk(iChunkSize - 1)
			oReceived = New MemoryStream()
			LogToFile("ReadRestOfPacket iBlockLength = " & iBlockLength)
			LogToFile("ReadRestOfPacket oMessageBytes.Length() = " & oMessageBytes.Length)
			LogToFile("ReadRestOfPacket iNumBytesReallyNeeded = " & iNumBytesReallyNeeded)
			LogToFile("ReadRestOfPacket iNumBytesLeftNeeded = " & iNumBytesLeftNeeded)
			LogToFile("ReadRestOfPacket iChunkSize = " & iChunkSize)

			While (iCurrentReadAttempt <= iMaxNumTries) And Not bBlockLengthRead
				LogToFile("ReadRestOfPacket iCurrentReadAttempt = " & iCurrentReadAttempt)

				' Available counts bytes already buffered; 0 means sleep and retry.
				If m_oBluetoothClient.Available > 0 Then
					' Starts by assuming a full chunk; the checks below cap it to the bytes still
					' needed.
					iNumBytesAvailable = iChunkSize
					While (iNumBytesAvailable > 0) And Not bBlockLengthRead
						LogToFile("ReadRestOfPacket assumption iNumBytesAvailable = " & iNumBytesAvailable)
						' The request never exceeds the bytes still needed, so bytes of the next
						' packet stay in the stream, and the chunk cap keeps each read within
						' oChunk.
						If iNumBytesAvailable >= iNumBytesLeftNeeded Then
							iNumBytesAvailable = iNumBytesLeftNeeded
							LogToFile("ReadRestOfPacket NOT assumption iNumBytesAvailable = " & iNumBytesAvailable)
						End If
						If iNumBytesAvailable > iChunkSize Then
							iNumBytesAvailable = iChunkSize
						End If
						LogToFile("ReadRestOfPacket .read")
						' Read may return fewer bytes than requested; only the count actually read
						' is stored and subtracted.
						iNumBytesActuallyRead = m_oStream.Read(oChunk, 0, iNumBytesAvailable)
						oReceived.Write(oChunk, 0, iNumBytesActuallyRead)
						LogToFile("ReadRestOfPacket iNumBytesRead = " & iNumBytesActuallyRead)
						iBytesRead += iNumBytesActuallyRead
						iNumBytesLeftNeeded -= iNumBytesActuallyRead
						LogToFile("ReadRestOfPacket iNumBytesLeftNeeded = " & iNumBytesLeftNeeded)
						If iNumBytesLeftNeeded = 0 Then
							bBlockLengthRead = True
						End If

						' With more bytes waiting, the next read asks for everything still needed
						' (then capped), and the reset to 0 makes the outer increment restart the
						' attempts at 1.
						If m_oBluetoothClient.Available > 0 Then
							iNumBytesAvailable = iNumBytesLeftNeeded
							iCurrentReadAttempt = 0
						Else
							iNumBytesAvailable = 0
						End If
					End While
				End If

				If Not bBlockLengthRead And iCurrentReadAttempt <= iMaxNumTries Then
					System.Threading.Thread.Sleep(250)
					iCurrentReadAttempt += 1
				End If
			End While

			If bBlockLengthRead Then
				oData = oReceived.ToArray()
				' Grows the array by exactly the bytes needed and copies them in starting at the
				' old length, i.e. after the 8 bytes held so far.
				ReDim Preserve oMessageBytes(oMessageBytes.Length + iNumBytesReallyNeeded - 1)
				iRet = PerformBufferCopy("ReadRestOfPacket", oData, oMessageBytes, 0, oMessageBytes.Length - iNumBytesReallyNeeded, iNumBytesReallyNeeded)
				If iRet <> 0 Then
					ReadRestOfMessage = 1
					Exit Function
				End If

				LogToFile("Found Rest of Packet.")
			End If

			ReadRestOfMessage = 0
			Exit Function

ErrHandler:
			m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
			ReadRestOfMessage = 1
		End Function

		''' <summary>
		''' Takes the length from the header field at offset 16 and copies that many bytes from
		''' offset 24. HandleInputMessage has already matched this length against the packet size; a
		''' length of 0 gives an empty array.
		''' </summary>
		Private Function ReadMessageData(ByRef oMessage() As Byte, ByRef oData() As Byte) As Integer
			Const PROCEDURENAME As String = "ReadMessageData"

			On Error GoTo ErrHandler

			Dim oDataLength() As Byte
			Dim iDataLength As Integer
			Dim iRet As Integer

			'read four bytes from message offset 16 to get datalen
			ReDim oDataLength(3)
			iRet = PerformBufferCopy("MessageData NumDataBytes", oMessage, oDataLength, 16, 0, 4)
			If iRet <> 0 Then
				ReadMessageData = 1
				Exit Function
			End If

			' Read in the same byte order that BuildDMPP2020Packet writes.
			iDataLength = System.BitConverter.ToInt32(oDataLength, 0)


			' A negative declared length makes ReDim fail, and the handler returns 1.
			ReDim oData(iDataLength - 1)

			iRet = PerformBufferCopy("ReadMessageData", oMessage, oData, 24, 0, iDataLength)
			If iRet <> 0 Then
				ReadMessageData = 1
				Exit Function
			End If

			ReadMessageData = 0
			Exit Function

ErrHandler:
			m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
			ReadMessageData = 1
		End Function

		''' <summary>
		''' Reads the last code from the file, adds 1, wraps anything above 9999 back to 1, and
		''' writes the new value back before returning it, so codes cycle through 1 to 9999 across
		''' restarts. E.g. a stored 41 gives 42, and a stored 9999 gives 10000, which wraps to 1. A
		''' missing file starts at 1; an unreadable file or non-numeric content returns 1.
		''' </summary>
		Private Function GetNextValidationCode(ByRef iNextValidationCode As UInt32) As Integer
			Const PROCEDURENAME As String = "GetNextValidationCode"

			On Error GoTo ErrHandler

			Dim sFileName As String
			Dim sLastValidationCode As String
			Dim iRet As Integer

			sFileName = m_sPath & VALIDATIONCODEFILENAME
			sLastValidationCode = ""
			iRet = 0
			If Not File.Exists(sFileName) Then
				iNextValidationCode = 1
			Else
				iRet = ReadFile(sFileName, sLastValidationCode)
				If iRet <> 0 Then
					m_sLastError = "Error reading last validation code file contents (" & sFileName & "): " & m_sLastError
					GetNextValidationCode = 1
					Exit Function
				End If

				' CType parses the decimal text; content that is not a number raises an error,
				' which the handler returns as 1.
				iNextValidationCode = CType(sLastValidationCode, UInt32)
				iNextValidationCode = iNextValidationCode + 1
			End If

			' The check also sees the fresh 1, so only values above 9999 change.
			If iNextValidationCode > 9999 Then iNextValidationCode = 1

			sLastValidationCode = iNextValidationCode.ToString()
			' The new code is saved before it is used, so a failure later in the send still
			' consumes that number.
			iRet = WriteFile(sFileName, sLastValidationCode)
			If iRet <> 0 Then
				m_sLastError = "Error writing last validation code file contents (" & sFileName & "): " & m_sLastError
				GetNextValidationCode = 1
				Exit Function
			End If

			GetNextValidationCode = 0
			Exit Function

ErrHandler:
			m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
			GetNextValidationCode = 1
		End Function

		''' <summary>
		''' Replies with an ACK without data that carries the request's own validation code, which
		''' is how the peer matches it; no wait is set for it.
		''' </summary>
		Private Function SendACKMessage(ByVal iValidationCode As Integer) As Integer
			Const PROCEDURENAME As String = "SendACKMessage"

			On Error GoTo ErrHandler

			Dim oMessage() As Byte
			Dim iRet As Integer

			oMessage = Nothing
			iRet = 0

			LogToFile("SendACKMessage (" & iValidationCode.ToString() & ")")

			' send message
			iRet = BuildDMPP2020Packet(iValidationCode, EnumFC.FC17_ACK, EnumSC.SC33_AvailableAndReady, Nothing, 0, oMessage)
			If iRet <> 0 Then
				SendACKMessage = 1
				Exit Function
			End If

			iRet = WriteMessageOut(oMessage, "ack")
			If iRet <> 0 Then
				SendACKMessage = 1
				Exit Function
			End If

			SendACKMessage = 0
			Exit Function

ErrHandler:
			m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
			SendACKMessage = 1
		End Function

		''' <summary>
		''' Keep-alive probe, called from the timer thread. It sends a status request with a fresh
		''' validation code and polls until the server thread clears m_bWaitingForStatusResponse,
		''' returning 1 on timeout.
		''' </summary>
		Private Function SendStatusRequestMessage() As Integer
			Const PROCEDURENAME As String = "SendStatusRequestMessage"

			On Error GoTo ErrHandler

			Dim iValidationCode As Integer
			Dim oMessage() As Byte
			Dim iTotalResponseWaitSeconds As Integer
			Dim iResponseSleepMilliSeconds As Integer
			Dim iResponsePollCounter As Integer
			Dim iRet As Integer

			iValidationCode = 0
			oMessage = Nothing
			iTotalResponseWaitSeconds = 30
			iResponseSleepMilliSeconds = 250
			iResponsePollCounter = 0
			iRet = 0

			iRet = GetNextValidationCode(iValidationCode)
			If iRet <> 0 Then
				SendStatusRequestMessage = 1
				Exit Function
			End If

			iRet = BuildDMPP2020Packet(iValidationCode, EnumFC.FC33_StatusRequest, EnumSC.SC33_AvailableAndReady, Nothing, 0, oMessage)
			If iRet <> 0 Then
				SendStatusRequestMessage = 1
				Exit Function
			End If

			' send message
			LogToFile("SendStatusRequest (" & iValidationCode.ToString() & ")")

			' set wait vars before the write, as the response may come at once
			m_bWaitingForStatusResponse = True

			iRet = WriteMessageOut(oMessage, "sreq")
			If iRet <> 0 Then
				m_bWaitingForStatusResponse = False
				LogToFile("SendStatusRequest err: " & m_sLastError)
				SendStatusRequestMessage = 1
				Exit Function
			End If
			LogToFile("SendStatusRequest (" & iValidationCode.ToString() & ") sent")

			' 30 s at 250 ms gives 30 * 4 = 120, and the >= 0 test allows 121 sleeps, about 30.25
			' s.
			iResponsePollCounter = (iTotalResponseWaitSeconds * (1000 / iResponseSleepMilliSeconds))

			While (iResponsePollCounter >= 0) And m_bWaitingForStatusResponse
				Thread.Sleep(iResponseSleepMilliSeconds)
				iResponsePollCounter -= 1
			End While

			' check response
			If m_bWaitingForStatusResponse Then
				LogToFile("SendStatusRequest (" & iValidationCode.ToString() & ") NOT responded")

				' Cleared on timeout so DataSend's initial wait can proceed.
				m_bWaitingForStatusResponse = False
				m_sLastError = "Timeout waiting for Status response."
				SendStatusRequestMessage = 1
				Exit Function
			End If

			SendStatusRequestMessage = 0
			Exit Function

ErrHandler:
			m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
			SendStatusRequestMessage = 1
		End Function

		''' <summary>
		''' Answers a peer's probe with a status response without data that echoes its validation
		''' code.
		''' </summary>
		Private Function SendStatusResponseMessage(ByVal iValidationCode As Integer) As Integer
			Const PROCEDURENAME As String = "SendStatusResponseMessage"

			On Error GoTo ErrHandler

			Dim oMessage() As Byte
			Dim iRet As Integer

			oMessage = Nothing
			iRet = 0

			LogToFile("SendStatusResponseMessage (" & iValidationCode.ToString() & ")")

			' send message
			iRet = BuildDMPP2020Packet(iValidationCode, EnumFC.FC34_StatusResponse, EnumSC.SC33_AvailableAndReady, Nothing, 0, oMessage)
			If iRet <> 0 Then
				SendStatusResponseMessage = 1
				Exit Function
			End If

			iRet = WriteMessageOut(oMessage, "statres")
			If iRet <> 0 Then
				SendStatusResponseMessage = 1
				Exit Function
			End If

			SendStatusResponseMessage = 0
			Exit Function

ErrHandler:
			m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
			SendStatusResponseMessage = 1
		End Function

		''' <summary>
		''' Builds a full packet: start marker, block length, 16-byte header, optional data and stop
		''' marker. n data bytes give 28 + n, e.g. 160 + 28 = 188 for a SimpleResponse payload.
		''' Block length and data length are written again at the end, once the final size is known.
		''' sMethodName tracks the current step so that an error message names it.
		''' </summary>
		Private Function BuildDMPP2020Packet(ByVal iValidationCode As UInt32, ByVal iFC As EnumFC, ByVal iSC As EnumSC, ByVal oData() As Byte, ByVal iDataLength As Integer, ByRef oMessage() As Byte) As Integer
			Const PROCEDURENAME As String = "BuildDMPP2020Packet"

			On Error GoTo ErrHandler

			Dim iBufIndex As Integer
			Dim iMsgLen As Integer
			Dim oTempData() As Byte
			Dim iRet As Integer
			Dim iDataLen As Integer

			Dim sMethodName As String = "begin"

			iBufIndex = 0

			oTempData = Nothing
			' 28 = 4 start marker + 4 block length + 16 header + 4 stop marker; the array is
			' resized as data and stop marker are added.
			iMsgLen = 28
			ReDim oMessage(iMsgLen - 1)

			sMethodName = "stap"
			oMessage(0) = &HFF
			oMessage(1) = &H0
			oMessage(2) = &HAA
			oMessage(3) = &H55
			sMethodName = "blocklen"
			oTempData = System.BitConverter.GetBytes(iMsgLen)
			oMessage(4) = oTempData(0)
			oMessage(5) = oTempData(1)
			oMessage(6) = oTempData(2)
			oMessage(7) = oTempData(3)

			sMethodName = "headerlen"
			oTempData = System.BitConverter.GetBytes(Convert.ToInt16(16))
			oMessage(8) = oTempData(0)
			oMessage(9) = oTempData(1)
			sMethodName = "fc"
			' Enum values are narrowed to Int16 for the 2-byte header fields.
			oTempData = System.BitConverter.GetBytes(Convert.ToInt16(iFC))
			oMessage(10) = oTempData(0)
			oMessage(11) = oTempData(1)
			sMethodName = "val"
			oTempData = System.BitConverter.GetBytes(Convert.ToInt32(iValidationCode))
			oMessage(12) = oTempData(0)
			oMessage(13) = oTempData(1)
			oMessage(14) = oTempData(2)
			oMessage(15) = oTempData(3)
			sMethodName = "datalen"
			' iDataLen is still 0 here; the real value is written in the setdatalen step below.
			oTempData = System.BitConverter.GetBytes(iDataLen)
			oMessage(16) = oTempData(0)
			oMessage(17) = oTempData(1)
			oMessage(18) = oTempData(2)
			oMessage(19) = oTempData(3)
			sMethodName = "sc"
			oTempData = System.BitConverter.GetBytes(Convert.ToInt16(iSC))
			oMessage(20) = oTempData(0)
			oMessage(21) = oTempData(1)
			sMethodName = "dest"
			' The destination written here is the value HandleInputMessage requires on input.
			oTempData = System.BitConverter.GetBytes(Convert.ToInt16(1))
			oMessage(22) = oTempData(0)
			oMessage(23) = oTempData(1)

			sMethodName = "data"
			' data
			iBufIndex = 24
			iDataLen = iDataLength
			' With no data the array stays at 28 bytes, and the stop marker fills indexes 24 to
			' 27.
			If iDataLength > 0 Then
				' ReDim Preserve keeps the 24 header bytes and grows the array to hold the data.
				ReDim Preserve oMessage(iBufIndex + iDataLength - 1)
				iRet = PerformBufferCopy("BuildPacket", oData, oMessage, 0, iBufIndex, iDataLen)
				If iRet <> 0 Then
					BuildDMPP2020Packet = 1
					Exit Function
				End If
			End If
			iBufIndex += iDataLen

			sMethodName = "stop"
			' stop
			ReDim Preserve oMessage(iBufIndex + 4 - 1)
			' The stop marker holds the start marker's bytes in reverse order: 55 AA 00 FF.
			oMessage(iBufIndex) = &H55
			iBufIndex += 1
			oMessage(iBufIndex) = &HAA
			iBufIndex += 1
			oMessage(iBufIndex) = &H0
			iBufIndex += 1
			oMessage(iBufIndex) = &HFF
			iBufIndex += 1

			' set block len (again)
			sMethodName = "setblocklen"
			' Block length is the final array length, matching how CheckForMessageIn measures
			' incoming packets.
			iMsgLen = oMessage.Length
			oTempData = System.BitConverter.GetBytes(iMsgLen)
			oMessage(4) = oTempData(0)
			oMessage(5) = oTempData(1)
			oMessage(6) = oTempData(2)
			oMessage(7) = oTempData(3)

			sMethodName = "setdatalen"
			' set datalen (again)
			oTempData = System.BitConverter.GetBytes(iDataLen)
			oMessage(16) = oTempData(0)
			oMessage(17) = oTempData(1)
			oMessage(18) = oTempData(2)
			oMessage(19) = oTempData(3)

			BuildDMPP2020Packet = 0
			Exit Function

ErrHandler:
			m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & ") = " & sMethodName & ": " & Err.Number & " - " & Err.Description
			BuildDMPP2020Packet = 1
		End Function

		''' <summary>
		''' Sends one payload as a request and blocks the calling thread until it is answered. It
		''' first waits, with no limit, while another request or a status probe is outstanding. It
		''' then frames the packet with the next validation code, records the code, writes the
		''' packet and polls every 250 ms. Returns 0 on a matching ACK and 1 on a NAK, a timeout or
		''' a write failure. Replies are read only by ServerConnectedThread, so a call on that
		''' thread, e.g. straight from a PrintsComplete handler, waits out the whole timeout.
		''' </summary>
		Public Function DataSend(ByVal oData() As Byte) As Integer
			Const PROCEDURENAME As String = "DataSend"

			On Error GoTo ErrHandler

			Dim iRet As Integer

			Dim iValidationCode As Integer = 0
			Dim oMessage() As Byte = Nothing
			Dim iTotalResponseWaitSeconds As Integer = 30
			Dim iResponseSleepMilliSeconds As Integer = 250
			Dim iResponsePollCounter As Integer = 0

			iRet = 0

			' One exchange finishes before the next starts, so one set of wait fields serves one
			' request at a time.
			While m_bWaitingForACK Or m_bWaitingForStatusResponse
				Thread.Sleep(500)
			End While

			' Each call uses up and saves a new code, even if the send later fails.
			iRet = GetNextValidationCode(iValidationCode)
			If iRet <> 0 Then
				DataSend = 1
				Exit Function
			End If

			' build message
			iRet = BuildDMPP2020Packet(iValidationCode, EnumFC.FC2_Request, EnumSC.SC33_AvailableAndReady, oData, oData.Length, oMessage)
			If iRet <> 0 Then
				DataSend = 1
				Exit Function
			End If

			' send message
			LogToFile("DataSend (" & iValidationCode.ToString() & ")")

			' set wait vars before the write, as the ACK may come at once
			m_iValidationCode = iValidationCode
			' Cleared so a NAK for an earlier request cannot fail this one.
			m_bNAKReceived = False
			m_bWaitingForACK = True

			iRet = WriteMessageOut(oMessage, "wd")
			If iRet <> 0 Then
				' Cleared on a failed write so later sends and keep-alive ticks are not held back.
				m_bWaitingForACK = False
				LogToFile("DataSend err: " & m_sLastError)
				DataSend = 1
				Exit Function
			End If
			LogToFile("DataSend (" & iValidationCode.ToString() & ") success: wait for ACK")

			' Packets over 1,000,000 bytes, framing included, get 300 s instead of 30 s, i.e. 300
			' * 4 = 1200 polls.
			If oMessage.Length > (1000 * 1000) Then iTotalResponseWaitSeconds = (5 * 60)

			' 30 s at 250 ms gives 120, and the >= 0 test allows one extra poll.
			iResponsePollCounter = (iTotalResponseWaitSeconds * (1000 / iResponseSleepMilliSeconds))

			While (iResponsePollCounter >= 0) And m_bWaitingForACK
				Thread.Sleep(iResponseSleepMilliSeconds)
				iResponsePollCounter -= 1
			End While

			' check response
			If m_bWaitingForACK Then
				LogToFile("DataSend (" & iValidationCode.ToString() & "): NO ACK")

				' Cleared on timeout so the next send and the timer can proceed; a late reply with
				' this code is then ignored because nothing is waiting for it.
				m_bWaitingForACK = False
				m_sLastError = "Timeout waiting for ACK response."
				DataSend = 1
				Exit Function
			End If

			' Checked only after the wait has ended with the flag cleared by a reply.
			If m_bNAKReceived Then
				LogToFile("DataSend (" & iValidationCode.ToString() & "): NAK")

				m_sLastError = "NAK received for request."
				DataSend = 1
				Exit Function
			End If
			LogToFile("DataSend (" & iValidationCode.ToString() & "): ACK received")

			DataSend = 0
			Exit Function

ErrHandler:
			m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
			DataSend = 1
		End Function

		''' <summary>
		''' When logging is on, dumps the packet to LogMsgDir with the description in the file name
		''' (e.g. ack or wd). It then writes the whole packet in one call under m_oWriteLock so
		''' concurrent senders cannot interleave bytes. A write failure, including a Nothing stream
		''' before connect or after teardown, returns 1.
		''' </summary>
		Private Function WriteMessageOut(ByRef oSendMessage() As Byte, ByVal sDesc As String) As Integer
			Const PROCEDURENAME As String = "WriteMessageOut"

			On Error GoTo ErrHandler

			Dim iRet As Integer

			If m_bLog Then
				m_iLogMsgDirCount += 1
				iRet = WriteFile(m_sLogMsgDir & Format(m_iLogMsgDirCount, "000") & "_" & Format(Now, "yyyyMMddHHmmss") & "." & sDesc & ".out", oSendMessage)
			End If

			LogToFile("Write out ...")
			LogToFile("oSendMessage.Length = " & oSendMessage.Length.ToString())
			SyncLock m_oWriteLock
				m_oStream.Write(oSendMessage, 0, oSendMessage.Length)
			End SyncLock
			LogToFile("Write out success")

			WriteMessageOut = 0
			Exit Function

ErrHandler:
			m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
			WriteMessageOut = 1
		End Function

		''' <summary>
		''' Accepts exactly the five EnumFC members.
		''' </summary>
		Private Function IsValidFC(ByVal iFC As Integer) As Boolean
			If (iFC = EnumFC.FC2_Request Or iFC = EnumFC.FC17_ACK Or iFC = EnumFC.FC18_NAK _
				Or iFC = EnumFC.FC33_StatusRequest Or iFC = EnumFC.FC34_StatusResponse) Then
				IsValidFC = True
			Else
				IsValidFC = False
			End If
		End Function

		''' <summary>
		''' Accepts every EnumSC member and nothing else.
		''' </summary>
		Private Function IsValidSC(ByVal iSC As Integer) As Boolean
			If (iSC = EnumSC.SC1_ACK Or iSC = EnumSC.SC17_PermanentError Or iSC = EnumSC.SC18_TemporaryError _
				Or iSC = EnumSC.SC19_LogicalError Or iSC = EnumSC.SC33_AvailableAndReady _
				Or iSC = EnumSC.SC34_AvailableNotReady Or iSC = EnumSC.SC35_NotAvailableNotReady _
				Or iSC = EnumSC.SC49_InvalidFC Or iSC = EnumSC.SC51_InvalidHeader _
				Or iSC = EnumSC.SC52_FunctionNotSupported Or iSC = EnumSC.SC67_HeaderNot16) Then
				IsValidSC = True
			Else
				IsValidSC = False
			End If
		End Function

		''' <summary>
		''' Same bounds-checked copy as the outer class, reporting into this class's m_sLastError.
		''' </summary>
		Private Function PerformBufferCopy(ByVal sCallDesc As String, ByVal oSrcBuff() As Byte, ByVal oDstBuff() As Byte, ByVal iSrcStart As Integer, ByVal iDstStart As Integer, ByVal iLength As Integer) As Integer
			Const PROCEDURENAME As String = "PerformBufferCopy"

			On Error GoTo ErrHandler

			Dim i As Integer

			If UBound(oSrcBuff) < iSrcStart + (iLength - 1) Then
				m_sLastError = "Source Buffer is not large enough for Buffer Copy (" & sCallDesc & " - found " & UBound(oSrcBuff) & ", need " & iSrcStart + (iLength - 1) & ")."
				PerformBufferCopy = 1
				Exit Function
			End If
			If UBound(oDstBuff) < iDstStart + (iLength - 1) Then
				m_sLastError = "Destination Buffer is not large enough for Buffer Copy (" & sCallDesc & " - found " & UBound(oDstBuff) & ", need " & iDstStart + (iLength - 1) & ")."
				PerformBufferCopy = 1
				Exit Function
			End If

			For i = 0 To iLength - 1
				oDstBuff(iDstStart + i) = oSrcBuff(iSrcStart + i)
			Next

			PerformBufferCopy = 0
			Exit Function

ErrHandler:
			m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
			PerformBufferCopy = 1
		End Function

		Public Function SendOBEX(ByVal sFileName As String) As Integer
			Const PROCEDURENAME As String = "SendOBEX"

			On Error GoTo ErrHandler

			Dim oUri As Uri
			Dim oRequest As InTheHand.Net.ObexWebRequest
			Dim oResponse As InTheHand.Net.ObexWebResponse

			If (m_oBluetoothClient Is Nothing) Then
				m_sLastError = "Client not connected"
				SendOBEX = 1
				Exit Function
			End If

			oUri = New Uri("obex://" & m_oBluetoothClient.RemoteEndPoint.Address.ToString() & "/" & sFileName)

			oRequest = New ObexWebRequest(oUri)
			oRequest.ReadFile(sFileName)
			oResponse = oRequest.GetResponse()
			oResponse.Close()

			SendOBEX = 0
			Exit Function

ErrHandler:
			m_sLastError = "Error (" & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
			SendOBEX = 1
		End Function

		''' <summary>
		''' Keep-alive tick on a thread-pool thread. The timer is disabled for the whole handler
		''' because a probe can block for about 30 s, and overlapping ticks would otherwise pile up.
		''' A probe is sent only while connected, with no request awaiting its ACK, and after more
		''' than 20 s without a sign of life. A failed probe forces a disconnect, which the server
		''' loop then notices.
		''' </summary>
		Private Sub m_oKeepAliveTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles m_oKeepAliveTimer.Elapsed
			Dim iRet As Integer = 0

			m_oKeepAliveTimer.Enabled = False

			If (m_bConnected) Then
				If (Not (m_bWaitingForACK)) Then
					If (DateDiff(DateInterval.Second, m_dLastStatusResponsePing, Now()) > m_iStatusResponseSecondsInterval) Then
						iRet = SendStatusRequestMessage()
						If iRet <> 0 Then
							LogToFile("SendStatusRequest NOT responded: force disconnect")

							'forceDisconnect
							m_bConnected = False
							DoDisconnect()
							' The outer handler drops this event if the server loop has already
							' reported the same disconnect.
							RaiseEvent ClientDisconnected()
						End If

						' Reset even after a failure, so the next probe waits another full
						' interval.
						m_dLastStatusResponsePing = Now()
					End If
				End If
			End If

			m_oKeepAliveTimer.Enabled = True
		End Sub

		''' <summary>
		''' Function codes written at header offset 10 and checked by IsValidFC.
		''' </summary>
		Private Enum EnumFC As Integer
			FC2_Request = 2
			FC17_ACK = 17
			FC18_NAK = 18
			FC33_StatusRequest = 33
			FC34_StatusResponse = 34
		End Enum

		''' <summary>
		''' Status codes for header offset 20. Outgoing packets carry SC33_AvailableAndReady, except
		''' NAKs, which carry SC49_InvalidFC or SC51_InvalidHeader.
		''' </summary>
		Private Enum EnumSC As Integer
			SC1_ACK = 1
			SC17_PermanentError = 17
			SC18_TemporaryError = 18
			SC19_LogicalError = 19
			SC33_AvailableAndReady = 33
			SC34_AvailableNotReady = 34
			SC35_NotAvailableNotReady = 35
			SC49_InvalidFC = 49
			SC51_InvalidHeader = 51
			SC52_FunctionNotSupported = 52
			SC67_HeaderNot16 = 67
		End Enum
	End Class
End Class
