''' <summary>
''' Asks the smart-card layer for the attached readers and returns a new result object holding an
''' error code, a message and the reader list.
''' </summary>
Public Class SmartCardManipulate
	Public ErrorCode As Integer = 0
	Public ErrorMessage As String = ""
	Public ListOfSmartCardReader As List(Of String)

	Public Function get_list_of_reader() As SmartCardManipulate
		Dim RetValue As Short
		Dim SCard_Readder() As String

		' The caller's own instance is left unchanged; on failure the returned object's
		' ListOfSmartCardReader stays Nothing, so callers check ErrorCode first.
		get_list_of_reader = New SmartCardManipulate
		Dim readerErrorCode As Integer

		RetValue = SCAPI_COM.List_Reader(SCard_Readder, readerErrorCode)

		If (RetValue <> SCAPI_STATUS.SCAPI_SUCCESS) Then
			' The stored code is the reader-level code from List_Reader, not RetValue.
			get_list_of_reader.ErrorCode = readerErrorCode
			SCAPI_STATUS.error_msg("List_Reader", RetValue, readerErrorCode)
		Else
			get_list_of_reader.ErrorCode = 0
			get_list_of_reader.ErrorMessage = ""
			get_list_of_reader.ListOfSmartCardReader = New List(Of String)(SCard_Readder)
		End If
	End Function

End Class
