' Maps scan positions of the MUGLiveScan.Fingers enumeration to file prefixes, bitmap file names
' and display labels, and maps labels back to numeric position codes. Path holds the folder where
' print bitmaps live. Path must be set before PurgeOldPrints or IsFingerSaved, since both join it
' to the name from GetPrintFileName. PurgeOldPrints deletes the bitmap for each position from
' MINFINGERCONSTANT through MAXFINGERCONSTANT, and IsFingerSaved tests whether one bitmap exists.
' ReadFile loads a whole file into a byte array and, on failure, leaves a message that LastError
' returns.
Imports System.IO


Public Class clsLSUICommon
    ''' <summary>
    ''' Set only by ReadFile's error handler and read back through LastError.
    ''' </summary>
    Private m_sLastError As String
    Private m_sPath As String
    ''' <summary>
    ''' Bounds of the position range PurgeOldPrints walks. They are public, so callers can change
    ''' the sweep after construction.
    ''' </summary>
    Public MINFINGERCONSTANT As Integer
    Public MAXFINGERCONSTANT As Integer

    Public Sub New()
        MINFINGERCONSTANT = 1
        MAXFINGERCONSTANT = 23
    End Sub
    Public Function LastError() As String
        LastError = m_sLastError
    End Function
    ''' <summary>
    ''' Setting always leaves a trailing forward slash, so callers can append a bare file name. For
    ''' example, "C:\prints" becomes "C:\prints/", while "C:\prints/" is kept as is.
    ''' </summary>
    Public Property Path() As Object
        Get
            Path = m_sPath
        End Get
        Set(ByVal Value As Object)
            m_sPath = Value

            If Right(m_sPath, 1) <> "/" Then
                m_sPath = m_sPath & "/"
            End If
        End Set
    End Property
    Public Sub PurgeOldPrints()
        Dim iFinger As Integer
        Dim sFileName As String

        ' Errors from Kill, such as a bitmap that was never saved, are ignored so the loop goes on
        ' to the next position.
        On Error Resume Next

        ' Each integer from 1 to 23 by default is passed as a Fingers value. Values with no prefix
        ' give an empty name and are skipped.
        For iFinger = MINFINGERCONSTANT To MAXFINGERCONSTANT
            sFileName = GetPrintFileName(iFinger)

            If sFileName <> "" Then
                Kill(m_sPath & sFileName)
            End If
        Next iFinger
    End Sub
    ''' <summary>
    ''' Builds the bitmap name from the prefix: RIGHTTHUMB gives "RT" and so "RT.BMP". An unknown
    ''' position gives an empty string, which PurgeOldPrints and IsFingerSaved treat as nothing to
    ''' touch.
    ''' </summary>
    Public Function GetPrintFileName(ByVal iPrint As MUGLiveScan.Fingers) As String
        Dim sPrefix As String

        sPrefix = GetPrintPrefix(iPrint)

        If sPrefix = "" Then
            GetPrintFileName = ""
        Else
            GetPrintFileName = sPrefix & ".BMP"
        End If
    End Function
    ''' <summary>
    ''' Prefixes start with R or L for the hand. TWOTHUMBS has a prefix here but no entry in
    ''' GetPrintLabel, so it has a file name but no label.
    ''' </summary>
    Public Function GetPrintPrefix(ByVal iPrint As MUGLiveScan.Fingers) As String
        Select Case iPrint
            Case MUGLiveScan.Fingers.RIGHTSLAP
                GetPrintPrefix = "RS"
            Case MUGLiveScan.Fingers.RIGHTWHORL
                GetPrintPrefix = "RST"
            Case MUGLiveScan.Fingers.RIGHTFULLPALM
                GetPrintPrefix = "RFP"
            Case MUGLiveScan.Fingers.RIGHTUPPERPALM
                GetPrintPrefix = "RUP"
            Case MUGLiveScan.Fingers.RIGHTLOWERPALM
                GetPrintPrefix = "RLP"
            Case MUGLiveScan.Fingers.RIGHTWRITERSPALM
                GetPrintPrefix = "RWP"
            Case MUGLiveScan.Fingers.RIGHTTHUMB
                GetPrintPrefix = "RT"
            Case MUGLiveScan.Fingers.RIGHTINDEX
                GetPrintPrefix = "RI"
            Case MUGLiveScan.Fingers.RIGHTMIDDLE
                GetPrintPrefix = "RM"
            Case MUGLiveScan.Fingers.RIGHTRING
                GetPrintPrefix = "RR"
            Case MUGLiveScan.Fingers.RIGHTLITTLE
                GetPrintPrefix = "RL"
            Case MUGLiveScan.Fingers.LEFTSLAP
                GetPrintPrefix = "LS"
            Case MUGLiveScan.Fingers.LEFTWHORL
                GetPrintPrefix = "LST"
            Case MUGLiveScan.Fingers.LEFTFULLPALM
                GetPrintPrefix = "LFP"
            Case MUGLiveScan.Fingers.LEFTUPPERPALM
                GetPrintPrefix = "LUP"
            Case MUGLiveScan.Fingers.LEFTLOWERPALM
                GetPrintPrefix = "LLP"
            Case MUGLiveScan.Fingers.LEFTWRITERSPALM
                GetPrintPrefix = "LWP"
            Case MUGLiveScan.Fingers.LEFTTHUMB
                GetPrintPrefix = "LT"
            Case MUGLiveScan.Fingers.LEFTINDEX
                GetPrintPrefix = "LI"
            Case MUGLiveScan.Fingers.LEFTMIDDLE
                GetPrintPrefix = "LM"
            Case MUGLiveScan.Fingers.LEFTRING
                GetPrintPrefix = "LR"
            Case MUGLiveScan.Fingers.LEFTLITTLE
                GetPrintPrefix = "LL"
            Case MUGLiveScan.Fingers.TWOTHUMBS
                GetPrintPrefix = "2ST"
            Case Else
                GetPrintPrefix = ""
        End Select
    End Function
    ''' <summary>
    ''' Reverse of GetPrintLabel, but it returns bare numbers rather than enum members. "Right Two
    ''' Fingers" and "Left Two Fingers" are extra labels that give the same codes as "Right Slap"
    ''' and "Left Slap". Text that matches no case returns -1.
    ''' </summary>
    Public Function GetPrintNumber(ByVal sLabel As String) As MUGLiveScan.Fingers
        Select Case sLabel
            Case "Right Slap"
                GetPrintNumber = 14  'MUG Enumerators don't match LiveScan
            Case "Right Two Fingers"  'This is the SWIFT title
                GetPrintNumber = 14  'MUG Enumerators don't match LiveScan
            Case "Right Thumb Slap"
                GetPrintNumber = 13  'MUG Enumerators don't match LiveScan
            Case "Right Full Palm"
                GetPrintNumber = 22  'MUG Enumerators don't match LiveScan
            Case "Right Upper Palm"
                GetPrintNumber = 17  'MUG Enumerators don't match LiveScan
            Case "Right Lower Palm"
                GetPrintNumber = 16  'MUG Enumerators don't match LiveScan
            Case "Right Writer Palm"
                GetPrintNumber = 15  'MUG Enumerators don't match LiveScan
            Case "Right Thumb"
                GetPrintNumber = 1
            Case "Right Index"
                GetPrintNumber = 2
            Case "Right Middle"
                GetPrintNumber = 3
            Case "Right Ring"
                GetPrintNumber = 4
            Case "Right Little"
                GetPrintNumber = 5
            Case "Left Slap"
                GetPrintNumber = 11 'MUG Enumerators don't match LiveScan
            Case "Left Two Fingers" 'This is the SWIFT title
                GetPrintNumber = 11 'MUG Enumerators don't match LiveScan
            Case "Left Thumb Slap"
                GetPrintNumber = 12 'MUG Enumerators don't match LiveScan
            Case "Left Full Palm"
                GetPrintNumber = 21 'MUG Enumerators don't match LiveScan
            Case "Left Upper Palm"
                GetPrintNumber = 20 'MUG Enumerators don't match LiveScan
            Case "Left Lower Palm"
                GetPrintNumber = 19 'MUG Enumerators don't match LiveScan
            Case "Left Writer Palm"
                GetPrintNumber = 18 'MUG Enumerators don't match LiveScan
            Case "Left Thumb"
                GetPrintNumber = 6  'MUG Enumerators don't match LiveScan
            Case "Left Index"
                GetPrintNumber = 7  'MUG Enumerators don't match LiveScan
            Case "Left Middle"
                GetPrintNumber = 8  'MUG Enumerators don't match LiveScan
            Case "Left Ring"
                GetPrintNumber = 9  'MUG Enumerators don't match LiveScan
            Case "Left Little"
                GetPrintNumber = 10 'MUG Enumerators don't match LiveScan
            Case Else
                GetPrintNumber = -1
        End Select
    End Function
    ''' <summary>
    ''' Path must be set first, since the name from GetPrintFileName is joined to it. Positions with
    ''' no file name report False without touching the disk.
    ''' </summary>
    Public Function IsFingerSaved(ByVal iPrint As MUGLiveScan.Fingers) As Boolean
        Dim sFileName As String

        sFileName = GetPrintFileName(iPrint)

        If sFileName = "" Then
            IsFingerSaved = False
        Else
            sFileName = m_sPath & sFileName
            ' Dir returns an empty string when no file matches, so True means the bitmap exists in
            ' the Path folder.
            IsFingerSaved = (Dir(sFileName) <> "")
        End If
    End Function
    ''' <summary>
    ''' Labels here are the same text GetPrintNumber accepts, so a label can be turned back into a
    ''' code. Any unlisted value, TWOTHUMBS included, gives an empty string.
    ''' </summary>
    Public Function GetPrintLabel(ByVal iPrint As MUGLiveScan.Fingers) As String
        Select Case iPrint
            Case MUGLiveScan.Fingers.RIGHTSLAP
                GetPrintLabel = "Right Slap"
            Case MUGLiveScan.Fingers.RIGHTWHORL
                GetPrintLabel = "Right Thumb Slap"
            Case MUGLiveScan.Fingers.RIGHTFULLPALM
                GetPrintLabel = "Right Full Palm"
            Case MUGLiveScan.Fingers.RIGHTUPPERPALM
                GetPrintLabel = "Right Upper Palm"
            Case MUGLiveScan.Fingers.RIGHTLOWERPALM
                GetPrintLabel = "Right Lower Palm"
            Case MUGLiveScan.Fingers.RIGHTWRITERSPALM
                GetPrintLabel = "Right Writer Palm"
            Case MUGLiveScan.Fingers.RIGHTTHUMB
                GetPrintLabel = "Right Thumb"
            Case MUGLiveScan.Fingers.RIGHTINDEX
                GetPrintLabel = "Right Index"
            Case MUGLiveScan.Fingers.RIGHTMIDDLE
                GetPrintLabel = "Right Middle"
            Case MUGLiveScan.Fingers.RIGHTRING
                GetPrintLabel = "Right Ring"
            Case MUGLiveScan.Fingers.RIGHTLITTLE
                GetPrintLabel = "Right Little"
            Case MUGLiveScan.Fingers.LEFTSLAP
                GetPrintLabel = "Left Slap"
            Case MUGLiveScan.Fingers.LEFTWHORL
                GetPrintLabel = "Left Thumb Slap"
            Case MUGLiveScan.Fingers.LEFTFULLPALM
                GetPrintLabel = "Left Full Palm"
            Case MUGLiveScan.Fingers.LEFTUPPERPALM
                GetPrintLabel = "Left Upper Palm"
            Case MUGLiveScan.Fingers.LEFTLOWERPALM
                GetPrintLabel = "Left Lower Palm"
            Case MUGLiveScan.Fingers.LEFTWRITERSPALM
                GetPrintLabel = "Left Writer Palm"
            Case MUGLiveScan.Fingers.LEFTTHUMB
                GetPrintLabel = "Left Thumb"
            Case MUGLiveScan.Fingers.LEFTINDEX
                GetPrintLabel = "Left Index"
            Case MUGLiveScan.Fingers.LEFTMIDDLE
                GetPrintLabel = "Left Middle"
            Case MUGLiveScan.Fingers.LEFTRING
                GetPrintLabel = "Left Ring"
            Case MUGLiveScan.Fingers.LEFTLITTLE
                GetPrintLabel = "Left Little"
            Case Else
                GetPrintLabel = ""
        End Select
    End Function
    ''' <summary>
    ''' Returns True with the bytes in oFileContents and the size in lLength. On any error it
    ''' returns False and stores a message for LastError instead of raising.
    ''' </summary>
    Public Function ReadFile(ByVal sFileName As String, ByRef oFileContents() As Byte, ByRef lLength As Long) As Boolean
        Dim fFile As FileStream
        Dim sPhase As String

        ReadFile = False
        On Error GoTo ErrHandler


        ' sPhase names the step in progress so the error message tells where it failed, e.g.
        ' "read" if the read call raised.
        sPhase = "begin"
        fFile = New FileStream(sFileName, FileMode.Open, FileAccess.Read)

        sPhase = "len"
        lLength = fFile.Length
        sPhase = "redim"
        ' Sizes the array to exactly the file length. The upper bound is the length minus one, so
        ' a 100-byte file gives indexes 0 to 99.
        ReDim oFileContents(lLength - 1)

        sPhase = "read"
        fFile.Read(oFileContents, 0, lLength)

        sPhase = "close"
        fFile.Close()

        ReadFile = True
        Exit Function
ErrHandler:
        ' The message holds the class and method name, the failed phase, and the error number and
        ' description.
        m_sLastError = "Error (" & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod.Name & ") - " & sPhase & ": " & Err.Number & " - " & Err.Description
        ' Closes the stream when the failure came after it was opened, so the file is not left
        ' held open.
        If Not fFile Is Nothing Then fFile.Close()
    End Function

End Class
