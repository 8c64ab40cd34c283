''' <summary>
''' Logon dialog. Display clears LogonSuccess, uses LogonTitle as the caption when it is not empty,
''' and blocks in ShowDialog until the form closes; callers then read LogonSuccess and UserName. A
''' refusal from UserLogonR shows its ErrorStr and keeps the dialog open for another try. A warning
''' is shown but the logon still succeeds. Cancel, closing the window or any exception leaves
''' LogonSuccess False.
''' </summary>
Public Class frmLogon
    Private m_LogonTitle As String = ""
    Private m_FPSURL As String = ""
    Private m_LogonSuccess As Boolean = False
    Private m_UserName As String = ""

    Public Property LogonTitle() As String
        Get
            LogonTitle = m_LogonTitle
        End Get
        Set(ByVal Value As String)
            m_LogonTitle = Value
        End Set
    End Property

    Public Property FPSURL() As String
        Get
            FPSURL = m_FPSURL
        End Get
        Set(ByVal Value As String)
            m_FPSURL = Value
        End Set
    End Property

    Public ReadOnly Property LogonSuccess() As Boolean
        Get
            LogonSuccess = m_LogonSuccess
        End Get
    End Property

    Public ReadOnly Property UserName() As String
        Get
            UserName = m_UserName
        End Get
    End Property

    Public Sub Display()
        ' Cleared first so that a reused instance reports False unless OK succeeds again.
        m_LogonSuccess = False
        If Len(m_LogonTitle) > 0 Then
            Me.Text = m_LogonTitle
        End If
        Me.ShowDialog()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim fpsService As FPS.FPS
        Dim oRet As FPS.UserLogonRet

        On Error GoTo errhandler

        'With an FPS server the user and password are checked there; otherwise the name is taken as typed.
        If m_FPSURL.Length > 0 Then
            fpsService = New FPS.FPS
            fpsService.Url = m_FPSURL
            oRet = fpsService.UserLogonR(txtUserName.Text, txtPassword.Text)
            If oRet.Success = False Then
                MsgBox(oRet.ErrorStr, MsgBoxStyle.OkOnly, Me.Text)
                Exit Sub
            End If
            If oRet.Warning Then
                MsgBox(oRet.WarningMsg, MsgBoxStyle.OkOnly, Me.Text)
            End If
        End If

        m_UserName = txtUserName.Text
        m_LogonSuccess = True
        Me.Close()
        Exit Sub

' Errors from the SOAP call, such as an unreachable URL, land here and keep the dialog open.
errhandler:
        MsgBox("Logon failed. " & Err.Description, MsgBoxStyle.OkOnly, Me.Text)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        m_LogonSuccess = False
        Me.Close()
    End Sub
End Class
