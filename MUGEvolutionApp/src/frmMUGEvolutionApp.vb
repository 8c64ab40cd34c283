Imports System.Threading
Imports System.Reflection
Imports System.Xml
Imports System.Net
Imports System.Net.Sockets
Imports System.IO.Ports
Imports System.IO
Imports System.Text
Imports FIOC
Imports ScreenLog
Imports MUGEvolution

''' <summary>
''' Tray-resident form that takes print captures from an Evolution device through clsMUGEvolution
''' and queues them under m_Path &amp; "queue". It submits them either as BMP files to the FIO
''' submit directory or as WSQ to the FPS web service, then relays the search outcome back to the
''' device. Once a second, TimerProcess drives initialization, status output, queue submission and
''' reply polling. TimerDeviceMessage sends configuration and replies to the device. Device event
''' handlers mostly work through member flags, queued files and the status array that these two
''' timers read.
''' </summary>
Public Class frmMUGEvolutionApp
    ''' <summary>
    ''' Posts lines to lblStatus. Status lines collected from device events reach it only through
    ''' TimerProcess_Tick.
    ''' </summary>
    Dim m_ScreenLog As New clsScreenLog
    ''' <summary>
    ''' Set by Debug=ON in the local ini. It adds trace lines to the status output and turns on the
    ''' device object's Debug.
    ''' </summary>
    Dim m_bDebug As Boolean = False
    Dim m_bShowClientNameInStatus As Boolean = True
    Dim m_bShowDeviceIdInStatus As Boolean = True
    ''' <summary>
    ''' Shared failure text: most functions here return 1 and leave their reason in this field for
    ''' the caller to post. The next failure overwrites it and a success does not clear it, so it is
    ''' meaningful only right after a non-zero return.
    ''' </summary>
    Dim m_LastError As String
    ''' <summary>
    ''' Status lines waiting for TimerProcess_Tick, which posts the non-blank ones and resets the
    ''' array. m_iNumLastPrintsStatus counts the used slots, so after a reset the array keeps one
    ''' slot while the count is 0.
    ''' </summary>
    Dim m_sLastPrintsStatus() As String
    Dim m_iNumLastPrintsStatus As Integer = 0
    ''' <summary>
    ''' False until Init returns 0; each TimerProcess tick calls Init again while it stays False.
    ''' </summary>
    Dim m_Inited As Boolean = False
    ''' <summary>
    ''' Starts as the process's current directory. Init adds a trailing separator, and every local
    ''' file name here is built by concatenating onto it.
    ''' </summary>
    Dim m_Path As String = System.Environment.CurrentDirectory

    ''' <summary>
    ''' Created in Init. It supplies the finger numbers, labels, prefixes and file names used for
    ''' every print.
    ''' </summary>
    Private m_oMUGLSUICommon As clsLSUICommon
    ''' <summary>
    ''' Bluetooth link to the device, replaced by InitEvolution; its events arrive through the
    ''' handlers below.
    ''' </summary>
    Private WithEvents m_oMUGEvolution As MUGEvolution.clsMUGEvolution
    ''' <summary>
    ''' DoDeviceMessages reads the four reply flags in the order error, hit, possible hit, no hit,
    ''' so only the first one set is sent. ResetSendToDeviceFlags clears all of them once a reply is
    ''' delivered.
    ''' </summary>
    Private m_bSendHitToDevice As Boolean = False
    Private m_bSendPossibleHitToDevice As Boolean = False
    Private m_bSendNoHitToDevice As Boolean = False
    Private m_bSendErrorToDevice As Boolean = False
    ''' <summary>
    ''' Text for an error reply; DoDeviceMessages sends "Unknown Error" when it is empty.
    ''' </summary>
    Private m_sSendErrorToDeviceStr As String = String.Empty
    ''' <summary>
    ''' Reference id that the next device reply is sent under. It is set when prints arrive and
    ''' again from the record being handled when a server reply is read.
    ''' </summary>
    Dim m_sSendDeviceReferenceId As String = String.Empty
    ''' <summary>
    ''' Comma-separated finger names, each turned into a number by GetPrintNumber; the server's
    ''' FingersAllowed replaces the whole list. The pieces are not trimmed, so a space after a comma
    ''' stays part of the next name.
    ''' </summary>
    Dim m_FingersAllowed As String = "Right Index,Right Middle,Left Index,Left Middle"
    ''' <summary>
    ''' Sent to the device in SendConfig. The server's AutoShutoffMinutes replaces it when numeric.
    ''' </summary>
    Dim m_iAutoShutoffMinutes As Integer = 10
    ''' <summary>
    ''' Sent to the device only when m_bNFIQScore is True, which happens when the server file gives
    ''' a numeric NFIQ Threshold.
    ''' </summary>
    Dim m_iNFIQThreshold As Integer = 5
    Dim m_bNFIQScore As Boolean = False
    ''' <summary>
    ''' Firmware version the server offers; 0 or less means no update. Init sets it back to -1 when
    ''' the update file cannot be confirmed on the server.
    ''' </summary>
    Dim m_iBlueIDUpdateVersion As Integer = -1
    ''' <summary>
    ''' When True, a pending update makes captures be refused and makes TimerProcess skip the queue.
    ''' </summary>
    Dim m_bBlueIDUpdateVersionForce As Boolean = False
    ''' <summary>
    ''' Set again on every connect and disconnect so that TimerProcess shows the update notice once
    ''' per link change.
    ''' </summary>
    Dim m_bBlueIDUpdateAlertUser As Boolean = True
    ''' <summary>
    ''' Server path read for the update; the next field is the name it is saved under in m_Path
    ''' before sending.
    ''' </summary>
    Dim m_sBlueIDUpdateVersionServerFile As String = String.Empty
    Dim m_sBlueIDUpdateVersionLocalFile As String = "BlueID.BlueID.apk"
    ''' <summary>
    ''' Whether replies go to the device. The setting is sent to the device only when the server
    ''' file named Send Response to Device, as m_bResponseToDeviceConfigured records.
    ''' </summary>
    Dim m_bResponseToDevice As Boolean = True
    Dim m_bResponseToDeviceConfigured As Boolean = False
    ''' <summary>
    ''' Raised by the Connected event and cleared once SendConfigToEvolution succeeds, so a failed
    ''' config is retried on later device timer ticks.
    ''' </summary>
    Dim m_bSendConfigToEvolution As Boolean = False
    ''' <summary>
    ''' True while the device runs a lower version than the server offers, or when its version is
    ''' unknown at the time a capture arrives. It is cleared after a firmware send succeeds.
    ''' </summary>
    Dim m_bSendBlueIDUpdateToEvolution As Boolean = False

    ''' <summary>
    ''' FIO service address from the local ini, used for the server config, the update file and the
    ''' FIO submit path.
    ''' </summary>
    Dim m_FIOURL As String = String.Empty
    ''' <summary>
    ''' FIOLocal=ON selects the RLocal and XLocal calls instead of R and X.
    ''' </summary>
    Dim m_bFIOLocal As Boolean = False
    ''' <summary>
    ''' Prefix for server-side names. It is joined by plain concatenation, so it must end with
    ''' whatever separator the server paths need.
    ''' </summary>
    Dim m_SubmitDir As String = String.Empty
    Dim m_CfgLocalFile As String = "MUGEvolutionApp.ini"
    Dim m_CfgLocalSrvFile As String = "MUGEvolutionAppSrv.ini"
    ''' <summary>
    ''' Server-side config path. It is fetched through FIO and saved locally as m_CfgLocalSrvFile.
    ''' </summary>
    Dim m_CfgServerFile As String
    ''' <summary>
    ''' Serial of the device that sent the last capture; while it is empty, CheckQueueWSQ submits
    ''' nothing.
    ''' </summary>
    Dim m_SerialNumber As String = ""
    ''' <summary>
    ''' Version the device reported, -1 until it reports one.
    ''' </summary>
    Dim m_iBlueIDVersion As Integer = -1
    Dim m_ClientMachineName As String = ""

    ''' <summary>
    ''' Submitted searches awaiting a reply. Each poll handles only the record at index 0, so a
    ''' later search waits until the one ahead of it is finished.
    ''' </summary>
    Dim m_MessageList As New clsMessageList

    ''' <summary>
    ''' 0 before the first Init, 1 once the "Initing" balloon is shown, 2 once the failure balloon
    ''' is shown. Each balloon therefore appears once, however often Init is retried.
    ''' </summary>
    Dim m_InitFailureCount As Integer = 0
    ''' <summary>
    ''' 0 or 1. It lets ServerDisconnected show its balloon and start a pause only on the first
    ''' failure after a success.
    ''' </summary>
    Dim m_ServerConnectFailureCount As Integer = 0
    ''' <summary>
    ''' Toggled from the menu. Captures are then stored and shown but not queued, and replies
    ''' alternate between HIT and NO HIT.
    ''' </summary>
    Dim m_TestMode As Boolean = False

    ''' <summary>
    ''' Local BMP files and fingers of the first two prints of the last capture; -1 as a finger
    ''' means there is nothing to label.
    ''' </summary>
    Dim m_FP1File As String
    Dim m_FP2File As String
    Dim m_FP1Finger As MUGLiveScan.Fingers
    Dim m_FP2Finger As MUGLiveScan.Fingers

    ''' <summary>
    ''' While this is set and m_PausedEnd is still ahead, CheckQueue and CheckQueueWSQ submit
    ''' nothing. IsPaused clears it once the time has passed.
    ''' </summary>
    Dim m_Paused As Boolean = False
    Dim m_PausedEnd As Date
    Dim m_TestModeCount As Integer = 0
    ''' <summary>
    ''' A non-empty FPS URL switches submission and reply polling to the WSQ/FPS path and makes the
    ''' logon form check credentials with the service.
    ''' </summary>
    Dim m_FPSURL As String = ""
    ''' <summary>
    ''' Thumbnail of hit 1 from CheckForMessagesWSQ; it is sent to the device only while
    ''' m_ImageFound is True.
    ''' </summary>
    Dim m_Image() As Byte
    Dim m_ImageFound As Boolean = False

    ''' <summary>
    ''' Parallel lists from the server file: entry l of the prompts pairs with entry l of the
    ''' values. A hit counts as possible when any of its fields matches one pair, and both lists
    ''' must be set for the check to run.
    ''' </summary>
    Dim m_bPossibleHitPrompts As Boolean = False
    Dim m_sPossibleHitPrompts() As String
    Dim m_bPossibleHitValues As Boolean = False
    Dim m_sPossibleHitValues() As String

    ''' <summary>
    ''' Window behaviour from the ini files; m_MinimizeOnConnectDone makes the minimize-on-connect
    ''' happen once per run.
    ''' </summary>
    Dim m_StartMinimized As Boolean = True
    Dim m_MinimizeOnConnect As Boolean = True
    Dim m_MinimizeOnConnectDone As Boolean = False
    ''' <summary>
    ''' Name placed in submitted file names and sent with WSQ searches. It is the Windows user name,
    ''' or the logon form's name after a successful logon.
    ''' </summary>
    Dim m_SubmitUserName As String = ""
    ''' <summary>
    ''' While PromptForUserName is on and this is False, captures are rejected and CheckQueueWSQ
    ''' submits nothing.
    ''' </summary>
    Dim m_LogonSuccess As Boolean = False
    ''' <summary>
    ''' Counts logon prompts from Init; only the first Init attempt that reaches the prompt shows
    ''' it.
    ''' </summary>
    Dim m_LogonCount As Integer = 0
    Dim m_PromptForUserName As Boolean = False
    Dim m_LogonTitle As String = ""
    Dim m_AppTitle As String = ""
    ''' <summary>
    ''' Reference ids already answered; a PrintsComplete carrying one of these is ignored. Init
    ''' creates the list just before the device starts listening, and entries are only ever added.
    ''' </summary>
    Private m_sReferenceIdsHandled As List(Of String)
    ''' <summary>
    ''' Tray icon files, relative to m_Path. The warning icon is used after a failed Init or a lost
    ''' server.
    ''' </summary>
    Private m_sIconNormalFileName As String = "Resources\Ident.ICO"
    Private m_sIconWarnFileName As String = "Resources\IdentW.ICO"

    ''' <summary>
    ''' Calls StopListening before dropping the device object when the form is disposed.
    ''' </summary>
    Private Sub frmMUGEvolutionApp_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        If Not (m_oMUGEvolution Is Nothing) Then
            m_oMUGEvolution.StopListening()
            m_oMUGEvolution = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Disposing the form raises the Disposed handler above, which calls StopListening again. End
    ''' then ends the process, so no timer tick or device event runs afterwards.
    ''' </summary>
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        If Not (m_oMUGEvolution Is Nothing) Then
            m_oMUGEvolution.StopListening()
        End If

        Me.Dispose()
        End
    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        btnClose_Click(sender, e)
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        btnClose_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Runs for a new link: shows the link state, flags config for the device timer and re-arms the
    ''' update notice for TimerProcess.
    ''' </summary>
    Private Sub m_oMUGEvolution_Connected(ByVal sClientMachineName As String) Handles m_oMUGEvolution.Connected
        m_ClientMachineName = sClientMachineName
        UpdateDeviceStatus()
        m_bSendConfigToEvolution = True
        m_bBlueIDUpdateAlertUser = True
    End Sub

    Private Sub m_oMUGEvolution_Disconnected() Handles m_oMUGEvolution.Disconnected
        m_bBlueIDUpdateAlertUser = True
        UpdateDeviceStatus()
    End Sub

    Private Sub m_oMUGEvolution_BlueIDVersionReceived(ByVal sSerialNumber As String, ByVal iVersion As Integer) Handles m_oMUGEvolution.BlueIDVersionReceived
        m_iBlueIDVersion = iVersion
        ' An update is pending only when the server offers a positive version above the device's.
        ' Server 12 and device 10 give True; server -1 gives False whatever the device reports.
        m_bSendBlueIDUpdateToEvolution = ((m_iBlueIDUpdateVersion > 0) And (m_iBlueIDUpdateVersion > m_iBlueIDVersion))
        AddLastPrintsStatus("Bluetooth device version - BlueID v" & m_iBlueIDVersion.ToString)

    End Sub

    ''' <summary>
    ''' Runs when the device delivers a capture. oFingers holds one WSQ image per entry of
    ''' iFingerPositions.
    ''' </summary>
    Private Sub m_oMUGEvolution_PrintsComplete(sSerialNumber As String, sReferenceId As String, iNumPrintsTaken As Integer, iFingerPositions() As Integer, ByRef oFingers As Byte()()) Handles m_oMUGEvolution.PrintsComplete
        Dim iRetVal As Integer

        On Error GoTo errhandler

        'Reference sending prints from Evolution Replay App.
        'To sim a repeat call for prints.
        If m_sReferenceIdsHandled.Contains(sReferenceId) Then
            Exit Sub
        End If

        ' Failures go only to the status log; anything the device must hear about has already been
        ' flagged by PrintsCompleteLl.
        iRetVal = PrintsCompleteLl(sSerialNumber, sReferenceId, iNumPrintsTaken, iFingerPositions, oFingers)
        If iRetVal <> 0 Then
            Me.AddLastPrintsStatus(m_LastError)
        Else
            If m_TestMode = False Then
                If m_bShowDeviceIdInStatus Then
                    Me.AddLastPrintsStatus("Prints Captured (" & sSerialNumber & ").")
                Else
                    Me.AddLastPrintsStatus("Prints Captured.")
                End If
                ' Recorded only after a forwarded capture, so a failed or test-mode capture with
                ' the same id is processed again when it is resent.
                m_sReferenceIdsHandled.Add(sReferenceId)
            Else
                Me.AddLastPrintsStatus("Prints captured but NOT forwarded for a search. (TEST MODE)")
                ' Test mode flags a simulated reply straight away instead of submitting anything.
                TestModeSimulateHits()
            End If
        End If

        Exit Sub

