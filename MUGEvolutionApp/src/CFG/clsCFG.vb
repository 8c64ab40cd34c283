Namespace CFG

    ''' <summary>
    ''' Reads a file of Key=Value lines. Keys may hold spaces ("NFIQ Threshold"); a missing key or
    ''' file gives "". Opening a file again replaces the values read before.
    ''' </summary>
    Public Class clsCFG
        Private m_Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Function OpenCfgFile(ByVal sFileName As String) As Integer
            Dim sLine As String
            Dim iPos As Integer

            OpenCfgFile = 1
            m_Values.Clear()

            On Error GoTo errhandler

            For Each sLine In System.IO.File.ReadAllLines(sFileName)
                iPos = InStr(sLine, "=")
                If iPos > 1 Then
                    m_Values(Trim(Left(sLine, iPos - 1))) = Trim(Mid(sLine, iPos + 1))
                End If
            Next

            OpenCfgFile = 0
            Exit Function

errhandler:
            Exit Function
        End Function

        Public Function GetVal(ByVal sKey As String) As String
            If m_Values.ContainsKey(sKey) Then
                Return m_Values(sKey)
            End If
            Return ""
        End Function
    End Class
End Namespace
