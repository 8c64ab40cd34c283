Namespace Global.FIOC

    ''' <summary>
    ''' File access on the FIO server through the FIO web service. Each call returns 0 on success
    ''' and 1 on failure, with the service's error (or the exception's text) in LastError.
    ''' </summary>
    Public Class clsFIOC
        ''' <summary>
        ''' This is the endpoint handed to each proxy that GetService builds. Nothing checks it, so
        ''' an empty or wrong URL only shows up as an exception inside the call, which that call's
        ''' handler catches.
        ''' </summary>
        Private m_URL As String = String.Empty
        ''' <summary>
        ''' Written only on failure, so after a successful call it still holds the text of the last
        ''' failed one.
        ''' </summary>
        Private m_LastError As String = String.Empty

        Public Property URL() As String
            Get
                URL = m_URL
            End Get
            Set(ByVal Value As String)
                m_URL = Value
            End Set
        End Property

        Public Function LastError() As String
            LastError = m_LastError
        End Function

        ''' <summary>
        ''' A new proxy is built per call, so a URL change applies to the next call with nothing to
        ''' reset.
        ''' </summary>
        Private Function GetService() As MUGEvolutionApp.FIO.FIOService
            GetService = New MUGEvolutionApp.FIO.FIOService
            GetService.Url = m_URL
        End Function

        Public Function FileExists(ByVal sFileName As String, ByRef bExists As Boolean) As Integer
            Dim sErr As String = String.Empty

            ' Preset to 1 so that both the early exit and the error handler report failure; only
            ' the final step sets 0.
            FileExists = 1
            On Error GoTo errhandler

            ' A non-zero return from X is failure, and sErr carries the service's text. bExists is
            ' passed ByRef straight through to the service call.
            If GetService().X(sFileName, bExists, sErr) <> 0 Then
                m_LastError = sErr
                Exit Function
            End If

            FileExists = 0
            Exit Function

errhandler:
            ' Exceptions from building the proxy or from the SOAP call land here, and their
            ' description becomes LastError.
            m_LastError = Err.Description
        End Function

        Public Function ReadFile(ByVal sFileName As String, ByRef oFileData() As Byte) As Integer
            Dim sErr As String = String.Empty

            ReadFile = 1
            On Error GoTo errhandler

            If GetService().R(sFileName, oFileData, sErr) <> 0 Then
                m_LastError = sErr
                Exit Function
            End If

            ReadFile = 0
            Exit Function

errhandler:
            m_LastError = Err.Description
        End Function

        Public Function WriteFile(ByVal sFileName As String, ByRef oFileData() As Byte) As Integer
            Dim sErr As String = String.Empty

            WriteFile = 1
            On Error GoTo errhandler

            If GetService().W(sFileName, oFileData, sErr) <> 0 Then
                m_LastError = sErr
                Exit Function
            End If

            WriteFile = 0
            Exit Function

errhandler:
            m_LastError = Err.Description
        End Function

        Public Function DeleteFile(ByVal sFileName As String) As Integer
            Dim sErr As String = String.Empty

            DeleteFile = 1
            On Error GoTo errhandler

            If GetService().D(sFileName, sErr) <> 0 Then
                m_LastError = sErr
                Exit Function
            End If

            DeleteFile = 0
            Exit Function

errhandler:
            m_LastError = Err.Description
        End Function
    End Class
End Namespace
