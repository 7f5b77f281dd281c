''' <summary>
''' The officer's card in the first listed reader, through SolnoTix's SCAPI modules.
''' </summary>
Public Class CardInterOperate

    ''' <summary>
    ''' Verifies the officer's PIN, entered on the reader, and has the card answer over RandomBin.
    ''' Returns 0 with the answer in CardAnswer and its hex text, safe in a URL path, in
    ''' CardAnswerText. Otherwise returns the failing step's rc, with the step and its SCAPI text
    ''' in Message.
    ''' </summary>
    Public Function VerifyOfficerPin(ByVal RandomBin As String, ByRef Message As String, ByRef CardAnswer As String, ByRef CardAnswerText As String) As Integer
        Dim reader_list() As String = Nothing
        Dim card_type, status, try_remain, match_stt As Integer
        Dim out_size As Integer = 255
        Dim out_buf As String = Space(out_size)
        Dim step_name As String = "List_Reader"
        Dim rc As Short

        rc = SCAPI.SCAPI_COM.List_Reader(reader_list, status)
        If rc = SCAPI.SCAPI_STATUS.SCAPI_SUCCESS Then
            step_name = "Open_Reader"
            rc = SCAPI.SCAPI_COM.Open_Reader(reader_list(0), card_type, status)
        End If
        If rc = SCAPI.SCAPI_STATUS.SCAPI_SUCCESS Then
            step_name = "Verify_PIN"
            rc = SCAPI.SCAPI_OPE.Verify_PIN(card_type, SCAPI.SCAPI_OPE.PIN_ID_1, SCAPI.SCAPI_OPE.SHARE_DATA_MOI, try_remain, status)
        End If
        If rc = SCAPI.SCAPI_STATUS.SCAPI_SUCCESS Then
            step_name = "GetMatchStatus"
            rc = SCAPI.SCAPI_OPE.GetMatchStatus(SCAPI.SCAPI_OPE.REQ_TYPE_NORMAL, SCAPI.SCAPI_OPE.REQ_MODE_ENCRYPT, RandomBin, Len(RandomBin), out_buf, out_size, match_stt, status)
        End If
        SCAPI.SCAPI_COM.close_reader()

        If rc <> SCAPI.SCAPI_STATUS.SCAPI_SUCCESS Then
            Message = SCAPI.SCAPI_STATUS.error_text(step_name, rc, status)
            Return rc
        End If
        Message = ""
        CardAnswer = out_buf.Substring(0, out_size)
        CardAnswerText = ""
        SCAPI.SCAPI_UTILS.BinToStr(CardAnswer, CardAnswerText, out_size)
        Return 0
    End Function

End Class
