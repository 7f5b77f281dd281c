' Builds fixed-layout request structures, sends them through RND_Renamed.AMI_REQUEST and copies
' the reply fields into a new INKOAMIInterface that each method returns, so the class is both the
' caller and the result record. GetRandomStringFromDOP gets a random value through
' RND_Renamed.request_random, and its RandomStringBin is the value that getMsasReqIntAuth and the
' lookup methods take as a parameter and put into their requests. Every lookup follows the same
' pattern: fill a GetPOP with a request number, a padded key, the requester PID and CID and that
' random value; call AMI_REQUEST; then accept the reply only when the status is 0 and the reply
' return code is "00000". Each call writes several shared RND_Renamed fields, so one call
' overwrites the values left there by another. Errors raised inside each method's Try block come
' back as ErrorCode and Message on the returned object instead of as exceptions.
Imports System.Runtime.InteropServices

''' <summary>
''' Acts as both the service object and the result record. Each public method creates a new
''' instance, sets only the fields that belong to its request and returns that instance. The object
''' the method was called on gets no result fields, and fields a method does not set stay Nothing.
''' </summary>
Public Class INKOAMIInterface
    ''' <summary>
    ''' Echo of the requester identity. Only GetRandomStringFromDOP copies it back, and it does so
    ''' on both the success path and the failure path.
    ''' </summary>
    Public RequesterPID As String
    Public RequesterCID As String

    ''' <summary>
    ''' Set by GetRandomStringFromDOP. RandomStringBin is the value the other public methods accept
    ''' as their RandomStringBin parameter. The lengths are kept as strings, exactly as received.
    ''' </summary>
    Public RandomString As String
    Public RandomStringLength As String
    Public RandomStringBin As String
    Public RandomStringBinLength As String

    ''' <summary>
    ''' Results of getMsasReqIntAuth. AuthenRBUF and its length are set as soon as AMI_REQUEST
    ''' returns. AuthenRetB is set when the status is 0 and Returnx parses. AuthenticationString and
    ''' its length stay empty unless ErrorCode ends up exactly "0".
    ''' </summary>
    Public AuthenticationString As String
    Public AuthenticationStringLength As String
    Public AuthenRBUF As String
    Public AuthenRBUFLength As String
    Public AuthenRetB As String

    ''' <summary>
    ''' Outcome of each call. The lookup methods start ErrorCode at "0" and keep it on success. On
    ''' failure it holds the status digits, the reply return code, or a fixed tag such as
    ''' "ERROR-AMI", and Message carries the readable detail.
    ''' </summary>
    Public ErrorCode As String
    Public Message As String

    ''' <summary>
    ''' Person fields. getPersonalInformation and getPersonalInformationByName fill the text members
    ''' such as pTitle, pGender and pNationality. getPersonalInformationCode fills the members
    ''' ending in Code, plus pHouseNo and the alley, soi, road and location codes. Neither kind of
    ''' method sets the other kind's members.
    ''' </summary>
    Public pPID As String
    Public pTitleCode As String
    Public pTitle As String
    Public pFirstName As String
    Public pMiddleName As String
    Public pLastName As String
    Public pGenderCode As String
    Public pGender As String
    Public pDateOfBirth As String
    Public pNationalityCode As String
    Public pNationality As String
    Public pHStatusCode As String
    Public pHStatus As String
    Public pPStatusCode As String
    Public pPStatus As String
    Public pMoveInDate As String
    Public pAge As String
    Public pFPID As String
    Public pMPID As String
    Public pFName As String
    Public pMName As String
    Public pFNationalityCode As String
    Public pFNationality As String
    Public pMNationalityCode As String
    Public pMNationality As String
    Public pChgNationalityCode As String
    Public pChgNationality As String
    Public pChgNationalityDate As String
    Public pHomeID As String
    Public pAddress As String
    Public pHouseNo As String
    Public pAlleyCode As String
    Public pSoiCode As String
    Public pRoadCode As String
    Public pLocationCode As String
    ''' <summary>
    ''' Reserve is copied only by the two text person lookups, and the opt members only by
    ''' getPersonalInformationCode.
    ''' </summary>
    Public Reserve As String
    Public optPStatCode As String
    Public optFName As String
    Public optMName As String
    Public optLName As String
    Public optFatherName As String
    Public optMotherName As String

    ''' <summary>
    ''' House record fields, filled by getHouseInformation only after a reply with status 0 and
    ''' return code "00000".
    ''' </summary>
    Public HouseID As String
    Public DepartmentName As String
    Public HouseNumber As String
    Public Moo As String
    Public Alley As String
    Public Soi As String
    Public Road As String
    Public Subdistrict As String
    Public District As String
    Public Province As String
    Public HouseType As String
    Public BuildingApproveDate As String
    Public ExpireDate As String
    Public HousingName As String
    Public BuildingName As String
    Public BuildingLocation As String
    Public ZipCode As String
    Public HouseManner As String
    Public HouseSize As String
    Public LivingSize As String
    Public LandHoldingDocument As String
    Public LandHoldingNumber As String
    Public LandHoldingSize As String
    Public TelephoneNumber As String
    Public DocumentNumberOfApproval As String
    Public CommunityName As String

    ''' <summary>
    ''' English name parts, filled by getPersonalInformationEnglish. getPersonalImage only sets them
    ''' to empty.
    ''' </summary>
    Public pEnglishTitle As String
    Public pEnglishFirstName As String
    Public pEnglishMiddleName As String
    Public pEnglishLastName As String

    ''' <summary>
    ''' Image result: pRequestID and pImageSize are trimmed text, and pImageBytes is the ImageBytes
    ''' array taken from the reply structure.
    ''' </summary>
    Public pRequestID As String
    Public pImageSize As String
    Public pImageBytes As Byte()

    ''' <summary>
    ''' Requests a random string through RND_Renamed.request_random and reports it in a new
    ''' instance. Two levels of checks apply. First, the shared rc must be 0 and the shared CS must
    ''' equal the local CS. Second, the status string and the check string that come back must both
    ''' parse to 0. Any failed check ends in the Catch, which sets ErrorCode to "ERROR-GETRANDOM"
    ''' and builds Message from the raw strings.
    ''' </summary>
    Public Function GetRandomStringFromDOP(ByVal ReqtPID As String, ByVal ReqtCID As String) As INKOAMIInterface

        Dim Ret = New INKOAMIInterface
        ' This value never changes, so the comparison below requires RND_Renamed.CS to be 0.
        Dim CS As Integer = 0
        ' These locals hide the RandomString fields of the same name. No local RandomStringBin or
        ' RandomStringBinLength is declared, so those names below refer to this object's own
        ' fields.
        Dim RandomString As String = ""
        Dim RandomStringLength As String = ""
        Dim process_status As Boolean

        Dim RequstRandomProcessStatus As String = ""
        Dim ProcessReturnxCheck As String = ""
        Dim ProcessCheck2 As String = ""
        Dim rcstring As String = "'"
        process_status = True

        ' request_random is called before the Try starts, so an exception it raises leaves this
        ' method instead of becoming an ERROR-GETRANDOM result.
        rcstring = RND_Renamed.request_random(ReqtPID, ReqtCID, RandomString, RandomStringLength, RandomStringBin, RandomStringBinLength, RequstRandomProcessStatus, ProcessReturnxCheck, ProcessCheck2)

        ' Or evaluates both operands. A nonzero rc, or a CS other than 0, marks the process as
        ' failed.
        If RND_Renamed.rc <> 0 Or RND_Renamed.CS <> CS Then
            RET.RequesterPID = ReqtPID
            RET.RequesterCID = ReqtCID
            RET.RandomStringBin = ""
            RET.RandomString = ""
            RET.RandomStringLength = ""
            ' Setting process_status to False sends the Try below to its last Else, whose Throw
            ' lands in the Catch. That Catch replaces ErrorCode and Message, so the rc and CS text
            ' set here does not reach the caller.
            process_status = False
            RET.ErrorCode = "ERROR-GETRANDOM"
            RET.Message = "Cannot get random string from DOP ; rc = " & RND_Renamed.rc.ToString & " ; CS = " & RND_Renamed.CS.ToString
        End If

        Try

            If process_status = True Then
                ' CInt raises an exception on an empty or non-numeric status. The Catch turns that
                ' into the same ERROR-GETRANDOM result as a nonzero status.
                If CInt(RequstRandomProcessStatus) = 0 Then
                    ' A blank check string counts as a failure and is never passed to CInt. For
                    ' example, status "0" with check "0" reaches the success branch, while check "
                    ' " throws here.
                    If ProcessReturnxCheck.Trim <> "" Then
                        If CInt(ProcessReturnxCheck) = 0 Then
                            RET.RequesterPID = ReqtPID
                            RET.RequesterCID = ReqtCID
                            RET.RandomString = RandomString
                            RET.RandomStringLength = RandomStringLength
                            RET.RandomStringBin = RandomStringBin
                            RET.RandomStringBinLength = RandomStringBinLength
                            ' On success, ErrorCode holds the status text that parsed to 0, such
                            ' as "0" or "00", not a fixed literal.
                            RET.ErrorCode = RequstRandomProcessStatus
                            RET.Message = ""
                        Else
                            Throw New Exception("Error on ProcessReturnxCheck is not 0")
                        End If
                    Else
                        Throw New Exception("Error on ProcessReturnxCheck")
                    End If
                Else
                    Throw New Exception("Error on RequstRandomProcessStatus is not 0")
                End If
            Else
                Throw New Exception("Error on process_status is false")
            End If

        Catch ex As Exception
            ' Copies whatever request_random left in the locals and fields, so partial values can
            ' come back together with the error.
            RET.RequesterPID = ReqtPID
            RET.RequesterCID = ReqtCID
            RET.RandomString = RandomString
            RET.RandomStringLength = RandomStringLength
            RET.RandomStringBin = RandomStringBin
            RET.RandomStringBinLength = RandomStringBinLength

            RET.ErrorCode = "ERROR-GETRANDOM"
            ' The message holds the raw status with its ShowErrRenlanex text, the check string and
            ' ProcessCheck2, and the stack trace with single quotes removed. ex.Message is not
            ' included.
            RET.Message = "[AMI][INKOAMIInterface.GetRandomStringFromDOP] -> Error when try to check return condition from DOPA in Get Random process => RequstRandomProcessStatus = " & RequstRandomProcessStatus & " [" & SCAPI_STATUS.ShowErrRenlanex(RequstRandomProcessStatus.Trim) & "]; ProcessReturnxCheck => " & ProcessReturnxCheck & " [" & ProcessCheck2 & "]" _
                & "; StackTrace -> " & ex.StackTrace.Replace("'", "")
        End Try

        Return RET

    End Function

    ''' <summary>
    ''' Sends request code 9081 with the requester PID and CID, the random value and an envelope
    ''' string that carries a length prefix, then reads the reply. Success needs an AMI_REQUEST
    ''' status of 0 and a Returnx that parses to 0. Only then are AuthenticationString and its
    ''' length filled from the reply's xxx field. Exceptions, including a Returnx that is not
    ''' numeric or a parameter that is Nothing reaching Trim, give "ERROR-AUTHORIZE".
    ''' </summary>
    Public Function getMsasReqIntAuth(ByVal ReqtPID As String, ByVal ReqtCID As String, ByVal RandomStringBin As String, ByVal EnvelopString As String, ByVal EnvelopStringLength As String) As INKOAMIInterface

        Dim instance As New INKOAMIInterface

        Try
            ' Every output starts empty, so each failure path returns known strings instead of
            ' Nothing.
            instance.ErrorCode = ""
            instance.Message = ""
            instance.AuthenticationString = ""
            instance.AuthenticationStringLength = ""
            instance.AuthenRBUF = ""
            instance.AuthenRBUFLength = ""
            instance.AuthenRetB = ""


            Dim j As Integer
            Dim send_buffer_size As Integer
            Dim reply_buffer_size As Integer
            Dim reply_buffer_data1 As RND_Renamed.ReplyGet9081
            Dim send_buffer_data1 As RND_Renamed.Get9081
            Dim time_out As Integer
            Dim AuthenRet As Integer
            Dim status As Integer
            Dim ret As Short

            ' These are shared RND_Renamed fields and every call overwrites them. The send buffer
            ' is built from these trimmed copies.
            RND_Renamed.PID = ReqtPID.Trim
            RND_Renamed.cid = ReqtCID.Trim
            RND_Renamed.m_random_bin = RandomStringBin.Trim
            RND_Renamed.m_envelope_str = EnvelopString.Trim
            RND_Renamed.m_envelope_str_len = EnvelopStringLength.Trim

            ' Pads the envelope with spaces. The loop runs while the length is 255 or less, so it
            ' stops at 256. A 250-character envelope gains 6 spaces and a 254-character one gains
            ' 2. An envelope of exactly 255 characters is not padded, because the If needs fewer
            ' than 255, and longer envelopes pass through unchanged.
            If RND_Renamed.m_envelope_str.Length < 255 Then
                j = RND_Renamed.m_envelope_str.Length
                While j <= 255
                    RND_Renamed.m_envelope_str = RND_Renamed.m_envelope_str & " "
                    j = RND_Renamed.m_envelope_str.Length
                End While
            End If

            ' Timeout passed to AMI_REQUEST. The lookup methods use 50.
            time_out = 100

            send_buffer_data1.Code = STR2BYTE("9081")
            send_buffer_data1.PID = STR2BYTE(RND_Renamed.PID)
            send_buffer_data1.cid = STR2BYTE(RND_Renamed.cid.Trim)
            send_buffer_data1.xxx = STR2BYTE(RND_Renamed.m_random_bin)

            ' The field holds the length text, a colon, then the padded envelope. The length is
            ' the caller's EnvelopStringLength, not the length after padding, so a 250-character
            ' envelope sent with "250" still carries "250:" in front of 256 characters.
            send_buffer_data1.yyy = STR2BYTE(RND_Renamed.m_envelope_str_len.ToString + ":" + RND_Renamed.m_envelope_str)
            ' Marshal.SizeOf gives the unmanaged size of each structure layout. AMI_REQUEST
            ' receives the send size, and the reply size twice: as the buffer size and as the
            ' maximum.
            send_buffer_size = Marshal.SizeOf(send_buffer_data1)
            reply_buffer_size = Marshal.SizeOf(reply_buffer_data1)
            Dim reply_datamax As Integer = Marshal.SizeOf(reply_buffer_data1)
            Dim iprocess_status As String = ""
            ' The outcome is judged from status and from the reply's Returnx, not from ret or
            ' iprocess_status.
            ret = RND_Renamed.AMI_REQUEST(iprocess_status, send_buffer_data1, send_buffer_size, reply_buffer_data1, reply_buffer_size, reply_datamax, time_out, status)

            ' rbuf joins the reply's Codey, Returnx and xxx text, and rsize is its length from
            ' Len. Both go into the AuthenRBUF fields whether the call succeeds or not.
            RND_Renamed.rbuf = BYTE2STR(reply_buffer_data1.Codey) & BYTE2STR(reply_buffer_data1.Returnx) & BYTE2STR(reply_buffer_data1.xxx)
            RND_Renamed.rsize = Len(RND_Renamed.rbuf)
            RND_Renamed.m_xxx_str = BYTE2STR(reply_buffer_data1.xxx)
            RND_Renamed.m_xxx_str_len = Len(RND_Renamed.m_xxx_str)

            ' Provisional values: the status as text and the raw Returnx. The Select below may
            ' replace them.
            instance.ErrorCode = status.ToString
            instance.Message = BYTE2STR(reply_buffer_data1.Returnx)

            instance.AuthenticationString = ""
            instance.AuthenticationStringLength = ""
            instance.AuthenRBUF = RND_Renamed.rbuf
            instance.AuthenRBUFLength = RND_Renamed.rsize.ToString
            instance.AuthenRetB = ""
            ' Worked cases. Status 0 with Returnx "00000" parses to 0, ErrorCode stays "0" and the
            ' authentication fields are filled. Status 0 with Returnx "00123" parses to 123, so
            ' ErrorCode becomes "00123" and the check at the end fails. Any nonzero status gives
            ' "ERROR-GETAUTHEN", with Message from ShowErrRenlanex.
            Select Case status
                Case 0
                    ' Integer.Parse throws on text that is not numeric, which sends control to the
                    ' Catch with ERROR-AUTHORIZE.
                    AuthenRet = Integer.Parse(BYTE2STR(reply_buffer_data1.Returnx))
                    instance.AuthenRetB = AuthenRet.ToString
                    If AuthenRet <> 0 Then
                        AuthenRet = Val(Right(BYTE2STR(reply_buffer_data1.Returnx), 3))
                        ' Returnx parsed to a nonzero number, so this text cannot equal "0" and
                        ' the final block is skipped.
                        instance.ErrorCode = BYTE2STR(reply_buffer_data1.Returnx)
                        instance.Message = BYTE2STR(reply_buffer_data1.Returnx) & ":" & SCAPI_STATUS.ShowErrRenlanex(BYTE2STR(reply_buffer_data1.Returnx))
                    End If
                Case Else
                    instance.ErrorCode = "ERROR-GETAUTHEN"
                    instance.Message = SCAPI_STATUS.ShowErrRenlanex(status.ToString)
            End Select
            ' Success is decided by the string "0". Only status 0 combined with a Returnx that
            ' parses to zero leaves ErrorCode as status.ToString, which is "0".
            If instance.ErrorCode = "0" Then
                instance.AuthenticationString = RND_Renamed.m_xxx_str
                instance.AuthenticationStringLength = RND_Renamed.m_xxx_str_len.ToString
                instance.AuthenRBUF = RND_Renamed.rbuf
                instance.AuthenRBUFLength = RND_Renamed.rsize.ToString
                instance.AuthenRetB = AuthenRet.ToString
            End If

        Catch ex As Exception
            instance.ErrorCode = "ERROR-AUTHORIZE"
            instance.Message = "[AMI][DalbeRen->INKOAMIInterface->getMsasReqIntAuth] -> Message -> " & ex.Message.Trim _
            & "; StackTrace -> " & ex.StackTrace.Trim.Replace("'", "")
        End Try

        Return instance

    End Function

    ''' <summary>
    ''' Looks up one person by target ID, using request number 0101 and ReplyCode "0", and reads the
    ''' reply through the ReplyPOP layout. Success needs status 0 and a return code of exactly
    ''' "00000". Otherwise ErrorCode gets the status, or the return code when the status is 0.
    ''' Message then combines AMI_REQUEST's return value, the status, the return code and its
    ''' ShowErrRenlanex text.
    ''' </summary>
    Public Function getPersonalInformation(ByVal ReqtPID As String, ByVal ReqtCID As String, ByVal RandomStringBin As String, ByVal TagetPID As String) As INKOAMIInterface
        Dim instance As New INKOAMIInterface
        Dim m_xxx_str As String

        Dim send_buffer_size As Integer
        Dim reply_buffer_size As Integer
        Dim reply_buffer_data1 As RND_Renamed.ReplyPOP
        Dim send_buffer_data1 As RND_Renamed.GetPOP
        Dim time_out As Integer
        Dim reply_datamax As Integer
        Dim Stauts As Integer
        ' Processstep is updated before each stage so the Catch can report how far the method got.
        Dim Processstep As String = "To get personal information"
        Dim iwant_str As String
        Dim iprocess_status As String = ""
        Dim returnCode As String
        Dim AMI_REQUEST_status As Short

        Try
            ' ErrorCode starts at "0" and stays there on success. The two name fields start empty,
            ' so a failed lookup returns empty names instead of Nothing.
            instance.ErrorCode = "0"
            instance.Message = ""
            instance.pFirstName = ""
            instance.pLastName = ""

            Processstep = "Set Random bin value to variable"
            m_xxx_str = RandomStringBin

            Processstep = "Set marshal for reply data"
            ' Both the reply size and the reply maximum are the unmanaged size of the ReplyPOP
            ' layout.
            reply_datamax = Marshal.SizeOf(reply_buffer_data1)
            reply_buffer_size = Marshal.SizeOf(reply_buffer_data1)

            Processstep = "Set request code to 0101"
            send_buffer_data1.Reqno = STR2BYTE("0101")
            ' The requester id and password fields are sent as blanks: 9 spaces and 4 spaces.
            send_buffer_data1.ReqId = STR2BYTE(Space(9))
            send_buffer_data1.ReqPw = STR2BYTE(Space(4))
            Processstep = "Set target"
            iwant_str = TagetPID
            ' Adds 35 spaces after the target ID. For example, a 13-character value becomes a
            ' 48-character key, the same total the name lookup builds from two 24-character
            ' halves.
            iwant_str = iwant_str & Space(35)
            send_buffer_data1.ReqKey = STR2BYTE(iwant_str)
            ' ReplyCode "0" goes with reading the reply as ReplyPOP. getPersonalInformationCode
            ' sends "1" with the same request number and reads ReplyPopWithCode instead.
            send_buffer_data1.ReplyCode = STR2BYTE("0")
            send_buffer_data1.ReqLevel = STR2BYTE("1")
            send_buffer_data1.ActiveField = STR2BYTE(StrDup(61, "1"))

            Processstep = "Set send data"
            send_buffer_data1.ReqPID = STR2BYTE(ReqtPID)
            ' The trimmed CID and the random value are also stored in shared RND_Renamed fields
            ' before they are written into the buffer.
            RND_Renamed.m_cid_str = ReqtCID.Trim
            send_buffer_data1.ReqCID = STR2BYTE(RND_Renamed.m_cid_str)
            RND_Renamed.m_xxx_str = m_xxx_str
            send_buffer_data1.ReqXXX = STR2BYTE(RND_Renamed.m_xxx_str)

            Processstep = "Set marshal for send data"
            send_buffer_size = Marshal.SizeOf(send_buffer_data1)

            ' Timeout for AMI_REQUEST. getMsasReqIntAuth uses 100.
            time_out = 50

            Processstep = "Call AMI_REQUEST"
            AMI_REQUEST_status = RND_Renamed.AMI_REQUEST(iprocess_status, send_buffer_data1, send_buffer_size, reply_buffer_data1, reply_buffer_size, reply_datamax, time_out, Stauts)
            returnCode = BYTE2STR(reply_buffer_data1.returnCode)
            ' Stauts is an Integer compared with the string "0" through VB conversion, and And
            ' evaluates both sides. Examples: status 0 with "00000" copies the reply; status 0
            ' with "00012" leaves ErrorCode "00012"; status 3 leaves ErrorCode "3".
            If Stauts = "0" And returnCode = "00000" Then
                ' Copies each ReplyPOP member through BYTE2STR, with no extra Trim here. The Code
                ' members of the result stay unset.
                instance.pPID = BYTE2STR(reply_buffer_data1.PID)
                instance.pTitle = BYTE2STR(reply_buffer_data1.Title)
                instance.pFirstName = BYTE2STR(reply_buffer_data1.FNAME)
                instance.pLastName = BYTE2STR(reply_buffer_data1.LNAME)
                instance.pGender = BYTE2STR(reply_buffer_data1.Sex)
                instance.pDateOfBirth = BYTE2STR(reply_buffer_data1.Dob)
                instance.pNationality = BYTE2STR(reply_buffer_data1.Nat)
                instance.pHStatus = BYTE2STR(reply_buffer_data1.Hstat)
                instance.pPStatus = BYTE2STR(reply_buffer_data1.PStat)
                instance.pMoveInDate = BYTE2STR(reply_buffer_data1.DMoveIn)
                instance.pAge = BYTE2STR(reply_buffer_data1.Age)
                instance.pFPID = BYTE2STR(reply_buffer_data1.FPID)
                instance.pMPID = BYTE2STR(reply_buffer_data1.MPID)
                instance.pFName = BYTE2STR(reply_buffer_data1.FFName)
                instance.pMName = BYTE2STR(reply_buffer_data1.MFName)
                instance.pFNationality = BYTE2STR(reply_buffer_data1.FNat)
                instance.pMNationality = BYTE2STR(reply_buffer_data1.MNat)
                instance.pChgNationality = BYTE2STR(reply_buffer_data1.ChangeNat)
                instance.pChgNationalityDate = BYTE2STR(reply_buffer_data1.DChangeNat)
                instance.pHomeID = BYTE2STR(reply_buffer_data1.Hid)
                instance.pAddress = BYTE2STR(reply_buffer_data1.HDesc)
                instance.Reserve = BYTE2STR(reply_buffer_data1.Reserve)
            Else
                ' Assigning the Integer status gives its digits as text. When the status is 0, the
                ' reply return code replaces it.
                instance.ErrorCode = Stauts
                If Stauts = "0" Then
                    instance.ErrorCode = returnCode
                End If
                instance.Message = "[AMI][getPersonalInformation] Return Value -> " & AMI_REQUEST_status.ToString & "; Status -> " & Stauts.ToString _
                    & "; reply_data.returnCode -> " & returnCode & "; Error message of reply_data.returnCode -> " & SCAPI_STATUS.ShowErrRenlanex(returnCode)
            End If

        Catch ex As Exception

            ' Exceptions, such as Trim on a CID that is Nothing, end here with "ERROR-AMI", the
            ' exception message, and the Processstep value that was current.
            instance.ErrorCode = "ERROR-AMI"
            instance.Message = "[AMI][DalbeRen->INKOAMIInterface->getPersonalInformation] -> " & ex.Message & "; Step info = " & Processstep & "; StackTrace -> " & ex.StackTrace.Replace("'", "")
        End Try

        Return instance

    End Function

    ''' <summary>
    ''' Same flow as getPersonalInformation, but it sends request number 0102 and a key built from
    ''' the first and last names. Each name is trimmed and padded on the right to 24 characters. The
    ''' reply is read as ReplyPOP and copied into the same text fields.
    ''' </summary>
    Public Function getPersonalInformationByName(ByVal ReqtPID As String, ByVal ReqtCID As String, ByVal RandomStringBin As String, ByVal TagetFirstName As String, ByVal TagetLastName As String) As INKOAMIInterface
        Dim instance As New INKOAMIInterface
        Dim m_xxx_str As String

        Dim send_buffer_size As Integer
        Dim reply_buffer_size As Integer
        Dim reply_buffer_data1 As RND_Renamed.ReplyPOP
        Dim send_buffer_data1 As RND_Renamed.GetPOP
        Dim time_out As Integer
        Dim reply_datamax As Integer
        Dim Stauts As Integer
        Dim Processstep As String = "To get personal information"
        Dim iwant_str As String
        Dim iprocess_status As String = ""
        Dim returnCode As String
        Dim AMI_REQUEST_status As Short

        Try
            instance.ErrorCode = "0"
            instance.Message = ""
            instance.pFirstName = ""
            instance.pLastName = ""

            Processstep = "Set Random bin value to variable"
            m_xxx_str = RandomStringBin

            Processstep = "Set marshal for reply data"
            reply_datamax = Marshal.SizeOf(reply_buffer_data1)
            reply_buffer_size = Marshal.SizeOf(reply_buffer_data1)

            Processstep = "Set request code to 0102"
            send_buffer_data1.Reqno = STR2BYTE("0102")
            send_buffer_data1.ReqId = STR2BYTE(Space(9))
            send_buffer_data1.ReqPw = STR2BYTE(Space(4))
            Processstep = "Set target"
            ' Example: "ABC" and "XYZ" give "ABC" plus 21 spaces, then "XYZ" plus 21 spaces, 48
            ' characters in all. A trimmed name longer than 24 characters gives Space a negative
            ' count, which raises an exception and ends in the Catch with ERROR-AMI. A name that
            ' is Nothing fails at Trim and ends the same way.
            iwant_str = TagetFirstName.Trim & Space(24 - TagetFirstName.Trim.Length) & TagetLastName.Trim & Space(24 - TagetLastName.Trim.Length)
            send_buffer_data1.ReqKey = STR2BYTE(iwant_str)
            send_buffer_data1.ReplyCode = STR2BYTE("0")
            send_buffer_data1.ReqLevel = STR2BYTE("1")
            send_buffer_data1.ActiveField = STR2BYTE(StrDup(61, "1"))
            Processstep = "Set send data"
            send_buffer_data1.ReqPID = STR2BYTE(ReqtPID)
            RND_Renamed.m_cid_str = ReqtCID.Trim
            send_buffer_data1.ReqCID = STR2BYTE(RND_Renamed.m_cid_str)
            RND_Renamed.m_xxx_str = m_xxx_str
            send_buffer_data1.ReqXXX = STR2BYTE(RND_Renamed.m_xxx_str)

            Processstep = "Set marshal for send data"
            send_buffer_size = Marshal.SizeOf(send_buffer_data1)

            time_out = 50

            Processstep = "Call AMI_REQUEST"
            AMI_REQUEST_status = RND_Renamed.AMI_REQUEST(iprocess_status, send_buffer_data1, send_buffer_size, reply_buffer_data1, reply_buffer_size, reply_datamax, time_out, Stauts)
            returnCode = BYTE2STR(reply_buffer_data1.returnCode)
            ' Same rule as the ID lookup: status 0 and return code "00000", otherwise the status
            ' or return code goes into ErrorCode.
            If Stauts = "0" And returnCode = "00000" Then
                instance.pPID = BYTE2STR(reply_buffer_data1.PID)
                instance.pTitle = BYTE2STR(reply_buffer_data1.Title)
                instance.pFirstName = BYTE2STR(reply_buffer_data1.FNAME)
                instance.pLastName = BYTE2STR(reply_buffer_data1.LNAME)
                instance.pGender = BYTE2STR(reply_buffer_data1.Sex)
                instance.pDateOfBirth = BYTE2STR(reply_buffer_data1.Dob)
                instance.pNationality = BYTE2STR(reply_buffer_data1.Nat)
                instance.pHStatus = BYTE2STR(reply_buffer_data1.Hstat)
                instance.pPStatus = BYTE2STR(reply_buffer_data1.PStat)
                instance.pMoveInDate = BYTE2STR(reply_buffer_data1.DMoveIn)
                instance.pAge = BYTE2STR(reply_buffer_data1.Age)
                instance.pFPID = BYTE2STR(reply_buffer_data1.FPID)
                instance.pMPID = BYTE2STR(reply_buffer_data1.MPID)
                instance.pFName = BYTE2STR(reply_buffer_data1.FFName)
                instance.pMName = BYTE2STR(reply_buffer_data1.MFName)
                instance.pFNationality = BYTE2STR(reply_buffer_data1.FNat)
                instance.pMNationality = BYTE2STR(reply_buffer_data1.MNat)
                instance.pChgNationality = BYTE2STR(reply_buffer_data1.ChangeNat)
                instance.pChgNationalityDate = BYTE2STR(reply_buffer_data1.DChangeNat)
                instance.pHomeID = BYTE2STR(reply_buffer_data1.Hid)
                instance.pAddress = BYTE2STR(reply_buffer_data1.HDesc)
                instance.Reserve = BYTE2STR(reply_buffer_data1.Reserve)
            Else
                instance.ErrorCode = Stauts
                If Stauts = "0" Then
                    instance.ErrorCode = returnCode
                End If
                ' This message and the Catch text use the getPersonalInformation tag, so log lines
                ' from this method carry the same tag as the ID lookup.
                instance.Message = "[AMI][getPersonalInformation] Return Value -> " & AMI_REQUEST_status.ToString & "; Status -> " & Stauts.ToString _
                    & "; reply_data.returnCode -> " & returnCode & "; Error message of reply_data.returnCode -> " & SCAPI_STATUS.ShowErrRenlanex(returnCode)
            End If

        Catch ex As Exception

            instance.ErrorCode = "ERROR-AMI"
            instance.Message = "[AMI][DalbeRen->INKOAMIInterface->getPersonalInformation] -> " & ex.Message & "; Step info = " & Processstep & "; StackTrace -> " & ex.StackTrace.Replace("'", "")
        End Try

        Return instance

    End Function

    ''' <summary>
    ''' Sends the same request number 0101 and the same padded ID key as getPersonalInformation, but
    ''' with ReplyCode "1", and reads the reply as ReplyPopWithCode. On success it fills the Code
    ''' members, the house-number, alley, soi, road and location members and the opt members,
    ''' instead of the text members. The acceptance and error mapping match the other lookups.
    ''' </summary>
    Public Function getPersonalInformationCode(ByVal ReqtPID As String, ByVal ReqtCID As String, ByVal RandomStringBin As String, ByVal TagetPID As String) As INKOAMIInterface
        Dim instance As New INKOAMIInterface
        Dim m_xxx_str As String

        Dim send_buffer_size As Integer
        Dim reply_buffer_size As Integer
        Dim reply_buffer_data1 As RND_Renamed.ReplyPopWithCode
        Dim send_buffer_data1 As RND_Renamed.GetPOP
        Dim time_out As Integer
        Dim reply_datamax As Integer
        Dim Stauts As Integer
        Dim Processstep As String = "To get personal information [Code]"
        Dim iwant_str As String
        Dim iprocess_status As String = ""
        Dim returnCode As String
        Dim AMI_REQUEST_status As Short

        Try
            instance.ErrorCode = "0"
            instance.Message = ""
            instance.pFirstName = ""
            instance.pLastName = ""


            Processstep = "Set Random bin value to variable"
            m_xxx_str = RandomStringBin

            Processstep = "Set marshal for reply data"
            reply_datamax = Marshal.SizeOf(reply_buffer_data1)
            reply_buffer_size = Marshal.SizeOf(reply_buffer_data1)

            Processstep = "Set request code to 0101"
            send_buffer_data1.Reqno = STR2BYTE("0101")
            send_buffer_data1.ReqId = STR2BYTE(Space(9))
            send_buffer_data1.ReqPw = STR2BYTE(Space(4))
            Processstep = "Set target"
            iwant_str = TagetPID
            iwant_str = iwant_str & Space(35)
            send_buffer_data1.ReqKey = STR2BYTE(iwant_str)
            ' ReplyCode "1" is the only request field that differs from getPersonalInformation,
            ' and the reply layout read below differs to match.
            send_buffer_data1.ReplyCode = STR2BYTE("1")
            send_buffer_data1.ReqLevel = STR2BYTE("1")
            send_buffer_data1.ActiveField = STR2BYTE(StrDup(61, "1"))
            Processstep = "Set send data"
            send_buffer_data1.ReqPID = STR2BYTE(ReqtPID)
            RND_Renamed.m_cid_str = ReqtCID.Trim
            send_buffer_data1.ReqCID = STR2BYTE(RND_Renamed.m_cid_str)
            RND_Renamed.m_xxx_str = m_xxx_str
            send_buffer_data1.ReqXXX = STR2BYTE(RND_Renamed.m_xxx_str)
            Processstep = "Set marshal for send data"
            send_buffer_size = Marshal.SizeOf(send_buffer_data1)

            time_out = 50

            Processstep = "Call AMI_REQUEST"
            AMI_REQUEST_status = RND_Renamed.AMI_REQUEST(iprocess_status, send_buffer_data1, send_buffer_size, reply_buffer_data1, reply_buffer_size, reply_datamax, time_out, Stauts)
            returnCode = BYTE2STR(reply_buffer_data1.returnCode)
            ' Reads the return code from the buffer again instead of from returnCode, which gives
            ' the same value.
            If Stauts = "0" And BYTE2STR(reply_buffer_data1.returnCode) = "00000" Then
                instance.pPID = BYTE2STR(reply_buffer_data1.PID)
                instance.pTitleCode = BYTE2STR(reply_buffer_data1.TitleCode)
                instance.pFirstName = BYTE2STR(reply_buffer_data1.FName)
                instance.pLastName = BYTE2STR(reply_buffer_data1.LName)
                instance.pGenderCode = BYTE2STR(reply_buffer_data1.GenderCode)
                instance.pDateOfBirth = BYTE2STR(reply_buffer_data1.DateOfBirth)
                instance.pNationalityCode = BYTE2STR(reply_buffer_data1.NationalCode)
                instance.pHStatusCode = BYTE2STR(reply_buffer_data1.HStatCode)
                instance.pPStatusCode = BYTE2STR(reply_buffer_data1.PStatCode)
                instance.pMoveInDate = BYTE2STR(reply_buffer_data1.DateMoveIn)
                instance.pAge = BYTE2STR(reply_buffer_data1.Age)
                instance.pFPID = BYTE2STR(reply_buffer_data1.FPID)
                instance.pMPID = BYTE2STR(reply_buffer_data1.MPID)
                instance.pFName = BYTE2STR(reply_buffer_data1.FFName)
                instance.pMName = BYTE2STR(reply_buffer_data1.MFName)
                instance.pFNationalityCode = BYTE2STR(reply_buffer_data1.FNatCode)
                instance.pMNationalityCode = BYTE2STR(reply_buffer_data1.MNatCode)
                instance.pChgNationalityCode = BYTE2STR(reply_buffer_data1.ChangeNatCode)
                instance.pChgNationalityDate = BYTE2STR(reply_buffer_data1.DateChangeNat)
                ' pHomeID comes from the reply's HouseID member here, whereas the text lookups
                ' take it from Hid.
                instance.pHomeID = BYTE2STR(reply_buffer_data1.HouseID)

                instance.pHouseNo = BYTE2STR(reply_buffer_data1.HouseNo)
                instance.pAlleyCode = BYTE2STR(reply_buffer_data1.AlleyCode)
                instance.pSoiCode = BYTE2STR(reply_buffer_data1.SoiCode)
                instance.pRoadCode = BYTE2STR(reply_buffer_data1.RoadCode)
                instance.pLocationCode = BYTE2STR(reply_buffer_data1.LocationCode)

                instance.optPStatCode = BYTE2STR(reply_buffer_data1.optPStatCode)
                instance.optFName = BYTE2STR(reply_buffer_data1.optFName)
                instance.optMName = BYTE2STR(reply_buffer_data1.optMName)
                instance.optLName = BYTE2STR(reply_buffer_data1.optLName)
                instance.optFatherName = BYTE2STR(reply_buffer_data1.optFatherName)
                instance.optMotherName = BYTE2STR(reply_buffer_data1.optMotherName)
            Else
                instance.ErrorCode = Stauts
                If Stauts = "0" Then
                    instance.ErrorCode = returnCode
                End If
                instance.Message = "[AMI][DalbeRen->INKOAMIInterface->getPersonalInformationCode] Return Value -> " & AMI_REQUEST_status.ToString & "; Status -> " & Stauts.ToString _
                    & "; reply_data.returnCode -> " & returnCode & "; Error message of reply_data.returnCode -> " & SCAPI_STATUS.ShowErrRenlanex(returnCode)
            End If

        Catch ex As Exception

            instance.ErrorCode = "ERROR-AMI"
            instance.Message = "[AMI][DalbeRen->INKOAMIInterface->getPersonalInformationCode] -> " & ex.Message & "; Step info = " & Processstep & "; StackTrace -> " & ex.StackTrace.Replace("'", "")
        End Try

        Return instance

    End Function

    ''' <summary>
    ''' Fetches a house record by house ID with request number 0105 and reads the reply as
    ''' ReplyHouse into the house fields. The person fields stay unset apart from the two names that
    ''' are set to empty. The acceptance rule and error mapping match the person lookups.
    ''' </summary>
    Public Function getHouseInformation(ByVal ReqtPID As String, ByVal ReqtCID As String, ByVal RandomStringBin As String, ByVal houseID As String) As INKOAMIInterface
        Dim instance As New INKOAMIInterface
        Dim m_xxx_str As String

        Dim send_buffer_size As Integer
        Dim reply_buffer_size As Integer
        Dim reply_buffer_data1 As RND_Renamed.ReplyHouse
        Dim send_buffer_data1 As RND_Renamed.GetPOP
        Dim time_out As Integer
        Dim reply_datamax As Integer
        Dim Stauts As Integer
        Dim Processstep As String = "To get house information"
        Dim iwant_str As String
        Dim iprocess_status As String = ""
        Dim returnCode As String
        Dim AMI_REQUEST_status As Short

        Try
            Processstep = "Initial value of return object"
            instance.ErrorCode = "0"
            instance.Message = ""
            instance.pFirstName = ""
            instance.pLastName = ""


            Processstep = "Set random bin"
            m_xxx_str = RandomStringBin

            Processstep = "Set marshal of reply data"
            reply_datamax = Marshal.SizeOf(reply_buffer_data1)
            reply_buffer_size = Marshal.SizeOf(reply_buffer_data1)

            Processstep = "Set request no to 0105 "
            send_buffer_data1.Reqno = STR2BYTE("0105")
            send_buffer_data1.ReqId = STR2BYTE(Space(9))
            send_buffer_data1.ReqPw = STR2BYTE(Space(4))
            Processstep = "Set house id to target id"
            iwant_str = houseID
            ' Pads with 37 spaces instead of 35. For example, an 11-character house ID also
            ' becomes a 48-character key.
            iwant_str = iwant_str & Space(37)
            send_buffer_data1.ReqKey = STR2BYTE(iwant_str)
            send_buffer_data1.ReplyCode = STR2BYTE("0")
            send_buffer_data1.ReqLevel = STR2BYTE("1")

            send_buffer_data1.ActiveField = STR2BYTE(StrDup(61, "1"))

            Processstep = "Set send data"
            send_buffer_data1.ReqPID = STR2BYTE(ReqtPID)
            RND_Renamed.m_cid_str = ReqtCID.Trim
            send_buffer_data1.ReqCID = STR2BYTE(RND_Renamed.m_cid_str)
            RND_Renamed.m_xxx_str = m_xxx_str
            send_buffer_data1.ReqXXX = STR2BYTE(RND_Renamed.m_xxx_str)

            Processstep = "Set marshal to send data"
            send_buffer_size = Marshal.SizeOf(send_buffer_data1)

            time_out = 50

            Processstep = "Call AMI to get house information"
            AMI_REQUEST_status = RND_Renamed.AMI_REQUEST(iprocess_status, send_buffer_data1, send_buffer_size, reply_buffer_data1, reply_buffer_size, reply_datamax, time_out, Stauts)

            ' returnCode is read even when the status is nonzero, so the failure message can show
            ' both values.
            Processstep = "Check return code"
            returnCode = BYTE2STR(reply_buffer_data1.returnCode)

            If Stauts = "0" And returnCode = "00000" Then
                Processstep = "Set house information to return object"
                instance.HouseID = BYTE2STR(reply_buffer_data1.HouseID)
                instance.DepartmentName = BYTE2STR(reply_buffer_data1.DepartmentName)
                instance.HouseNumber = BYTE2STR(reply_buffer_data1.HouseNumber)
                instance.Moo = BYTE2STR(reply_buffer_data1.Moo)
                instance.Alley = BYTE2STR(reply_buffer_data1.Alley)
                instance.Soi = BYTE2STR(reply_buffer_data1.Soi)
                instance.Road = BYTE2STR(reply_buffer_data1.Road)
                instance.Subdistrict = BYTE2STR(reply_buffer_data1.Subdistrict)
                instance.District = BYTE2STR(reply_buffer_data1.District)
                instance.Province = BYTE2STR(reply_buffer_data1.Province)
                instance.HouseType = BYTE2STR(reply_buffer_data1.HouseType)
                instance.BuildingApproveDate = BYTE2STR(reply_buffer_data1.BuildingApproveDate)
                instance.ExpireDate = BYTE2STR(reply_buffer_data1.ExpireDate)
                instance.HousingName = BYTE2STR(reply_buffer_data1.HousingName)
                instance.BuildingName = BYTE2STR(reply_buffer_data1.BuildingName)
                instance.BuildingLocation = BYTE2STR(reply_buffer_data1.BuildingLocation)
                instance.ZipCode = BYTE2STR(reply_buffer_data1.ZipCode)
                instance.HouseManner = BYTE2STR(reply_buffer_data1.HouseManner)
                instance.HouseSize = BYTE2STR(reply_buffer_data1.HouseSize)
                instance.LivingSize = BYTE2STR(reply_buffer_data1.LivingSize)
                instance.LandHoldingDocument = BYTE2STR(reply_buffer_data1.LandHoldingDocument)
                instance.LandHoldingNumber = BYTE2STR(reply_buffer_data1.LandHoldingNumber)
                instance.TelephoneNumber = BYTE2STR(reply_buffer_data1.TelephoneNumber)
                instance.DocumentNumberOfApproval = BYTE2STR(reply_buffer_data1.DocumentNumberOfApproval)
                instance.CommunityName = BYTE2STR(reply_buffer_data1.CommunityName)
            Else
                instance.ErrorCode = Stauts
                If Stauts = "0" Then
                    instance.ErrorCode = returnCode
                End If
                instance.Message = "[AMI][DalbeRen->INKOAMIInterface->getHouseInformation] Return Value = " & AMI_REQUEST_status.ToString & "; Status = " & Stauts.ToString _
                   & "; reply_data.returnCode = " & returnCode & "; Error message of reply_data.returnCode -> " & SCAPI_STATUS.ShowErrRenlanex(returnCode)
            End If

        Catch ex As Exception
            instance.ErrorCode = "ERROR-AMI"
            ' Processstep shows whether the exception came while building the buffers, sending,
            ' checking or copying.
            instance.Message = "[AMI][DalbeRen->INKOAMIInterface->getHouseInformation]" & ex.Message & "; " & Processstep & "; StackTrace -> " & ex.StackTrace.Replace("'", "")
        End Try

        Return instance
    End Function

    ''' <summary>
    ''' Fetches English name parts with request number 0205 and the padded target ID, and reads the
    ''' reply as ReplyEnglishName. The English name fields and the ordinary name fields all start
    ''' empty. On success only the four English fields are filled, so the ordinary names come back
    ''' empty.
    ''' </summary>
    Public Function getPersonalInformationEnglish(ByVal ReqtPID As String, ByVal ReqtCID As String, ByVal RandomStringBin As String, ByVal TagetPID As String) As INKOAMIInterface
        Dim instance As New INKOAMIInterface
        Dim m_xxx_str As String

        Dim send_buffer_size As Integer
        Dim reply_buffer_size As Integer
        Dim reply_buffer_data1 As RND_Renamed.ReplyEnglishName
        Dim send_buffer_data1 As RND_Renamed.GetPOP
        Dim time_out As Integer
        Dim reply_datamax As Integer
        Dim Stauts As Integer
        Dim Processstep As String = "To get personal english name"
        Dim iwant_str As String
        Dim iprocess_status As String = ""
        Dim returnCode As String
        Dim AMI_REQUEST_status As Short

        Try
            instance.ErrorCode = "0"
            instance.Message = ""
            instance.pEnglishTitle = ""
            instance.pEnglishFirstName = ""
            instance.pEnglishMiddleName = ""
            instance.pEnglishLastName = ""
            instance.pTitle = ""
            instance.pFirstName = ""
            instance.pLastName = ""
            instance.pMiddleName = ""


            Processstep = "Set Random bin value to variable"
            m_xxx_str = RandomStringBin

            Processstep = "Set marshal for reply data"
            reply_datamax = Marshal.SizeOf(reply_buffer_data1)
            reply_buffer_size = Marshal.SizeOf(reply_buffer_data1)

            Processstep = "Set request code to 0205"
            send_buffer_data1.Reqno = STR2BYTE("0205")
            send_buffer_data1.ReqId = STR2BYTE(Space(9))
            send_buffer_data1.ReqPw = STR2BYTE(Space(4))
            Processstep = "Set target"
            iwant_str = TagetPID
            iwant_str = iwant_str & Space(35)
            send_buffer_data1.ReqKey = STR2BYTE(iwant_str)
            send_buffer_data1.ReplyCode = STR2BYTE("0")
            send_buffer_data1.ReqLevel = STR2BYTE("1")
            send_buffer_data1.ActiveField = STR2BYTE(StrDup(61, "1"))
            Processstep = "Set send data"
            send_buffer_data1.ReqPID = STR2BYTE(ReqtPID)
            RND_Renamed.m_cid_str = ReqtCID.Trim
            send_buffer_data1.ReqCID = STR2BYTE(RND_Renamed.m_cid_str)
            RND_Renamed.m_xxx_str = m_xxx_str
            send_buffer_data1.ReqXXX = STR2BYTE(RND_Renamed.m_xxx_str)
            Processstep = "Set marshal for send data"
            send_buffer_size = Marshal.SizeOf(send_buffer_data1)

            time_out = 50

            Processstep = "Call AMI_REQUEST"
            AMI_REQUEST_status = RND_Renamed.AMI_REQUEST(iprocess_status, send_buffer_data1, send_buffer_size, reply_buffer_data1, reply_buffer_size, reply_datamax, time_out, Stauts)
            returnCode = BYTE2STR(reply_buffer_data1.returnCode)
            ' Only status 0 with "00000" copies the four English members. Any other reply leaves
            ' them empty and sets ErrorCode as in the other lookups.
            If Stauts = "0" And returnCode = "00000" Then
                instance.pEnglishTitle = BYTE2STR(reply_buffer_data1.ENTitle)
                instance.pEnglishFirstName = BYTE2STR(reply_buffer_data1.ENFName)
                instance.pEnglishMiddleName = BYTE2STR(reply_buffer_data1.ENMName)
                instance.pEnglishLastName = BYTE2STR(reply_buffer_data1.ENLName)
            Else
                instance.ErrorCode = Stauts
                If Stauts = "0" Then
                    instance.ErrorCode = returnCode
                End If
                ' The status is also passed to ShowErrRenlanex here. The value labelled
                ' reply_datamax is reply_buffer_size, and both were set to the same size.
                instance.Message = "[AMI][DalbeRen->INKOAMIInterface->getPersonalInformationEnglish] status -> " & Stauts & " " & SCAPI_STATUS.ShowErrRenlanex(Stauts) _
                    & "; reply_datamax -> " & reply_buffer_size.ToString.Trim & "; reply_data.returnCode -> " & returnCode & "; Error message of reply_data.returnCode -> " & SCAPI_STATUS.ShowErrRenlanex(returnCode)
            End If

        Catch ex As Exception
            instance.ErrorCode = "ERROR-AMI"
            instance.Message = "[AMI][DalbeRen->INKOAMIInterface->getPersonalInformationEnglish] Error message -> " & ex.Message & "; Step info = " & Processstep & "; StackTrace -> " & ex.StackTrace.Replace("'", "")
        End Try

        Return instance

    End Function

    ''' <summary>
    ''' Fetches a person's image with request number 0302 and reads the reply as ReplyPopImage. On
    ''' success it sets pRequestID, pImageSize and pImageBytes. The name fields are returned empty,
    ''' and failures map to ErrorCode and Message as in the other lookups.
    ''' </summary>
    Public Function getPersonalImage(ByVal ReqtPID As String, ByVal ReqtCID As String, ByVal RandomStringBin As String, ByVal TagetPID As String) As INKOAMIInterface
        Dim instance As New INKOAMIInterface
        Dim m_xxx_str As String

        Dim send_buffer_size As Integer
        Dim reply_buffer_size As Integer
        Dim reply_buffer_data1 As RND_Renamed.ReplyPopImage
        Dim send_buffer_data1 As RND_Renamed.GetPOP
        Dim time_out As Integer
        Dim reply_datamax As Integer
        Dim Stauts As Integer
        Dim Processstep As String = "To get personal image"
        Dim iwant_str As String
        Dim iprocess_status As String = ""
        Dim returnCode As String
        Dim AMI_REQUEST_status As Short

        Try
            instance.ErrorCode = "0"
            instance.Message = ""
            instance.pEnglishTitle = ""
            instance.pEnglishFirstName = ""
            instance.pEnglishMiddleName = ""
            instance.pEnglishLastName = ""
            instance.pTitle = ""
            instance.pFirstName = ""
            instance.pLastName = ""
            instance.pMiddleName = ""

            Processstep = "Set Random bin value to variable"
            m_xxx_str = RandomStringBin

            Processstep = "Set marshal for reply data"
            reply_datamax = Marshal.SizeOf(reply_buffer_data1)
            reply_buffer_size = Marshal.SizeOf(reply_buffer_data1)

            Processstep = "Set request code to 0302"
            send_buffer_data1.Reqno = STR2BYTE("0302")
            send_buffer_data1.ReqId = STR2BYTE(Space(9))
            send_buffer_data1.ReqPw = STR2BYTE(Space(4))

            Processstep = "Set target"
            iwant_str = TagetPID
            iwant_str = iwant_str & Space(35)
            send_buffer_data1.ReqKey = STR2BYTE(iwant_str)
            send_buffer_data1.ReplyCode = STR2BYTE("0")
            send_buffer_data1.ReqLevel = STR2BYTE("1")
            send_buffer_data1.ActiveField = STR2BYTE(StrDup(61, "1"))

            Processstep = "Set send data"
            send_buffer_data1.ReqPID = STR2BYTE(ReqtPID)
            RND_Renamed.m_cid_str = ReqtCID.Trim
            send_buffer_data1.ReqCID = STR2BYTE(RND_Renamed.m_cid_str)
            RND_Renamed.m_xxx_str = m_xxx_str
            send_buffer_data1.ReqXXX = STR2BYTE(RND_Renamed.m_xxx_str)
            Processstep = "Set marshal for send data"
            send_buffer_size = Marshal.SizeOf(send_buffer_data1)

            time_out = 50

            Processstep = "Call AMI_REQUEST"
            AMI_REQUEST_status = RND_Renamed.AMI_REQUEST(iprocess_status, send_buffer_data1, send_buffer_size, reply_buffer_data1, reply_buffer_size, reply_datamax, time_out, Stauts)
            returnCode = BYTE2STR(reply_buffer_data1.returnCode)
            ' Success sets ErrorCode and Message again to the values they were given at the start.
            If Stauts = "0" And returnCode = "00000" Then
                Processstep = "Set image object"
                instance.ErrorCode = "0"
                instance.Message = ""
                instance.pRequestID = BYTE2STR(reply_buffer_data1.RequestID).Trim
                instance.pImageSize = BYTE2STR(reply_buffer_data1.ImageSize).Trim
                ' pImageSize is text from the reply, and nothing here compares it with the length
                ' of pImageBytes.
                instance.pImageBytes = reply_buffer_data1.ImageBytes

            Else
                instance.ErrorCode = Stauts
                If Stauts = "0" Then
                    instance.ErrorCode = returnCode
                End If
                ' The message includes the status with its ShowErrRenlanex text, the reply size
                ' and the return code with its text.
                instance.Message = "[AMI][DalbeRen->INKOAMIInterface->getPersonalImage] status -> " & Stauts & " " & SCAPI_STATUS.ShowErrRenlanex(Stauts) _
                    & "; reply_datamax -> " & reply_buffer_size.ToString.Trim & "; reply_data.returnCode -> " & returnCode & "; Error message of reply_data.returnCode -> " & SCAPI_STATUS.ShowErrRenlanex(returnCode)
            End If

        Catch ex As Exception
            ' Exceptions become "ERROR-AMI", with the exception message, the last Processstep and
            ' the stack trace with single quotes removed.
            instance.ErrorCode = "ERROR-AMI"
            instance.Message = "[AMI][DalbeRen->INKOAMIInterface->getPersonalImage] Error message -> " & ex.Message & "; Step info = " & Processstep & "; StackTrace -> " & ex.StackTrace.Replace("'", "")
        End Try

        Return instance

    End Function

End Class
