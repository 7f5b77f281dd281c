''' <summary>
''' Thin wrappers over the card-data functions of scapi_ope.dll: reading applet information,
''' verifying a PIN and reading data blocks. Each calls one DLL function and copies the DLL's status
''' into err_code whether or not the call failed. It returns the Short rc, which the caller tests
''' against SCAPI_STATUS.SCAPI_SUCCESS and can pass to SCAPI_STATUS.error_msg or error_text. No
''' reader or session handle is passed, so they act on the reader and applet the DLL holds from
''' SCAPI_COM's Open_Reader and Select_Applet.
''' </summary>
Public Module SCAPI_OPE
    ''' <summary>
    ''' The applet state values 4, 8 and 128 are each a single bit (&amp;H4, &amp;H8, &amp;H80).
    ''' </summary>
    Public Const APPLET_STATE_ADMINISTRATOR As Short = 4
    Public Const APPLET_STATE_OPERATIONAL As Short = 8
    Public Const APPLET_STATE_LOCKED As Short = 128
    Public Const AUTH_STATUS_AUTHENTICATED As Short = 1
    Public Const AUTH_STATUS_NOT_AUTHENTICATE As Short = 0
    Public Const PIN_ID_1 As Short = 0
    Public Const PIN_ID_2 As Short = 1
    Public Const pin_size As Short = 32
    Public Const AUTHORIZE_FP As Short = 0
    Public Const AUTHORIZE_PIN As Short = 1
    Public Const VERIFY_PIN_STT_PASS As Short = 1
    Public Const VERIFY_PIN_STT_FAILED As Short = -1

    ''' <summary>
    ''' The two block sets reuse ids 0 and 1, so a bare block_id does not tell which set it belongs
    ''' to.
    ''' </summary>
    Public Const DATA_BLOCK_MOI_1 As Short = 0
    Public Const DATA_BLOCK_MOI_2 As Short = 1
    Public Const DATA_BLOCK_MOI_3 As Short = 2
    Public Const DATA_BLOCK_HTH_1 As Short = 0
    Public Const DATA_BLOCK_HTH_2 As Short = 1

    ''' <summary>
    ''' 32768 (&amp;H8000) and 65535 (&amp;HFFFF) exceed Short's maximum of 32767, which is why
    ''' those two are Integer; 16384 is the single bit &amp;H4000.
    ''' </summary>
    Public Const SHARE_DATA_NONE As Short = 0
    Public Const SHARE_DATA_MOI As Integer = 32768
    Public Const SHARE_DATA_HTH As Short = 16384
    Public Const SHARE_DATA_NON_MOI As Short = 1
    Public Const SHARE_DATA_CHANGE_PIN As Integer = 65535

    ''' <summary>
    ''' The names of these values match the req_type and req_mode parameters of GetMatchStatus.
    ''' </summary>
    Public Const REQ_TYPE_NORMAL As Short = 0
    Public Const REQ_TYPE_3DES As Short = 1
    Public Const REQ_TYPE_RSA As Short = 2
    Public Const REQ_MODE_ENCRYPT As Short = 0
    Public Const REQ_MODE_DECRYPT As Short = 1

    Public Const MATCH_STATUS_NOT_MATCH As Short = 0
    Public Const MATCH_STATUS_MATCH As Short = 1
    Public Const MATCH_STATUS_MATCHED As Short = 2
    Public Const MATCH_STATUS_BLOCK_SIZE As Short = 150

    ''' <summary>
    ''' Unlike SCAPI_COM's declarations, these take their strings ByRef, so the wrappers hand the
    ''' caller's variables straight to the DLL.
    ''' </summary>
    Public Declare Function GetInfoADM Lib "scapi_ope.dll" (ByRef version As String, ByRef status As Integer, ByRef authorize As Integer, ByRef laser_number As String, ByRef p4 As Integer) As Short
    Public Declare Function GetInfoACM Lib "scapi_ope.dll" (ByRef version As String, ByRef auth_status As Integer, ByRef status As Integer) As Short
    Public Declare Function GetInfoTemplate Lib "scapi_ope.dll" (ByRef version As String, ByRef status As Integer, ByRef share_data As String, ByRef p3 As Integer) As Short
    Public Declare Function VerifyPIN Lib "scapi_ope.dll" (ByVal pin_id As Integer, ByVal share_data As Integer, ByRef try_remain As Integer, ByRef status As Integer) As Short
    Public Declare Function ReadData Lib "scapi_ope.dll" (ByVal block_id As Integer, ByVal offset As Integer, ByVal data_size As Integer, ByVal data_buf As String, ByRef status As Integer) As Short
    Public Declare Function GetMatchStatus Lib "scapi_ope.dll" (ByVal req_type As Integer, ByVal req_mode As Integer, ByVal in_buf As String, ByVal in_size As Integer, ByVal out_buf As String, ByRef out_size As Integer, ByRef match_stt As Integer, ByRef status As Integer) As Short
    Public Declare Function SwitchAuthorize Lib "scapi_ope.dll" (ByRef status As Integer) As Short
    Public Declare Function DerivePIN Lib "scapi_ope.dll" (ByRef pin As String, ByVal pin_len As Integer, ByRef dpin As String, ByRef dpin_len As Integer) As Short


    Public Function GetInfo_ADM(ByVal card_type As Integer, ByRef version As String, ByRef state As Integer, ByRef authorize As Integer, ByRef laser_number As String, ByRef err_code As Integer) As Short
        Dim rc As Short = 0
        Dim status As Integer = 0

        rc = GetInfoADM(version, state, authorize, laser_number, status)
        err_code = status
        Return rc
    End Function
    Public Function GetInfo_ACM(ByVal card_type As Integer, ByRef version As String, ByRef auth_status As Integer, ByRef err_code As Integer) As Short
        Dim rc As Short = 0
        Dim status As Integer = 0

        rc = GetInfoACM(version, auth_status, status)
        err_code = status
        Return rc
    End Function
    Public Function GetInfo_Template(ByVal card_type As Integer, ByRef version As String, ByRef state As Integer, ByRef share_data As String, ByRef err_code As Integer) As Short
        Dim rc As Short = 0
        Dim status As Integer = 0

        rc = GetInfoTemplate(version, state, share_data, status)
        err_code = status
        Return rc
    End Function
    Public Function Verify_PIN(ByVal card_type As Integer, ByVal pin_id As Integer, ByVal share_data As Integer, ByRef try_remain As Integer, ByRef err_code As Integer) As Short
        Dim rc As Short = 0
        Dim status As Integer = 0
        Dim remain As Integer = 0

        ' The DLL fills a local remain, which is then copied out, so try_remain is written on
        ' every call, including failed ones.
        rc = VerifyPIN(pin_id, share_data, remain, status)
        try_remain = remain
        err_code = status
        Return rc
    End Function

    Public Function Read_Data(ByVal card_type As Integer, ByVal block_id As Integer, ByVal offset As Integer, ByVal data_size As Integer, ByRef dataBuf As String, ByRef err_code As Integer) As Short
        Dim rc As Short = 0
        Dim status As Integer = 0

        ' dataBuf is handed to the DLL as a ByVal String output buffer, like the space-filled
        ' buffers in SCAPI_COM.
        rc = ReadData(block_id, offset, data_size, dataBuf, status)
        err_code = status
        Return rc
    End Function


End Module