errhandler:
        ' The error names the declaring type and this method, plus Err.Number and Err.Description.
        m_LastError = "Error (" & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
        Me.AddLastPrintsStatus(m_LastError)
    End Sub

    Private Sub m_oMUGEvolution_PrintsError(ByVal sErrorMessage As String) Handles m_oMUGEvolution.PrintsError
        Me.AddLastPrintsStatus("Error: " & sErrorMessage)
    End Sub

    Private Sub m_oMUGEvolution_PublishMessage(ByVal sMessage As String) Handles m_oMUGEvolution.PublishMessage
    End Sub

    ''' <summary>
    ''' Grows the array by one each call. With 3 lines waiting, ReDim Preserve creates index 3, the
    ''' line is stored there and the count becomes 4.
    ''' </summary>
    Private Sub AddLastPrintsStatus(ByVal sStatus As String)
        ReDim Preserve m_sLastPrintsStatus(m_iNumLastPrintsStatus)
        m_sLastPrintsStatus(m_iNumLastPrintsStatus) = sStatus
        m_iNumLastPrintsStatus = m_iNumLastPrintsStatus + 1
    End Sub

    ''' <summary>
    ''' Shows the link state after a connect or disconnect. The firmware menu is enabled only while
    ''' connected, so an update can only be sent over a live link.
    ''' </summary>
    Private Sub UpdateDeviceStatus()
        On Error GoTo errhandler

        ' Before InitEvolution there is no device object, and nothing is shown.
        If (m_oMUGEvolution Is Nothing) Then

        Else
            If m_oMUGEvolution.IsConnected Then
                nIcon.ShowBalloonTip(3000, Me.Text, "Connected to bluetooth device.", ToolTipIcon.Info)

                If m_bShowClientNameInStatus Then
                    Me.AddLastPrintsStatus("Connected to bluetooth device (" & m_ClientMachineName & ") ....")
                Else
                    Me.AddLastPrintsStatus("Connected to bluetooth device ....")
                End If
                ' Updates the status strip and may minimize the window.
                Me.BlueToothConnected()
                UpdateEvolutionFirmwareToolStripMenuItem.Enabled = True
            Else
                Me.AddLastPrintsStatus("Waiting for connection from bluetooth device ....")
                Me.BlueToothDisconnected()
                UpdateEvolutionFirmwareToolStripMenuItem.Enabled = False
            End If

        End If

        Exit Sub

errhandler:
        m_LastError = "Error (" & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
        If m_bDebug Then AddLastPrintsStatus(m_LastError)
    End Sub


    ''' <summary>
    ''' Turns one capture into queued files. It first checks the update state, serial, reference id,
    ''' logon and finger list. For each print it then writes the WSQ, converts it to BMP, shows the
    ''' first two prints and copies both forms into the queue, and finally it writes the request
    ''' file. It returns 0 only when all of that succeeded. Each rejection calls PurgeOldPrints,
    ''' sets the error reply and wakes the device timer, so the device hears back without a search.
    ''' </summary>
    Private Function PrintsCompleteLl(ByVal sSerialNumber As String, ByVal sReferenceId As String,
                                      ByVal iNumPrintsTaken As Integer, ByVal iFingerPositions() As Integer,
                                      ByRef oFingers As Byte()()) As Integer
        Dim i As Integer
        Dim bErr As Boolean
        Dim iPrint As MUGLiveScan.Fingers
        Dim j As Integer
        Dim oPrintRaw() As Byte
        Dim oPrintWSQ() As Byte
        Dim iRetVal As Integer
        Dim sWSQFile As String

        Dim sPath As String
        Dim sQueueFile As String
        Dim sQueueWSQFile As String
        Dim sStep As String = "start"

        Dim iPrintsStored As Integer
        Dim sPrintNum As String
        Dim sWSQ As String

        PrintsCompleteLl = 1

        On Error GoTo errhandler

        'Clear out last fp files.
        ClearLastFP()

        ' Number of prints kept for display, 0 to 2.
        iPrintsStored = 0

        ' Stored before any check so that an error reply goes out under this capture's id.
        m_sSendDeviceReferenceId = sReferenceId

        If (m_iBlueIDUpdateVersion > 0) And (m_iBlueIDVersion = -1) Then
            'Evolution has not sent version; push update to Evolution, but alert user as firmware version can not be queried.
            m_bSendBlueIDUpdateToEvolution = True
        End If

        ' With Force set the capture is refused; otherwise the user is only told, and processing
        ' goes on.
        If m_bSendBlueIDUpdateToEvolution Then
            If m_bBlueIDUpdateVersionForce Then
                'Halt all processing at this point
                'may want to issue responses to the device
                m_oMUGLSUICommon.PurgeOldPrints()

                m_LastError = "Evolution Update is required before searches will be processed; click 'Configure'->'Update Evolution Firmware...' on this screen to update the connected Evolution."
                m_bSendErrorToDevice = True
                m_sSendErrorToDeviceStr = "Evolution update is required before searches will be processed."

                ' Marked as handled so that a resend of this capture is ignored rather than
                ' refused again.
                m_sReferenceIdsHandled.Add(sReferenceId)
                SetTimerForDeviceMessages()
                ' The return value is still 1, so the event handler posts m_LastError.
                Exit Function

            Else
                Me.AddLastPrintsStatus("Evolution update is available at the server.")
                Me.AddLastPrintsStatus("Click 'Configure'->'Update Evolution Firmware...' on this screen to update the connected Evolution.")

            End If
        End If

        If sSerialNumber.Length <= 0 Then
            m_oMUGLSUICommon.PurgeOldPrints()

            m_LastError = "Serial Number not passed with prints."
            m_bSendErrorToDevice = True
            m_sSendErrorToDeviceStr = m_LastError
            SetTimerForDeviceMessages()
            Exit Function
        Else
            ' A new serial is written into the HTA and URL files in m_Path. A failure there is
            ' only logged, and the capture continues.
            If m_SerialNumber.Equals(sSerialNumber) = False Then
                'Save this to the current using variable and the serial number file.
                m_SerialNumber = sSerialNumber
                iRetVal = ReadAndStoreSerialNumber()
                If iRetVal <> 0 Then
                    Me.AddLastPrintsStatus(m_LastError)
                End If
            End If
        End If

        If m_sSendDeviceReferenceId.Length <= 0 Then

            m_oMUGLSUICommon.PurgeOldPrints()

            m_LastError = "ReferenceId not passed with prints."
            m_bSendErrorToDevice = True
            m_sSendErrorToDeviceStr = m_LastError
            SetTimerForDeviceMessages()
            Exit Function
        End If

        ' Without a logon the capture is dropped. No error text is set, so unless one is still
        ' pending, DoDeviceMessages sends "Unknown Error".
        If m_PromptForUserName = True And m_LogonSuccess = False Then
            'Halt all processing at this point
            'may want to issue responses to the device
            m_oMUGLSUICommon.PurgeOldPrints()

            m_bSendErrorToDevice = True
            SetTimerForDeviceMessages()

            m_LastError = "Please logon on."
            Exit Function
        End If

        bErr = False

        ' One prefix per capture is shared by its print files and its request file; that shared
        ' prefix is how the queue readers find the prints belonging to a request.
        sPath = GetSendPrefix(sReferenceId)
        ' iFingerPositions(i) and oFingers(i) describe the same print, so oFingers needs at least
        ' as many entries as the positions array.
        For i = LBound(iFingerPositions) To UBound(iFingerPositions)
            iPrint = iFingerPositions(i)

            ' One finger outside the list rejects the whole capture, including prints already
            ' written in earlier passes.
            If IsPrintAllowed(iPrint) = False Then
                m_oMUGLSUICommon.PurgeOldPrints()

                m_LastError = "Error taking prints: the captured print(s) must be in this list: " & m_FingersAllowed
                m_bSendErrorToDevice = True
                m_sSendErrorToDeviceStr = m_LastError
                SetTimerForDeviceMessages()
                Exit Function
            End If

            sPrintNum = m_oMUGLSUICommon.GetPrintFileName(iPrint)
            ' Replace defaults to binary comparison, so only an upper-case ".BMP" becomes ".WSQ".
            ' This name is used without m_Path, unlike the other files written here.
            sWSQFile = Replace(sPrintNum, ".BMP", ".WSQ")

            ' sStep names the step reached, for the error handler's message.
            sStep = "getprint" & i + 1
            ReDim oPrintRaw(0)
            ReDim oPrintWSQ(0)

            ' Shares the array held in oFingers; no copy is made.
            oPrintWSQ = oFingers(i)

            'Write out the WSQ finger file locally for later comparison processsing.
            iRetVal = WriteFile(sWSQFile, oPrintWSQ)

            If (iRetVal <> 0) Then
                bErr = True
            Else
                'Convert the WSQ to BMP. 
                iRetVal = ConvertWSQtoBMP(oPrintWSQ, oPrintRaw)
                If (iRetVal <> 0) Then
                    bErr = True
                End If
            End If

            ' Once bErr is True it stays True. Later prints in this capture still get their WSQ
            ' written and converted, but they are neither shown nor queued.
            If bErr = False Then
                If iPrintsStored = 0 Then
                    'We only display the first two FP prints on the UI
                    m_FP1File = m_Path & "FP1.BMP"
                    m_FP1Finger = iPrint
                    iRetVal = WriteFile(m_FP1File, oPrintRaw)
                    iPrintsStored = 1
                ElseIf iPrintsStored = 1 Then
                    iPrintsStored = 2
                    m_FP2File = m_Path & "FP2.BMP"
                    m_FP2Finger = iPrint
                    iRetVal = WriteFile(m_FP2File, oPrintRaw)
                End If

                ' Called for every stored print, so the pictures update as soon as each one is
                ' ready.
                ShowLastFP()

                If m_TestMode = False Then
                    ' The queue name is the capture prefix, a dot, then the print's file name from
                    ' GetPrintFileName.
                    sQueueFile = m_Path & "queue\" & sPath & "." & m_oMUGLSUICommon.GetPrintFileName(iPrint)
                    iRetVal = WriteFile(sQueueFile, oPrintRaw)
                    If (iRetVal <> 0) Then
                        bErr = True
                    End If
                    ' The WSQ copy's name swaps ".bmp" for ".WSQ" by text comparison, so the
                    ' extension matches in any case, and the file sits next to its BMP in the
                    ' queue.
                    If m_FPSURL.Length > 0 Then
                        'Write the WSQ off as well, only if searching on the fps server.
                        sQueueWSQFile = Replace(sQueueFile, ".bmp", ".WSQ", 1, , CompareMethod.Text)
                        iRetVal = WriteFile(sQueueWSQFile, oPrintWSQ)
                        If (iRetVal <> 0) Then
                            bErr = True
                        End If
                    End If
                End If

            End If
            sStep = "send to server"
        Next

        sStep = "purgeold"
        ' Runs after the loop whether or not a print failed.
        m_oMUGLSUICommon.PurgeOldPrints()

        ' No request file is written after a failure. On the FPS path the capture's queued files
        ' are then not picked up, while on the FIO path CheckQueue still uploads any .BMP it
        ' finds.
        If bErr Then
            Exit Function
        End If
        sStep = "request server to search"
        If m_TestMode = False Then
            'Write the request as we have completed converting the prints.
            ReDim oPrintRaw(0)
            ' The request is written last, so a queue reader sees the prints before the request
            ' that names them. CheckQueueWSQ reads .RQW files and CheckQueue reads .REQ files.
            If m_FPSURL.Length > 0 Then
                ' The request file holds only the reference id, as UTF-8. CheckQueue later applies
                ' CLng to a .REQ, so that path needs a numeric id.
                iRetVal = WriteFile(m_Path & "queue\" & sPath & ".RQW", sReferenceId)
            Else
                iRetVal = WriteFile(m_Path & "queue\" & sPath & ".REQ", sReferenceId)
            End If
            If (iRetVal <> 0) Then
                Exit Function
            End If
        End If

        sStep = "complete"

        PrintsCompleteLl = 0
        Exit Function

errhandler:
        ' sStep in the message tells how far the capture got.
        m_LastError = "Error (" & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & ") - " & sStep & ": " & Err.Number & " - " & Err.Description
        Exit Function
    End Function


    ''' <summary>
    ''' Resolves each allowed name to a finger number on every call and compares it with iPrint. For
    ''' example, if "Left Index" resolves to LEFTINDEX (7), a print at 7 is found at the third name
    ''' of the default list. RIGHTTHUMB (1) is not found, so the result is False.
    ''' </summary>
    Private Function IsPrintAllowed(ByVal iPrint As MUGLiveScan.Fingers) As Boolean
        Dim bFound As Boolean
        Dim i As Integer
        Dim iPrintAllowed As MUGLiveScan.Fingers
        Dim sFingers() As String

        i = 0
        bFound = False
        sFingers = Split(m_FingersAllowed, ",")
        For i = LBound(sFingers) To UBound(sFingers)
            iPrintAllowed = Me.m_oMUGLSUICommon.GetPrintNumber(sFingers(i))
            If iPrint = iPrintAllowed Then
                bFound = True
                Exit For
            End If
        Next

        Return bFound

    End Function

    ''' <summary>
    ''' Called after a reply has gone out, or has been shown when replies are off. The reference id
    ''' is cleared too, so a later reply must have its id set again.
    ''' </summary>
    Private Sub ResetSendToDeviceFlags()
        m_bSendHitToDevice = False
        m_bSendPossibleHitToDevice = False
        m_bSendNoHitToDevice = False
        m_bSendErrorToDevice = False
        m_ImageFound = False
        m_sSendErrorToDeviceStr = String.Empty
        m_sSendDeviceReferenceId = String.Empty

    End Sub

    Private Sub SetTimerForDeviceMessages()
        'The device's thread calls this too; the timer belongs to the form's thread.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New MethodInvoker(AddressOf SetTimerForDeviceMessages))
            Exit Sub
        End If
        ' Only a running timer is restarted at 100 ms, so the reply goes out on the next tick
        ' instead of after the current interval, which can be 60 s. While a tick is running the
        ' timer is off and this does nothing, so the interval that tick sets stands.
        If TimerDeviceMessage.Enabled Then
            TimerDeviceMessage.Enabled = False
            TimerDeviceMessage.Interval = 100
            TimerDeviceMessage.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' One device-timer pass: it sends pending config first, then at most one reply chosen by the
    ''' flags, and sets the next interval. The interval is 2 s while disconnected, 10 s after config
    ''' went out, 1 s when there was nothing to send, 30 s after a failed send and 60 s after a
    ''' successful one. SetTimerForDeviceMessages cuts any of these to 100 ms when new work is
    ''' flagged.
    ''' </summary>
    Private Function DoDeviceMessages() As Integer
        Dim bSendMsg As Boolean
        Dim bHit As Boolean
        Dim bPossibleHit As Boolean
        Dim bImage As Boolean
        Dim bError As Boolean
        Dim iRetVal As Integer
        Dim iNextTimer As Long
        Dim sDisplayText As String = String.Empty
        Dim oImageToSend() As Byte = Nothing
        Dim iResponseFlag As Integer
        Dim iImageResponseFlag As Integer
        Dim iSendConfigResponseFlag As Integer

        DoDeviceMessages = 1

        On Error GoTo errhandler

        ' Default that the send branches use: 30 s after a failure, and twice that after a
        ' success.
        iNextTimer = 30000
        bSendMsg = False
        bHit = False
        bPossibleHit = False
        bError = False
        bImage = False
        iResponseFlag = 0
        iImageResponseFlag = 0
        iSendConfigResponseFlag = 0

        If (m_oMUGEvolution Is Nothing) Then
            DoDeviceMessages = 0
            Exit Function
        End If

        If Not (m_oMUGEvolution.IsConnected) Then
            TimerDeviceMessage.Interval = 2000
            DoDeviceMessages = 0
            Exit Function
        End If

        'Check to see if we need to send config info to the device, only when we notice it is connected
        If m_bSendConfigToEvolution Then
            If m_oMUGEvolution.IsConnected Then
                ' A failed config leaves the flag set, and this pass goes on to the reply logic;
                ' config is tried again on the next pass.
                iSendConfigResponseFlag = SendConfigToEvolution()

                If iSendConfigResponseFlag = 0 Then
                    m_bSendConfigToEvolution = False
                    TimerDeviceMessage.Interval = 10000
                    DoDeviceMessages = 0
                    Exit Function
                End If
            End If
        End If

        If (m_oMUGEvolution.IsConnected = False) Then
            TimerDeviceMessage.Interval = iNextTimer
            DoDeviceMessages = 0
            Exit Function
        End If

        ' Only one reply goes out per pass, taken in this priority order.
        If m_bSendErrorToDevice Then
            bError = True
            bSendMsg = True
            If String.IsNullOrEmpty(m_sSendErrorToDeviceStr) Then
                sDisplayText = "Unknown Error"
            Else
                sDisplayText = m_sSendErrorToDeviceStr
            End If

        ElseIf m_bSendHitToDevice Then
            bHit = True
            bSendMsg = True
            sDisplayText = "HIT"

            ' Only CheckForMessagesWSQ sets m_ImageFound, so FIO-path replies carry no image.
            If m_ImageFound Then
                If m_Image IsNot Nothing Then
                    oImageToSend = m_Image
                    bImage = True
                End If
            End If

        ElseIf m_bSendPossibleHitToDevice Then

            bPossibleHit = True
            bSendMsg = True
            sDisplayText = "POSSIBLE HIT"

            If m_ImageFound Then
                If m_Image IsNot Nothing Then
                    oImageToSend = m_Image
                    bImage = True
                End If
            End If
        ElseIf m_bSendNoHitToDevice Then
            bSendMsg = True

            sDisplayText = "NO HIT"     'currently default for hardware

        Else
            'nothing to do
            iNextTimer = 1000
        End If

        If bSendMsg Then
            If m_oMUGEvolution.IsConnected Then

                If bError Then
                    If m_bDebug Then Me.AddLastPrintsStatus("Send error to device")
                    iRetVal = m_oMUGEvolution.SendErrorResponse(m_sSendDeviceReferenceId, sDisplayText)
                    If iRetVal = 0 Then
                        If m_bDebug Then Me.AddLastPrintsStatus("Send error to device done")
                        DisplayTextOnScreen(sDisplayText)
                        ResetSendToDeviceFlags()
                        ' Error replies also wait 60 s after a success.
                        TimerDeviceMessage.Interval = iNextTimer * 2
                    Else
                        m_LastError = m_oMUGEvolution.LastError()
                        If m_bDebug Then Me.AddLastPrintsStatus("Send error to device err: " & m_LastError)
                        TimerDeviceMessage.Interval = iNextTimer

                    End If
                Else
                    ' Flags passed to the device: HIT sends 1 and 0, POSSIBLE HIT sends 0 and 1,
                    ' and NO HIT sends 0 and 0 with any image dropped.
                    If m_bResponseToDevice Then
                        If bHit Then
                            iResponseFlag = 1
                            iImageResponseFlag = 0
                        ElseIf bPossibleHit Then
                            iResponseFlag = 0
                            iImageResponseFlag = 1
                        Else
                            iResponseFlag = 0
                            bImage = False
                        End If

                        If bImage Then
                            If m_bDebug Then Me.AddLastPrintsStatus("Send ImageResponse2 to device")
                            iRetVal = m_oMUGEvolution.SendImageResponse2(m_sSendDeviceReferenceId, iResponseFlag, iImageResponseFlag, oImageToSend)
                        Else
                            If m_bDebug Then Me.AddLastPrintsStatus("Send SimpleResponse2 to device")
                            iRetVal = m_oMUGEvolution.SendSimpleResponse2(m_sSendDeviceReferenceId, iResponseFlag, iImageResponseFlag)
                        End If

                        If iRetVal = 0 Then
                            If m_bDebug Then Me.AddLastPrintsStatus("Send Simple/ImageResponse to device done")
                            DisplayTextOnScreen(sDisplayText)
                            ResetSendToDeviceFlags()
                            TimerDeviceMessage.Interval = iNextTimer * 2
                        Else
                            ' A failed send keeps the flags, so the same reply is tried again
                            ' after 30 s, or sooner if new work wakes the timer.
                            m_LastError = m_oMUGEvolution.LastError()
                            Me.AddLastPrintsStatus("Send Simple/ImageResponse to device err: " & m_LastError)
                            TimerDeviceMessage.Interval = iNextTimer

                        End If
                    Else
                        ' With replies off, the result is only shown here, and the flags are
                        ' cleared as if it had been sent.
                        DisplayTextOnScreen(sDisplayText)
                        ResetSendToDeviceFlags()
                        TimerDeviceMessage.Interval = iNextTimer * 2
                        If m_bDebug Then Me.AddLastPrintsStatus("ResponseToDevice turned off")
                    End If

                End If

            Else
                TimerDeviceMessage.Interval = iNextTimer
            End If
        Else
            TimerDeviceMessage.Interval = iNextTimer
        End If

        Return 0

' Returns 1, the preset value, so the tick handler posts m_LastError and re-enables the timer.
errhandler:
        m_LastError = "Error (" & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Sends the settings in a fixed order and returns 1 at the first failure. The whole sequence
    ''' is repeated on the next attempt, so steps that already succeeded are sent again.
    ''' </summary>
    Private Function SendConfigToEvolution() As Integer
        Dim i As Integer
        Dim iRetVal As Integer
        Dim sPrefix As String
        Dim sFingers() As String
        Dim sAllowedFingers() As String
        SendConfigToEvolution = 1

        iRetVal = 0

        ' Each allowed name is turned into a finger number and then into its prefix for the
        ' device. sAllowedFingers gets one entry per name, for example four for the default list.
        sFingers = Split(m_FingersAllowed, ",")

        ReDim sAllowedFingers(UBound(sFingers))


        For i = LBound(sFingers) To UBound(sFingers)
            sPrefix = Me.m_oMUGLSUICommon.GetPrintPrefix(Me.m_oMUGLSUICommon.GetPrintNumber(sFingers(i)))
            sAllowedFingers(i) = sPrefix
        Next

        Me.AddLastPrintsStatus("Send config to device")
        iRetVal = m_oMUGEvolution.SendConfig(2, 2, sAllowedFingers, m_iAutoShutoffMinutes)    'add in param for setting GPIO -- tells device which buttons it can turn on
        If iRetVal <> 0 Then
            m_LastError = m_oMUGEvolution.LastError
            If m_bDebug Then AddLastPrintsStatus("Send config to device err: " & m_LastError)
            Exit Function
        End If

        iRetVal = m_oMUGEvolution.SendConfigShowNameColumn(False)
        If iRetVal <> 0 Then
            m_LastError = m_oMUGEvolution.LastError
            If m_bDebug Then AddLastPrintsStatus("Send config (showname) to device err: " & m_LastError)
            Exit Function
        End If

        iRetVal = m_oMUGEvolution.SendConfigShowColors(True)
        If iRetVal <> 0 Then
            m_LastError = m_oMUGEvolution.LastError
            If m_bDebug Then AddLastPrintsStatus("Send config (showcolors) to device err: " & m_LastError)
            Exit Function
        End If

        If m_bNFIQScore Then
            iRetVal = m_oMUGEvolution.SendConfigSetNFIQThreshold(m_iNFIQThreshold)
            If iRetVal <> 0 Then
                m_LastError = m_oMUGEvolution.LastError
                If m_bDebug Then AddLastPrintsStatus("Send config (setnfiq) to device err: " & m_LastError)
                Exit Function
            End If
        End If

        ' Sent only when the server file named this setting.
        If m_bResponseToDeviceConfigured Then

            iRetVal = m_oMUGEvolution.SendConfigSetResponseToDevice(m_bResponseToDevice)
            If iRetVal <> 0 Then
                m_LastError = m_oMUGEvolution.LastError
                If m_bDebug Then AddLastPrintsStatus("Send config (setresponsetodev) to device err: " & m_LastError)
                Exit Function
            End If
        End If

        SendConfigToEvolution = 0

    End Function

    ''' <summary>
    ''' Matches the exact strings it is given. "HIT", "NO HIT" and the two update notices get a
    ''' balloon. "POSSIBLE HIT" and the error texts from DoDeviceMessages fall through to the last
    ''' branch and go to the status label.
    ''' </summary>
    Private Sub DisplayTextOnScreen(ByRef sSendText As String)
        If sSendText = "ERROR" Then
            nIcon.ShowBalloonTip(3000, Me.Text, "ERROR DURING SEARCH.", ToolTipIcon.Info)
            m_ScreenLog.PostMessageToForm("Error in searching.", lblStatus)
        ElseIf sSendText = "ResponseHIT" Or sSendText = "HIT" Then
            nIcon.ShowBalloonTip(3000, Me.Text, "HIT FOUND.", ToolTipIcon.Info)
            ' On the FPS path, CheckForMessagesWSQ already posted "HIT" when it set the flag, so a
            ' second line here would repeat it.
            If m_FPSURL.Length <= 0 Then
                'returned by the fps when not a FIO based search.
                m_ScreenLog.PostMessageToForm("HIT FOUND.", lblStatus)
            End If
        ElseIf sSendText = "ResponseNO HIT" Or sSendText = "NO HIT" Then
            nIcon.ShowBalloonTip(3000, Me.Text, "NO HIT FOUND.", ToolTipIcon.Info)
            If m_FPSURL.Length <= 0 Then
                'returned by the fps when not a FIO based search.
                m_ScreenLog.PostMessageToForm("NO HIT FOUND.", lblStatus)
            End If

        ElseIf sSendText.Equals("Evolution Update Required") Or sSendText.Equals("Evolution Update Available") Then
            nIcon.ShowBalloonTip(3000, Me.Text, sSendText, ToolTipIcon.Info)
        Else
            m_ScreenLog.PostMessageToForm(sSendText, lblStatus)
        End If

    End Sub

    ''' <summary>
    ''' The timer is off while DoDeviceMessages runs, so SetTimerForDeviceMessages leaves the
    ''' interval set here alone. Each exit turns the timer back on so that interval takes effect.
    ''' </summary>
    Private Sub TimerDeviceMessage_Tick(sender As Object, e As EventArgs) Handles TimerDeviceMessage.Tick
        Dim iRetVal As Integer
        On Error GoTo errhandler

        ' Without a device object the timer stays enabled at its current interval.
        If (m_oMUGEvolution Is Nothing) Then

            Exit Sub
        End If

        TimerDeviceMessage.Enabled = False

        iRetVal = DoDeviceMessages()
        If iRetVal <> 0 Then
            m_ScreenLog.PostMessageToForm(m_LastError, lblStatus)
            TimerDeviceMessage.Enabled = True
            Exit Sub
        End If

        TimerDeviceMessage.Enabled = True

        Exit Sub

