Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Threading.Tasks

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program as a user runs it: a working folder with MUGEvolutionApp.ini, the stand-in servers
''' on this machine, the Bluetooth port and OBEX inbox set, and the main form shown and pumped.
''' "{SOAP}" in an ini or server config line stands for the stand-in servers' address.
''' </summary>
Public Class AppRun
    Implements IDisposable

    ''' <summary>
    ''' Walks up from the test binaries' folder until one holds a "stubs" folder, and every shared
    ''' data path below is built from the result.
    ''' </summary>
    Public Shared ReadOnly RepoDir As String = FindRepo(AppDomain.CurrentDomain.BaseDirectory)
    ''' <summary>
    ''' Each AppRun gets its own folder under the temp path; the "N" Guid format has no dashes, so
    ''' the name is one plain token.
    ''' </summary>
    Public ReadOnly WorkDir As String = Path.Combine(Path.GetTempPath(), "mugtest" & Guid.NewGuid().ToString("N"))
    Public ReadOnly FioRoot As String = Path.Combine(WorkDir, "fio")
    Public ReadOnly Inbox As String = Path.Combine(WorkDir, "inbox")
    ''' <summary>
    ''' BtPort and the port in SoapUrl come from two separate FreePort draws.
    ''' </summary>
    Public ReadOnly BtPort As Integer = FreePort()
    Public ReadOnly SoapUrl As String = "http://127.0.0.1:" & FreePort()
    Public ReadOnly Form As MUGEvolutionApp.frmMUGEvolutionApp
    Private ReadOnly m_Servers As Servers.SoapServers
    Private ReadOnly m_OldDir As String = Environment.CurrentDirectory
    ''' <summary>
    ''' Steps are taken strictly in order: the timer only ever looks at the head, so a later step
    ''' waits until every earlier one has been dispatched.
    ''' </summary>
    Private ReadOnly m_Steps As New Queue(Of KeyValuePair(Of String, Action(Of Form)))
    ''' <summary>
    ''' A Windows Forms timer ticks on the form's thread and only while messages are pumped, whether
    ''' by WaitUntil's DoEvents or by the loop of a modal dialog that is open.
    ''' </summary>
    Private WithEvents m_Answerer As New System.Windows.Forms.Timer With {.Interval = 200}

    Public Sub New(Optional ByVal sIniLines As String = "", Optional ByVal sServerCfgLines As String = "", Optional ByVal bShow As Boolean = True)
        ' The folders exist before any config is written and before the servers or the form start.
        Directory.CreateDirectory(Path.Combine(FioRoot, "Submit"))
        Directory.CreateDirectory(Inbox)
        ' The server config starts from the repository copy, and the caller's lines are merged
        ' into it by SetKeys.
        File.WriteAllText(Path.Combine(FioRoot, "MUGEvolutionAppSrv.cfg"), SetKeys(File.ReadAllText(Path.Combine(RepoDir, "stubs", "data", "fio", "MUGEvolutionAppSrv.cfg")), sServerCfgLines))
        ' FIOURL is put ahead of the caller's lines, so a caller's own FIOURL line replaces it:
        ' AppRun("FIOURL=") leaves the ini with an empty FIOURL.
        File.WriteAllText(Path.Combine(WorkDir, "MUGEvolutionApp.ini"), SetKeys(File.ReadAllText(Path.Combine(RepoDir, "MUGEvolutionApp", "src", "MUGEvolutionApp.ini")), "FIOURL={SOAP}/FIO" & vbLf & sIniLines))
        ' Both variables are set before the form is created, so the program sees this run's port
        ' and inbox.
        Environment.SetEnvironmentVariable("BLUETOOTH_PORT", BtPort.ToString())
        Environment.SetEnvironmentVariable("OBEX_INBOX", Inbox)
        ' The servers serve the files under FioRoot and the repository's fps data, and are started
        ' before the form exists.
        m_Servers = New Servers.SoapServers(CInt(New Uri(SoapUrl).Port), FioRoot, Path.Combine(RepoDir, "stubs", "data", "fps"))
        m_Servers.Start()
        ' From here, relative files the program touches (its ini, FP1.BMP, the .hta pages) resolve
        ' in WorkDir.
        Environment.CurrentDirectory = WorkDir
        ' Started before the form is created, so a dialog the form shows can be answered once
        ' messages are pumped.
        m_Answerer.Start()
        Form = New MUGEvolutionApp.frmMUGEvolutionApp()
        If bShow Then Form.Show()
    End Sub

    ''' <summary>Key=Value lines of sLines replace those of sText, or are added.</summary>
    Private Function SetKeys(ByVal sText As String, ByVal sLines As String) As String
        ' CRs are dropped first so CRLF and LF files split alike; the result is always rejoined
        ' with CRLF.
        Dim oLines As New List(Of String)(sText.Replace(vbCr, "").Split(CChar(vbLf)))
        ' Lines without "=" are skipped, so an empty sLines changes nothing.
        For Each sLine As String In sLines.Replace("{SOAP}", SoapUrl).Split(CChar(vbLf))
            If sLine.Contains("=") Then
                ' The key keeps its "=", so "FIOURL=" removes "FIOURL=..." but not a longer key
                ' such as "FIOURLX=...". The match is case-sensitive, and spaces before the "="
                ' count.
                Dim sKey As String = sLine.Substring(0, sLine.IndexOf("="c) + 1)
                oLines.RemoveAll(Function(s) s.StartsWith(sKey))
                ' A replaced key moves to the end of the file rather than staying in its old
                ' place.
                oLines.Add(sLine)
            End If
        Next
        Return String.Join(vbCrLf, oLines)
    End Function

    Private Shared Function FindRepo(ByVal sDir As String) As String
        While Not Directory.Exists(Path.Combine(sDir, "stubs"))
            ' If no ancestor has "stubs", GetDirectoryName eventually returns Nothing at the root,
            ' and Path.Combine then throws.
            sDir = Path.GetDirectoryName(sDir.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return sDir
    End Function

    ''' <summary>A free port below the ephemeral range, which outgoing connections may take at any time.</summary>
    Public Shared Function FreePort() As Integer
        ' Static, so one Random serves every call instead of a new one being seeded on each call.
        Static oRandom As New Random()
        Do
            ' Random.Next excludes its upper bound, so ports run from 20000 to 31999.
            Dim iPort As Integer = oRandom.Next(20000, 32000)
            Try
                ' The port counts as free when a loopback listener can bind it; the listener is
                ' stopped at once, and a SocketException simply draws again.
                Dim oListener As New TcpListener(IPAddress.Loopback, iPort)
                oListener.Start()
                oListener.Stop()
                Return iPort
            Catch ex As SocketException
            End Try
        Loop
    End Function

    Public Shared Function Print(ByVal iFinger As Integer, ByVal sName As String) As KeyValuePair(Of Integer, Byte())
        Return New KeyValuePair(Of Integer, Byte())(iFinger, File.ReadAllBytes(Path.Combine(RepoDir, "stubs", "data", "prints", sName)))
    End Function

    Public Function Ctl(ByVal sName As String) As Control
        ' Searches nested controls too; when no control has the name, indexing the empty result
        ' throws.
        Return Form.Controls.Find(sName, True)(0)
    End Function

    Public Function Item(ByVal sName As String) As ToolStripItem
        ' The status strip is searched first, then the menu strip; If() returns the menu result
        ' only when the status strip gives Nothing.
        Return If(FindItem(CType(Ctl("ssStatus"), StatusStrip).Items, sName), FindItem(CType(Ctl("mnuIdent"), MenuStrip).Items, sName))
    End Function

    Private Shared Function FindItem(ByVal oItems As ToolStripItemCollection, ByVal sName As String) As ToolStripItem
        For Each oItem As ToolStripItem In oItems
            If oItem.Name = sName Then Return oItem
            If TypeOf oItem Is ToolStripMenuItem Then
                ' Recurses into drop-downs, so menu items at any depth are found.
                Dim oFound As ToolStripItem = FindItem(CType(oItem, ToolStripMenuItem).DropDownItems, sName)
                If oFound IsNot Nothing Then Return oFound
            End If
        Next
        Return Nothing
    End Function

    Public Function Status() As String
        Return Ctl("lblStatus").Text
    End Function

    ''' <summary>Pumps the form's messages until bDone holds.</summary>
    Public Sub WaitUntil(ByVal sWhat As String, ByVal bDone As Func(Of Boolean), Optional ByVal iSeconds As Integer = 60)
        ' The deadline is wall-clock time taken once at the start.
        Dim dEnd As Date = Now.AddSeconds(iSeconds)
        While Not bDone()
            ' The timeout message carries the status label text to show how far the program got.
            If Now > dEnd Then Throw New Xunit.Sdk.XunitException("Timed out waiting for " & sWhat & ". Status:" & vbLf & Status())
            ' Lets the form's handlers and timers, m_Answerer included, run on this thread between
            ' checks.
            Application.DoEvents()
            Thread.Sleep(20)
        End While
    End Sub

    Public Sub WaitForStatus(ByVal sText As String, Optional ByVal iSeconds As Integer = 60)
        WaitUntil("'" & sText & "'", Function() Status().Contains(sText), iSeconds)
    End Sub

    ''' <summary>Runs a device call off the form's thread while the form's messages are pumped.</summary>
    Public Function Run(Of T)(ByVal sWhat As String, ByVal oWork As Func(Of T)) As T
        ' The device call runs on a pool thread, because the program's answer can depend on the
        ' form's message loop, which only this thread's WaitUntil drives.
        Dim oTask As Task(Of T) = Task.Run(oWork)
        WaitUntil(sWhat, Function() oTask.IsCompleted, 90)
        ' A faulted task surfaces here, with its exception wrapped in an AggregateException.
        Return oTask.Result
    End Function

    Public Function Await(ByVal oDevice As EvolutionDevice.EvolutionDevice, ByVal sACN As String, Optional ByVal iSeconds As Integer = 60) As EvolutionDevice.DeviceMessage
        Dim oMessage As EvolutionDevice.DeviceMessage = Nothing
        WaitUntil(sACN & " at the device", Function()
                                                 ' WaitFor is called with 0 on each pass, so polling
                                                 ' for the message stays interleaved with pumping.
                                                 oMessage = oDevice.WaitFor(sACN, 0)
                                                 Return oMessage IsNot Nothing
                                             End Function, iSeconds)
        Return oMessage
    End Function

    ''' <summary>Connects a device, retrying until the program's listener is up.</summary>
    Public Shared Function NewDevice(ByVal iPort As Integer, ByVal sSerial As String) As EvolutionDevice.EvolutionDevice
        Dim oDevice As New EvolutionDevice.EvolutionDevice(iPort, sSerial)
        ' The deadline of 15 seconds from now bounds the connection retries.
        oDevice.Connect(DateTime.UtcNow.AddSeconds(15))
        Return oDevice
    End Function

    ''' <summary>Connects a device once the program listens, sends its version, and waits for the config the program pushes.</summary>
    Public Function Connect(ByVal sSerial As String, Optional ByVal iVersion As Integer = 3) As EvolutionDevice.EvolutionDevice
        ' The program's listener is up only once this status has been posted.
        WaitForStatus("Initialization Completed.")
        Dim oDevice As EvolutionDevice.EvolutionDevice = NewDevice(BtPort, sSerial)
        Assert.True(Run("BlueIDVersion ACK", Function() oDevice.SendBlueIDVersion(iVersion)))
        ' The config push ends with this message, so the caller's checks start after the whole
        ' push.
        Await(oDevice, "SendConfigSetResponseToDevice")
        Return oDevice
    End Function

    Public Sub Capture(ByVal oDevice As EvolutionDevice.EvolutionDevice, ByVal sReferenceId As String, ByVal ParamArray oPrints() As KeyValuePair(Of Integer, Byte()))
        Assert.True(Run("capture ACK", Function() oDevice.SendCapture(sReferenceId, oPrints)))
    End Sub

    ''' <summary>Queues an answer to a dialog: once a form named sFormName is open, oAction runs on it.</summary>
    Public Sub Answer(ByVal sFormName As String, ByVal oAction As Action(Of Form))
        m_Steps.Enqueue(New KeyValuePair(Of String, Action(Of Form))(sFormName, oAction))
    End Sub

    Public ReadOnly Property Answered() As Boolean
        Get
            ' True once every step has been dispatched; a dispatched action may still be pending
            ' as a posted call.
            Return m_Steps.Count = 0
        End Get
    End Property

    Private Sub m_Answerer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_Answerer.Tick
        ' An empty queue costs nothing per tick.
        If m_Steps.Count = 0 Then Exit Sub
        For Each oForm As Form In Application.OpenForms
            ' A queue key matches either the form's Name or its type name; hidden forms are passed
            ' over.
            If oForm.Visible AndAlso (oForm.Name = m_Steps.Peek().Key OrElse oForm.GetType().Name = m_Steps.Peek().Key) Then
                'Runs after this tick, so that a dialog the action opens is answered by the next step.
                oForm.BeginInvoke(m_Steps.Dequeue().Value, oForm)
                ' At most one step is dispatched per tick, so consecutive steps are at least 200
                ' ms apart.
                Exit Sub
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The timer stops first, so no step runs against a disposed form.
        m_Answerer.Stop()
        Form.Dispose()
        m_Servers.Stop()
        ' The current directory is restored before the delete, since WorkDir stays current until
        ' then.
        Environment.CurrentDirectory = m_OldDir
        ' A failed delete, for example of a file still held open, is ignored.
        Try
            Directory.Delete(WorkDir, True)
        Catch
        End Try
    End Sub
End Class
