Namespace Global.DOPOnLineInterfaceClassLibrary

    ''' <summary>
    ''' The officer's identity for on-line validation with the registry: the PID and the card ID
    ''' (the card serial) of the officer's card in the first listed reader.
    ''' </summary>
    Public Class OfficerInfoForOnLineValidationWithDOPA
        Public pid As String = ""
        Public cid As String = ""

        ''' <summary>
        ''' Returns a new instance read from the inserted card. A failing step throws, with the
        ''' step and its SCAPI text in the message.
        ''' </summary>
        Public Function getOfficerInfor() As OfficerInfoForOnLineValidationWithDOPA
            Dim officer As New OfficerInfoForOnLineValidationWithDOPA
            Dim reader_list() As String = Nothing
            Dim card_type, status As Integer
            Dim card_sn As String = Space(100)
            Dim chip As String = Space(100)
            Dim os As String = Space(100)
            Dim pre_perso As String = Space(100)
            Dim perso As String = Space(100)
            Dim rc As Short

            rc = SCAPI_COM.List_Reader(reader_list, status)
            If rc <> SCAPI_STATUS.SCAPI_SUCCESS Then SCAPI_STATUS.error_msg("List_Reader", rc, status)
            rc = SCAPI_COM.Open_Reader(reader_list(0), card_type, status)
            If rc <> SCAPI_STATUS.SCAPI_SUCCESS Then SCAPI_STATUS.error_msg("Open_Reader", rc, status)
            rc = SCAPI_COM.GetCardInfo(card_sn, chip, os, pre_perso, perso, status)
            SCAPI_COM.close_reader()
            If rc <> SCAPI_STATUS.SCAPI_SUCCESS Then SCAPI_STATUS.error_msg("GetCardInfo", rc, status)

            officer.cid = card_sn.Trim
            officer.pid = New SolnoTix.PeopleData().load_data(reader_list(0), "MOI_AID").pid
            Return officer
        End Function
    End Class

End Namespace