errhandler:
        m_LastError = "Error (" & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
        m_ScreenLog.PostMessageToForm(m_LastError, lblStatus)
        TimerDeviceMessage.Enabled = True
    End Sub

    ''' <summary>
    ''' Reads a saved print from m_Path. It returns 0 with bPrintFound False when the finger is not
    ''' saved or the file is empty. clsLSUICommon.ReadFile is treated as True on success, unlike
    ''' this form's own ReadFile, which returns 0.
    ''' </summary>
    Private Function GetPrintFromFile(ByVal iPrint As MUGLiveScan.Fingers, ByRef oPrint() As Byte, ByRef bPrintFound As Boolean) As Integer
        Dim iFileSize As Long
        GetPrintFromFile = 1
        On Error GoTo errhandler

        bPrintFound = False

        If m_oMUGLSUICommon.IsFingerSaved(iPrint) Then
            If m_oMUGLSUICommon.ReadFile(m_Path & m_oMUGLSUICommon.GetPrintFileName(iPrint), oPrint, iFileSize) Then
                If iFileSize > 0 Then
                    bPrintFound = True
                End If
            Else
                m_LastError = "Error reading captured print: " & m_oMUGLSUICommon.LastError & " (" & m_Path & m_oMUGLSUICommon.GetPrintFileName(iPrint) & ")."
                Exit Function
            End If
        End If

        GetPrintFromFile = 0
        Exit Function

errhandler:
        m_LastError = "Error (" & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description

    End Function

    ''' <summary>
    ''' Reads the saved BMP of a finger and converts it to WSQ. A finger that is not saved, or has
    ''' no file, returns 0 with bPrintFound False.
    ''' </summary>
    Private Function GetWSQFromFile(ByVal iPrint As MUGLiveScan.Fingers, ByRef oPrintWSQ() As Byte, ByRef bPrintFound As Boolean) As Integer
        Dim iRetVal As Integer
        Dim oPrintBMP() As Byte
        Dim oConvertWSQ As MUGConvertWSQ.clsMUGConvertWSQ
        Dim sPrintFile As String

        GetWSQFromFile = 1
        On Error GoTo errhandler

        iRetVal = 0
        bPrintFound = False

        If m_oMUGLSUICommon.IsFingerSaved(iPrint) Then
            sPrintFile = m_Path & m_oMUGLSUICommon.GetPrintFileName(iPrint)
            If System.IO.File.Exists(sPrintFile) Then
                iRetVal = ReadFile(sPrintFile, oPrintBMP)
                If iRetVal <> 0 Then
                    Exit Function
                End If

                oConvertWSQ = New MUGConvertWSQ.clsMUGConvertWSQ
                iRetVal = oConvertWSQ.ConvertBMPtoWSQ(oPrintBMP, oPrintWSQ)

                If (iRetVal <> 0) Then
                    m_LastError = "Error creating WSQ: " & oConvertWSQ.LastError
                    Exit Function
                End If

                bPrintFound = True
            End If
        End If

        GetWSQFromFile = 0
        Exit Function

errhandler:
        m_LastError = "Error (" & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description

    End Function

    ''' <summary>
    ''' A new converter is created per call; its LastError text goes into m_LastError.
    ''' </summary>
    Private Function ConvertWSQtoBMP(ByRef oPrintWSQ() As Byte, ByRef oPrintBMP() As Byte) As Integer
        Dim iRetVal As Integer
        Dim oConvertWSQ As MUGConvertWSQ.clsMUGConvertWSQ

        ConvertWSQtoBMP = 1
        On Error GoTo errhandler

        iRetVal = 0

        oConvertWSQ = New MUGConvertWSQ.clsMUGConvertWSQ
        iRetVal = oConvertWSQ.ConvertWSQtoBMP(oPrintWSQ, oPrintBMP)
        If (iRetVal <> 0) Then
            m_LastError = "Error converting to BMP: " & oConvertWSQ.LastError
            Exit Function
        End If

        ConvertWSQtoBMP = 0
        Exit Function

