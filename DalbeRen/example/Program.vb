''' <summary>
''' Gets a random and a session key from the registry for the officer, then runs each of
''' INKOAMIInterface's lookups for the target PID. Arguments: officer PID, officer card ID, target
''' PID, then optionally the card's answer over the random (the envelope); without one, the random's
''' hex text stands in for it.
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        If args.Length < 3 Then
            Console.WriteLine("usage: DalbeRenExample officerPID officerCID targetPID [envelope]")
            Environment.ExitCode = 2
            Return
        End If
        Dim ami As New INKOAMIInterface
        Dim random = ami.GetRandomStringFromDOP(args(0), args(1))
        Show("Random", random, random.RandomStringBin)
        Dim envelope = If(args.Length > 3, args(3), random.RandomString)
        Dim auth = ami.getMsasReqIntAuth(args(0), args(1), random.RandomStringBin, envelope, envelope.Length.ToString)
        Show("Authentication", auth, auth.AuthenticationString)
        Dim key = auth.AuthenticationString

        Dim person = ami.getPersonalInformation(args(0), args(1), key, args(2))
        Show("Person", person, person.pTitle & person.pFirstName & person.pLastName & " " & person.pGender & " " & person.pDateOfBirth & " house " & person.pHomeID)
        Dim english = ami.getPersonalInformationEnglish(args(0), args(1), key, args(2))
        Show("English name", english, english.pEnglishTitle & english.pEnglishFirstName & english.pEnglishLastName)
        Dim codes = ami.getPersonalInformationCode(args(0), args(1), key, args(2))
        Show("Codes", codes, "title " & codes.pTitleCode & ", gender " & codes.pGenderCode & ", nationality " & codes.pNationalityCode & ", house no " & codes.pHouseNo)
        Dim house = ami.getHouseInformation(args(0), args(1), key, If(person.pHomeID, ""))
        Show("House", house, house.HouseID & " " & house.HouseNumber & house.Road & house.Subdistrict & house.District & house.Province)
        Dim byName = ami.getPersonalInformationByName(args(0), args(1), key, If(person.pFirstName, ""), If(person.pLastName, ""))
        Show("By name", byName, byName.pPID)
        Dim image = ami.getPersonalImage(args(0), args(1), key, args(2))
        Show("Photo", image, image.pImageSize & " bytes, request " & image.pRequestID)
    End Sub

    Private Sub Show(ByVal title As String, ByVal result As INKOAMIInterface, ByVal fields As String)
        Console.WriteLine(title & " : ErrorCode = " & result.ErrorCode & "; Message = " & result.Message)
        If result.ErrorCode = "0" Then Console.WriteLine("    " & fields)
    End Sub
End Module
