''' <summary>
''' Holds the code tables for scapi_ope.dll results and turns the codes into messages. A failed call
''' yields two numbers: rc, a class code that is 0 on success and negative otherwise, and status, a
''' detail code read according to that class. error_msg and error_text switch on rc. For the SCAPI
''' class they translate status through GetSCAPIErrText and for the SAS class through GetSASErrText,
''' and they print it raw, in hex or decimal, for the others. ShowErrRenlanex and ShowErrIkno work
''' apart from rc, mapping short string codes to text, and the first passes anything it does not
''' know to the second.
''' </summary>
Public Class SCAPI_STATUS
    ''' <summary>
    ''' Only 0 means success; each negative value decides how error_msg and error_text render the
    ''' accompanying status.
    ''' </summary>
    Public Const SCAPI_SUCCESS As Short = 0
    Public Const SCAPI_FAILED As Short = -1
    Public Const SCAPI_SCARD_FAILED As Short = -2
    Public Const SCAPI_BIOCARDAPI_FAILED As Short = -3
    Public Const SCAPI_BRC100T_FAILED As Short = -4
    Public Const SAS_FAILED As Short = -5
    Public Const APC_FAILED As Short = -9

    ''' <summary>
    ''' Written in hex but laid out in decimal blocks: &amp;H3E9 is 1001, &amp;H44D is 1101,
    ''' &amp;H4B1 is 1201, &amp;H5DD is 1501, &amp;H7D1 is 2001 and &amp;HBB9 is 3001, which helps
    ''' when matching a status printed in decimal.
    ''' </summary>
    Public Const SCAPI_STATUS_INCORRECT_PIN As Short = &H3E9
    Public Const SCAPI_STATUS_PIN_CURRENTLY_BLOCKED As Short = &H3EA
    Public Const SCAPI_STATUS_NO_PERMIT_FROM_CARD_HOLDER As Short = &H3EB
    Public Const SCAPI_STATUS_NOT_FP_AUTHORIZE As Short = &H3EC
    Public Const SCAPI_STATUS_NOT_PIN_AUTHORIZE As Short = &H3ED
    Public Const SCAPI_STATUS_AUTHENTICATION_FAILED As Short = &H3F3
    Public Const SCAPI_STATUS_KEY_CURRENTLY_BLOCKED As Short = &H3F4
    Public Const SCAPI_STATUS_NO_PERMISSION As Short = &H3FE
    Public Const SCAPI_STATUS_SECURITY_STATUS_NOT_SATISFIED As Short = &H3FF
    Public Const SCAPI_STATUS_CONDITION_NOT_SATISFIED As Short = &H400
    Public Const SCAPI_STATUS_APPLICATION_NOT_EXIST As Short = &H44D
    Public Const SCAPI_STATUS_APPLICATION_INVALIDATED As Short = &H44E
    Public Const SCAPI_STATUS_SAME_OR_UNKNOWN_OR_INAPPROPIATE_STATUS As Short = &H44F
    Public Const SCAPI_STATUS_FUNCTION_NOT_SUPPORT As Short = &H4B1
    Public Const SCAPI_STATUS_INPUT_INCORRECT As Short = &H4B2
    Public Const SCAPI_STATUS_WRONG_OPTION As Short = &H4B3
    Public Const SCAPI_STATUS_REFERENCE_DATA_INVALID As Short = &H4BB
    Public Const SCAPI_STATUS_REFERENCE_DATA_NOT_FOUND As Short = &H4BC
    Public Const SCAPI_STATUS_CARD_LOCKED As Short = &H5DD
    Public Const SCAPI_STATUS_IDCARD_INTERNAL_ERROR As Short = &H7CE
    Public Const SCAPI_STATUS_IDCARD_UNKNOWN_ERROR As Short = &H7CF
    Public Const SCAPI_STATUS_UNKNOWN_READER As Short = &H7D1
    Public Const SCAPI_STATUS_NO_CARD_PRESENT As Short = &H7D2
    Public Const SCAPI_STATUS_READER_NOT_OPEN_YET As Short = &H7D3
    Public Const SCAPI_STATUS_UNKNOWN_CARD_TYPE As Short = &H7D4
    Public Const SCAPI_STATUS_SYSTEM_CANCELLED As Short = &HBB9
    Public Const SCAPI_STATUS_COMMUNICATION_ERROR As Short = &HBBA
    Public Const SCAPI_STATUS_CID_NOT_FOUND As Short = &HBC3
    Public Const SCAPI_STATUS_ENCODING_ERROR As Short = &HBC4
    Public Const SCAPI_STATUS_ENCODING_UNKNOWN_ERROR As Short = &HC1B
    ''' <summary>
    ''' &amp;H1F41 is 8001 and &amp;H2329 is 9001; error_msg shows a BioCardAPI status in decimal,
    ''' so a message ending "BioCardAPI error : 8001" carries BIOCARDAPI_STATUS_INTERNAL_ERROR.
    ''' </summary>
    Public Const BIOCARDAPI_STATUS_INTERNAL_ERROR As Short = &H1F41
    Public Const BIOCARDAPI_STATUS_INVALID_DATA As Short = &H1F42
    Public Const BIOCARDAPI_STATUS_FP_READER_ERROR As Short = &H1F43
    Public Const BIOCARDAPI_STATUS_FIRMWARE_ERROR As Short = &H1F44
    Public Const BIOCARDAPI_STATUS_PCSC_ERROR As Short = &H1F45
    Public Const BIOCARDAPI_STATUS_UNKNOWN_ERROR As Short = &H1FA3
    Public Const SCAPI_STATUS_NO_LICENSE_MANAGER As Short = &H2329
    ''' <summary>
    ''' The SW codes, &amp;H6F02 (28418) to &amp;H6F99 (28569) and &amp;H6AF1 (27377) to &amp;H6AF4,
    ''' stay below 32767 and so fit Short.
    ''' </summary>
    Public Const SW_WRONG_ALGORITHM As Short = &H6F02
    Public Const SW_WRONG_RANDOM As Short = &H6F03
    Public Const SW_WRONG_SAM_TYPE As Short = &H6F04
    Public Const SW_SEED_LOCKED As Short = &H6F05
    Public Const SW_SEED_NOT_LOCKED As Short = &H6F06
    Public Const SW_RANDOM_NOT_AVAILABLE As Short = &H6F07
    Public Const SW_NOT_AVAILABLE As Short = &H6F08
    Public Const SW_NOT_SUPPORTED As Short = &H6F09
    Public Const SW_KEY_NOT_AVAILABLE As Short = &H6F0A
    Public Const SW_KEY_INCORRECT As Short = &H6F0B
    Public Const SW_GEN_PKI_KEY_FAILED As Short = &H6F0C
    Public Const SW_SIGN_FAILED As Short = &H6F0D
    Public Const SW_VERIFY_FAILED As Short = &H6F0E
    Public Const SW_NOT_MATCH As Short = &H6F0F
    Public Const SW_LOADFILE_NOT_AVAILABLE As Short = &H6F10
    Public Const SW_INSTALL_NOT_AVAILABLE As Short = &H6F11
    Public Const SW_APP_NOT_AVAILABLE As Short = &H6F12
    Public Const SW_ALGO_NOT_AVAILABLE As Short = &H6F13
    Public Const SW_PIN_NOT_AVAILABLE As Short = &H6F1A
    Public Const SW_CARD_NOT_SUPPORTED As Short = &H6F20
    Public Const SW_NOT_ENABLED As Short = &H6F99
    Public Const SW_SERVICE_NOT_AVAILABLE As Short = &H6AF1
    Public Const SW_SERVICE_NOT_SUPPORTED As Short = &H6AF2
    Public Const SW_SERVICE_NOT_ENABLED As Short = &H6AF3
    Public Const SW_SERVICE_NOT_AUTHENTICATED As Short = &H6AF4
    ''' <summary>
    ''' The SAS_STATUS codes sit between &amp;H1001 and &amp;H1010 (4097 to 4112), and GetSASErrText
    ''' looks them up alongside the SW codes.
    ''' </summary>
    Public Const SAS_STATUS_REQUEST_FAILED As Short = &H1001
    Public Const SAS_STATUS_INVALID_MESSAGE As Short = &H1002
    Public Const SAS_STATUS_ALGO_NOT_AVAILABLE As Short = &H1004
    Public Const SAS_STATUS_AUTHEN_FAILED As Short = &H1010

    ''' <summary>
    ''' error_msg and error_text use this for an rc of SCAPI_FAILED. Each listed code maps to fixed
    ''' upper-case text; any other value, including constants above that have no Case here such as
    ''' SCAPI_STATUS_CID_NOT_FOUND or the BIOCARDAPI codes, gives "UNKNOWN ERROR".
    ''' </summary>
    Public Shared Function GetSCAPIErrText(ByVal status As Integer) As String
        Dim txt As String = Space(100)

        Select Case status
            ' The Integer status is matched against Short constants, which widen without loss; for
            ' example status 1002 (&H3EA) gives "PIN CURRENTLY BLOCKED".
            Case SCAPI_STATUS_INCORRECT_PIN
                txt = "PIN INCORRECT"
            Case SCAPI_STATUS_PIN_CURRENTLY_BLOCKED
                txt = "PIN CURRENTLY BLOCKED"
            Case SCAPI_STATUS_NO_PERMIT_FROM_CARD_HOLDER
                txt = "NO PERMISSION FROM CARD HOLDER"
            Case SCAPI_STATUS_NOT_FP_AUTHORIZE
                txt = "CURRENTLY PIN2 AUTHORIZE IS NOT FINGER PRINT"
            Case SCAPI_STATUS_NOT_PIN_AUTHORIZE
                txt = "CURRENTLY PIN2 AUTHORIZE IS NOT NUMBERIC"
            Case SCAPI_STATUS_AUTHENTICATION_FAILED
                txt = "AUTHENTICATE FAILED"
            Case SCAPI_STATUS_KEY_CURRENTLY_BLOCKED
                txt = "KEY CURRENTLY BLOCKED"
            Case SCAPI_STATUS_NO_PERMISSION
                txt = "NO PERMISSION"
            Case SCAPI_STATUS_SECURITY_STATUS_NOT_SATISFIED
                txt = "SECURITY STATUS NOT SATISFIED"
            Case SCAPI_STATUS_CONDITION_NOT_SATISFIED
                txt = "CONDITION NOT SATISFIED"
            Case SCAPI_STATUS_APPLICATION_NOT_EXIST
                txt = "APPLICATION NOT EXIST"
            Case SCAPI_STATUS_APPLICATION_INVALIDATED
                txt = "APPLICATION INVALID"
            Case SCAPI_STATUS_SAME_OR_UNKNOWN_OR_INAPPROPIATE_STATUS
                txt = "INAPPROPIATE STATUS"
            Case SCAPI_STATUS_FUNCTION_NOT_SUPPORT
                txt = "FUNCTION NOT SUPPORT"
            Case SCAPI_STATUS_INPUT_INCORRECT
                txt = "INPUT INCORRECT"
            Case SCAPI_STATUS_WRONG_OPTION
                txt = "WRONG OPTION"
            Case SCAPI_STATUS_REFERENCE_DATA_INVALID
                txt = "REFERENCE DATA INVALID"
            Case SCAPI_STATUS_REFERENCE_DATA_NOT_FOUND
                txt = "REFERENCE DATA NOT FOUND"
            Case SCAPI_STATUS_CARD_LOCKED
                txt = "CARD IS LOCKED"
            Case SCAPI_STATUS_IDCARD_INTERNAL_ERROR
                txt = "IDCARD INTERNAL ERROR"
            Case SCAPI_STATUS_IDCARD_UNKNOWN_ERROR
                txt = "IDCARD UNKNOWN ERROR"
            Case SCAPI_STATUS_UNKNOWN_READER
                txt = "UNKNOWN READER"
            Case SCAPI_STATUS_NO_CARD_PRESENT
                txt = "NO CARD PRESENT"
            Case SCAPI_STATUS_READER_NOT_OPEN_YET
                txt = "READER NOT OPEN"
            Case SCAPI_STATUS_UNKNOWN_CARD_TYPE
                txt = "UNKNOWN CARD TYPE"
            Case SCAPI_STATUS_SYSTEM_CANCELLED
                txt = "SYSTEM CANCELLED"
            Case SCAPI_STATUS_COMMUNICATION_ERROR
                txt = "COMMUNICATION ERROR"
            Case SCAPI_STATUS_NO_LICENSE_MANAGER
                txt = "NO LICENSE MANAGER"
            Case Else
                txt = "UNKNOWN ERROR"
        End Select

        Return txt
    End Function

    ''' <summary>
    ''' error_msg and error_text use this for an rc of SAS_FAILED. It covers the SW and SAS_STATUS
    ''' codes, but the four SW_SERVICE codes have no Case and come out as "UNKNOWN ERROR", as does
    ''' any other value.
    ''' </summary>
    Public Shared Function GetSASErrText(ByVal status As Integer) As String
        Dim txt As String = Space(100)

        Select Case status
            Case SW_WRONG_ALGORITHM
                txt = "WRONG ALGORITHM"
            Case SW_WRONG_RANDOM
                txt = "WRONG RANDOM"
            Case SW_WRONG_SAM_TYPE
                txt = "WRONG SAM TYPE"
            Case SW_SEED_LOCKED
                txt = "SEED LOCKED"
            Case SW_SEED_NOT_LOCKED
                txt = "SEED NOT LOCKED"
            Case SW_RANDOM_NOT_AVAILABLE
                txt = "RANDOM NOT AVAILABLE"
            Case SW_NOT_AVAILABLE
                txt = "NOT AVAILABLE"
            Case SW_NOT_SUPPORTED
                txt = "NOT SUPPORTED"
            Case SW_KEY_NOT_AVAILABLE
                txt = "KEY NOT AVAILABLE"
            Case SW_KEY_INCORRECT
                txt = "KEY INCORRECT"
            Case SW_GEN_PKI_KEY_FAILED
                txt = "GEN PKI KEY FAILED"
            Case SW_SIGN_FAILED
                txt = "PKI SIGN FAILED"
            Case SW_VERIFY_FAILED
                txt = "PKI VERIFY FAILED"
            Case SW_NOT_MATCH
                txt = "NOT MATCH"
            Case SW_LOADFILE_NOT_AVAILABLE
                txt = "LOADFILE NOT AVAILABLE"
            Case SW_INSTALL_NOT_AVAILABLE
                txt = "INSTALL NOT AVAILABLE"
            Case SW_APP_NOT_AVAILABLE
                txt = "APP NOT AVAILABLE"
            Case SW_ALGO_NOT_AVAILABLE
                txt = "ALGO NOT AVAILABLE"
            Case SW_PIN_NOT_AVAILABLE
                txt = "PIN NOT AVAILABLE"
            Case SW_CARD_NOT_SUPPORTED
                txt = "CARD NOT SUPPORTED"
            Case SW_NOT_ENABLED
                txt = "NOT ENABLED"
            Case SAS_STATUS_REQUEST_FAILED
                txt = "REQUEST FAILED"
            Case SAS_STATUS_INVALID_MESSAGE
                txt = "INVALID MESSAGE"
            Case SAS_STATUS_ALGO_NOT_AVAILABLE
                txt = "ALGORITHM NOT AVAILABLE"
            Case SAS_STATUS_AUTHEN_FAILED
                txt = "USER AUTHENTICATE FAILED"
            Case Else
                txt = "UNKNOWN ERROR"
        End Select

        Return txt
    End Function

    ''' <summary>
    ''' Every branch throws, Case Else included, so this never returns normally; called with rc = 0
    ''' it still throws "name : error : 0", so it belongs only after a failed rc.
    ''' </summary>
    Public Shared Sub error_msg(ByVal function_name As String, ByVal rc As Short, ByVal status As Integer)

        ' Switching on rc first means the same status reads differently per class: 1001 is "PIN
        ' INCORRECT" under SCAPI_FAILED but shows as plain 1001 under APC_FAILED.
        Select Case rc
            Case SCAPI_FAILED
                Throw New Exception(function_name + " : SCAPI error : " + GetSCAPIErrText(status))
            Case SCAPI_SCARD_FAILED
                ' Hex gives upper-case digits without leading zeros and renders a negative Integer
                ' as its eight-digit two's complement, so -1 becomes "0xFFFFFFFF".
                Throw New Exception(function_name + " : SCard error : 0x" + Hex(status) + vbCrLf + _
                                "Possible reason :" + vbCrLf + _
                                "Smart card reader or Smart card not found")
            Case SCAPI_BIOCARDAPI_FAILED
                ' For BioCardAPI, APC and unrecognised rc values, & concatenation shows status as
                ' a plain decimal number.
                Throw New Exception(function_name + " : BioCardAPI error : " & status)
            Case SAS_FAILED
                Throw New Exception(function_name + " : SAS error : " + GetSASErrText(status))
            Case APC_FAILED
                Throw New Exception(function_name + " : APC error : " & status)
            Case Else
                Throw New Exception(function_name + " : error : " & status)

        End Select

    End Sub
    ''' <summary>
    ''' Builds the same messages as error_msg but returns them instead of throwing, and its SCard
    ''' text leaves out the possible-reason lines; for example, function_name "Read_Data" with rc -1
    ''' and status 1001 gives "Read_Data : SCAPI error : PIN INCORRECT".
    ''' </summary>
    Public Shared Function error_text(ByVal function_name As String, ByVal rc As Short, ByVal status As Integer) As String
        Dim err_str As String = ""
        Select Case rc
            Case SCAPI_FAILED
                err_str = function_name + " : SCAPI error : " + GetSCAPIErrText(status)

            Case SCAPI_SCARD_FAILED
                err_str = function_name + " : SCard error : 0x" + Hex(status)

            Case SCAPI_BIOCARDAPI_FAILED
                err_str = function_name + " : BioCardAPI error : " & status

            Case SAS_FAILED
                err_str = function_name + " : SAS error : " + GetSASErrText(status)
            Case APC_FAILED
                err_str = function_name + " : APC error : " & status
            Case Else
                ' rc = 0 also lands here and gives "name : error : " followed by the status, so
                ' the text alone does not mark success.
                err_str = function_name + " : error : " & status
        End Select

        Return err_str

    End Function

    ''' <summary>
    ''' Maps an AMI transport status ("0" to "3") to text. Any other code is read as a registry return
    ''' code by ShowErrIkno.
    ''' </summary>
    Public Shared Function ShowErrRenlanex(ByVal status As String) As String
        ' Trim lets padded codes such as " 2 " match. A five-digit code like "00101" misses every
        ' case here and is translated by ShowErrIkno as "DATA NOT FOUND". A Nothing status throws
        ' NullReferenceException at Trim.
        Select Case status.Trim
            Case "0"
                Return "SUCCESS"
            Case "1"
                Return "REQUEST CODE NOT SUPPORTED"
            Case "2"
                Return "REGISTRY NOT AVAILABLE"
            Case "3"
                Return "REPLY BUFFER TOO SMALL"
            Case Else
                ' "0" and "00000" both end as "SUCCESS", one from each table.
                Return ShowErrIkno(status)
        End Select
    End Function

    ''' <summary>
    ''' Maps the five-digit return code of a registry reply (random, authentication and lookups) to text.
    ''' </summary>
    Public Shared Function ShowErrIkno(ByVal returnCode As String) As String
        ' Matching is an exact string comparison after Trim, so leading zeros count: "101" is not
        ' "00101" and gives "UNKNOWN ERROR".
        Select Case returnCode.Trim
            Case "00000"
                Return "SUCCESS"
            Case "00101"
                Return "DATA NOT FOUND"
            Case "00201"
                Return "INVALID AUTHENTICATION KEY"
            Case "00202"
                Return "RANDOM NOT ISSUED"
            Case "00301"
                Return "INVALID REQUEST"
            Case Else
                Return "UNKNOWN ERROR"
        End Select
    End Function
End Class