errhandler:
        m_LastError = "Error (" & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description

    End Function

    ''' <summary>
    ''' Init is left to the first tick, one second later, so the form and tray icon exist when Init
    ''' posts status and shows balloons.
    ''' </summary>
    Private Sub frmMUGEvolutionApp_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        TimerProcess.Interval = 1000
        TimerProcess.Enabled = True

    End Sub

    ''' <summary>
    ''' Every pass disables the timer first and re-enables it on each exit path. Init can show the
    ''' modal logon dialog, which pumps messages, so without this a slow pass could be re-entered by
    ''' the next tick.
    ''' </summary>
    Private Sub TimerProcess_Tick(sender As Object, e As EventArgs) Handles TimerProcess.Tick
        Dim iMsgIndex As Integer
        Dim iRetVal As Integer
        Dim sText As String
        Dim bBlueIDUpdateSuppressCheckforQueue As Boolean = False

        TimerProcess.Enabled = False

        On Error GoTo errhandler

        '*****PROCESS AREA *********

        If m_Inited = False Then
            If m_InitFailureCount = 0 Then
                nIcon.ShowBalloonTip(3000, Me.Text, "Initing ...", ToolTipIcon.Info)
                m_InitFailureCount = 1
            End If
            iRetVal = Init()
            If iRetVal <> 0 Then
                If m_InitFailureCount = 1 Then
                    LoadWarnIcon()

                    nIcon.ShowBalloonTip(3000, Me.Text, "Initialization failed.", ToolTipIcon.Error)
                    m_InitFailureCount = 2
                End If
                m_ScreenLog.PostMessageToForm(m_LastError, lblStatus)

                ' Init is retried every second until it succeeds, and its error is posted each
                ' time.
                TimerProcess.Enabled = True
                Exit Sub
            End If
            LoadNormalIcon()

            nIcon.ShowBalloonTip(3000, Me.Text, "Initialization Complete.", ToolTipIcon.Info)
            m_Inited = True
        End If

        ' Lines queued by device events and other code are posted here, on the form's thread.
        If m_iNumLastPrintsStatus > 0 Then
            For iMsgIndex = 0 To m_iNumLastPrintsStatus - 1
                If Trim(m_sLastPrintsStatus(iMsgIndex)).Length > 0 Then
                    m_ScreenLog.PostMessageToForm(m_sLastPrintsStatus(iMsgIndex), lblStatus)
                End If
            Next
            ' Leaves one empty slot, with the count at 0.
            ReDim m_sLastPrintsStatus(0)
            m_iNumLastPrintsStatus = 0
        End If

        'Process the FP1/FP2 print captures files, if any to display.
        If m_FP1Finger <> -1 Then
            ' The labels are set on every tick, not only after a new capture.
            lblFP1.Text = m_oMUGLSUICommon.GetPrintLabel(m_FP1Finger)
            lblFP1.Visible = True
        End If

        If m_FP2Finger <> -1 Then
            lblFP2.Text = m_oMUGLSUICommon.GetPrintLabel(m_FP2Finger)
            lblFP2.Visible = True
        End If

        If m_bBlueIDUpdateAlertUser Then
            If m_bSendBlueIDUpdateToEvolution Then
                'New update or Evolution firmware version never fetched.

                'We suppress checking the queue if the BlueID is set to force 
                'therefore a response will fail while the client has not acknowledged.
                If m_bBlueIDUpdateVersionForce Then
                    DisplayTextOnScreen("Evolution Update Required")
                    m_ScreenLog.PostMessageToForm("Evolution Update is required before searches will be processed; click 'Configure'->'Update Evolution Firmware...' on this screen to update the connected Evolution.", lblStatus)
                    bBlueIDUpdateSuppressCheckforQueue = True
                Else
                    DisplayTextOnScreen("Evolution Update Available")
                End If

                ' Cleared until the next connect or disconnect sets it again, so the notice
                ' appears once per link change.
                m_bBlueIDUpdateAlertUser = False
            End If
        End If

        If bBlueIDUpdateSuppressCheckforQueue = False Then
            iRetVal = Process()
            If iRetVal <> 0 Then
                m_ScreenLog.PostMessageToForm(m_LastError, lblStatus)
            End If
        End If

        ' Config is waiting, so the device timer is woken now instead of waiting out its interval.
        If m_bSendConfigToEvolution Then
            SetTimerForDeviceMessages()
        End If

        TimerProcess.Enabled = True
        Exit Sub

errhandler:
        m_LastError = "Error (TimerProcess): " & Err.Number & " - " & Err.Description
        m_ScreenLog.PostMessageToForm(m_LastError, lblStatus)
        TimerProcess.Enabled = True
    End Sub

    ''' <summary>
    ''' Reads the local ini, which must give FIOURL and ServerCfgFile. It fetches the server ini
    ''' through FIO, which overrides display and logon settings and adds the search settings. It
    ''' then sets the window state, runs the first logon prompt, and starts the device listener and
    ''' the device timer. It returns 1 with m_LastError at the first failure, and TimerProcess calls
    ''' it again a second later.
    ''' </summary>
    Private Function Init() As Integer
        Dim iRetVal As Integer
        Dim sText As String
        Dim bUpdateExists As Boolean
        Dim bServerConfigRead As Boolean = False

        Init = 1

        On Error GoTo errhandler

        'We check first if the server is available....
        bServerConfigRead = False
        bUpdateExists = False
        iRetVal = 0

        ' SOAP posts go out without waiting for a 100-continue reply.
        ServicePointManager.Expect100Continue = False

        'read in the configuration info from two separate places.
        If m_oMUGLSUICommon Is Nothing Then
            m_oMUGLSUICommon = New clsLSUICommon()
        End If

        If Not (m_Path.EndsWith(Path.DirectorySeparatorChar)) Then
            m_Path = m_Path & Path.DirectorySeparatorChar
        End If
        m_oMUGLSUICommon.Path = m_Path

        Dim objCFG As New CFG.clsCFG
        Dim bCFGRead As Boolean
        Dim oBuffer() As Byte
        Dim objFIO As FIO.FIOService

        ' The return code is not read. A missing file leaves every GetVal at "", which the FIOURL
        ' check below then reports.
        objCFG.OpenCfgFile(m_Path & m_CfgLocalFile)

        'Get the FIOURL Variable
        sText = objCFG.GetVal("FIOURL")
        If sText.Length <= 0 Then
            m_LastError = "Please configure 'FIOURL' in '" & m_CfgLocalFile & "'"
            Exit Function
        End If
        m_FIOURL = sText


        'The FIO Local
        m_bFIOLocal = False
        sText = objCFG.GetVal("FIOLocal")
        If sText = "ON" Then
            m_bFIOLocal = True
        End If

        'Get the FPSURL Variable
        m_FPSURL = objCFG.GetVal("FPSURL")

        'The SrvCfg file
        sText = objCFG.GetVal("ServerCfgFile")
        If sText.Length <= 0 Then
            m_LastError = "Please configure 'ServerCfgFile' in '" & m_CfgLocalFile & "'"
            Exit Function
        End If
        m_CfgServerFile = sText

        m_bDebug = False
        sText = objCFG.GetVal("Debug")
        If sText = "ON" Then
            m_bDebug = True
        End If

        m_bShowClientNameInStatus = True
        sText = objCFG.GetVal("ShowClientNameInStatus")
        ' Any non-empty value other than ON turns this off; a missing key leaves it on.
        If sText.Length > 0 And sText <> "ON" Then
            m_bShowClientNameInStatus = False
        End If

        m_bShowDeviceIdInStatus = True
        sText = objCFG.GetVal("ShowDeviceIdInStatus")
        If sText.Length > 0 And sText <> "ON" Then
            m_bShowDeviceIdInStatus = False
        End If

        'Get the startup window state.
        TestModeToolStripMenuItem.Enabled = True
        m_StartMinimized = True
        sText = objCFG.GetVal("StartMinimized")
        ' Only OFF changes the default.
        If sText = "OFF" Then
            m_StartMinimized = False
        End If

        m_MinimizeOnConnect = False
        sText = objCFG.GetVal("MinimizeOnConnect")
        If sText = "ON" Then
            m_MinimizeOnConnect = True
        End If

        m_PromptForUserName = False
        sText = objCFG.GetVal("PromptForUserName")
        If sText = "ON" Then
            m_PromptForUserName = True
        End If

        'Get the logon window label to set on the logon form.
        m_LogonTitle = ""
        m_LogonTitle = objCFG.GetVal("LogonTitle")

        'Get the app form title to display
        m_AppTitle = ""
        m_AppTitle = objCFG.GetVal("AppTitle")
        If Len(m_AppTitle) > 0 Then
            Me.Text = m_AppTitle
            nIcon.Text = m_AppTitle
        End If

        'From the locally configured FIO Url, read the server config file.
        objFIO = New FIO.FIOService
        ReDim oBuffer(0)

        objFIO.Url = m_FIOURL
        If m_bFIOLocal Then
            iRetVal = objFIO.RLocal(m_CfgServerFile, oBuffer, m_LastError)
        Else
            iRetVal = objFIO.R(m_CfgServerFile, oBuffer, m_LastError)
        End If


        If iRetVal = 0 Then
            bServerConfigRead = True
        Else
            bServerConfigRead = False

            ' Without an FPS URL the server file is required. With one, Init goes on with local
            ' settings only, and m_SubmitDir stays empty.
            If m_FPSURL.Length = 0 Then
                m_LastError = "Error reading config file from server: " & FIOCError(m_LastError)
                Exit Function
            End If
        End If

        If bServerConfigRead Then
            m_ScreenLog.PostMessageToForm("Reading server config file...", lblStatus)

            iRetVal = WriteFile(m_Path & m_CfgLocalSrvFile, oBuffer)
            If (iRetVal <> 0) Then
                Exit Function
            End If

            ' OpenCfgFile clears what the local ini gave, so from here on GetVal sees only the
            ' server file.
            objCFG.OpenCfgFile(m_Path & m_CfgLocalSrvFile)

            sText = objCFG.GetVal("SubmitDir")
            If sText.Length <= 0 Then
                m_LastError = "Please define 'SubmitDir' in server configuration file '" & m_CfgServerFile & "'"
                Exit Function
            End If
            m_SubmitDir = sText

            'Option to change the finger allowed list from the server.
            sText = objCFG.GetVal("FingersAllowed")
            If sText.Length > 0 Then
                m_FingersAllowed = sText
            End If

            sText = objCFG.GetVal("AutoShutoffMinutes")
            If sText.Length > 0 Then
                ' A non-numeric value is ignored, and the current number is kept.
                If IsNumeric(sText) Then
                    m_iAutoShutoffMinutes = CInt(sText)
                End If
            End If

            'Get the startup window state.
            sText = objCFG.GetVal("StartMinimized")
            ' ON and OFF override the local setting; any other value leaves it unchanged.
            If sText = "OFF" Then
                m_StartMinimized = False
            ElseIf sText = "ON" Then
                m_StartMinimized = True
            End If

            sText = objCFG.GetVal("MinimizeOnConnect")
            If sText = "ON" Then
                m_MinimizeOnConnect = True
            ElseIf sText = "OFF" Then
                m_MinimizeOnConnect = False
            End If

            sText = objCFG.GetVal("PromptForUserName")
            If sText = "ON" Then
                m_PromptForUserName = True
            ElseIf sText = "OFF" Then
                m_PromptForUserName = False
            End If

            'Get the logon window label to set on the logon form.
            sText = ""
            sText = objCFG.GetVal("LogonTitle")
            If Len(sText) > 0 Then
                m_LogonTitle = sText
            End If

            'Get the app form title to display
            sText = ""
            sText = objCFG.GetVal("AppTitle")
            If Len(sText) > 0 Then
                m_AppTitle = sText
                Me.Text = m_AppTitle
                nIcon.Text = m_AppTitle
            End If

            'Text separated by comma
            'used to check if a possible hit.
            sText = ""
            sText = objCFG.GetVal("Possible Hit Prompts")
            If Len(sText) > 0 Then
                m_bPossibleHitPrompts = True
                Me.m_sPossibleHitPrompts = sText.Split(",")
                Dim i As Integer
                For i = LBound(m_sPossibleHitPrompts) To UBound(m_sPossibleHitPrompts)
                    ' Spaces around each comma-separated entry are removed before the entries are
                    ' compared with field names.
                    m_sPossibleHitPrompts(i) = Trim(m_sPossibleHitPrompts(i))
                Next
            End If

            sText = ""
            sText = objCFG.GetVal("Possible Hit Values")
            If Len(sText) > 0 Then
                m_bPossibleHitValues = True
                Me.m_sPossibleHitValues = sText.Split(",")
                Dim i As Integer
                For i = LBound(m_sPossibleHitValues) To UBound(m_sPossibleHitValues)
                    m_sPossibleHitValues(i) = Trim(m_sPossibleHitValues(i))
                Next
            End If

            ' Entries pair by index, so the counts must match: prompts "A,B" with values "X" give
            ' 2 against 1, and Init fails. With only one of the two set, no error is raised, but
            ' CheckForMessagesWSQ skips the check because it needs both.
            If ((m_bPossibleHitPrompts And m_bPossibleHitValues) = True) Then
                If Me.m_sPossibleHitPrompts.Length <> Me.m_sPossibleHitValues.Length Then
                    'Server config error
                    m_LastError = "Server configuration error for 'Possible Hit' settings (Prompts/Values)."
                    Exit Function
                End If
            End If

            sText = ""
            sText = objCFG.GetVal("NFIQ Threshold")
            If Len(sText) > 0 And IsNumeric(sText) Then
                m_bNFIQScore = True
                m_iNFIQThreshold = CInt(sText)
            End If

            'adds config option to shut off the bluetooth response to the device.
            sText = ""
            sText = objCFG.GetVal("Send Response to Device")
            If sText = "ON" Then
                m_bResponseToDevice = True
                m_bResponseToDeviceConfigured = True
            ElseIf sText = "OFF" Then
                m_bResponseToDevice = False
                m_bResponseToDeviceConfigured = True
            End If

            sText = ""
            sText = objCFG.GetVal("BlueID Update Version")
            If Len(sText) > 0 And IsNumeric(sText) Then
                m_iBlueIDUpdateVersion = CInt(sText)
            End If

            'Look for the file containing the firmware upgrade on the server
            'and alert the app to the existence of the file.
            If m_iBlueIDUpdateVersion > 0 Then
                'Force overrides the processing until update is accepted...
                m_bBlueIDUpdateVersionForce = False
                sText = ""
                ' UCase is applied first, so on, true and yes are accepted in any case.
                sText = UCase(objCFG.GetVal("BlueID Update Version Force"))
                If sText = "ON" Or sText = "TRUE" Or sText = "YES" Then
                    m_bBlueIDUpdateVersionForce = True
                End If


                m_sBlueIDUpdateVersionServerFile = String.Empty
                sText = ""
                sText = objCFG.GetVal("BlueID Update Version Server File Name")
                If Len(sText) > 0 Then
                    m_sBlueIDUpdateVersionServerFile = sText

                    If m_bFIOLocal Then
                        ' Checks that the update file exists on the server. Either kind of failure
                        ' disables the update rather than failing Init.
                        iRetVal = objFIO.XLocal(m_sBlueIDUpdateVersionServerFile, bUpdateExists, m_LastError)
                    Else
                        iRetVal = objFIO.X(m_sBlueIDUpdateVersionServerFile, bUpdateExists, m_LastError)
                    End If

                    If iRetVal <> 0 Then
                        m_ScreenLog.PostMessageToForm("Error checking for BlueID update file on server: " & m_LastError, lblStatus)
                        m_ScreenLog.PostMessageToForm("Update will not be available; check server configuration.", lblStatus)
                        m_iBlueIDUpdateVersion = -1
                    Else
                        If bUpdateExists = False Then
                            m_ScreenLog.PostMessageToForm("Error checking for BlueID update file on server - file does not exist: " & m_sBlueIDUpdateVersionServerFile, lblStatus)
                            m_ScreenLog.PostMessageToForm("Update will not be available; check server configuration.", lblStatus)
                            m_iBlueIDUpdateVersion = -1
                        Else
                            m_ScreenLog.PostMessageToForm("Server configured with BlueID version " & m_iBlueIDUpdateVersion, lblStatus)
                        End If
                    End If
                End If
            End If

        End If

        ' The window is shown when it should start visible, and also when MinimizeOnConnect is on;
        ' DoMinimizeOnConnect minimizes it once both links are up.
        If m_MinimizeOnConnect Or (m_StartMinimized = False) Then
            If m_bDebug Then m_ScreenLog.PostMessageToForm("Init: Me.WindowState = FormWindowState.Normal", lblStatus)
            Me.Show()
            Me.WindowState = FormWindowState.Normal
            Me.Activate()
            Me.Focus()
        Else
            If m_bDebug Then m_ScreenLog.PostMessageToForm("Init: Me.Hide()", lblStatus)
            Me.Hide()
        End If

        If m_PromptForUserName Then
            mnuLogon.Visible = True
        Else
            mnuLogon.Visible = False
        End If


        'now try and log on the user
        m_SubmitUserName = System.Environment.UserName

        ' The prompt runs only while m_LogonCount is 0. After a refused logon Init fails, and the
        ' retry one second later skips the prompt and completes. Captures then stay blocked until
        ' a logon through mnuLogon succeeds.
        If m_PromptForUserName = True And m_LogonCount = 0 Then
            'First time perhaps to log on.
            m_LogonCount = m_LogonCount + 1
            If m_LogonSuccess = False Then
                ' Uses the form's default instance, so LogonSuccess and UserName are read from
                ' that same instance after Display returns.
                frmLogon.LogonTitle = m_LogonTitle
                frmLogon.FPSURL = m_FPSURL
                frmLogon.Display()

                If frmLogon.LogonSuccess = False Then
                    m_LastError = "Logon was NOT successful."
                    Exit Function
                Else
                    m_LogonSuccess = True
                    m_SubmitUserName = frmLogon.UserName
                    m_ScreenLog.PostMessageToForm("Logon was successful. Welcome '" & m_SubmitUserName & "'.", lblStatus)
                End If
            End If
        End If

        'Use the current config settings from the server to push at next connection.
        m_sReferenceIdsHandled = New List(Of String)
        iRetVal = InitEvolution()
        If iRetVal <> 0 Then
            m_ScreenLog.PostMessageToForm(m_LastError, lblStatus)
            Exit Function
        End If

        ' Marks the server connected even when only local settings were loaded.
        ServerConnected()
        m_ScreenLog.PostMessageToForm("Initialization Completed.", lblStatus)
        ' Device messages start 1 s after Init succeeds.
        TimerDeviceMessage.Interval = 1000
        TimerDeviceMessage.Enabled = True

        Init = 0

        Exit Function

