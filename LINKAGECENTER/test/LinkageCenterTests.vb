''' <summary>
''' LinkageCenterInterface's lookups and CardInterOperate through the AMI32.DLL and scapi_ope.dll
''' stand-ins, with a session key got as a caller gets it: DalbeRen's random, the card's answer over
''' it, then the authentication.
''' </summary>
Public Class LinkageCenterTests
    Const OfficerPID As String = "1101700230701"
    Const OfficerCID As String = "0100ABCD12345678"
    ''' <summary>
    ''' The target is the officer's own PID, so the officer looks up their own records.
    ''' </summary>
    Const TargetPID As String = "1101700230701"
    ''' <summary>
    ''' Backslashes are swapped for the platform separator before GetFullPath. Lookups write
    ''' OfficerPID_*.log files into this folder.
    ''' </summary>
    ReadOnly LogDir As String = IO.Path.GetFullPath("C:\MINOTOInterfacing\lanvabexinsterchange\lanvabexalinkage\bin\log\".Replace("\"c, IO.Path.DirectorySeparatorChar))
    ReadOnly linkage As New LinkageCenterInterface

    ''' <summary>
    ''' xUnit runs this before each fact. The folder therefore exists for the log assertion, and the
    ''' PIN is reset to "1234" even after VerifyOfficerPinRefusesAWrongPin set "9999".
    ''' </summary>
    Public Sub New()
        IO.Directory.CreateDirectory(LogDir)
        Environment.SetEnvironmentVariable("SCAPI_PIN_ENTRY", "1234")
    End Sub

    ''' <summary>
    ''' Same order as the example program: the random, then the card's answer over its binary, then
    ''' authentication with the hex answer and its length. The card step is asserted, so a PIN
    ''' failure is reported here rather than as a later lookup error.
    ''' </summary>
    Private Function SessionKey() As String
        Dim ami As New DalbeRen.INKOAMIInterface
        Dim random = ami.GetRandomStringFromDOP(OfficerPID, OfficerCID)
        Dim message = "", answer = "", answerText = ""
        Assert.Equal(0, New CardInterOperate().VerifyOfficerPin(random.RandomStringBin, message, answer, answerText))
        Return ami.getMsasReqIntAuth(OfficerPID, OfficerCID, random.RandomStringBin, answerText, answerText.Length.ToString).AuthenticationString
    End Function

    <Fact>
    Public Sub VerifyOfficerPinGivesTheCardsAnswerAndItsHex()
        Dim message = "", answer = "", answerText = ""

        Assert.Equal(0, New CardInterOperate().VerifyOfficerPin("RANDOM0123456789", message, answer, answerText))
        Assert.Equal(32, answer.Length)
        ' The answer is 32 characters and its text is two uppercase hex digits per character,
        ' zero-padded, so a character of code 10 gives "0A".
        Assert.Equal(String.Concat(answer.Select(Function(c) Hex(AscW(c)).PadLeft(2, "0"c))), answerText)
        Assert.Equal("", message)
    End Sub

    <Fact>
    Public Sub VerifyOfficerPinRefusesAWrongPin()
        ' The environment variable is process-wide; the constructor restores "1234" before the
        ' next fact.
        Environment.SetEnvironmentVariable("SCAPI_PIN_ENTRY", "9999")
        Dim message = "", answer = "", answerText = ""

        ' The failing step's rc is returned and Message names Verify_PIN. answerText keeps the ""
        ' passed in, because the answer is set only on success.
        Assert.NotEqual(0, New CardInterOperate().VerifyOfficerPin("RANDOM0123456789", message, answer, answerText))
        Assert.Equal("Verify_PIN : SCAPI error : PIN INCORRECT", message)
        Assert.Equal("", answerText)
    End Sub

    <Fact>
    Public Sub GetPersonalInformationGivesThePersonAndWritesTheLog()
        Dim person = linkage.getPersonalInformation(OfficerPID, OfficerCID, SessionKey(), TargetPID)

        Assert.Equal("0", person.ErrorCode)
        Assert.Equal("สมชาย", person.pFirstName)
        Assert.Equal("มีชีวิต", person.pPStatus)
        Assert.Equal("Somchai", person.pEnglishFirstName)
        ' The lookup must leave a log file named after the requester PID followed by an
        ' underscore.
        Assert.NotEmpty(IO.Directory.GetFiles(LogDir, OfficerPID & "_*.log"))
    End Sub

    <Fact>
    Public Sub AnUnknownTargetGivesErrorAMIWithTheStandInsCode()
        ' Where DalbeRen reports "00101" as ErrorCode, LinkageCenterInterface reports "ERROR-AMI"
        ' and puts the code after ReturnStatus5 in Message.
        Dim person = linkage.getPersonalInformation(OfficerPID, OfficerCID, SessionKey(), "9999999999999")

        Assert.Equal("ERROR-AMI", person.ErrorCode)
        Assert.EndsWith("ReturnStatus5 = 00101; Error Message = DATA NOT FOUND", person.Message)
    End Sub

    <Fact>
    Public Sub RepeatedLookupsReleaseTheReplyBuffer()
        Dim key = SessionKey()
        ' One warm-up lookup runs before the baseline, so one-time allocations are not counted as
        ' growth.
        linkage.getPersonalInformation(OfficerPID, OfficerCID, key, TargetPID)
        Dim before = Process.GetCurrentProcess().VirtualMemorySize64

        For i = 1 To 1000
            linkage.getPersonalInformation(OfficerPID, OfficerCID, key, TargetPID)
        Next

        ' After 1000 lookups, virtual memory may grow by at most 32 * 1024 * 1024 bytes (32 MiB).
        ' The Long.MinValue lower bound lets it shrink.
        Assert.InRange(Process.GetCurrentProcess().VirtualMemorySize64 - before, Long.MinValue, 32 * 1024 * 1024)
    End Sub

    <Fact>
    Public Sub AKeyNotIssuedIsRefused()
        ' A 32-character key that was never issued gives "00201" in Message.
        Dim house = linkage.getHouseInformation(OfficerPID, OfficerCID, New String("K"c, 32), TargetPID)

        Assert.Equal("ERROR-AMI", house.ErrorCode)
        Assert.EndsWith("ReturnStatus5 = 00201; Error Message = INVALID AUTHENTICATION KEY", house.Message)
    End Sub

    <Fact>
    Public Sub ARequesterPIDOutsideTheLogFolderIsRefused()
        ' A requester PID such as "../x" would name a log file outside the log folder, so the
        ' lookup is refused with ERROR-AMI.
        Dim person = linkage.getPersonalInformation("../x", OfficerCID, SessionKey(), TargetPID)

        Assert.Equal("ERROR-AMI", person.ErrorCode)
        Assert.Contains("Invalid requester PID for log file name", person.Message)
    End Sub

    <Fact>
    Public Sub GetHouseInformationGivesTheHouse()
        ' This house lookup takes a person's PID and also gives pRoadCode, unlike DalbeRen's,
        ' which takes a house ID.
        Dim house = linkage.getHouseInformation(OfficerPID, OfficerCID, SessionKey(), TargetPID)

        Assert.Equal("0", house.ErrorCode)
        Assert.Equal("10010012345", house.HouseID)
        Assert.Equal("บางรัก", house.District)
        Assert.Equal("0007", house.pRoadCode)
    End Sub

    <Fact>
    Public Sub GetFoundationInformationGivesTheFoundations()
        Dim foundations = linkage.getFoundationInformation(OfficerPID, OfficerCID, SessionKey(), TargetPID)

        Assert.Equal("0", foundations.ErrorCode)
        ' total is text and allName is indexed from 0.
        Assert.Equal("1", foundations.FoundationData.total)
        Assert.Equal("มูลนิธิเพื่อการศึกษาบางรัก", foundations.FoundationData.allName(0).associationName)
    End Sub

    <Fact>
    Public Sub GetAssociationInformationGivesTheAssociations()
        Dim associations = linkage.getAssociationInformation(OfficerPID, OfficerCID, SessionKey(), TargetPID)

        Assert.Equal("0", associations.ErrorCode)
        Assert.Equal("2", associations.FoundationData.total)
        Assert.Equal("เลขานุการ", associations.FoundationData.allName(0).associationPosition)
    End Sub

    <Fact>
    Public Sub GetPersonalInformationByNameStepsThroughTheMatches()
        ' The last argument picks the match: "2" is the second of two. pRecordNumber echoes it and
        ' pTotalRecord gives the count.
        Dim second = linkage.getPersonalInformationByName(OfficerPID, OfficerCID, SessionKey(), "สมชาย", "ใจดี", "2")

        Assert.Equal("0", second.ErrorCode)
        Assert.Equal("1409900011223", second.pPID)
        Assert.Equal("2", second.pRecordNumber)
        Assert.Equal("2", second.pTotalRecord)
    End Sub

End Class
