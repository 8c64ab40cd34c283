Imports MUGEvolutionApp

''' <summary>The rules the jobs rest on: config files, finger names and files, the rolling log, the message list.</summary>
Public Class RulesTests
    ''' <summary>
    ''' A separate temp folder for each test instance.
    ''' </summary>
    Private ReadOnly m_Dir As String = Path.Combine(Path.GetTempPath(), "mugrules" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(m_Dir)
    End Sub

    <Fact>
    Public Sub CfgReadsKeysWithSpacesAndGivesEmptyForMissing()
        Dim sFile As String = Path.Combine(m_Dir, "a.cfg")
        ' The file mixes spaces around "=", an "=" inside a value, and a line with no "=".
        File.WriteAllText(sFile, "SubmitDir=Submit\" & vbCrLf & "NFIQ Threshold = 3" & vbCrLf & "MESSAGE=a=b" & vbCrLf & "no equals here" & vbCrLf)
        Dim oCfg As New CFG.clsCFG
        Assert.Equal(0, oCfg.OpenCfgFile(sFile))
        Assert.Equal("Submit\", oCfg.GetVal("SubmitDir"))
        ' Spaces around the "=" are trimmed from both key and value: "NFIQ Threshold = 3" gives
        ' "3" for "NFIQ Threshold".
        Assert.Equal("3", oCfg.GetVal("NFIQ Threshold"))
        ' Only the first "=" splits key from value, so the value keeps "a=b".
        Assert.Equal("a=b", oCfg.GetVal("MESSAGE"))
        Assert.Equal("", oCfg.GetVal("FPSURL"))

        'Opening another file, or a missing one, replaces what was read.
        Assert.Equal(1, oCfg.OpenCfgFile(Path.Combine(m_Dir, "missing.cfg")))
        Assert.Equal("", oCfg.GetVal("SubmitDir"))
    End Sub

    <Fact>
    Public Sub FingerLabelsNumbersAndFilesAgree()
        Dim oCommon As New clsLSUICommon
        ' Finger numbers 1 to 22 map to labels, and the labels map back to the same numbers.
        For iFinger As Integer = 1 To 22
            Dim sLabel As String = oCommon.GetPrintLabel(CType(iFinger, MUGEvolution.MUGLiveScan.Fingers))
            Assert.Equal(iFinger, CInt(oCommon.GetPrintNumber(sLabel)))
        Next
        Assert.Equal(MUGEvolution.MUGLiveScan.Fingers.RIGHTINDEX, oCommon.GetPrintNumber("Right Index"))
        Assert.Equal(MUGEvolution.MUGLiveScan.Fingers.LEFTSLAP, oCommon.GetPrintNumber("Left Two Fingers"))
        ' Label lookup is case-sensitive: "Right index" gives -1.
        Assert.Equal(-1, CInt(oCommon.GetPrintNumber("Right index")))
        Assert.Equal("", oCommon.GetPrintLabel(MUGEvolution.MUGLiveScan.Fingers.TWOTHUMBS))
        ' TWOTHUMBS has no label but still has a file name; finger 0 has neither.
        Assert.Equal("2ST.BMP", oCommon.GetPrintFileName(MUGEvolution.MUGLiveScan.Fingers.TWOTHUMBS))
        Assert.Equal("", oCommon.GetPrintFileName(CType(0, MUGEvolution.MUGLiveScan.Fingers)))

        'Saved prints are found and purged in the common folder.
        oCommon.Path = m_Dir
        File.WriteAllText(Path.Combine(m_Dir, "LI.BMP"), "x")
        Assert.True(oCommon.IsFingerSaved(MUGEvolution.MUGLiveScan.Fingers.LEFTINDEX))
        Assert.False(oCommon.IsFingerSaved(MUGEvolution.MUGLiveScan.Fingers.RIGHTINDEX))
        oCommon.PurgeOldPrints()
        Assert.False(File.Exists(Path.Combine(m_Dir, "LI.BMP")))
    End Sub

    <Fact>
    Public Sub ScreenLogKeepsTheLast25MessagesOldestFirst()
        Dim oLog As New ScreenLog.clsScreenLog
        Dim oLabel As New Label
        ' 26 messages are posted, one more than the 25 kept, so the oldest, message 1, is dropped.
        For i As Integer = 1 To 26
            oLog.PostMessageToForm("message " & i, oLabel)
        Next
        ' A whitespace-only post adds no line, since the last line is still message 26.
        oLog.PostMessageToForm("   ", oLabel)
        Dim sLines() As String = oLabel.Text.Split(CChar(vbLf))
        ' Splitting on LF yields exactly 25 parts, so the text has no trailing newline.
        Assert.Equal(25, sLines.Length)
        ' Each line ends in ": " followed by the message, after a prefix the test does not check.
        Assert.EndsWith(": message 2", sLines(0))
        Assert.EndsWith(": message 26", sLines(24))
    End Sub

    <Fact>
    Public Sub MessageListIsKeyedByMessageIdAndIndexedFromZero()
        Dim oList As New clsMessageList
        oList.AddRec(New clsMessage With {.MessageId = "A", .UniqueId = "1"})
        oList.AddRec(New clsMessage With {.MessageId = "B", .UniqueId = "2"})
        ' MessageId keys ignore case: "a" collides with "A" and throws ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() oList.AddRec(New clsMessage With {.MessageId = "a"}))
        Assert.Equal("1", oList.GetRecByIndex(0).UniqueId)
        oList.RemoveRec("A")
        ' Indices follow insertion order, and removing the first record shifts the rest down.
        Assert.Equal("2", oList.GetRecByIndex(0).UniqueId)
        ' An index past the end returns Nothing instead of throwing.
        Assert.Null(oList.GetRecByIndex(1))
        Assert.Equal(1, oList.Count)
    End Sub
End Class
