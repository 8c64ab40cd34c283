Imports System.Threading

''' <summary>The library's public calls with the device stand-in on the Bluetooth stand-in.</summary>
Public Class DeviceTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own instance and therefore its own folder, port and library object.
    ''' </summary>
    Private ReadOnly m_Dir As String = Path.Combine(Path.GetTempPath(), "mugdev" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_Port As Integer = AppRun.FreePort()
    ''' <summary>
    ''' WithEvents lets the Handles clauses below receive the library's events.
    ''' </summary>
    Private WithEvents m_Evolution As New MUGEvolution.clsMUGEvolution
    ''' <summary>
    ''' Updated with Interlocked because these counts are read by polling loops while the events
    ''' fire.
    ''' </summary>
    Private m_iConnects As Integer
    Private m_iDisconnects As Integer
    ''' <summary>
    ''' Stays Nothing until PrintsComplete fires; the capture check polls for it.
    ''' </summary>
    Private m_oPrints()() As Byte

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(m_Dir, "inbox"))
        ' Both variables are set before StartListening, so the library uses this test's port and
        ' inbox.
        Environment.SetEnvironmentVariable("BLUETOOTH_PORT", m_Port.ToString())
        Environment.SetEnvironmentVariable("OBEX_INBOX", Path.Combine(m_Dir, "inbox"))
        m_Evolution.SetPath(m_Dir)
        Assert.Equal(0, m_Evolution.StartListening())
        ' A second StartListening while already listening returns 1.
        Assert.Equal(1, m_Evolution.StartListening())
    End Sub

    Private Sub m_Evolution_Connected(ByVal sClientMachineName As String) Handles m_Evolution.Connected
        Interlocked.Increment(m_iConnects)
    End Sub

    Private Sub m_Evolution_Disconnected() Handles m_Evolution.Disconnected
        Interlocked.Increment(m_iDisconnects)
    End Sub

    Private Sub m_Evolution_PrintsComplete(ByVal sSerialNumber As String, ByVal sReferenceId As String, ByVal iNumPrintsTaken As Integer, ByVal iFingerPositions() As Integer, ByRef oFingers()() As Byte) Handles m_Evolution.PrintsComplete
        m_oPrints = oFingers
    End Sub

    ''' <summary>
    ''' Unlike AppRun.WaitUntil, this pumps no messages, since no form is involved; it checks every
    ''' 100 ms.
    ''' </summary>
    Private Shared Sub WaitUntil(ByVal bDone As Func(Of Boolean), ByVal iSeconds As Integer)
        Dim dEnd As Date = Now.AddSeconds(iSeconds)
        While Not bDone() AndAlso Now < dEnd
            Thread.Sleep(100)
        End While
        ' Re-evaluates the condition, so a timeout fails as a plain assertion.
        Assert.True(bDone())
    End Sub

    Private Function Connect() As EvolutionDevice.EvolutionDevice
        ' The count taken before connecting keeps an earlier Connected event from satisfying this
        ' wait.
        Dim iConnects As Integer = m_iConnects
        Dim oDevice As EvolutionDevice.EvolutionDevice = AppRun.NewDevice(m_Port, "EVO9")
        ' Both the event and IsConnected must hold before a send is attempted.
        WaitUntil(Function() m_iConnects > iConnects AndAlso m_Evolution.IsConnected(), 10)
        Return oDevice
    End Function

    <Fact>
    Public Sub EachSendReachesTheDeviceWithItsFields()
        Using oDevice As EvolutionDevice.EvolutionDevice = Connect()
            Dim oImage() As Byte = {1, 2, 3, 4, 5}
            Assert.Equal(0, m_Evolution.SendSimpleResponse("11", 1))
            Assert.Equal({"11", "1"}, oDevice.WaitFor("SimpleResponse", 5).Fields)
            Assert.Equal(0, m_Evolution.SendImageResponse("12", 1, oImage))
            Assert.Equal(oImage, oDevice.WaitFor("ImageResponse", 5).Image)
            Assert.Equal(0, m_Evolution.SendImageResponse2("13", 0, 1, oImage))
            ' The trailing "5" equals oImage's byte count, while the other three fields echo the
            ' arguments.
            Assert.Equal({"13", "0", "1", "5"}, oDevice.WaitFor("ImageResponse2", 5).Fields)
            Assert.Equal(0, m_Evolution.SendSimpleResponse2("14", 0, 0))
            Assert.Equal({"14", "0", "0"}, oDevice.WaitFor("SimpleResponse2", 5).Fields)
            Assert.Equal(0, m_Evolution.SendErrorResponse("15", "Bad print"))
            Assert.Equal({"15", "Bad print"}, oDevice.WaitFor("ErrorResponse", 5).Fields)
            Assert.Equal(0, m_Evolution.SendConfig(2, 2, {"RI", "LI"}, 7))
            ' The finger array reaches the device joined by commas: {"RI","LI"} becomes "RI,LI".
            Assert.Equal({"2", "2", "RI,LI", "7"}, oDevice.WaitFor("SendConfig", 5).Fields)
            Assert.Equal(0, m_Evolution.SendConfigSetNFIQThreshold(3))
            Assert.Equal({"3"}, oDevice.WaitFor("SendConfigSetNFIQThreshold", 5).Fields)
            Assert.Equal(0, m_Evolution.SendConfigSetResponseToDevice(False))
            ' A Boolean arrives at the device as its text, "False".
            Assert.Equal({"False"}, oDevice.WaitFor("SendConfigSetResponseToDevice", 5).Fields)
            Assert.Equal(0, m_Evolution.SendFirmwareUpdate(oImage))
            Assert.Equal(oImage, oDevice.WaitFor("SendFirmwareUpdate", 5).Image)

            'A two-print capture reaches the program with both prints intact.
            Dim oHit As KeyValuePair(Of Integer, Byte()) = AppRun.Print(2, "hit.wsq")
            Dim oOther As KeyValuePair(Of Integer, Byte()) = AppRun.Print(7, "nohit.wsq")
            ' Returns True once the device's capture is acknowledged.
            Assert.True(oDevice.SendCapture("16", oHit, oOther))
            WaitUntil(Function() m_oPrints IsNot Nothing, 10)
            ' Print order is kept: the first print's bytes are at index 0.
            Assert.Equal(oHit.Value, m_oPrints(0))
            Assert.Equal(oOther.Value, m_oPrints(1))

            'The firmware file goes by OBEX push.
            Dim sFirmware As String = Path.Combine(m_Dir, "fw.apk")
            File.WriteAllBytes(sFirmware, oImage)
            Assert.Equal(0, m_Evolution.SendFirmwareUpdateFile(sFirmware))
            ' The pushed file lands in the inbox under its own name.
            Assert.Equal(oImage, File.ReadAllBytes(Path.Combine(m_Dir, "inbox", "fw.apk")))

            'A send the device refuses with a NAK fails.
            oDevice.AcknowledgeRequests = False
            ' With acknowledgement off, the send returns 1 instead of 0.
            Assert.Equal(1, m_Evolution.SendSimpleResponse("17", 0))
        End Using
        ' Disposing the device ends the link, and the library must report it gone within 60
        ' seconds.
        WaitUntil(Function() Not m_Evolution.IsConnected(), 60)
    End Sub

    <Fact>
    Public Sub SilenceBringsAStatusRequestAndNoAnswerDropsTheDevice()
        Using oDevice As EvolutionDevice.EvolutionDevice = Connect()
            ' With no traffic, the library sends a status request within 40 seconds, and the
            ' device answers it.
            WaitUntil(Function() oDevice.StatusRequestsAnswered > 0, 40)
            Assert.True(m_Evolution.IsConnected())

            oDevice.AnswerStatusRequests = False
            ' Once status requests go unanswered, the library drops the device and raises
            ' Disconnected.
            WaitUntil(Function() m_iDisconnects > 0, 90)
            Assert.False(m_Evolution.IsConnected())
        End Using

        'The program listens again for the next device.
        Using oDevice As EvolutionDevice.EvolutionDevice = Connect()
            ' A fresh device on the same port is accepted and acknowledged, showing that listening
            ' resumed.
            Assert.True(oDevice.SendBlueIDVersion(4))
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops the listener each test started in its constructor.
        m_Evolution.StopListening()
    End Sub
End Class
