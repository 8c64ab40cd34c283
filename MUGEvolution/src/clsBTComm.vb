Partial Public Class clsMUGEvolution

	Partial Private Class clsBTComm

		''' <summary>
		''' True with oUUID set when New Guid accepts sUUID; any error there, Nothing included,
		''' gives False.
		''' </summary>
		Private Function GuidTryParse(ByVal sUUID As String, ByRef oUUID As Guid) As Boolean
			On Error GoTo ErrHandler

			oUUID = New Guid(sUUID)

			GuidTryParse = True
			Exit Function

ErrHandler:
			GuidTryParse = False
		End Function
	End Class
End Class
