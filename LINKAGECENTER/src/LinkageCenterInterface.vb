' Fetches person, house, foundation and association records from an external AMI service and
' copies the JSON replies onto the flat public string fields of a new LinkageCenterInterface
' instance. Each public lookup follows the same path: point LogFile at a per-requester file
' through buildLogFile, build a fixed-layout request string, open an AMI session named by SID,
' call AMI_REQUEST into an unmanaged buffer, and wrap the copied bytes in a Recive5000. It then
' checks the transport status and ReturnStatus5 before it deserializes DataJSON. The result or
' error goes on the returned instance. The raw status code and its description are written to
' ErrorCode and Message of the instance the method was called on. LogFile is per-instance state
' that every writeTextFile call reads, so buildLogFile must run before the first log line of each
' lookup.
Imports Newtonsoft.Json

Public Class LinkageCenterInterface

    Public RequesterPID As String
    Public RequesterCID As String
    Public RandomString As String
    Public RandomStringLength As String
    Public RandomStringBin As String
    Public RandomStringBinLength As String
    Public AuthenticationString As String
    Public AuthenticationStringLength As String
    Public AuthenRBUF As String
    Public AuthenRBUFLength As String
    Public AuthenRetB As String
    Public OFFICEID As String = ""
    ''' <summary>
    ''' On a returned instance this holds "0" for success or "ERROR-AMI" for failure, with the
    ''' detail in Message. On the instance whose lookup method was called, ErrorCode and Message
    ''' instead receive the raw status code string and its description from the latest failed call.
    ''' </summary>
    Public ErrorCode As String
    Public Message As String

    Dim scapi_stt As New SCAPI.SCAPI_STATUS
    ''' <summary>
    ''' Supplies the description text for both failure kinds: GetStatus3Description for the
    ''' transport status and GetReturnStatus5 for the service's five-character status.
    ''' </summary>
    Dim ami_stt As New AMI.AMI_STATUS
    Dim rc9080 As AMI.Recive9080
    Dim rc9081 As AMI.Recive9081

    ''' <summary>
    ''' Session name passed to AMI_SESSION before every request. Because the current process ID is
    ''' appended, all instances in one process share the same session name.
    ''' </summary>
    Dim SID As String = "LINKAGECENTERINTERFACING" & Process.GetCurrentProcess.Id.ToString
    ''' <summary>
    ''' The Windows-style path has every backslash swapped for the platform separator, so on a
    ''' system whose separator is '/' the same literal becomes a forward-slash path. buildLogFile
    ''' resolves it with GetFullPath.
    ''' </summary>
    Dim LogPath As String = "C:\MINOTOInterfacing\lanvabexinsterchange\lanvabexalinkage\bin\log\".Replace("\"c, System.IO.Path.DirectorySeparatorChar)
    ''' <summary>
    ''' Field initializers run at construction, so this default name carries the instance's creation
    ''' time. It stays in use until a lookup replaces it through buildLogFile, and it is still the
    ''' target if buildLogFile throws.
    ''' </summary>
    Dim LogFile As String = LogPath & Date.Now.ToString("yyyyMMddHHmmss") & ".log"

    ''' <summary>
    ''' Person fields, filled by getPersonalInformation and getPersonalInformationByName. Several of
    ''' them (pHStatusCode, pChgNationality, pHomeID, pAddress, Reserve) are always set to "" by
    ''' those methods, even on success.
    ''' </summary>
    Public pPID As String
    Public pTitleCode As String
    Public pTitle As String
    Public pTitleName As String
    Public pFirstName As String
    Public pMiddleName As String
    Public pLastName As String
    Public pFullNameAndRank As String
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
    Public pTitleSex As String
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
    Public Reserve As String
    Public optPStatCode As String
    Public optFName As String
    Public optMName As String
    Public optLName As String
    Public optFatherName As String
    Public optMotherName As String
    Public pRecordNumber As String
    Public pTotalRecord As String


    ''' <summary>
    ''' House fields, filled only by getHouseInformation. The address parts come in description/code
    ''' pairs, for example Road with pRoadCode and Province with ProvinceCode.
    ''' </summary>
    Public HouseID As String
    Public DepartmentName As String
    Public DepartmentNameCode As String
    Public HouseNumber As String
    Public Moo As String
    Public Alley As String
    Public Soi As String
    Public Road As String
    Public Subdistrict As String
    Public SubdistrictCode As String
    Public District As String
    Public DistrictCode As String
    Public Province As String
    Public ProvinceCode As String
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
    Public pHouseTypeCode As String

    ''' <summary>
    ''' English title and name parts are copied from the reply only on a successful person lookup.
    ''' Neither person method pre-fills them, so they stay Nothing when the lookup fails.
    ''' </summary>
    Public pEnglishTitle As String
    Public pEnglishFirstName As String
    Public pEnglishMiddleName As String
    Public pEnglishLastName As String
    Public pRequestID As String
    Public pImageSize As String
    Public pImageBytes() As Byte

    ''' <summary>
    ''' Set by both getFoundationInformation and getAssociationInformation, which deserialize their
    ''' replies into this same type.
    ''' </summary>
    Public FoundationData As LinkageCenterFoundationData

    ''' <summary>
    ''' Looks up one person by TagetPID and returns a new instance. ReqtPID only names the log file;
    ''' ReqtCID is not read here. Most person fields are first set to "" so that a caller reading a
    ''' failed result gets empty strings. Fields outside that list, such as the English names and
    ''' pChgNationalityCode, are not pre-filled.
    ''' </summary>
    Public Function getPersonalInformation(ByVal ReqtPID As String, ByVal ReqtCID As String, ByVal TKey As String, ByVal TagetPID As String) As LinkageCenterInterface
        Dim PersonalInfo As LinkageCenterInterface = New LinkageCenterInterface

        PersonalInfo.pPID = ""
        PersonalInfo.pTitleCode = ""
        PersonalInfo.pTitle = ""
        PersonalInfo.pTitleName = ""
        PersonalInfo.pFirstName = ""
        PersonalInfo.pMiddleName = ""
        PersonalInfo.pLastName = ""
        PersonalInfo.pGenderCode = ""
        PersonalInfo.pGender = ""
        PersonalInfo.pDateOfBirth = ""
        PersonalInfo.pNationalityCode = ""
        PersonalInfo.pNationality = ""
        PersonalInfo.pHStatusCode = ""
        PersonalInfo.pHStatus = ""
        PersonalInfo.pPStatusCode = ""
        PersonalInfo.pPStatus = ""
        PersonalInfo.pMoveInDate = ""
        PersonalInfo.pAge = ""
        PersonalInfo.pTitleSex = ""
        PersonalInfo.pFPID = ""
        PersonalInfo.pMPID = ""
        PersonalInfo.pFName = ""
        PersonalInfo.pMName = ""
        PersonalInfo.pFNationalityCode = ""
        PersonalInfo.pFNationality = ""
        PersonalInfo.pMNationalityCode = ""
        PersonalInfo.pMNationality = ""
        PersonalInfo.pChgNationality = ""
        PersonalInfo.pChgNationalityDate = ""
        PersonalInfo.pHomeID = ""
        PersonalInfo.pAddress = ""
        PersonalInfo.Reserve = ""
        PersonalInfo.ZipCode = ""


        ' stepInfo records the current phase for the Catch message. Because buildLogFile runs
        ' before the next assignment, a rejected ReqtPID is reported with this initial text.
        Dim stepInfo As String = "Get person information from Lankage Center"
        Try

            ' Must run before any writeTextFile call, otherwise log lines go to the file chosen by
            ' an earlier lookup or to the construction-time default.
            LogFile = buildLogFile(ReqtPID, ".log")
            stepInfo = "Call AMI using Linkage Center"
            Dim STT As Integer = 99
            Dim STT_3 As Integer = -99
            Dim pReturn_Length As Integer = 0
            Dim pReturn_Max_Length As Integer = 65536
            Dim Message As String
            ' The request is six segments joined with no separators: a "5000" header, the trimmed
            ' key, three fixed literal codes, and the trimmed target ID. For example, TKey " K1 "
            ' and TagetPID "123" give "5000K100023" & "01" & "001" & "123". Only the last fixed
            ' code differs between this lookup and the house lookup.
            Message = String.Format("{0}{1}{2}{3}{4}{5}", "5000", TKey.Trim, "00023", "01", "001", TagetPID.Trim)
            ' Logs the same layout with the key replaced by "****", so the log shows the target ID
            ' but not TKey.
            writeTextFile("[AMI][LinkageCenterInterface.getPersonalInformation] ->" & String.Format("{0}{1}{2}{3}{4}{5}", "5000", "****", "00023", "01", "001", TagetPID.Trim))
            Dim TimeOut As Integer = 30
            ' A fixed 65536-byte unmanaged buffer receives the reply. The same size is passed as
            ' pReturn_Max_Length, so the service knows the limit.
            Dim pReturn As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(pReturn_Max_Length)

            ' The session is opened with SID before each request; every lookup in this file
            ' repeats this call.
            AMI.AMI_SESSION(SID, SID.Length)
            writeTextFile("Call AMI_REQUEST")
            ' STT takes the function's return value. pReturn_Length and STT_3, as they stand after
            ' the call, drive the copy size and the failure description below.
            STT = AMI.AMI_REQUEST("", Message, Message.Length, pReturn, pReturn_Max_Length, pReturn_Length, TimeOut, STT_3)
            writeTextFile("Return Code = " & STT.ToString)
            ' A VB array bound is the upper index, so this array holds pReturn_Length + 1 bytes.
            ' Copy fills only the first pReturn_Length, which leaves the last byte zero; a length
            ' of 10 gives indexes 0 to 9 filled and index 10 zero.
            Dim RetData(pReturn_Length) As Byte
            System.Runtime.InteropServices.Marshal.Copy(pReturn, RetData, 0, pReturn_Length)
            ' The unmanaged buffer is released as soon as its bytes are copied, and it must not be
            ' freed before the Copy. Recive5000 works only on the managed copy.
            System.Runtime.InteropServices.Marshal.FreeHGlobal(pReturn)

            ' The reply is parsed before the status checks and whatever STT is. The person lookups
            ' also dump it to the log with ToString.
            Dim rc5000 As New AMI.Recive5000(RetData)

            writeTextFile("Return data : rc5000 => ")
            writeTextFile(rc5000.ToString)
            ' The transport status is tested first. A nonzero STT is described by STT_3 even if
            ' the reply bytes looked usable, and ReturnStatus5 is consulted only when STT is 0.
            If STT <> 0 Then
                ' Both values are written to this instance (Me), not to PersonalInfo, and are then
                ' read back to build the returned message.
                ErrorCode = STT_3.ToString
                Me.Message = ami_stt.GetStatus3Description(STT_3)
                PersonalInfo.ErrorCode = "ERROR-AMI"
                PersonalInfo.Message = "[AMI][LinkageCenterInterface.getPersonalInformation] -> ไม่สามารถดึงข้อมูลทะเบียนราษฎร์ได้ ; Status = " & Me.ErrorCode & " ; message = " & Me.Message
            ElseIf rc5000.ReturnStatus5.Trim <> "00000" Then
                ErrorCode = rc5000.ReturnStatus5.Trim
                Me.Message = ami_stt.GetReturnStatus5(ErrorCode)
                PersonalInfo.ErrorCode = "ERROR-AMI"
                PersonalInfo.Message = "[AMI][LinkageCenterInterface.getPersonalInformation] -> ไม่สามารถดึงข้อมูลทะเบียนราษฎร์ได้ ; ReturnStatus5 = " & ErrorCode & "; Error Message = " & Me.Message
            Else
                'พบข้อมูลบุคลล ทำต่อที่นี่
                stepInfo = "Phase JSON Data"
                Dim JSONData As String
                JSONData = rc5000.DataJSON
                writeTextFile("[AMI][LinkageCenterInterface.getPersonalInformation] -> JSON DATA = FOUND")
                ' If the body deserializes to Nothing (for example the JSON text null), the
                ' mapping below throws, and the Catch reports it under stepInfo "Phase JSON Data".
                Dim LinkagePersonalInfo As LinkageCenterPersonalInfotmationData = JsonConvert.DeserializeObject(Of LinkageCenterPersonalInfotmationData)(JSONData)
                PersonalInfo.ErrorCode = "0"
                PersonalInfo.Message = ""
                ' The returned ID is the requested TagetPID, not a value from the reply. The
                ' by-name lookup takes it from the reply's pid instead.
                PersonalInfo.pPID = TagetPID
                PersonalInfo.pTitleCode = LinkagePersonalInfo.titleCode
                PersonalInfo.pTitle = LinkagePersonalInfo.titleDesc
                PersonalInfo.pTitleName = LinkagePersonalInfo.titleName
                PersonalInfo.pFirstName = LinkagePersonalInfo.firstName
                PersonalInfo.pMiddleName = LinkagePersonalInfo.middleName
                PersonalInfo.pLastName = LinkagePersonalInfo.lastName
                PersonalInfo.pGenderCode = LinkagePersonalInfo.genderCode
                PersonalInfo.pGender = LinkagePersonalInfo.genderDesc
                PersonalInfo.pDateOfBirth = LinkagePersonalInfo.dateOfBirth
                PersonalInfo.pNationalityCode = LinkagePersonalInfo.nationalityCode
                PersonalInfo.pNationality = LinkagePersonalInfo.nationalityDesc
                ' The status code is cleared, while the status text comes from ownerStatusDesc.
                PersonalInfo.pHStatusCode = ""
                PersonalInfo.pHStatus = LinkagePersonalInfo.ownerStatusDesc
                PersonalInfo.pPStatusCode = LinkagePersonalInfo.statusOfPersonCode
                PersonalInfo.pPStatus = LinkagePersonalInfo.statusOfPersonDesc
                PersonalInfo.pMoveInDate = LinkagePersonalInfo.dateOfMoveIn
                PersonalInfo.pAge = LinkagePersonalInfo.age
                PersonalInfo.pTitleSex = LinkagePersonalInfo.titleSex
                PersonalInfo.pFPID = LinkagePersonalInfo.fatherPersonalID
                PersonalInfo.pMPID = LinkagePersonalInfo.motherPersonalID
                PersonalInfo.pFName = LinkagePersonalInfo.fatherName
                PersonalInfo.pMName = LinkagePersonalInfo.motherName
                PersonalInfo.pFNationalityCode = LinkagePersonalInfo.fatherNationalityCode
                PersonalInfo.pFNationality = LinkagePersonalInfo.fatherNationalityDesc
                PersonalInfo.pMNationalityCode = LinkagePersonalInfo.motherNationalityCode
                PersonalInfo.pMNationality = LinkagePersonalInfo.motherNationalityDesc
                ' These fields are set to "" again on success because the reply does not supply
                ' them here.
                PersonalInfo.pChgNationality = ""
                PersonalInfo.pChgNationalityDate = ""
                PersonalInfo.pHomeID = ""
                PersonalInfo.pAddress = ""
                PersonalInfo.Reserve = ""
                PersonalInfo.ZipCode = ""
                PersonalInfo.pEnglishFirstName = LinkagePersonalInfo.englishFirstName
                PersonalInfo.pEnglishLastName = LinkagePersonalInfo.englishLastName
                PersonalInfo.pEnglishMiddleName = LinkagePersonalInfo.englishMiddleName
                PersonalInfo.pEnglishTitle = LinkagePersonalInfo.englishTitleDesc
            End If
        Catch ex As Exception
            ' Any exception in the Try block, from the log-path check, the AMI calls, parsing or
            ' mapping, becomes an ERROR-AMI result instead of leaving the method.
            PersonalInfo.ErrorCode = "ERROR-AMI"
            ' The message joins the exception text, the phase in stepInfo and the stack trace,
            ' with apostrophes removed from the trace.
            PersonalInfo.Message = "[AMI][LinkageCenterInterface.getPersonalInformation] -> " & ex.Message & "; Step info = " & stepInfo & "; StackTrace -> " & ex.StackTrace.Replace("'", "")
            ' This call sits outside the Try, so an exception raised while logging here is not
            ' caught again and leaves the method.
            writeTextFile(PersonalInfo.Message)
        End Try
        Return PersonalInfo
    End Function

    ''' <summary>
    ''' Looks up the house record for TagetPID with the same request flow as the person lookup.
    ''' ErrorCode starts as "0", so a result that reaches the end without an error branch reports
    ''' success. The description fields are pre-filled with "", but several code fields
    ''' (DepartmentNameCode, pAlleyCode, pSoiCode, pRoadCode, SubdistrictCode, DistrictCode,
    ''' ProvinceCode) are not and stay Nothing on failure.
    ''' </summary>
    Public Function getHouseInformation(ByVal ReqtPID As String, ByVal ReqtCID As String, ByVal TKey As String, ByVal TagetPID As String) As LinkageCenterInterface

        Dim tempData As LinkageCenterInterface = New LinkageCenterInterface
        tempData.ErrorCode = "0"
        tempData.Message = ""
        tempData.pPID = TagetPID
        tempData.HouseID = ""
        tempData.DepartmentName = ""
        tempData.HouseNumber = ""
        tempData.Moo = ""
        tempData.Alley = ""
        tempData.Soi = ""
        tempData.Road = ""
        tempData.Subdistrict = ""
        tempData.District = ""
        tempData.Province = ""
        tempData.HouseType = ""
        tempData.BuildingApproveDate = ""
        tempData.ExpireDate = ""
        tempData.HousingName = ""
        tempData.BuildingName = ""
        tempData.BuildingLocation = ""
        tempData.ZipCode = ""
        tempData.HouseManner = ""
        tempData.HouseSize = ""
        tempData.LivingSize = ""
        tempData.LandHoldingDocument = ""
        tempData.LandHoldingNumber = ""
        tempData.LandHoldingSize = ""
        tempData.TelephoneNumber = ""
        tempData.DocumentNumberOfApproval = ""
        tempData.CommunityName = ""
        tempData.pHouseTypeCode = ""

        Dim stepInfo As String = "Get House information from Lankage Center"
        Try
            ' Same per-requester log file as the person lookup, using suffix ".log".
            LogFile = buildLogFile(ReqtPID, ".log")
            stepInfo = "Call AMI using Linkage Center"
            Dim STT As Integer = 99
            Dim STT_3 As Integer = -99
            Dim pReturn_Length As Integer = 0
            Dim pReturn_Max_Length As Integer = 65536
            Dim Message As String
            ' Identical layout to the person request except for the last fixed segment, "027"
            ' instead of "001".
            Message = String.Format("{0}{1}{2}{3}{4}{5}", "5000", TKey.Trim, "00023", "01", "027", TagetPID.Trim)
            writeTextFile("[AMI][LinkageCenterInterface.getHouseInformation] -> " & String.Format("{0}{1}{2}{3}{4}{5}", "5000", "****", "00023", "01", "027", TagetPID.Trim))
            Dim TimeOut As Integer = 30
            Dim pReturn As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(pReturn_Max_Length)


            ' Here the marker line is written before the session is opened, which differs from the
            ' other lookups; the calls themselves run in the same order.
            writeTextFile("Call AMI_REQUEST")
            AMI.AMI_SESSION(SID, SID.Length)
            STT = AMI.AMI_REQUEST("", Message, Message.Length, pReturn, pReturn_Max_Length, pReturn_Length, TimeOut, STT_3)
            writeTextFile("Return Code = " & STT.ToString)
            Dim RetData(pReturn_Length) As Byte
            System.Runtime.InteropServices.Marshal.Copy(pReturn, RetData, 0, pReturn_Length)
            System.Runtime.InteropServices.Marshal.FreeHGlobal(pReturn)

            ' Unlike the person lookups, this method does not log the parsed reply.
            Dim rc5000 As New AMI.Recive5000(RetData)
            If STT <> 0 Then
                ErrorCode = STT_3.ToString
                Me.Message = ami_stt.GetStatus3Description(STT_3)
                tempData.ErrorCode = "ERROR-AMI"
                ' The message embeds Me.ErrorCode and Me.Message, which were just set from STT_3
                ' on this instance.
                tempData.Message = "[AMI][LinkageCenterInterface.getHouseInformation] -> ไม่สามารถดึงข้อมูลที่อยู่ตามทะเบียนบ้านได้ ; Status = " & Me.ErrorCode & " ; message = " & Me.Message
            ElseIf rc5000.ReturnStatus5.Trim <> "00000" Then
                ErrorCode = rc5000.ReturnStatus5.Trim
                Me.Message = ami_stt.GetReturnStatus5(ErrorCode)
                tempData.ErrorCode = "ERROR-AMI"
                tempData.Message = "[AMI][LinkageCenterInterface.getHouseInformation] -> ไม่สามารถดึงข้อมูลที่อยู่ตามทะเบียนบ้านได้ ; ReturnStatus5 = " & ErrorCode & "; Error Message = " & Me.Message
            Else
                'พบข้อมูลบุคลคล ทำต่อที่นี่
                stepInfo = "Phase JSON Data"
                Dim JSONData As String
                JSONData = rc5000.DataJSON
                writeTextFile("[AMI][LinkageCenterInterface.getHouseInformation] ->  JSON DATA = FOUND")

                ' The house reply is deserialized into its own type; a Nothing result throws
                ' during mapping and ends in the Catch.
                Dim LinkageHouseInfo As LinkageCenterHouseInfotmationData = JsonConvert.DeserializeObject(Of LinkageCenterHouseInfotmationData)(JSONData)
                tempData.ErrorCode = "0"
                tempData.Message = ""

                ' Each address part copies a description together with its code: Moo comes from
                ' villageNo, Alley from alleyWayDesc, and Soi from alleyDesc.
                tempData.HouseID = LinkageHouseInfo.houseID
                tempData.DepartmentName = LinkageHouseInfo.rcodeDesc
                tempData.DepartmentNameCode = LinkageHouseInfo.rcodeCode
                tempData.HouseNumber = LinkageHouseInfo.houseNo
                tempData.Moo = LinkageHouseInfo.villageNo
                tempData.Alley = LinkageHouseInfo.alleyWayDesc
                tempData.pAlleyCode = LinkageHouseInfo.alleyWayCode
                tempData.Soi = LinkageHouseInfo.alleyDesc
                tempData.pSoiCode = LinkageHouseInfo.alleyCode
                tempData.Road = LinkageHouseInfo.roadDesc
                tempData.pRoadCode = LinkageHouseInfo.roadCode
                tempData.HouseType = LinkageHouseInfo.houseTypeDesc
                tempData.pHouseTypeCode = LinkageHouseInfo.houseType
                tempData.SubdistrictCode = LinkageHouseInfo.subdistrictCode
                tempData.Subdistrict = LinkageHouseInfo.subdistrictDesc
                tempData.DistrictCode = LinkageHouseInfo.districtCode
                tempData.District = LinkageHouseInfo.districtDesc
                tempData.ProvinceCode = LinkageHouseInfo.provinceCode
                tempData.Province = LinkageHouseInfo.provinceDesc
                ' The building, land and contact fields are not in the reply mapping and keep the
                ' "" set at the top, and ZipCode is cleared again.
                tempData.ZipCode = ""
            End If
        Catch ex As Exception
            ' Overwrites the "0" set at the start, so a caller sees only ERROR-AMI and the
            ' combined message.
            tempData.ErrorCode = "ERROR-AMI"
            tempData.Message = "[AMI][LinkageCenterInterface.getHouseInformation] -> " & ex.Message & "; Step info = " & stepInfo & "; StackTrace -> " & ex.StackTrace.Replace("'", "")
            writeTextFile(tempData.Message)
        End Try
        Return tempData
    End Function

    ''' <summary>
    ''' Fetches the foundation record for TagetPID and stores the whole deserialized object in
    ''' FoundationData instead of spreading it over string fields. On a transport failure it
    ''' additionally tries to log whatever DataJSON the reply holds.
    ''' </summary>
    Public Function getFoundationInformation(ByVal ReqtPID As String, ByVal ReqtCID As String, ByVal TKey As String, ByVal TagetPID As String) As LinkageCenterInterface

        Dim tempData As LinkageCenterInterface = New LinkageCenterInterface
        tempData.ErrorCode = "0"
        tempData.Message = ""
        tempData.pPID = TagetPID

        Dim stepInfo As String = "Get Foundation information from Lankage Center"
        Try
            LogFile = buildLogFile(ReqtPID, ".log")
            stepInfo = "Call AMI using Linkage Center"
            Dim STT As Integer = 99
            Dim STT_3 As Integer = -99
            Dim pReturn_Length As Integer = 0
            Dim pReturn_Max_Length As Integer = 65536
            Dim Message As String
            ' The third segment is "00408" instead of "00023", with "001" as the last fixed code.
            ' The association lookup uses "00408" with "002".
            Message = String.Format("{0}{1}{2}{3}{4}{5}", "5000", TKey.Trim, "00408", "01", "001", TagetPID.Trim)
            writeTextFile("[AMI][LinkageCenterInterface.getFoundationInformation] -> " & String.Format("{0}{1}{2}{3}{4}{5}", "5000", "****", "00408", "01", "001", TagetPID.Trim))
            Dim TimeOut As Integer = 30
            Dim pReturn As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(pReturn_Max_Length)

            AMI.AMI_SESSION(SID, SID.Length)
            writeTextFile("Call AMI_REQUEST")
            STT = AMI.AMI_REQUEST("", Message, Message.Length, pReturn, pReturn_Max_Length, pReturn_Length, TimeOut, STT_3)
            writeTextFile("Return Code = " & STT.ToString)
            Dim RetData(pReturn_Length) As Byte
            System.Runtime.InteropServices.Marshal.Copy(pReturn, RetData, 0, pReturn_Length)
            System.Runtime.InteropServices.Marshal.FreeHGlobal(pReturn)

            Dim rc5000 As New AMI.Recive5000(RetData)
            If STT <> 0 Then
                ErrorCode = STT_3.ToString
                Me.Message = ami_stt.GetStatus3Description(STT_3)
                tempData.ErrorCode = "ERROR-AMI"
                tempData.Message = "[AMI][LinkageCenterInterface.getFoundationInformation] -> ไม่สามารถดึงข้อมูลมูลนิธิได้ ; Status = " & Me.ErrorCode & " ; message = " & Me.Message
                ' The inner Try keeps a failure while reading or logging DataJSON from reaching
                ' the outer Catch, which would replace the error message built just above.
                Try
                    Dim JSONData As String
                    JSONData = rc5000.DataJSON
                    ' Logs the error message and the raw JSON text together, so the service's
                    ' reply can be inspected when STT is nonzero.
                    Me.writeTextFile("[AMI][LinkageCenterInterface.getFoundationInformation]" & Environment.NewLine & "Error -> " & tempData.Message & Environment.NewLine & "JSON DATA = " & Environment.NewLine & JSONData)
                Catch ex As Exception
                    writeTextFile("[AMI][LinkageCenterInterface.getFoundationInformation]" & Environment.NewLine & "Error when get JSON data " & ex.Message)
                End Try
            ElseIf rc5000.ReturnStatus5.Trim <> "00000" Then
                ErrorCode = rc5000.ReturnStatus5.Trim
                Me.Message = ami_stt.GetReturnStatus5(ErrorCode)
                tempData.ErrorCode = "ERROR-AMI"
                ' In this branch the JSON body is not logged, only the status and its description.
                tempData.Message = "[AMI][LinkageCenterInterface.getFoundationInformation] -> ไม่สามารถดึงข้อมูลมูลนิธิได้ ; ReturnStatus5 = " & ErrorCode & "; Error Message = " & Me.Message
            Else
                'พบข้อมูลบุคลถิ่นอาศัย ทำต่อที่นี่
                stepInfo = "Phase JSON Data"
                Dim JSONData As String
                JSONData = rc5000.DataJSON
                writeTextFile("[AMI][LinkageCenterInterface.getFoundationInformation] ->  JSON DATA = FOUND")
                ' The local FoundationData shadows the field of the same name. The object is
                ' stored on the returned tempData, not on Me.
                Dim FoundationData As LinkageCenterFoundationData = JsonConvert.DeserializeObject(Of LinkageCenterFoundationData)(JSONData)
                tempData.FoundationData = FoundationData
                tempData.ErrorCode = "0"
                tempData.Message = ""
                tempData.pPID = TagetPID
                tempData.FoundationData = FoundationData
            End If
        Catch ex As Exception
            tempData.ErrorCode = "ERROR-AMI"
            tempData.Message = "[AMI][LinkageCenterInterface.getFoundationInformation] -> " & ex.Message & "; Step info = " & stepInfo & "; StackTrace -> " & ex.StackTrace.Replace("'", "")
            writeTextFile(tempData.Message)
        End Try
        Return tempData
    End Function

    ''' <summary>
    ''' Same flow as getFoundationInformation, with last fixed segment "002" and error texts naming
    ''' the association lookup. The reply is deserialized into the same LinkageCenterFoundationData
    ''' type and stored in FoundationData.
    ''' </summary>
    Public Function getAssociationInformation(ByVal ReqtPID As String, ByVal ReqtCID As String, ByVal TKey As String, ByVal TagetPID As String) As LinkageCenterInterface

        Dim tempData As LinkageCenterInterface = New LinkageCenterInterface
        tempData.ErrorCode = "0"
        tempData.Message = ""
        tempData.pPID = TagetPID

        Dim stepInfo As String = "Get Association information from Lankage Center"
        Try
            LogFile = buildLogFile(ReqtPID, ".log")
            stepInfo = "Call AMI using Linkage Center"
            Dim STT As Integer = 99
            Dim STT_3 As Integer = -99
            Dim pReturn_Length As Integer = 0
            Dim pReturn_Max_Length As Integer = 65536
            Dim Message As String
            ' Differs from the foundation request only in the final fixed code, "002".
            Message = String.Format("{0}{1}{2}{3}{4}{5}", "5000", TKey.Trim, "00408", "01", "002", TagetPID.Trim)
            writeTextFile("[AMI][LinkageCenterInterface.getAssociationInformation] -> " & String.Format("{0}{1}{2}{3}{4}{5}", "5000", "****", "00408", "01", "002", TagetPID.Trim))
            Dim TimeOut As Integer = 30
            Dim pReturn As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(pReturn_Max_Length)

            AMI.AMI_SESSION(SID, SID.Length)
            writeTextFile("Call AMI_REQUEST")
            STT = AMI.AMI_REQUEST("", Message, Message.Length, pReturn, pReturn_Max_Length, pReturn_Length, TimeOut, STT_3)
            writeTextFile("Return Code = " & STT.ToString)
            Dim RetData(pReturn_Length) As Byte
            System.Runtime.InteropServices.Marshal.Copy(pReturn, RetData, 0, pReturn_Length)
            System.Runtime.InteropServices.Marshal.FreeHGlobal(pReturn)

            Dim rc5000 As New AMI.Recive5000(RetData)
            If STT <> 0 Then
                ErrorCode = STT_3.ToString
                Me.Message = ami_stt.GetStatus3Description(STT_3)
                tempData.ErrorCode = "ERROR-AMI"
                tempData.Message = "[AMI][LinkageCenterInterface.getAssociationInformation] -> ไม่สามารถดึงข้อมูลสมาคมได้ ; Status = " & Me.ErrorCode & " ; message = " & Me.Message
                ' As in the foundation lookup, an exception while reading DataJSON is logged here
                ' and does not change the returned message.
                Try
                    Dim JSONData As String
                    JSONData = rc5000.DataJSON
                    Me.writeTextFile("[AMI][LinkageCenterInterface.getAssociationInformation]" & Environment.NewLine & "Error -> " & tempData.Message & Environment.NewLine & "JSON DATA = " & Environment.NewLine & JSONData)
                Catch ex As Exception
                    writeTextFile("[AMI][LinkageCenterInterface.getAssociationInformation]" & Environment.NewLine & "Error when get JSON data " & ex.Message)
                End Try
            ElseIf rc5000.ReturnStatus5.Trim <> "00000" Then
                ErrorCode = rc5000.ReturnStatus5.Trim
                Me.Message = ami_stt.GetReturnStatus5(ErrorCode)
                tempData.ErrorCode = "ERROR-AMI"
                tempData.Message = "[AMI][LinkageCenterInterface.getAssociationInformation] -> ไม่สามารถดึงข้อมูลสมาคมได้ ; ReturnStatus5 = " & ErrorCode & "; Error Message = " & Me.Message
            Else
                'พบข้อมูลบุคลถิ่นอาศัย ทำต่อที่นี่
                stepInfo = "Phase JSON Data"
                Dim JSONData As String
                JSONData = rc5000.DataJSON
                writeTextFile("[AMI][LinkageCenterInterface.getAssociationInformation] ->  JSON DATA = FOUND")
                ' The association body uses the foundation data type, so callers read both kinds
                ' of record through FoundationData.
                Dim FoundationData As LinkageCenterFoundationData = JsonConvert.DeserializeObject(Of LinkageCenterFoundationData)(JSONData)
                tempData.FoundationData = FoundationData
                tempData.ErrorCode = "0"
                tempData.Message = ""
                tempData.pPID = TagetPID
                tempData.FoundationData = FoundationData
            End If
        Catch ex As Exception
            tempData.ErrorCode = "ERROR-AMI"
            tempData.Message = "[AMI][LinkageCenterInterface.getAssociationInformation] -> " & ex.Message & "; Step info = " & stepInfo & "; StackTrace -> " & ex.StackTrace.Replace("'", "")
            writeTextFile(tempData.Message)
        End Try
        Return tempData
    End Function

    ''' <summary>
    ''' Searches for a person by first and last name rather than by ID, using a "6000" header and a
    ''' URL-encoded query string as the payload. It writes to a log file ending in "_LKC.log". On
    ''' success it also copies the reply's recordNumber and totalRecord, which no other method sets.
    ''' </summary>
    Public Function getPersonalInformationByName(ByVal ReqtPID As String, ByVal ReqtCID As String, ByVal TKey As String, ByVal FirstName As String, ByVal LastName As String, ByVal RecordNumber As String) As LinkageCenterInterface
        Dim PersonalInfo As LinkageCenterInterface = New LinkageCenterInterface

        PersonalInfo.pPID = ""
        PersonalInfo.pTitleCode = ""
        PersonalInfo.pTitle = ""
        PersonalInfo.pTitleName = ""
        PersonalInfo.pFirstName = ""
        PersonalInfo.pMiddleName = ""
        PersonalInfo.pLastName = ""
        PersonalInfo.pGenderCode = ""
        PersonalInfo.pGender = ""
        PersonalInfo.pDateOfBirth = ""
        PersonalInfo.pNationalityCode = ""
        PersonalInfo.pNationality = ""
        PersonalInfo.pHStatusCode = ""
        PersonalInfo.pHStatus = ""
        PersonalInfo.pPStatusCode = ""
        PersonalInfo.pPStatus = ""
        PersonalInfo.pMoveInDate = ""
        PersonalInfo.pAge = ""
        PersonalInfo.pTitleSex = ""
        PersonalInfo.pFPID = ""
        PersonalInfo.pMPID = ""
        PersonalInfo.pFName = ""
        PersonalInfo.pMName = ""
        PersonalInfo.pFNationalityCode = ""
        PersonalInfo.pFNationality = ""
        PersonalInfo.pMNationalityCode = ""
        PersonalInfo.pMNationality = ""
        PersonalInfo.pChgNationality = ""
        PersonalInfo.pChgNationalityDate = ""
        PersonalInfo.pHomeID = ""
        PersonalInfo.pAddress = ""
        PersonalInfo.Reserve = ""
        PersonalInfo.ZipCode = ""


        Dim stepInfo As String = "Get person information from Lankage Center using name"
        Try
            LogFile = buildLogFile(ReqtPID, "_LKC.log")
            stepInfo = "Call AMI using Linkage Center"
            Dim STT As Integer = 99
            Dim STT_3 As Integer = -99
            Dim pReturn_Length As Integer = 0
            Dim pReturn_Max_Length As Integer = 65536
            ' Each value is encoded with WebUtility.UrlEncode so that spaces, '&' and '=' in names
            ' cannot break the key=value layout. For example, FirstName "Ann Lee" becomes
            ' "Ann+Lee", and msg reads "limit=1&firstName=Ann+Lee&lastName=...&recordNumber=...".
            Dim msg, limit, encFirstName, encLastName, encRecordNumber As String
            msg = ""
            ' Encoding "1" leaves it unchanged; the request always asks for limit 1.
            limit = System.Net.WebUtility.UrlEncode("1")
            encFirstName = System.Net.WebUtility.UrlEncode(FirstName)
            encLastName = System.Net.WebUtility.UrlEncode(LastName)
            encRecordNumber = System.Net.WebUtility.UrlEncode(RecordNumber)
            msg = "limit=" & limit & "&firstName=" & encFirstName & "&lastName=" & encLastName & "&recordNumber=" & encRecordNumber
            ' This log line holds the encoded names in full; only TKey is masked in the next log
            ' line.
            writeTextFile("[AMI][LinkageCenterInterface.getPersonalInformationByName] ->" & msg)

            Dim Message As String
            ' The query string takes the place of the target ID as the last segment. The header is
            ' "6000" and the last fixed code is "042".
            Message = String.Format("{0}{1}{2}{3}{4}{5}", "6000", TKey.Trim, "00023", "01", "042", msg)
            writeTextFile("[AMI][LinkageCenterInterface.getPersonalInformationByName] ->" & String.Format("{0}{1}{2}{3}{4}{5}", "6000", "****", "00023", "01", "042", msg))
            Dim TimeOut As Integer = 30
            Dim pReturn As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(pReturn_Max_Length)

            AMI.AMI_SESSION(SID, SID.Length)
            writeTextFile("Call AMI_REQUEST")
            STT = AMI.AMI_REQUEST("", Message, Message.Length, pReturn, pReturn_Max_Length, pReturn_Length, TimeOut, STT_3)
            writeTextFile("Return Code = " & STT.ToString)
            Dim RetData(pReturn_Length) As Byte
            System.Runtime.InteropServices.Marshal.Copy(pReturn, RetData, 0, pReturn_Length)
            System.Runtime.InteropServices.Marshal.FreeHGlobal(pReturn)

            ' The reply is still parsed as a Recive5000, with the same status fields and DataJSON
            ' as the ID lookups.
            Dim rc5000 As New AMI.Recive5000(RetData)

            writeTextFile("Return data : rc5000 => ")
            writeTextFile(rc5000.ToString)
            If STT <> 0 Then
                ErrorCode = STT_3.ToString
                Me.Message = ami_stt.GetStatus3Description(STT_3)
                PersonalInfo.ErrorCode = "ERROR-AMI"
                PersonalInfo.Message = "[AMI][LinkageCenterInterface.getPersonalInformationByName] -> ไม่สามารถดึงข้อมูลทะเบียนราษฎร์ได้ ; Status = " & Me.ErrorCode & " ; message = " & Me.Message
            ElseIf rc5000.ReturnStatus5.Trim <> "00000" Then
                ErrorCode = rc5000.ReturnStatus5.Trim
                Me.Message = ami_stt.GetReturnStatus5(ErrorCode)
                PersonalInfo.ErrorCode = "ERROR-AMI"
                PersonalInfo.Message = "[AMI][LinkageCenterInterface.getPersonalInformationByName] -> ไม่สามารถดึงข้อมูลทะเบียนราษฎร์ได้ ; ReturnStatus5 = " & ErrorCode & "; Error Message = " & Me.Message
            Else
                'พบข้อมูลบุคลล ทำต่อที่นี่
                stepInfo = "Phase JSON Data"
                Dim JSONData As String
                JSONData = rc5000.DataJSON
                ' Unlike getPersonalInformation, this branch writes the full JSON body to the log
                ' before mapping it. The tag in this line names getPersonalInformation, while the
                ' next line uses the by-name tag.
                writeTextFile("[AMI][LinkageCenterInterface.getPersonalInformation] -> JSON DATA = " & Environment.NewLine & JSONData)
                writeTextFile("[AMI][LinkageCenterInterface.getPersonalInformationByName] -> JSON DATA = FOUND")
                Dim LinkagePersonalInfo As LinkageCenterPersonalInfotmationData = JsonConvert.DeserializeObject(Of LinkageCenterPersonalInfotmationData)(JSONData)
                PersonalInfo.ErrorCode = "0"
                PersonalInfo.Message = ""
                ' The ID comes from the reply's pid, since the request carried only names.
                PersonalInfo.pPID = LinkagePersonalInfo.pid
                PersonalInfo.pTitleCode = LinkagePersonalInfo.titleCode
                PersonalInfo.pTitle = LinkagePersonalInfo.titleDesc
                PersonalInfo.pTitleName = LinkagePersonalInfo.titleName
                PersonalInfo.pFirstName = LinkagePersonalInfo.firstName
                PersonalInfo.pMiddleName = LinkagePersonalInfo.middleName
                PersonalInfo.pLastName = LinkagePersonalInfo.lastName
                PersonalInfo.pGenderCode = LinkagePersonalInfo.genderCode
                PersonalInfo.pGender = LinkagePersonalInfo.genderDesc
                PersonalInfo.pDateOfBirth = LinkagePersonalInfo.dateOfBirth
                PersonalInfo.pNationalityCode = LinkagePersonalInfo.nationalityCode
                PersonalInfo.pNationality = LinkagePersonalInfo.nationalityDesc
                PersonalInfo.pHStatusCode = ""
                PersonalInfo.pHStatus = LinkagePersonalInfo.ownerStatusDesc
                PersonalInfo.pPStatusCode = LinkagePersonalInfo.statusOfPersonCode
                PersonalInfo.pPStatus = LinkagePersonalInfo.statusOfPersonDesc
                PersonalInfo.pMoveInDate = LinkagePersonalInfo.dateOfMoveIn
                PersonalInfo.pAge = LinkagePersonalInfo.age
                PersonalInfo.pTitleSex = LinkagePersonalInfo.titleSex
                PersonalInfo.pFPID = LinkagePersonalInfo.fatherPersonalID
                PersonalInfo.pMPID = LinkagePersonalInfo.motherPersonalID
                PersonalInfo.pFName = LinkagePersonalInfo.fatherName
                PersonalInfo.pMName = LinkagePersonalInfo.motherName
                PersonalInfo.pFNationalityCode = LinkagePersonalInfo.fatherNationalityCode
                PersonalInfo.pFNationality = LinkagePersonalInfo.fatherNationalityDesc
                PersonalInfo.pMNationalityCode = LinkagePersonalInfo.motherNationalityCode
                PersonalInfo.pMNationality = LinkagePersonalInfo.motherNationalityDesc
                PersonalInfo.pChgNationality = ""
                PersonalInfo.pChgNationalityDate = ""
                PersonalInfo.pHomeID = ""
                PersonalInfo.pAddress = ""
                PersonalInfo.Reserve = ""
                PersonalInfo.ZipCode = ""
                PersonalInfo.pEnglishFirstName = LinkagePersonalInfo.englishFirstName
                PersonalInfo.pEnglishLastName = LinkagePersonalInfo.englishLastName
                PersonalInfo.pEnglishMiddleName = LinkagePersonalInfo.englishMiddleName
                PersonalInfo.pEnglishTitle = LinkagePersonalInfo.englishTitleDesc

                'case searchbyname
                PersonalInfo.pRecordNumber = LinkagePersonalInfo.recordNumber
                PersonalInfo.pTotalRecord = LinkagePersonalInfo.totalRecord

            End If
        Catch ex As Exception
            ' Same failure handling as the ID lookup. stepInfo tells whether the exception came
            ' before the request, during it, or while mapping the JSON.
            PersonalInfo.ErrorCode = "ERROR-AMI"
            PersonalInfo.Message = "[AMI][LinkageCenterInterface.getPersonalInformationByName] -> " & ex.Message & "; Step info = " & stepInfo & "; StackTrace -> " & ex.StackTrace.Replace("'", "")
            writeTextFile(PersonalInfo.Message)
        End Try
        Return PersonalInfo
    End Function

    ''' <summary>
    ''' Builds the per-requester log path LogPath &amp; trimmed ReqtPID &amp; "_" &amp; timestamp
    ''' &amp; suffix, and refuses any result outside the log directory. For example, ReqtPID " 42 "
    ''' with suffix ".log" gives "&lt;LogPath&gt;42_yyyyMMddHHmmss.log". A ReqtPID such as "..\x"
    ''' resolves above LogPath and raises ArgumentException, and a Nothing ReqtPID fails at Trim;
    ''' each caller's Catch turns either into an ERROR-AMI result.
    ''' </summary>
    Private Function buildLogFile(ByVal ReqtPID As String, ByVal suffix As String) As String
        Dim baseDir As String = System.IO.Path.GetFullPath(LogPath)
        ' The trailing separator makes the StartsWith test match whole directory names. Without
        ' it, a sibling folder whose name begins with "log", such as "log2", would pass the check.
        If Not baseDir.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            baseDir &= System.IO.Path.DirectorySeparatorChar
        End If
        Dim fileName As String = LogPath & ReqtPID.Trim & "_" & Date.Now.ToString("yyyyMMddHHmmss") & suffix
        ' Both sides are resolved with GetFullPath, so ".." segments in ReqtPID are applied before
        ' the comparison. The comparison ignores case.
        If Not System.IO.Path.GetFullPath(fileName).StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("Invalid requester PID for log file name", "ReqtPID")
        End If
        Return fileName
    End Function

    ''' <summary>
    ''' Appends one timestamped line per call to the file currently in LogFile, opening and closing
    ''' the writer each time so nothing stays open between calls. Any I/O exception is rethrown to
    ''' the caller: inside a lookup's Try it becomes that lookup's ERROR-AMI result, while from a
    ''' Catch block it leaves the lookup.
    ''' </summary>
    Sub writeTextFile(ByVal TextToWrite As String)

        Try
            ' The True argument opens the file in append mode, so repeated lookups for the same
            ' requester within the same second add to one file.
            Dim objWriter As System.IO.StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(LogFile, True)
            objWriter.WriteLine(Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " => " & TextToWrite)
            objWriter.Close()
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

End Class