errhandler:
        m_LastError = "Error (" & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
        Exit Function

    End Function

    ''' <summary>
    ''' A missing file, or any error while loading it, keeps the current icon.
    ''' </summary>
    Private Sub LoadNormalIcon()
        On Error Resume Next

        If Len(m_sIconNormalFileName) <= 0 Then
            Exit Sub
        End If
        If System.IO.File.Exists(m_Path & m_sIconNormalFileName) = False Then
            Exit Sub
        End If
        Me.nIcon.Icon = New System.Drawing.Icon(m_Path & m_sIconNormalFileName)
    End Sub

    ''' <summary>
    ''' Needs both icon files; if either is missing, the current icon stays.
    ''' </summary>
    Private Sub LoadWarnIcon()
        On Error Resume Next

        If Len(m_sIconNormalFileName) <= 0 Then
            Exit Sub
        End If

        If Len(m_sIconWarnFileName) <= 0 Then
            Exit Sub
        End If
        If System.IO.File.Exists(m_Path & m_sIconNormalFileName) = False Then
            Exit Sub
        End If
        If System.IO.File.Exists(m_Path & m_sIconWarnFileName) = False Then
            Exit Sub
        End If

        Me.nIcon.Icon = New System.Drawing.Icon(m_Path & m_sIconWarnFileName)
    End Sub

    ''' <summary>
    ''' Replies are checked before new submissions. Errors from either step are posted here, and
    ''' Process itself still returns 0.
    ''' </summary>
    Private Function Process() As Integer
        Dim iRetVal As Integer
        Process = 1

        On Error GoTo errhandler

        ' get any response files
        iRetVal = CheckForMessages()
        If iRetVal <> 0 Then
            m_ScreenLog.PostMessageToForm(m_LastError, lblStatus)
        End If

        ' get any request files
        iRetVal = CheckQueue()
        If iRetVal <> 0 Then
            m_ScreenLog.PostMessageToForm(m_LastError, lblStatus)
        End If

        Process = 0

        Exit Function

errhandler:
        m_LastError = "Error (" & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description

    End Function

    ''' <summary>
    ''' FIO path: handles only the record at index 0. It checks for SubmitDir &amp; MessageId &amp;
    ''' ".TXT", copies it into m_Path, reads RESPONSE and MESSAGE, then deletes both copies. A
    ''' missing file is normal: the record stays and is checked again on the next tick.
    ''' </summary>
    Private Function CheckForMessages() As Integer
        Dim sText As String
        Dim sMessageId As String
        Dim sUniqueId As String
        Dim iRetVal As Integer
        Dim objCFG As CFG.clsCFG
        Dim oBuffer() As Byte
        Dim objFIOC As FIOC.clsFIOC
        Dim sFile As String
        Dim iReplies As Integer
        Dim oMessage As clsMessage
        Dim bFileExists As Boolean
        Dim sResp As String

        CheckForMessages = 1

        On Error GoTo errhandler

        If m_MessageList.Count <= 0 Then
            CheckForMessages = 0
            Exit Function
        End If

        If m_FPSURL.Length > 0 Then
            CheckForMessages = CheckForMessagesWSQ()
            Exit Function
        End If

        With m_MessageList
            iReplies = 0
            oMessage = .GetRecByIndex(iReplies)
            sMessageId = oMessage.MessageId
            ' The reply goes out under the reference id saved with this record.
            m_sSendDeviceReferenceId = oMessage.UniqueId
            objFIOC = New FIOC.clsFIOC
            objFIOC.URL = m_FIOURL
            iRetVal = objFIOC.FileExists(m_SubmitDir & sMessageId & ".TXT", bFileExists)
            If iRetVal <> 0 Then
                'server problem...
                m_LastError = FIOCError(objFIOC.LastError)
                ' ServerDisconnected also pauses submissions for one minute.
                ServerDisconnected()
                Exit Function
            Else
                ServerConnected()
                m_ServerConnectFailureCount = 0
            End If
            If bFileExists = False Then
                CheckForMessages = 0
                Exit Function
            End If

            ReDim oBuffer(0)
            iRetVal = objFIOC.ReadFile(m_SubmitDir & sMessageId & ".TXT", oBuffer)
            If iRetVal <> 0 Then
                m_LastError = FIOCError(objFIOC.LastError)
                CheckForMessages = 1
                Exit Function
            End If

            iRetVal = WriteFile(m_Path & sMessageId & ".TXT", oBuffer)
            If (iRetVal <> 0) Then
                Exit Function
            End If

            objCFG = New CFG.clsCFG
            ' The reply is a Key=Value file, read with the same parser as the ini files.
            objCFG.OpenCfgFile(m_Path & sMessageId & ".TXT")

            ' A RESPONSE of HIT, NOHIT or ERROR sets a reply flag. Any other value sets none, so
            ' the device gets no reply for this capture, although the record is still removed.
            sResp = objCFG.GetVal("RESPONSE")
            If sResp = "HIT" Then
                m_bSendHitToDevice = True
            ElseIf sResp = "NOHIT" Then
                m_bSendNoHitToDevice = True
            ElseIf sResp = "ERROR" Then
                m_bSendErrorToDevice = True
                ' Empty text makes the device reply "Unknown Error".
                m_sSendErrorToDeviceStr = String.Empty
            End If

            SetTimerForDeviceMessages()

            sResp = objCFG.GetVal("MESSAGE")
            If sResp.Length > 0 Then
                m_ScreenLog.PostMessageToForm(sResp, lblStatus)
            End If

            System.IO.File.Delete(m_Path & sMessageId & ".TXT")

            'We read the file into memory, delete it from the server
            'process the message from the memory file.
            .RemoveRec(sMessageId)
            oMessage = Nothing

            ' The record is already gone from the list, so a failed server delete is reported but
            ' the reply is not handled twice.
            iRetVal = objFIOC.DeleteFile(m_SubmitDir & sMessageId & ".TXT")
            If iRetVal <> 0 Then
                m_LastError = FIOCError(objFIOC.LastError)
                CheckForMessages = 1
                Exit Function
            End If

        End With

        CheckForMessages = 0
        Exit Function

errhandler:
        m_LastError = "CheckForMessages - ERROR: " & Err.Description
    End Function

    ''' <summary>
    ''' Returns 0 whenever the call completes, even with bSuccess False; only an exception gives 1.
    ''' </summary>
    Private Function GetHitImage(ByVal sMessageId As String, ByVal iHitId As Integer, ByRef oImage As Byte(),
                                 ByRef bSuccess As Boolean, ByRef sErrorStr As String) As Integer
        GetHitImage = 1
        On Error GoTo errhandler
        Dim fpsService As New FPS.FPS
        fpsService.Url = m_FPSURL
        fpsService.SearchResultThumbnailReturn(sMessageId, iHitId, oImage, bSuccess, sErrorStr)
        GetHitImage = 0
        Exit Function

errhandler:
        m_LastError = "Error (GetHitImage): " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' FPS path: polls the search of the record at index 0. While the search is pending, the record
    ''' stays and is polled again on the next tick. When it is done, the hits are counted and sorted
    ''' into HIT or POSSIBLE HIT, hit 1's thumbnail is fetched, the reply is flagged and the record
    ''' is removed. Any exception is treated as the server being unreachable.
    ''' </summary>
    Private Function CheckForMessagesWSQ() As Integer
        Dim bMore As Boolean
        Dim iNumHits As Integer
        Dim iRetVal As Integer
        Dim i As Integer
        Dim iNumPossible As Integer
        Dim bSuccess As Boolean
        Dim sErrStr As String
        Dim sMessageId As String
        Dim fpsService As FPS.FPS
        Dim sFieldNames() As String
        Dim sFieldValues() As String
        Dim iFieldCount As Integer
        Dim k As Integer
        Dim l As Integer

        CheckForMessagesWSQ = 1

        On Error GoTo errhandler

        m_ImageFound = False

        If m_MessageList.Count <= 0 Then
            CheckForMessagesWSQ = 0
            Exit Function
        End If

        With m_MessageList
            Dim oMessage As clsMessage
            Dim iReplies As Integer
            iReplies = 0

            oMessage = .GetRecByIndex(iReplies)
            sMessageId = oMessage.MessageId
            m_sSendDeviceReferenceId = oMessage.UniqueId

            sFieldNames = Nothing
            sFieldValues = Nothing
            iFieldCount = 0
            iNumPossible = 0
            iRetVal = 0
            i = 0
            k = 0
            l = 0

            'Request the search results from the server
            fpsService = New FPS.FPS
            fpsService.Url = m_FPSURL
            fpsService.SearchResults(sMessageId, bMore, iNumHits, bSuccess, sErrStr)
            ' Any answer from the service counts as the server being reachable, whatever bSuccess
            ' says.
            ServerConnected()
            If bSuccess = False Then
                m_LastError = "SearchResults Error: " & sErrStr
                m_ScreenLog.PostMessageToForm(m_LastError, lblStatus)
                ' A failed search is dropped, and its error text becomes the device's reply.
                .RemoveRec(sMessageId)
                'Send a message back to the device.
                m_bSendErrorToDevice = True
                m_sSendErrorToDeviceStr = m_LastError
                SetTimerForDeviceMessages()
                Return 0
            End If
            If bMore Then
                Return 0
            End If

            If iNumHits = 0 Then
                m_bSendNoHitToDevice = True
                m_ScreenLog.PostMessageToForm("NO HIT", lblStatus)
            Else
                If m_bDebug Then m_ScreenLog.PostMessageToForm("Search Results :: NumHits = " & iNumHits.ToString, lblStatus)

                iNumPossible = 0

                If m_bPossibleHitPrompts And m_bPossibleHitValues Then
                    'CHECK HITS FOR POSSIBLE HIT!

                    'Get field/values for hit.
                    'Parse through these for matching possible hit conditions.
                    'Can determine if flagging the hit as possible or hit.
                    For i = 0 To iNumHits - 1
                        sFieldNames = Nothing
                        sFieldValues = Nothing
                        If m_bDebug Then m_ScreenLog.PostMessageToForm("Check Hit # " & (i + 1).ToString, lblStatus)
                        ' Hit numbers sent to the service run from 1 to iNumHits.
                        fpsService.SearchResultDataReturn(sMessageId, i + 1, sFieldNames, sFieldValues, iFieldCount, bSuccess, sErrStr)
                        If bSuccess = False Then
                            m_LastError = "SearchResultDataReturn Error: " & sErrStr
                            m_ScreenLog.PostMessageToForm(m_LastError, lblStatus)
                            .RemoveRec(sMessageId)
                            'Send a message back to the device.
                            m_bSendErrorToDevice = True
                            m_sSendErrorToDeviceStr = m_LastError
                            SetTimerForDeviceMessages()
                            Return 0
                        End If

                        ' Field names are compared without colons and ignoring case. Values also
                        ' ignore case but keep any colons, so "Status:" matches a prompt "Status",
                        ' while a value must match as written.
                        For k = 0 To iFieldCount - 1
                            For l = LBound(m_sPossibleHitPrompts) To UBound(m_sPossibleHitPrompts)
                                If sFieldNames(k).Replace(":", "").Equals(m_sPossibleHitPrompts(l).Replace(":", ""), StringComparison.InvariantCultureIgnoreCase) AndAlso
                                    sFieldValues(k).Equals(m_sPossibleHitValues(l), StringComparison.InvariantCultureIgnoreCase) Then
                                    iNumPossible = iNumPossible + 1
                                    ' A matching pair ends the search for this field.
                                    Exit For
                                End If
                            Next
                            'A hit counts once, however many of its fields match.
                            If l <= UBound(m_sPossibleHitPrompts) Then Exit For
                        Next

                    Next

                End If


                'Get the first image of the hit.
                iRetVal = GetHitImage(sMessageId, 1, m_Image, bSuccess, sErrStr)
                If (iRetVal = 0) And (bSuccess = True) Then
                    If (Not (m_Image Is Nothing)) Then
                        ' UBound above 1 means at least three bytes.
                        If (UBound(m_Image) > 1) Then
                            m_ImageFound = True
                        End If
                    End If
                End If

                ' POSSIBLE HIT is reported only when every hit matched a pair: 3 hits with 2
                ' matching gives HIT, and 3 of 3 gives POSSIBLE HIT. Without both lists
                ' iNumPossible stays 0, so any hit is a HIT.
                If iNumPossible >= iNumHits Then
                    m_bSendPossibleHitToDevice = True
                    m_ScreenLog.PostMessageToForm("POSSIBLE HIT", lblStatus)
                Else
                    m_bSendHitToDevice = True
                    m_ScreenLog.PostMessageToForm("HIT", lblStatus)
                End If

            End If

            SetTimerForDeviceMessages()
            .RemoveRec(sMessageId)

            CheckForMessagesWSQ = 0
            Exit Function
        End With

        Exit Function

