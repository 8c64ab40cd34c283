Imports System.Drawing

''' <summary>The program's jobs, run as a user runs them, with the stand-in servers and device.</summary>
Public Class FormTests

    Private Shared Function SubmitFiles(ByVal oRun As AppRun, ByVal sPattern As String) As String()
        ' The program's submissions land in FioRoot's Submit folder.
        Return Directory.GetFiles(Path.Combine(oRun.FioRoot, "Submit"), sPattern)
    End Function

    <Fact>
    Public Sub StartReadsTheServerConfigAndListens()
        Using oRun As New AppRun()
            oRun.WaitForStatus("Initialization Completed.")
            ' The status label keeps earlier messages, so the config-reading step is still visible
            ' at the end.
            Assert.Contains("Reading server config file...", oRun.Status())
            ' The server status is a status-strip item, found through Item.
            Assert.Equal("Server: Connected", oRun.Item("ttsServerStatus").Text)
            Assert.True(oRun.Form.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub StartNamesAMissingFIOURLOrSubmitDir()
        ' "FIOURL=" replaces the FIOURL line that AppRun adds, leaving it empty.
        Using oRun As New AppRun("FIOURL=")
            oRun.WaitForStatus("Please configure 'FIOURL' in 'MUGEvolutionApp.ini'")
        End Using
        ' The second argument empties SubmitDir in the server config instead of the ini.
        Using oRun As New AppRun("", "SubmitDir=")
            oRun.WaitForStatus("Please define 'SubmitDir' in server configuration file 'MUGEvolutionAppSrv.cfg'")
        End Using
    End Sub

    <Fact>
    Public Sub CaptureIsShownSubmittedAndTheSerialStored()
        'The serial goes into the pages' links escaped, as a query value.
        Using oRun As New AppRun()
            ' These pages are pre-written in WorkDir with placeholder Device values, which the
            ' program must rewrite with the connected serial.
            Dim sWBC As String = Path.Combine(oRun.WorkDir, "FPCaptureWBC.hta")
            Dim sWFL As String = Path.Combine(oRun.WorkDir, "FPCaptureWFLBC.hta")
            Dim sURL As String = Path.Combine(oRun.WorkDir, "FPCaptureWFLBC.url")
            Dim sHTA As String = "<a href=""http://srv/FingerLookupWBCStart.aspx?Device=OLD1"">one</a>" & vbCrLf & "<a href=""http://srv/FingerLookupWBCStart.aspx?Device=OLD2"">two</a>" & vbCrLf
            File.WriteAllText(sWBC, sHTA)
            File.WriteAllText(sWFL, "<a href=""http://srv/FingerLookupWFL.aspx?Device=OLD"">look up</a>" & vbCrLf)
            File.WriteAllText(sURL, "[InternetShortcut]" & vbCrLf & "URL=http://srv/FingerLookupWFL.aspx?Device=OLD")

            ' The serial "EVO&2002" holds an "&", so as a query value it must become "EVO%262002".
            Using oDevice As EvolutionDevice.EvolutionDevice = oRun.Connect("EVO&2002")
                Assert.Equal("Evolution: Connected", oRun.Item("ttsEvolutionStatus").Text)
                ' These messages arrived during the config push that Connect waited out, so a 0
                ' wait suffices.
                Assert.Equal({"2", "2", "RI,RM,LI,LM", "10"}, oDevice.WaitFor("SendConfig", 0).Fields)
                Assert.Equal("False", oDevice.WaitFor("SendConfigShowNameColumn", 0).Fields(0))
                Assert.Equal("True", oDevice.WaitFor("SendConfigShowColors", 0).Fields(0))
                oRun.WaitForStatus("Bluetooth device version - BlueID v3")

                oRun.Capture(oDevice, "2002", AppRun.Print(2, "hit.wsq"), AppRun.Print(7, "possible.wsq"))
                ' Print 7 is shown second, as "Left Index"; waiting on the last one shown covers
                ' both.
                oRun.WaitUntil("the prints shown", Function() oRun.Ctl("lblFP2").Text = "Left Index" AndAlso CType(oRun.Ctl("pbFP2"), PictureBox).Image IsNot Nothing)
                Assert.Equal("Right Index", oRun.Ctl("lblFP1").Text)
                Assert.NotNull(CType(oRun.Ctl("pbFP1"), PictureBox).Image)
                ' The shown print is also written as FP1.BMP in WorkDir, 64 by 96 pixels here.
                Using oBitmap As New Bitmap(Path.Combine(oRun.WorkDir, "FP1.BMP"))
                    Assert.Equal(New Size(64, 96), oBitmap.Size)
                End Using

                oRun.WaitUntil("the submission", Function() SubmitFiles(oRun, "*.REQ").Length = 1)
                ' In the file names the serial appears as given, with its "&", unlike in the
                ' escaped links.
                Assert.Single(SubmitFiles(oRun, "*.SNNEVO&2002.UNQ2002.*.RI.BMP"))
                Assert.Single(SubmitFiles(oRun, "*.LI.BMP"))
                ' The .REQ file holds just the reference id.
                Assert.Equal("2002", File.ReadAllText(SubmitFiles(oRun, "*.REQ")(0)))
            End Using

            ' Every link in the page is rewritten: both OLD1 and OLD2 become the escaped serial.
            Assert.Equal(sHTA.Replace("OLD1", "EVO%262002").Replace("OLD2", "EVO%262002"), File.ReadAllText(sWBC))
            Assert.Equal("<a href=""http://srv/FingerLookupWFL.aspx?Device=EVO%262002"">look up</a>" & vbCrLf, File.ReadAllText(sWFL))
            ' The .url shortcut's URL line is rewritten the same way.
            Assert.Equal("[InternetShortcut]" & vbCrLf & "URL=http://srv/FingerLookupWFL.aspx?Device=EVO%262002", File.ReadAllText(sURL))
        End Using
    End Sub

    <Fact>
    Public Sub CaptureErrorsGoBackToTheDevice()
        Using oRun As New AppRun()
            Using oDevice As EvolutionDevice.EvolutionDevice = oRun.Connect("EVO2003")
                ' Finger 1 is not in the configured list, so the capture is refused.
                oRun.Capture(oDevice, "2003", AppRun.Print(1, "hit.wsq"))
                Assert.StartsWith("Error taking prints: the captured print(s) must be in this list: Right Index,", oRun.Await(oDevice, "ErrorResponse").Fields(1))
                ' An empty reference id is refused with its own message.
                oRun.Capture(oDevice, "", AppRun.Print(2, "hit.wsq"))
                Assert.Equal("ReferenceId not passed with prints.", oRun.Await(oDevice, "ErrorResponse").Fields(1))
            End Using
            ' Neither refused capture left a print in the Submit folder.
            Assert.Empty(SubmitFiles(oRun, "*.*BMP"))
        End Using
    End Sub

    <Fact>
    Public Sub FIOSearchAnswerIsReadShownAndSentToTheDevice()
        Using oRun As New AppRun()
            Using oDevice As EvolutionDevice.EvolutionDevice = oRun.Connect("EVO3003")
                oRun.Capture(oDevice, "3003", AppRun.Print(2, "hit.wsq"))
                oRun.WaitUntil("the submission", Function() SubmitFiles(oRun, "*.REQ").Length = 1)
                ' The answer file is expected beside the .REQ file, with the same base name and a
                ' .TXT extension.
                Dim sAnswer As String = Path.ChangeExtension(SubmitFiles(oRun, "*.REQ")(0), ".TXT")
                File.WriteAllText(sAnswer, "RESPONSE=HIT" & vbCrLf & "MESSAGE=Subject 3003 is wanted." & vbCrLf)

                ' A RESPONSE=HIT answer reaches the device as fields {ref, "1", "0"}.
                Assert.Equal({"3003", "1", "0"}, oRun.Await(oDevice, "SimpleResponse2").Fields)
                oRun.WaitForStatus("HIT FOUND.")
                Assert.Contains("Subject 3003 is wanted.", oRun.Status())
                ' The program deletes the answer file once it has read it.
                Assert.False(File.Exists(sAnswer))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub FPSSearchGivesHitPossibleHitAndNoHit()
        ' FPSURL points the program at the local servers for the FPS search, and the server config
        ' sets the possible-hit prompts and values.
        Using oRun As New AppRun("FPSURL={SOAP}/FPS", "Possible Hit Prompts=Caution,Armed" & vbLf & "Possible Hit Values=YES,YES")
            Using oDevice As EvolutionDevice.EvolutionDevice = oRun.Connect("EVO4004")
                Dim oPicture1() As Byte = File.ReadAllBytes(Path.Combine(AppRun.RepoDir, "stubs", "data", "fps", "rec1", "picture.bmp"))
                Dim oPicture2() As Byte = File.ReadAllBytes(Path.Combine(AppRun.RepoDir, "stubs", "data", "fps", "rec2", "picture.bmp"))

                oRun.Capture(oDevice, "4001", AppRun.Print(2, "hit.wsq"))
                Dim oAnswer As EvolutionDevice.DeviceMessage = oRun.Await(oDevice, "ImageResponse2")
                ' Only the first three fields are compared: here a hit gives "1","0", a possible
                ' hit "0","1", and no hit "0","0".
                Assert.Equal({"4001", "1", "0"}, oAnswer.Fields.Take(3))
                ' The hit answer carries the rec1 record's picture as its image.
                Assert.Equal(oPicture1, oAnswer.Image)
                oRun.WaitForStatus(": HIT")

                oRun.Capture(oDevice, "4002", AppRun.Print(7, "possible.wsq"))
                oAnswer = oRun.Await(oDevice, "ImageResponse2")
                Assert.Equal({"4002", "0", "1"}, oAnswer.Fields.Take(3))
                Assert.Equal(oPicture2, oAnswer.Image)
                oRun.WaitForStatus("POSSIBLE HIT")

                oRun.Capture(oDevice, "4003", AppRun.Print(3, "nohit.wsq"))
                ' With no hit, no picture is sent, so the reply is a SimpleResponse2.
                Assert.Equal({"4003", "0", "0"}, oRun.Await(oDevice, "SimpleResponse2").Fields)
                oRun.WaitForStatus("NO HIT")

                'A hit beside a possible hit that matches two prompts is a hit.
                oRun.Capture(oDevice, "4004", AppRun.Print(2, "hit.wsq"), AppRun.Print(7, "possible.wsq"))
                Assert.Equal({"4004", "1", "0"}, oRun.Await(oDevice, "ImageResponse2").Fields.Take(3))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TestModeAnswersHitThenNoHitWithoutSearching()
        Using oRun As New AppRun()
            Using oDevice As EvolutionDevice.EvolutionDevice = oRun.Connect("EVO5005")
                ' The menu item is reached through Item's recursive search of the menu strip.
                oRun.Item("TestModeToolStripMenuItem").PerformClick()
                oRun.Capture(oDevice, "5001", AppRun.Print(2, "hit.wsq"), AppRun.Print(7, "nohit.wsq"))
                oRun.WaitForStatus("Prints captured but NOT forwarded for a search. (TEST MODE)")
                ' In test mode the first capture is answered "1","0", and the next (443) "0","0".
                Assert.Equal({"5001", "1", "0"}, oRun.Await(oDevice, "SimpleResponse2").Fields)
                oRun.Capture(oDevice, "5002", AppRun.Print(2, "hit.wsq"))
                Assert.Equal({"5002", "0", "0"}, oRun.Await(oDevice, "SimpleResponse2").Fields)
                'A print shown before does not keep the next from being written and shown.
                oRun.WaitUntil("the second print shown", Function() CType(oRun.Ctl("pbFP1"), PictureBox).Image.Size = New Size(64, 96))
                Assert.Equal(7222, New FileInfo(Path.Combine(oRun.WorkDir, "FP1.BMP")).Length)
            End Using
            ' Test mode writes nothing at all into the Submit folder.
            Assert.Empty(SubmitFiles(oRun, "*.*"))
        End Using
    End Sub

    <Fact>
    Public Sub NewerServerFirmwareIsFlaggedAndPushedAfterConfirmation()
        ' The server config advertises version 5 and names its file, which the test writes into
        ' FioRoot below.
        Using oRun As New AppRun("", "BlueID Update Version=5" & vbLf & "BlueID Update Version Server File Name=BlueID5.apk")
            Dim oFirmware() As Byte = {9, 8, 7, 6}
            File.WriteAllBytes(Path.Combine(oRun.FioRoot, "BlueID5.apk"), oFirmware)
            ' The device reports version 3, older than the server's 5.
            Using oDevice As EvolutionDevice.EvolutionDevice = oRun.Connect("EVO6006", 3)
                oRun.WaitForStatus("Server configured with BlueID version 5")
                oRun.Capture(oDevice, "6001", AppRun.Print(2, "hit.wsq"))
                oRun.WaitForStatus("Evolution update is available at the server.")

                ' Queued before the click, because the confirmation box is modal; the answer timer
                ' ticks inside its loop, and setting DialogResult closes it with Yes.
                oRun.Answer("MessageBoxForm", Sub(oBox) oBox.DialogResult = DialogResult.Yes)
                oRun.Item("UpdateEvolutionFirmwareToolStripMenuItem").PerformClick()
                ' The push is seen through the inbox, since the program sends the file by OBEX.
                oRun.WaitUntil("the firmware push", Function() File.Exists(Path.Combine(oRun.Inbox, "BlueID.BlueID.apk")))
                Assert.Equal(oFirmware, File.ReadAllBytes(Path.Combine(oRun.Inbox, "BlueID.BlueID.apk")))
            End Using
        End Using
    End Sub

    ''' <summary>Fills the logon form and clicks OK.</summary>
    Private Shared Function LogonAs(ByVal sUser As String, ByVal sPassword As String) As Action(Of Form)
        Return Sub(oLogon)
                   ' Controls(name) looks only at the form's direct children, so these names must
                   ' be top-level on the logon form.
                   oLogon.Controls("txtUserName").Text = sUser
                   oLogon.Controls("txtPassword").Text = sPassword
                   CType(oLogon.Controls("btnOK"), Button).PerformClick()
               End Sub
    End Function

    <Fact>
    Public Sub LogonChecksTheUserWithTheFPSServer()
        Using oRun As New AppRun("PromptForUserName=ON" & vbLf & "FPSURL={SOAP}/FPS")
            ' The logon prompt appears during startup, and the queued step answers it once
            ' messages are pumped.
            oRun.Answer("frmLogon", LogonAs("officer", "secret"))
            oRun.WaitForStatus("Logon was successful. Welcome 'officer'.")
            Using oDevice As EvolutionDevice.EvolutionDevice = oRun.Connect("EVO7007")
                oRun.Capture(oDevice, "7001", AppRun.Print(2, "hit.wsq"))
                ' Field 1 is "1", the hit flag, so a logged-on user's capture is searched.
                Assert.Equal("1", oRun.Await(oDevice, "ImageResponse2").Fields(1))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub FailedLogonRefusesCaptures()
        Using oRun As New AppRun("PromptForUserName=ON" & vbLf & "FPSURL={SOAP}/FPS")
            ' Three steps are queued in the order the dialogs appear: the wrong password, the
            ' error box, then Cancel on the second prompt.
            oRun.Answer("frmLogon", LogonAs("officer", "wrong"))
            oRun.Answer("MessageBoxForm", Sub(oBox) oBox.DialogResult = DialogResult.OK)
            oRun.Answer("frmLogon", Sub(oLogon) CType(oLogon.Controls("btnCancel"), Button).PerformClick())
            oRun.WaitForStatus("Logon was NOT successful.")
            ' Every queued step was dispatched, so each dialog appeared as expected.
            Assert.True(oRun.Answered)
            Using oDevice As EvolutionDevice.EvolutionDevice = oRun.Connect("EVO7008")
                oRun.Capture(oDevice, "7002", AppRun.Print(2, "hit.wsq"))
                ' The device receives an ErrorResponse instead of a search answer.
                oRun.Await(oDevice, "ErrorResponse")
                'The refusal goes out from the form's timer, leaving the device's thread free.
                oRun.WaitForStatus("Please logon on.", 10)
            End Using
        End Using
    End Sub
End Class
