''' <summary>
''' INKOAMIInterface's requests through the AMI32.DLL stand-in and its registry (stubs/data/registry.txt).
''' </summary>
Public Class INKOAMIInterfaceTests
    ''' <summary>
    ''' The officer's PID and card ID are the requester on every call, and the session key is tied
    ''' to this pair, so a lookup that sends another card ID with it is refused (see
    ''' LookupsNeedTheKeyIssuedToTheRequester).
    ''' </summary>
    Const OfficerPID As String = "1101700230701"
    Const OfficerCID As String = "0100ABCD12345678"
    Const TargetPID As String = "3100200145672"
    ''' <summary>
    ''' xUnit builds a new test class instance for each fact, so this instance is shared only by one
    ''' test and its SessionKey helper calls.
    ''' </summary>
    Private ReadOnly ami As New INKOAMIInterface

    ''' <summary>A random, then the session key for it, as a caller gets them.</summary>
    Private Function SessionKey() As String
        Dim random = ami.GetRandomStringFromDOP(OfficerPID, OfficerCID)
        ' The random's own hex text and its length are sent as the answer, so this key is got
        ' without a card. Only AuthenticationString is kept and ErrorCode is not checked, so a
        ' failed authentication only shows up in the later lookup.
        Return ami.getMsasReqIntAuth(OfficerPID, OfficerCID, random.RandomStringBin, random.RandomString, random.RandomStringLength).AuthenticationString
    End Function

    <Fact>
    Public Sub GetRandomStringFromDOPGivesTheRandomAndItsHex()
        Dim random = ami.GetRandomStringFromDOP(OfficerPID, OfficerCID)

        Assert.Equal("0", random.ErrorCode)
        ' The random is 32 characters of binary, and RandomString must equal Bin2Str of them,
        ' giving two hex digits per character, 32 * 2 = 64. Both lengths come back as text, not
        ' numbers.
        Assert.Equal(32, random.RandomStringBin.Length)
        Assert.Equal("32", random.RandomStringBinLength)
        Assert.Equal(Bin2Str(random.RandomStringBin, 32), random.RandomString)
        Assert.Equal("64", random.RandomStringLength)
    End Sub

    <Fact>
    Public Sub GetMsasReqIntAuthGivesASessionKeyForAnIssuedRandom()
        Dim random = ami.GetRandomStringFromDOP(OfficerPID, OfficerCID)
        Dim auth = ami.getMsasReqIntAuth(OfficerPID, OfficerCID, random.RandomStringBin, random.RandomString, random.RandomStringLength)

        Assert.Equal("0", auth.ErrorCode)
        Assert.Equal("32", auth.AuthenticationStringLength)
        Assert.NotEqual(random.RandomStringBin, auth.AuthenticationString)
    End Sub

    <Fact>
    Public Sub GetMsasReqIntAuthRefusesARandomNotIssued()
        ' This 32-character random was never issued by GetRandomStringFromDOP, so no key is made:
        ' ErrorCode is "00202" and AuthenticationString is empty, whatever the answer "ABCD" of
        ' length "4".
        Dim auth = ami.getMsasReqIntAuth(OfficerPID, OfficerCID, New String("A"c, 32), "ABCD", "4")

        Assert.Equal("00202", auth.ErrorCode)
        Assert.Equal("00202:RANDOM NOT ISSUED", auth.Message)
        Assert.Equal("", auth.AuthenticationString)
    End Sub

    <Fact>
    Public Sub GetPersonalInformationGivesThePerson()
        ' SessionKey() runs as an argument, so each lookup gets a new random and key just before
        ' it.
        Dim person = ami.getPersonalInformation(OfficerPID, OfficerCID, SessionKey(), TargetPID)

        Assert.Equal("0", person.ErrorCode)
        Assert.Equal(TargetPID, person.pPID)
        ' Name and gender are compared after Trim because they may come back padded, while pPID
        ' and pHomeID are compared as they are.
        Assert.Equal("สมหญิง", person.pFirstName.Trim)
        Assert.Equal("หญิง", person.pGender.Trim)
        Assert.Equal("10010012345", person.pHomeID)
        Assert.StartsWith("99/1 หมู่ที่ 3", person.pAddress)
    End Sub

    <Fact>
    Public Sub GetPersonalInformationOfAnUnknownPIDGivesNotFound()
        ' A well-formed PID that is not in the data gives "00101", with the reply's returnCode
        ' text at the end of Message.
        Dim person = ami.getPersonalInformation(OfficerPID, OfficerCID, SessionKey(), "9999999999999")

        Assert.Equal("00101", person.ErrorCode)
        Assert.EndsWith("Error message of reply_data.returnCode -> DATA NOT FOUND", person.Message)
    End Sub

    <Fact>
    Public Sub LookupsNeedTheKeyIssuedToTheRequester()
        ' The key was issued for OfficerCID, so sending it with another card ID gives "00201".
        Dim person = ami.getPersonalInformation(OfficerPID, "0100ABCD00000000", SessionKey(), TargetPID)

        Assert.Equal("00201", person.ErrorCode)
        Assert.EndsWith("INVALID AUTHENTICATION KEY", person.Message)
    End Sub

    <Fact>
    Public Sub GetPersonalInformationByNameGivesTheFirstMatch()
        Dim person = ami.getPersonalInformationByName(OfficerPID, OfficerCID, SessionKey(), "สมชาย", "ใจดี")

        Assert.Equal("0", person.ErrorCode)
        ' The name searched belongs to the officer, so the first match's pPID equals OfficerPID.
        Assert.Equal(OfficerPID, person.pPID)
    End Sub

    <Fact>
    Public Sub GetPersonalInformationByNameRefusesANameLongerThan24Characters()
        ' 25 characters is one past the 24-character limit. It fails at the step that sets the
        ' target and comes back as "ERROR-AMI", with the step named in Message rather than a
        ' registry code.
        Dim person = ami.getPersonalInformationByName(OfficerPID, OfficerCID, SessionKey(), New String("ก"c, 25), "ใจดี")

        Assert.Equal("ERROR-AMI", person.ErrorCode)
        Assert.Contains("Step info = Set target", person.Message)
    End Sub

    <Fact>
    Public Sub GetPersonalInformationCodeGivesTheCodes()
        Dim person = ami.getPersonalInformationCode(OfficerPID, OfficerCID, SessionKey(), TargetPID)

        Assert.Equal("0", person.ErrorCode)
        ' Codes come back as zero-padded text ("005", "0007"), so they are compared as strings.
        Assert.Equal("005", person.pTitleCode)
        Assert.Equal("2", person.pGenderCode)
        Assert.Equal("99/1", person.pHouseNo.Trim)
        Assert.Equal("0007", person.pRoadCode)
    End Sub

    <Fact>
    Public Sub GetHouseInformationGivesTheHouse()
        ' The house lookup takes the house ID, the same value that GetPersonalInformation gives as
        ' pHomeID.
        Dim house = ami.getHouseInformation(OfficerPID, OfficerCID, SessionKey(), "10010012345")

        Assert.Equal("0", house.ErrorCode)
        Assert.Equal("10010012345", house.HouseID)
        Assert.Equal("สุรวงศ์", house.Road.Trim)
        Assert.Equal("กรุงเทพมหานคร", house.Province.Trim)
    End Sub

    <Fact>
    Public Sub GetPersonalInformationEnglishGivesTheEnglishName()
        Dim person = ami.getPersonalInformationEnglish(OfficerPID, OfficerCID, SessionKey(), TargetPID)

        Assert.Equal("0", person.ErrorCode)
        Assert.Equal("Mrs.", person.pEnglishTitle.Trim)
        Assert.Equal("Somying", person.pEnglishFirstName.Trim)
        Assert.Equal("Jaidee", person.pEnglishLastName.Trim)
    End Sub

    <Fact>
    Public Sub GetPersonalImageGivesThePhoto()
        Dim image = ami.getPersonalImage(OfficerPID, OfficerCID, SessionKey(), TargetPID)
        ' The photo is read from stubs/data five folders above the test binaries' base directory,
        ' so moving the build output's depth breaks this path.
        Dim photo = IO.File.ReadAllBytes(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "stubs", "data", TargetPID & ".jpg"))

        Assert.Equal("0", image.ErrorCode)
        Assert.Equal(photo.Length.ToString, image.pImageSize)
        ' Only the first photo.Length bytes of pImageBytes are compared, so trailing bytes after
        ' the photo don't fail the test. The size is checked as text.
        Assert.Equal(photo, image.pImageBytes.Take(photo.Length).ToArray)
    End Sub

End Class