errhandler:
        m_LastError = "CheckForMessagesWSQ - ERROR: " & Err.Description
        ServerDisconnected()
        CheckForMessagesWSQ = 1
    End Function

    ''' <summary>
    ''' Drops any existing device object and sleeps one second on the calling thread before creating
    ''' and starting a new one.
    ''' </summary>
    Private Function InitEvolution() As Integer
        Dim iRetVal As Integer
        InitEvolution = 1
        On Error GoTo errhandler

        If Not (m_oMUGEvolution Is Nothing) Then
            m_oMUGEvolution = Nothing
            Thread.Sleep(1000)
        End If

        m_ScreenLog.PostMessageToForm("Waiting for bluetooth connection", lblStatus)
        m_oMUGEvolution = New MUGEvolution.clsMUGEvolution
        If (m_bDebug) Then
            m_oMUGEvolution.Debug = True
        End If

        ' The path is set before listening starts.
        m_oMUGEvolution.SetPath(m_Path)

        m_oMUGEvolution.StartListening()
        InitEvolution = 0

        Exit Function

errhandler:
        m_LastError = "Error (" & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
        Exit Function

    End Function

    ''' <summary>
    ''' FileMode.Create replaces an existing file, but the directory must already exist. It writes
    ''' UBound - LBound + 1 bytes, so an array from ReDim(0) writes one zero byte, while Nothing
    ''' fails in UBound and returns 1.
    ''' </summary>
    Private Function WriteFile(ByRef FileName As String, ByRef FileData() As Byte) As Integer
        Dim FileStrm As FileStream
        WriteFile = 1
        On Error GoTo errhandler

        FileStrm = System.IO.File.Open(FileName, FileMode.Create, FileAccess.Write)

        FileStrm.Write(FileData, 0, (UBound(FileData) - LBound(FileData)) + 1)
        FileStrm.Close()

        Return 0
errhandler:
        m_LastError = "Unable to write '" & FileName & "' ERROR: " & Err.Description
        If Not FileStrm Is Nothing Then FileStrm.Close()
        Exit Function

    End Function

    ''' <summary>
    ''' The string is written as UTF-8 through the byte overload, whose error text then stands in
    ''' m_LastError.
    ''' </summary>
    Private Function WriteFile(ByVal sFileName As String, ByRef sFileContents As String) As Integer
        Dim oBuffer() As Byte
        WriteFile = 1
        On Error GoTo errhandler

        oBuffer = Encoding.UTF8.GetBytes(sFileContents)

        Return WriteFile(sFileName, oBuffer)

errhandler:
        m_LastError = "Unable to write '" & sFileName & "' (*) ERROR: " & Err.Description
        Exit Function

    End Function
    ''' <summary>
    ''' Builds a name such as
    ''' "MAC&lt;machine&gt;.USR&lt;user&gt;.SNN&lt;serial&gt;.UNQ&lt;reference&gt;.DTT&lt;yyyyMMddHHmmss&gt;".
    ''' Every part except the machine name goes through GetFileNamePart, and the timestamp only
    ''' resolves to the second.
    ''' </summary>
    Private Function GetSendPrefix(ByVal sUniqueId As String) As String
        Return "MAC" & System.Environment.MachineName & ".USR" & GetFileNamePart(m_SubmitUserName) & ".SNN" & GetFileNamePart(m_SerialNumber) & ".UNQ" & GetFileNamePart(sUniqueId) & ".DTT" & Format(Now, "yyyyMMddHHmmss")
    End Function

    ''' <summary>
    ''' Replaces each character that is not allowed in a file name with "_", so "a\b" becomes "a_b";
    ''' Nothing becomes "".
    ''' </summary>
    Private Function GetFileNamePart(ByVal sText As String) As String
        If sText Is Nothing Then
            Return String.Empty
        End If
        For Each c As Char In System.IO.Path.GetInvalidFileNameChars()
            sText = sText.Replace(c, "_"c)
        Next
        Return sText
    End Function

    ''' <summary>
    ''' Uploads through clsFIOC's WriteFile to the FIO server under FileName; FIOCError tidies its
    ''' error text.
    ''' </summary>
    Private Function SendFile(ByRef FileName As String, ByRef FileData() As Byte) As Integer
        Dim objFIO As FIOC.clsFIOC
        Dim iRetVal As Short

        SendFile = 1

        On Error GoTo errhandler


        objFIO = New FIOC.clsFIOC
        objFIO.URL = m_FIOURL
        iRetVal = objFIO.WriteFile(FileName, FileData)
        If iRetVal <> 0 Then
            m_LastError = FIOCError(objFIO.LastError)
            Exit Function
        End If

        Return 0

errhandler:
        m_LastError = "Unable to send '" & FileName & "' ERROR: " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' The three files are updated in turn, and the chain stops at the first failure.
    ''' </summary>
    Private Function PutBCCNDeviceInHTA(ByRef SerialNumber As String) As Integer
        Dim iRetVal As Integer

        PutBCCNDeviceInHTA = 1

        iRetVal = PutBCCNDeviceInWBC(SerialNumber)
        If iRetVal = 0 Then
            iRetVal = PutBCCNDeviceInWFL(SerialNumber)
            If iRetVal = 0 Then
                iRetVal = PutBCCNDeviceInWFLURL(SerialNumber)
                If iRetVal = 0 Then
                    PutBCCNDeviceInHTA = 0
                End If
            End If
        End If

        Exit Function

    End Function

    Private Function PutBCCNDeviceInWBC(ByRef SerialNumber As Object) As Integer
        Return PutBCCNDeviceInHTALl(SerialNumber, "FPCaptureWBC.hta", "FingerLookupWBCStart.aspx")

    End Function

    Private Function PutBCCNDeviceInWFL(ByRef SerialNumber As Object) As Integer
        Return PutBCCNDeviceInHTALl(SerialNumber, "FPCaptureWFLBC.hta", "FingerLookupWFL.aspx")

    End Function

    Private Function PutBCCNDeviceInWFLURL(ByRef SerialNumber As Object) As Integer
        Return PutBCCNDeviceInURLLl(SerialNumber, "FPCaptureWFLBC.url", "FingerLookupWFL.aspx")

    End Function


    ''' <summary>
    ''' In m_Path &amp; HTAFileName, replaces the text after each "&lt;ASPXFile&gt;?Device=", up to
    ''' the next double quote, with the escaped serial. For example, ?Device=OLD" with serial "A B"
    ''' becomes ?Device=A%20B". A missing file counts as success, and nothing is written when no
    ''' occurrence is followed by a quote.
    ''' </summary>
    Private Function PutBCCNDeviceInHTALl(ByRef SerialNumber As String, ByRef HTAFileName As String, ByRef ASPXFile As String) As Integer
        Dim strSave As String

        Dim FileStrm As FileStream
        Dim str1 As String, str2 As String
        Dim StartPos As Integer, FirstPos As Integer, NextPos As Integer
        Dim Save As Boolean
        Dim sFileName As String

        PutBCCNDeviceInHTALl = 1

        On Error GoTo errhandler

        sFileName = m_Path & HTAFileName

        If System.IO.File.Exists(sFileName) = False Then
            Return 0
        End If

        ' The reader's Using block closes this stream, so the file is free before StreamWriter
        ' reopens it.
        FileStrm = New FileStream(sFileName, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
        Using streader As New StreamReader(FileStrm)
            strSave = streader.ReadToEnd()
        End Using

        str1 = ASPXFile & "?Device="
        str2 = ""
        Save = False

        StartPos = 1
        ' Text comparison, so the page name matches in any case.
        FirstPos = InStr(StartPos, strSave, str1, CompareMethod.Text)
        Do While FirstPos > 0
            NextPos = InStr(FirstPos + str1.Length, strSave, """")
            If NextPos > 0 Then
                Save = True
                str2 = str2 & Mid(strSave, StartPos, FirstPos + str1.Length - StartPos)
                str2 = str2 & Uri.EscapeDataString(SerialNumber)
                ' Resuming at the quote keeps it in the output.
                StartPos = NextPos
                FirstPos = InStr(StartPos, strSave, str1, CompareMethod.Text)
            Else
                FirstPos = 0
            End If
        Loop
        If Save Then
            str2 = str2 & Mid(strSave, StartPos)
            Using sw As New StreamWriter(sFileName)
                sw.Write(str2)
                sw.Flush()
                sw.Close()
            End Using
        End If

        Return 0

errhandler:
        m_LastError = "PUTBCCNDeviceInHTALl failed. " & Err.Description
        Exit Function

    End Function

    ''' <summary>
    ''' Like the HTA version, but for the first occurrence only. The text up to "?Device=" is kept
    ''' and the escaped serial appended; nothing after it is written back.
    ''' </summary>
    Private Function PutBCCNDeviceInURLLl(ByRef SerialNumber As String, ByRef URLFileName As String, ByRef ASPXFile As String) As Integer
        Dim strSave As String
        Dim FileStrm As FileStream
        Dim str1 As String, str2 As String
        Dim FirstPos As Integer
        Dim Save As Boolean
        Dim sFileName As String

        PutBCCNDeviceInURLLl = 1
        On Error GoTo errhandler

        sFileName = m_Path & URLFileName

        If System.IO.File.Exists(sFileName) = False Then
            Return 0
        End If

        FileStrm = New FileStream(sFileName, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
        Using streader As New StreamReader(FileStrm)
            strSave = streader.ReadToEnd()
        End Using

        str1 = ASPXFile & "?Device="
        str2 = ""
        Save = False

        FirstPos = InStr(1, strSave, str1, CompareMethod.Text)
        If FirstPos > 0 Then
            str2 = Mid(strSave, 1, FirstPos + Len(str1) - 1) & Uri.EscapeDataString(SerialNumber)
            Save = True
        End If
        If Save Then
            Using sw As New StreamWriter(sFileName)
                sw.Write(str2)
                sw.Flush()
                sw.Close()
            End Using
        End If

        Return 0

errhandler:
        m_LastError = "PUTBCCNDeviceInURLLl failed. " & Err.Description
        Exit Function

    End Function

    ''' <summary>
    ''' Minimizing hides the form, leaving only the tray icon.
    ''' </summary>
    Private Sub frmMUGEvolutionApp_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        If Me.WindowState = FormWindowState.Minimized Then
            Me.Hide()
        End If
    End Sub

    Private Sub ShowToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowToolStripMenuItem.Click
        If Me.WindowState = FormWindowState.Minimized Then
            Me.Show()
            Me.WindowState = FormWindowState.Normal
        End If

        Me.Activate()
        Me.Focus()
    End Sub

    Private Sub nIcon_MouseClick(sender As Object, e As MouseEventArgs) Handles nIcon.MouseClick
        If e.Button = MouseButtons.Right Then

        Else
            Return
        End If
        ' On a right click, shows the tray menu 30 pixels above the cursor.
        Me.cmsMenu.Show(Cursor.Position.X, Cursor.Position.Y - 30)
    End Sub

    Private Sub nIcon_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles nIcon.MouseDoubleClick
        If Me.WindowState = FormWindowState.Minimized Then
            Me.Show()
            Me.WindowState = FormWindowState.Normal
        End If

        Me.Activate()
        Me.Focus()
    End Sub

    ''' <summary>
    ''' Minimizes once per run, when MinimizeOnConnect is on and both status labels read connected.
    ''' It is called from both the Bluetooth and the server connect paths, so whichever comes second
    ''' triggers it.
    ''' </summary>
    Private Sub DoMinimizeOnConnect()
        If (m_MinimizeOnConnect = False) Then
            Exit Sub
        End If
        If m_MinimizeOnConnectDone Then
            Exit Sub
        End If
        If (ttsEvolutionStatus.Text = "Evolution: Connected") Then
            If (ttsServerStatus.Text = "Server: Connected") Then
                Me.WindowState = FormWindowState.Minimized
                m_MinimizeOnConnectDone = True
            End If
        End If
    End Sub

    Private Sub BlueToothConnected()
        ttsEvolutionStatus.Text = "Evolution: Connected"
        DoMinimizeOnConnect()
    End Sub

    Private Sub BlueToothDisconnected()
        ttsEvolutionStatus.Text = "Evolution: Disconnected"
    End Sub

    ''' <summary>
    ''' Resets the failure count so that the next lost connection alerts again.
    ''' </summary>
    Private Sub ServerConnected()
        m_ServerConnectFailureCount = 0
        LoadNormalIcon()
        ttsServerStatus.Text = "Server: Connected"
        DoMinimizeOnConnect()
    End Sub

    ''' <summary>
    ''' Only the first failure after a success shows the balloon, sets the warning icon and starts a
    ''' one-minute pause. Later failures do not extend the pause, since only ServerConnected resets
    ''' the count.
    ''' </summary>
    Private Sub ServerDisconnected()
        If m_ServerConnectFailureCount = 0 Then
            LoadWarnIcon()
            nIcon.ShowBalloonTip(3000, Me.Text, "Unable to connect to server", ToolTipIcon.Error)
            m_ServerConnectFailureCount = 1
            ttsServerStatus.Text = "Server: Disconnected"
            m_Paused = True
            m_PausedEnd = DateAdd(DateInterval.Minute, 1, Now())
        End If
    End Sub

    Private Sub TestModeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TestModeToolStripMenuItem.Click
        If TestModeToolStripMenuItem.Checked = False Then
            m_TestMode = True
            TestModeToolStripMenuItem.Checked = True
        Else
            m_TestMode = False
            TestModeToolStripMenuItem.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Uses the server's update when one is offered and it is either flagged for this device or the
    ''' device's version is unknown; otherwise the user picks a file.
    ''' </summary>
    Private Sub UpdateEvolutionFirmwareToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles UpdateEvolutionFirmwareToolStripMenuItem.Click
        Dim sError As String = String.Empty
        Dim oFile() As Byte = Nothing
        Dim iRetVal As Integer
        Dim sFileName As String
        Dim sFileNameLocal As String
        Dim oFileDialogApp As OpenFileDialog
        Dim objFIO As FIO.FIOService
        On Error GoTo errhandler

        sFileName = String.Empty
        iRetVal = 0

        sFileName = String.Empty

        'If the online update version is available, go with the downloaded version.
        If (m_iBlueIDUpdateVersion > 0 And m_bSendBlueIDUpdateToEvolution) Or ((m_iBlueIDUpdateVersion > 0) And (m_iBlueIDVersion = -1)) Then
            objFIO = New FIO.FIOService
            objFIO.Url = m_FIOURL
            ReDim oFile(0)
            m_ScreenLog.PostMessageToForm("Reading update file on server ...", lblStatus)
            If m_bFIOLocal Then
                iRetVal = objFIO.RLocal(m_sBlueIDUpdateVersionServerFile, oFile, m_LastError)
            Else
                iRetVal = objFIO.R(m_sBlueIDUpdateVersionServerFile, oFile, m_LastError)
            End If

            If iRetVal <> 0 Then
                m_ScreenLog.PostMessageToForm("Error reading for update file on server: " & m_LastError, lblStatus)
                m_ScreenLog.PostMessageToForm("Update will not be available; check server configuration.", lblStatus)
                MsgBox("Update error: " & m_LastError, , Me.Text)
                ' A read failure disables the server update for the rest of the run.
                m_iBlueIDUpdateVersion = -1
                m_bSendBlueIDUpdateToEvolution = False
                Exit Sub
            Else
                iRetVal = WriteFile(m_Path & m_sBlueIDUpdateVersionLocalFile, oFile)
                If (iRetVal <> 0) Then
                    MsgBox(m_LastError, , Me.Text)
                    Exit Sub
                End If
                sFileName = m_Path & m_sBlueIDUpdateVersionLocalFile
            End If
        Else
            'just give user raw control to load in a custom file on the fly

            oFileDialogApp = New OpenFileDialog()
            oFileDialogApp.Title = "Evolution Firmware Upgrade"
            oFileDialogApp.InitialDirectory = m_Path
            oFileDialogApp.Filter = "APK files (*.apk)|*.apk|All files (*.*)|*.*"
            oFileDialogApp.FilterIndex = 1
            oFileDialogApp.RestoreDirectory = True
            If (oFileDialogApp.ShowDialog() = Windows.Forms.DialogResult.OK) Then
                sFileName = oFileDialogApp.FileName
            End If
        End If

        ' Not binds before And, so this needs a non-empty name of a file that exists.
        If Not (String.IsNullOrEmpty(sFileName)) And System.IO.File.Exists(sFileName) Then
            If MsgBox("Are you ready to proceed with the Evolution firmware upgrade?  You must manually accept and install the file on the Evolution device.", MsgBoxStyle.YesNo, "Evolution Firmware Upgrade") = MsgBoxResult.Yes Then
                m_ScreenLog.PostMessageToForm("Sending firmware update to device", lblStatus)
                ' Lets the status line paint before the send, which runs on this thread.
                Application.DoEvents()
                iRetVal = m_oMUGEvolution.SendFirmwareUpdateFile(sFileName)
                If iRetVal <> 0 Then
                    Me.AddLastPrintsStatus("Send error: " & m_oMUGEvolution.LastError())
                    MsgBox("Firmware upgrade error: " & m_oMUGEvolution.LastError(), , Me.Text)
                    Exit Sub
                Else
                    ' Clears the pending update. PrintsCompleteLl sets it again on the next
                    ' capture if the device's version is still unknown.
                    m_bSendBlueIDUpdateToEvolution = False
                End If
            Else
                Return
            End If
        End If
        Exit Sub

errhandler:
        m_LastError = "Error (" & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & "." & System.Reflection.MethodInfo.GetCurrentMethod.Name & "): " & Err.Number & " - " & Err.Description
        MsgBox(m_LastError, , Me.Text)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Resets the display state before a new capture; with the fingers at -1, TimerProcess does not
    ''' relabel.
    ''' </summary>
    Private Sub ClearLastFP()
        On Error Resume Next

        m_FP1File = ""
        m_FP2File = ""

        pbFP1.Image = Nothing
        pbFP2.Image = Nothing

        lblFP1.Text = ""
        lblFP2.Text = ""

        m_FP1Finger = -1
        m_FP2Finger = -1
    End Sub

    ''' <summary>
    ''' Errors while loading the pictures are ignored.
    ''' </summary>
    Private Sub ShowLastFP()
        On Error Resume Next

        If Len(m_FP1File) > 0 Then
            If System.IO.File.Exists(m_FP1File) Then
                pbFP1.Load(m_FP1File)
            End If
        End If

        If Len(m_FP2File) > 0 Then
            If System.IO.File.Exists(m_FP2File) Then
                pbFP2.Load(m_FP2File)
            End If
        End If

    End Sub

    ''' <summary>
    ''' A zero-length file gives a one-element zero array from ReDim(0), not an empty one.
    ''' </summary>
    Private Function ReadFile(ByRef FileName As String, ByRef FileData() As Byte) As Integer
        Dim FileStrm As FileStream
        ReadFile = 1
        On Error GoTo errhandler

        FileStrm = System.IO.File.Open(FileName, FileMode.Open, FileAccess.Read, FileShare.Read)
        If FileStrm.Length <= 0 Then
            ReDim FileData(FileStrm.Length)
        Else
            ReDim FileData(FileStrm.Length - 1)
        End If
        FileStrm.Read(FileData, 0, FileStrm.Length)
        FileStrm.Close()

        ReadFile = 0
        Exit Function

errhandler:
        m_LastError = "Unable to read '" & FileName & "' ERROR: " & Err.Description
        If Not FileStrm Is Nothing Then FileStrm.Close()
        Exit Function

    End Function

    ''' <summary>
    ''' Reads the whole file as text, using StreamReader's default encoding detection.
    ''' </summary>
    Private Function ReadFile(ByVal sFileName As String, ByRef sFileContents As String) As Integer
        Dim streader As StreamReader
        ReadFile = 1
        On Error GoTo errhandler

        streader = New StreamReader(sFileName)
        sFileContents = streader.ReadToEnd()
        streader.Close()

        Return 0

errhandler:
        m_LastError = "Unable to read '" & sFileName & "' (*) ERROR: " & Err.Description
        If Not streader Is Nothing Then streader.Close()
        Exit Function

    End Function

    ''' <summary>
    ''' FIO path: sends every queued .BMP first, then each .REQ, deleting each file once it is sent
    ''' and listing a record per request for CheckForMessages. A failed upload stops the pass and
    ''' marks the server disconnected. A file that cannot be deleted pauses submissions for five
    ''' minutes.
    ''' </summary>
    Private Function CheckQueue() As Integer
        Dim sFiles() As String
        Dim i As Integer
        Dim bFileExists As Boolean
        Dim oBuffer() As Byte
        Dim objFIOC As FIOC.clsFIOC
        Dim iRetVal As Integer
        Dim sText As String
        Dim lReferenceId As Long
        Dim sSerialNumber As String
        Dim objFileInfo As FileInfo
        Dim sMessageId As String
        Dim sResponseFile As String
        Dim sPrefix As String
        Dim sBMPFile As String
        Dim sReferenceId As String

        CheckQueue = 1

        On Error GoTo errhandler

        If IsPaused() Then
            CheckQueue = 0
            Exit Function
        End If

        If Not (System.IO.Directory.Exists(m_Path & "queue")) Then
            System.IO.Directory.CreateDirectory(m_Path & "queue")
        End If

        sFiles = System.IO.Directory.GetFiles(m_Path & "queue")
        If sFiles.Length <= 0 Then
            CheckQueue = 0
            Exit Function
        End If


        If m_FPSURL.Length > 0 Then
            CheckQueue = CheckQueueWSQ()
            Exit Function
        End If

        ' All prints go out before any request, so the server already holds a capture's prints
        ' when its request arrives.
        For i = LBound(sFiles) To UBound(sFiles)
            objFileInfo = Nothing
            objFileInfo = New FileInfo(sFiles(i))
            If objFileInfo.Extension = ".BMP" Then
                iRetVal = ReadFile(sFiles(i), oBuffer)
                If iRetVal <> 0 Then
                    Exit Function
                End If
                ' Uploaded under the same name into the submit directory.
                iRetVal = SendFile(m_SubmitDir & objFileInfo.Name, oBuffer)
                If iRetVal <> 0 Then
                    ServerDisconnected()
                    Exit Function
                Else
                    ServerConnected()
                    ' A file left in the queue would be sent again on the next tick; when it
                    ' cannot be cleared, submissions pause for five minutes instead.
                    On Error Resume Next
                    System.IO.File.SetAttributes(sFiles(i), FileAttributes.Normal)
                    If Err.Number <> 0 Then
                        m_LastError = "Pausing. Unable to set attributes on a file '" & objFileInfo.Name & "' in the queue directory. " & Err.Description
                        m_Paused = True
                        'Stop sending submits for 5 minutes...
                        m_PausedEnd = DateAdd(DateInterval.Minute, 5, Now())
                        Exit Function
                    End If
                    On Error GoTo errhandler

                    On Error Resume Next
                    System.IO.File.Delete(sFiles(i))
                    If Err.Number <> 0 Then
                        m_LastError = "Pausing. Unable to delete a file '" & objFileInfo.Name & "' in the queue directory. " & Err.Description
                        m_Paused = True
                        'Stop sending submits for 5 minutes...
                        m_PausedEnd = DateAdd(DateInterval.Minute, 5, Now())
                        Exit Function
                    End If
                    On Error GoTo errhandler
                End If
            End If
        Next


        For i = LBound(sFiles) To UBound(sFiles)
            objFileInfo = Nothing
            objFileInfo = New FileInfo(sFiles(i))
            'must send the requested print and the request ...
            If objFileInfo.Extension = ".REQ" Then
                ' The request is read twice: as bytes to upload and as text for the id.
                iRetVal = ReadFile(sFiles(i), oBuffer)
                If iRetVal <> 0 Then
                    Exit Function
                End If

                iRetVal = ReadFile(sFiles(i), sReferenceId)
                If iRetVal <> 0 Then
                    Exit Function
                End If

                ' A non-numeric id raises here. The handler returns 1 and the file stays, so it is
                ' tried again on each tick.
                lReferenceId = CLng(sReferenceId)

                iRetVal = SendFile(m_SubmitDir & objFileInfo.Name, oBuffer)
                If iRetVal <> 0 Then
                    ServerDisconnected()
                    Exit Function
                Else
                    ServerConnected()

                    On Error Resume Next
                    System.IO.File.SetAttributes(sFiles(i), FileAttributes.Normal)
                    If Err.Number <> 0 Then
                        m_LastError = "Pausing. Unable to set attributes on a file '" & objFileInfo.Name & "' in the queue directory. " & Err.Description
                        m_Paused = True
                        'Stop sending submits for 5 minutes...
                        m_PausedEnd = DateAdd(DateInterval.Minute, 5, Now())
                        Exit Function
                    End If
                    On Error GoTo errhandler

                    On Error Resume Next
                    System.IO.File.Delete(sFiles(i))
                    If Err.Number <> 0 Then
                        m_LastError = "Pausing. Unable to delete a file '" & objFileInfo.Name & "' in the queue directory. " & Err.Description
                        m_Paused = True
                        'Stop sending submits for 5 minutes...
                        m_PausedEnd = DateAdd(DateInterval.Minute, 5, Now())
                        Exit Function
                    End If
                    On Error GoTo errhandler

                    Dim oMessage As clsMessage
                    oMessage = New clsMessage
                    ' Drops the four-character extension: "X.REQ" gives "X", and CheckForMessages
                    ' then looks for SubmitDir & "X.TXT".
                    sMessageId = Mid(objFileInfo.Name, 1, Len(objFileInfo.Name) - 4)
                    oMessage.MessageId = sMessageId
                    oMessage.UniqueId = CStr(lReferenceId)
                    m_MessageList.AddRec(oMessage)
                End If
            End If
        Next

        m_ScreenLog.PostMessageToForm("Prints Sent.", lblStatus)
        CheckQueue = 0
        Exit Function

errhandler:
        m_LastError = "CheckQueue failed. " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' FPS path: submits one request per call. It finds a .RQW and picks the main and judge prints
    ''' from that capture's WSQ files, in the order RIGHTINDEX, RIGHTMIDDLE, LEFTINDEX, LEFTMIDDLE,
    ''' RIGHTTHUMB, LEFTTHUMB. It sends them with SearchWSQ, then deletes the request and the used
    ''' WSQ and BMP files and lists a record for CheckForMessagesWSQ. Prints beyond the first two
    ''' found stay in the queue.
    ''' </summary>
    Private Function CheckQueueWSQ() As Integer
        Dim sFiles() As String
        Dim i As Integer
        Dim iRetVal As Integer
        Dim objFileInfo As FileInfo

        Dim sFile As String
        Dim sResponse As String
        Dim sMessageId As String
        Dim bSuccess As Boolean
        Dim sRetStr As String
        Dim sFileBase As String
        Dim bFileFound As Boolean

        CheckQueueWSQ = 1

        On Error GoTo errhandler

        If IsPaused() Then
            CheckQueueWSQ = 0
            Exit Function
        End If

        ' Waits until a capture has supplied a serial.
        If m_SerialNumber.Length <= 0 Then
            CheckQueueWSQ = 0
            Exit Function
        End If

        If m_PromptForUserName = True And m_LogonSuccess = False Then
            CheckQueueWSQ = 0
            Exit Function
        End If

        sFiles = System.IO.Directory.GetFiles(m_Path & "queue")
        If sFiles.Length <= 0 Then
            CheckQueueWSQ = 0
            Exit Function
        End If

        Dim sDeviceISOFile As String = ""
        Dim iDeviceISOFinger As Integer = 0
        Dim oDeviceISO() As Byte
        Dim sDeviceISOFileJudgement As String = ""
        Dim iDeviceJudgementFinger As Integer = 0
        Dim oDeviceISOJudgement() As Byte
        Dim sReferenceId As String = String.Empty

        ' When no judge is found, a one-byte zero array and finger 0 are sent.
        ReDim oDeviceISO(0)
        ReDim oDeviceISOJudgement(0)

        ' The scan stops at the first .RQW it meets; Directory.GetFiles gives no guaranteed order.
        i = LBound(sFiles)
        bFileFound = False

        'Find the request to send to the web service
        While (i <= UBound(sFiles)) And (bFileFound = False)
            objFileInfo = Nothing
            objFileInfo = New FileInfo(sFiles(i))
            If objFileInfo.Extension = ".RQW" Then
                'found the request file to process.
                iRetVal = ReadFile(sFiles(i), sReferenceId)
                If iRetVal <> 0 Then
                    Exit Function
                End If
                bFileFound = True
                sFileBase = objFileInfo.Name
            End If
            i = i + 1
        End While
        If Not bFileFound Then
            'No request file found yet.
            CheckQueueWSQ = 0
            Exit Function
        End If
        sFileBase = Replace(sFileBase, ".RQW", "")

        'We typically only send one finger; a second one found is sent along as a judge.
        sFile = m_Path & "queue\" & sFileBase & "." & Me.m_oMUGLSUICommon.GetPrintFileName(MUGLiveScan.Fingers.RightIndex)
        ' Text comparison, so ".BMP" is replaced in any case.
        sFile = Replace(sFile, ".BMP", ".WSQ", 1, , CompareMethod.Text)
        If System.IO.File.Exists(sFile) Then
            sDeviceISOFile = sFile
            iDeviceISOFinger = MUGLiveScan.Fingers.RightIndex
            iRetVal = ReadFile(sDeviceISOFile, oDeviceISO)
            If iRetVal <> 0 Then
                Exit Function
            End If
        End If

        ' Each later finger is tried only while a slot is open. With only LEFTINDEX and LEFTMIDDLE
        ' files, LEFTINDEX becomes the main print and LEFTMIDDLE the judge.
        If iDeviceISOFinger <= 0 Or iDeviceJudgementFinger <= 0 Then
            sFile = m_Path & "queue\" & sFileBase & "." & Me.m_oMUGLSUICommon.GetPrintFileName(MUGLiveScan.Fingers.RightMiddle)
            sFile = Replace(sFile, ".BMP", ".WSQ", 1, , CompareMethod.Text)
            If System.IO.File.Exists(sFile) Then
                If iDeviceISOFinger <= 0 Then
                    sDeviceISOFile = sFile
                    iDeviceISOFinger = MUGLiveScan.Fingers.RightMiddle
                    iRetVal = ReadFile(sDeviceISOFile, oDeviceISO)
                    If iRetVal <> 0 Then
                        Exit Function
                    End If
                ElseIf iDeviceJudgementFinger <= 0 Then
                    'Second one is used as a judge...
                    sDeviceISOFileJudgement = sFile
                    iDeviceJudgementFinger = MUGLiveScan.Fingers.RightMiddle
                    iRetVal = ReadFile(sDeviceISOFileJudgement, oDeviceISOJudgement)
                    If iRetVal <> 0 Then
                        Exit Function
                    End If
                End If
            End If
        End If

        If iDeviceISOFinger <= 0 Or iDeviceJudgementFinger <= 0 Then
            sFile = m_Path & "queue\" & sFileBase & "." & Me.m_oMUGLSUICommon.GetPrintFileName(MUGLiveScan.Fingers.LeftIndex)
            sFile = Replace(sFile, ".BMP", ".WSQ", 1, , CompareMethod.Text)
            If System.IO.File.Exists(sFile) Then
                If iDeviceISOFinger <= 0 Then
                    sDeviceISOFile = sFile
                    iDeviceISOFinger = MUGLiveScan.Fingers.LeftIndex
                    iRetVal = ReadFile(sDeviceISOFile, oDeviceISO)
                    If iRetVal <> 0 Then
                        Exit Function
                    End If
                ElseIf iDeviceJudgementFinger <= 0 Then
                    'Second one is used as a judge...
                    sDeviceISOFileJudgement = sFile
                    iDeviceJudgementFinger = MUGLiveScan.Fingers.LeftIndex
                    iRetVal = ReadFile(sDeviceISOFileJudgement, oDeviceISOJudgement)
                    If iRetVal <> 0 Then
                        Exit Function
                    End If
                End If
            End If
        End If

        If iDeviceISOFinger <= 0 Or iDeviceJudgementFinger <= 0 Then
            sFile = m_Path & "queue\" & sFileBase & "." & Me.m_oMUGLSUICommon.GetPrintFileName(MUGLiveScan.Fingers.LeftMiddle)
            sFile = Replace(sFile, ".BMP", ".WSQ", 1, , CompareMethod.Text)
            If System.IO.File.Exists(sFile) Then
                If iDeviceISOFinger <= 0 Then
                    sDeviceISOFile = sFile
                    iDeviceISOFinger = MUGLiveScan.Fingers.LeftMiddle
                    iRetVal = ReadFile(sDeviceISOFile, oDeviceISO)
                    If iRetVal <> 0 Then
                        Exit Function
                    End If
                ElseIf iDeviceJudgementFinger <= 0 Then
                    'Second one is used as a judge...
                    sDeviceISOFileJudgement = sFile
                    iDeviceJudgementFinger = MUGLiveScan.Fingers.LeftMiddle
                    iRetVal = ReadFile(sDeviceISOFileJudgement, oDeviceISOJudgement)
                    If iRetVal <> 0 Then
                        Exit Function
                    End If
                End If
            End If
        End If

        If iDeviceISOFinger <= 0 Or iDeviceJudgementFinger <= 0 Then
            sFile = m_Path & "queue\" & sFileBase & "." & Me.m_oMUGLSUICommon.GetPrintFileName(MUGLiveScan.Fingers.RightThumb)
            sFile = Replace(sFile, ".BMP", ".WSQ", 1, , CompareMethod.Text)
            If System.IO.File.Exists(sFile) Then
                If iDeviceISOFinger <= 0 Then
                    sDeviceISOFile = sFile
                    iDeviceISOFinger = MUGLiveScan.Fingers.RightThumb
                    iRetVal = ReadFile(sDeviceISOFile, oDeviceISO)
                    If iRetVal <> 0 Then
                        Exit Function
                    End If
                ElseIf iDeviceJudgementFinger <= 0 Then
                    'Second one is used as a judge...
                    sDeviceISOFileJudgement = sFile
                    iDeviceJudgementFinger = MUGLiveScan.Fingers.RightThumb
                    iRetVal = ReadFile(sDeviceISOFileJudgement, oDeviceISOJudgement)
                    If iRetVal <> 0 Then
                        Exit Function
                    End If
                End If
            End If
        End If

        If iDeviceISOFinger <= 0 Or iDeviceJudgementFinger <= 0 Then
            sFile = m_Path & "queue\" & sFileBase & "." & Me.m_oMUGLSUICommon.GetPrintFileName(MUGLiveScan.Fingers.LeftThumb)
            sFile = Replace(sFile, ".BMP", ".WSQ", 1, , CompareMethod.Text)
            If System.IO.File.Exists(sFile) Then
                If iDeviceISOFinger <= 0 Then
                    sDeviceISOFile = sFile
                    iDeviceISOFinger = MUGLiveScan.Fingers.LeftThumb
                    iRetVal = ReadFile(sDeviceISOFile, oDeviceISO)
                    If iRetVal <> 0 Then
                        Exit Function
                    End If
                ElseIf iDeviceJudgementFinger <= 0 Then
                    'Second one is used as a judge...
                    sDeviceISOFileJudgement = sFile
                    iDeviceJudgementFinger = MUGLiveScan.Fingers.LeftThumb
                    iRetVal = ReadFile(sDeviceISOFileJudgement, oDeviceISOJudgement)
                    If iRetVal <> 0 Then
                        Exit Function
                    End If
                End If
            End If
        End If

        ' Without any WSQ, the request is deleted and nothing is sent.
        If iDeviceISOFinger <= 0 Then
            m_LastError = "Did not find WSQ files for request '" & sFileBase & "' in the queue directory. "

            sResponse = m_Path & "queue\" & sFileBase & ".RQW"

            On Error Resume Next
            System.IO.File.SetAttributes(sResponse, FileAttributes.Normal)
            If Err.Number <> 0 Then
                m_LastError = "Pausing. Unable to set attributes on a file '" & sResponse & "'. " & Err.Description
                m_Paused = True
                'Stop sending submits for 5 minutes...
                m_PausedEnd = DateAdd(DateInterval.Minute, 5, Now())
                Exit Function
            End If
            On Error GoTo errhandler

            On Error Resume Next
            System.IO.File.Delete(sResponse)
            If Err.Number <> 0 Then
                m_LastError = "Pausing. Unable to delete a file '" & sResponse & "'. " & Err.Description
                m_Paused = True
                'Stop sending submits for 5 minutes...
                m_PausedEnd = DateAdd(DateInterval.Minute, 5, Now())
                Exit Function
            End If
            On Error GoTo errhandler

            Exit Function
        End If

        'Send the request off to the web service for processing
        Dim fpsService = New FPS.FPS
        fpsService.Url = m_FPSURL

        ' sMessageId receives the service's ReferenceId, which the later polls use.
        fpsService.SearchWSQ(oDeviceISO, iDeviceISOFinger, oDeviceISOJudgement, iDeviceJudgementFinger,
                             System.Environment.MachineName, m_SerialNumber, m_SubmitUserName, sMessageId, bSuccess, sRetStr)
        ServerConnected()
        If bSuccess = False Then
            'The call was serviced but failed; pause and try again later.
            m_LastError = "Pausing. Unable to submit WSQs for '" & sFile & "'. " & sRetStr
            ' The .RQW stays, so the same request is sent again after the five-minute pause.
            m_Paused = True
            m_PausedEnd = DateAdd(DateInterval.Minute, 5, Now())
            Exit Function
        End If


        'Delete the request file
        sResponse = m_Path & "queue\" & sFileBase & ".RQW"

        On Error Resume Next
        System.IO.File.SetAttributes(sResponse, FileAttributes.Normal)
        If Err.Number <> 0 Then
            m_LastError = "Pausing. Unable to set attributes on a file '" & sResponse & "'. " & Err.Description
            m_Paused = True
            'Stop sending submits for 5 minutes...
            m_PausedEnd = DateAdd(DateInterval.Minute, 5, Now())
            Exit Function
        End If
        On Error GoTo errhandler

        On Error Resume Next
        System.IO.File.Delete(sResponse)
        If Err.Number <> 0 Then
            m_LastError = "Pausing. Unable to delete a file '" & sResponse & "'. " & Err.Description
            m_Paused = True
            'Stop sending submits for 5 minutes...
            m_PausedEnd = DateAdd(DateInterval.Minute, 5, Now())
            Exit Function
        End If
        On Error GoTo errhandler

        'Add to the server responses to monitor
        Dim oMessage As clsMessage
        ' UniqueId is the reference id read from the request file; the device reply later goes out
        ' under it.
        oMessage = New clsMessage
        oMessage.MessageId = sMessageId
        oMessage.UniqueId = sReferenceId
        m_MessageList.AddRec(oMessage)

        'Delete all print files associated with this request.
        On Error Resume Next
        System.IO.File.SetAttributes(sDeviceISOFile, FileAttributes.Normal)
        If Err.Number <> 0 Then
            m_LastError = "Pausing. Unable to set attributes on a file '" & sDeviceISOFile & "'. " & Err.Description
            m_Paused = True
            'Stop sending submits for 5 minutes...
            m_PausedEnd = DateAdd(DateInterval.Minute, 5, Now())
            Exit Function
        End If
        On Error GoTo errhandler

        On Error Resume Next
        System.IO.File.Delete(sDeviceISOFile)
        If Err.Number <> 0 Then
            m_LastError = "Pausing. Unable to delete a file '" & sDeviceISOFile & "'. " & Err.Description
            m_Paused = True
            'Stop sending submits for 5 minutes...
            m_PausedEnd = DateAdd(DateInterval.Minute, 5, Now())
            Exit Function
        End If

        'WSQ > BMP
        sDeviceISOFile = Replace(sDeviceISOFile, ".WSQ", ".BMP", 1, , CompareMethod.Text)
        ' Still under Resume Next; the BMP twin of the WSQ is removed as well.
        System.IO.File.SetAttributes(sDeviceISOFile, FileAttributes.Normal)
        If Err.Number <> 0 Then
            m_LastError = "Pausing. Unable to set attributes on a file '" & sDeviceISOFile & "'. " & Err.Description
            m_Paused = True
            'Stop sending submits for 5 minutes...
            m_PausedEnd = DateAdd(DateInterval.Minute, 5, Now())
            Exit Function
        End If
        On Error GoTo errhandler

        On Error Resume Next
        System.IO.File.Delete(sDeviceISOFile)
        If Err.Number <> 0 Then
            m_LastError = "Pausing. Unable to delete a file '" & sDeviceISOFile & "'. " & Err.Description
            m_Paused = True
            'Stop sending submits for 5 minutes...
            m_PausedEnd = DateAdd(DateInterval.Minute, 5, Now())
            Exit Function
        End If
        On Error GoTo errhandler

        ' Judge files exist only when a second finger was found.
        If iDeviceJudgementFinger > 0 Then
            On Error Resume Next
            System.IO.File.SetAttributes(sDeviceISOFileJudgement, FileAttributes.Normal)
            If Err.Number <> 0 Then
                m_LastError = "Pausing. Unable to set attributes on a file '" & sDeviceISOFileJudgement & "'. " & Err.Description
                m_Paused = True
                'Stop sending submits for 5 minutes...
                m_PausedEnd = DateAdd(DateInterval.Minute, 5, Now())
                Exit Function
            End If
            On Error GoTo errhandler

            On Error Resume Next
            System.IO.File.Delete(sDeviceISOFileJudgement)
            If Err.Number <> 0 Then
                m_LastError = "Pausing. Unable to delete a file '" & sDeviceISOFileJudgement & "'. " & Err.Description
                m_Paused = True
                'Stop sending submits for 5 minutes...
                m_PausedEnd = DateAdd(DateInterval.Minute, 5, Now())
                Exit Function
            End If
            On Error GoTo errhandler

            'WSQ > BMP
            sDeviceISOFileJudgement = Replace(sDeviceISOFileJudgement, ".WSQ", ".BMP", 1, , CompareMethod.Text)
            On Error Resume Next
            System.IO.File.SetAttributes(sDeviceISOFileJudgement, FileAttributes.Normal)
            If Err.Number <> 0 Then
                m_LastError = "Pausing. Unable to set attributes on a file '" & sDeviceISOFileJudgement & "'. " & Err.Description
                m_Paused = True
                'Stop sending submits for 5 minutes...
                m_PausedEnd = DateAdd(DateInterval.Minute, 5, Now())
                Exit Function
            End If
            On Error GoTo errhandler

            On Error Resume Next
            System.IO.File.Delete(sDeviceISOFileJudgement)
            If Err.Number <> 0 Then
                m_LastError = "Pausing. Unable to delete a file '" & sDeviceISOFileJudgement & "'. " & Err.Description
                m_Paused = True
                'Stop sending submits for 5 minutes...
                m_PausedEnd = DateAdd(DateInterval.Minute, 5, Now())
                Exit Function
            End If
            On Error GoTo errhandler

        End If

        m_ScreenLog.PostMessageToForm("Prints Sent.", lblStatus)
        CheckQueueWSQ = 0
        Exit Function

errhandler:
        m_LastError = "CheckQueueWSQ failed. " & Err.Description
        ServerDisconnected()
        Exit Function

    End Function

    ''' <summary>
    ''' A pause ends by itself: the first call after m_PausedEnd clears m_Paused.
    ''' </summary>
    Private Function IsPaused() As Boolean

        If m_Paused = False Then
            IsPaused = False
        ElseIf m_PausedEnd <= Now() Then
            m_Paused = False
            IsPaused = False
        Else
            IsPaused = True
        End If

    End Function

    ''' <summary>
    ''' Strips line breaks and surrounding spaces, and rewords one resource message.
    ''' </summary>
    Private Function FIOCError(ByRef sErr As String) As String
        Dim sText As String
        sText = Trim(Replace(sErr, vbCrLf, ""))

        If sText = "The system cannot locate the resource specified." Then
            sText = "The system cannot locate Server specified."
        End If

        FIOCError = sText
    End Function

    ''' <summary>
    ''' Alternates replies: a count of 0 gives HIT and 1 gives NO HIT, after which it wraps. Three
    ''' test captures therefore give HIT, NO HIT, HIT.
    ''' </summary>
    Private Sub TestModeSimulateHits()
        If m_TestModeCount <= 0 Then
            m_TestModeCount = 0
        End If
        If m_TestModeCount >= 2 Then
            m_TestModeCount = 0
        End If

        If m_TestModeCount = 0 Then
            m_bSendHitToDevice = True
        ElseIf m_TestModeCount = 1 Then
            m_bSendNoHitToDevice = True
        End If

        m_TestModeCount = m_TestModeCount + 1
    End Sub

    ''' <summary>
    ''' An empty serial is treated as success with nothing written; otherwise the serial goes into
    ''' the HTA and URL files.
    ''' </summary>
    Private Function ReadAndStoreSerialNumber() As Integer
        Dim iRetVal As Integer

        ReadAndStoreSerialNumber = 1

        If m_SerialNumber.Length <= 0 Then
            ReadAndStoreSerialNumber = 0
            Exit Function
        End If

        iRetVal = PutBCCNDeviceInHTA(m_SerialNumber)
        If iRetVal = 0 Then
            ReadAndStoreSerialNumber = 0
        End If

    End Function

    ''' <summary>
    ''' Opens a new dialog each time. A refused logon clears an earlier success, which blocks
    ''' captures again while PromptForUserName is on.
    ''' </summary>
    Private Sub mnuLogon_Click(sender As Object, e As EventArgs) Handles mnuLogon.Click
        On Error GoTo errhandler

        'Set up a logon to the device
        'Set the LogonSuccess to T/F;
        'check success before any further processing.

        Dim frmLogonApp As frmLogon

        frmLogonApp = New frmLogon
        frmLogonApp.LogonTitle = m_LogonTitle
        frmLogonApp.FPSURL = m_FPSURL
        frmLogonApp.Display()

        If frmLogonApp.LogonSuccess = False Then
            m_LogonSuccess = False
            m_ScreenLog.PostMessageToForm("Logon was NOT successful.", lblStatus)
            Exit Sub
        End If

        m_LogonSuccess = True
        m_SubmitUserName = frmLogonApp.UserName
        m_ScreenLog.PostMessageToForm("Logon was successful. Welcome '" & m_SubmitUserName & "'.", lblStatus)
        Exit Sub

errhandler:
        MsgBox("Logon failed. " & Err.Description, MsgBoxStyle.OkOnly, "Evolution Logon")
        Exit Sub


    End Sub
End Class
