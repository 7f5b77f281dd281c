''' <summary>
''' Gets a session key as the Back end does (DalbeRen's random, the officer's card answering over
''' it after the PIN, DalbeRen's authentication), then runs LinkageCenterInterface's lookups.
''' Arguments: officer PID, officer card ID, target PID, then optionally a first and last name.
''' The log folder of LinkageCenterInterface must exist under the current folder.
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        ' Fewer than three arguments prints the usage and exits with code 2. A fourth argument
        ' without a fifth is ignored.
        If args.Length < 3 Then
            Console.WriteLine("usage: LINKAGECENTERExample officerPID officerCID targetPID [firstName lastName]")
            Environment.ExitCode = 2
            Return
        End If
        Dim ami As New DalbeRen.INKOAMIInterface
        ' The random's ErrorCode is printed but not checked, so the card and authentication steps
        ' still run after a failed random.
        Dim random = ami.GetRandomStringFromDOP(args(0), args(1))
        Dim message = "", answer = "", answerText = ""
        ' VerifyOfficerPin fills message, answer and answerText by reference. Only the hex
        ' answerText is sent on; answer stays unused here.
        Dim rc = New CardInterOperate().VerifyOfficerPin(random.RandomStringBin, message, answer, answerText)
        Console.WriteLine("Random : " & random.ErrorCode & " " & random.Message & "; card : " & rc & " " & message)
        ' The length goes as text: a 32-character card answer has 64 hex characters, so "64" is
        ' sent.
        Dim key = ami.getMsasReqIntAuth(args(0), args(1), random.RandomStringBin, answerText, answerText.Length.ToString)
        Console.WriteLine("Authentication : " & key.ErrorCode & " " & key.Message)

        Dim linkage As New LinkageCenterInterface
        ' Every lookup below reuses this one key, with the officer's PID and card ID as the
        ' requester.
        Dim person = linkage.getPersonalInformation(args(0), args(1), key.AuthenticationString, args(2))
        Show("Person", person, person.pTitle & " " & person.pFirstName & " " & person.pLastName & " (" & person.pEnglishFirstName & " " & person.pEnglishLastName & "), born " & person.pDateOfBirth)
        ' LinkageCenterInterface's house lookup takes the target PID (args(2)), not a house ID.
        Dim house = linkage.getHouseInformation(args(0), args(1), key.AuthenticationString, args(2))
        Show("House", house, house.HouseID & " " & house.HouseNumber & " " & house.Road & " " & house.Subdistrict & " " & house.District & " " & house.Province)
        ' Both lookups return the same type, so one loop prints them. FoundationData may be
        ' Nothing, and then names stays empty.
        For Each lookup In {linkage.getFoundationInformation(args(0), args(1), key.AuthenticationString, args(2)), linkage.getAssociationInformation(args(0), args(1), key.AuthenticationString, args(2))}
            Dim names = ""
            If lookup.FoundationData IsNot Nothing Then names = lookup.FoundationData.total & ": " & String.Join(", ", lookup.FoundationData.allName.Select(Function(item) item.associationName & " (" & item.associationPosition & ")"))
            Show("Foundations/associations", lookup, names)
        Next
        If args.Length >= 5 Then
            ' "1" asks for the first match. The reply reports which record it is and how many
            ' there are.
            Dim match = linkage.getPersonalInformationByName(args(0), args(1), key.AuthenticationString, args(3), args(4), "1")
            Show("By name", match, match.pPID & " " & match.pFirstName & " " & match.pLastName & ", record " & match.pRecordNumber & " of " & match.pTotalRecord)
        End If
    End Sub

    Private Sub Show(ByVal title As String, ByVal result As LinkageCenterInterface, ByVal fields As String)
        Console.WriteLine(title & " : ErrorCode = " & result.ErrorCode & "; Message = " & result.Message)
        ' Fields are printed only when ErrorCode is "0". Otherwise the code and message alone tell
        ' what failed.
        If result.ErrorCode = "0" Then Console.WriteLine("    " & fields)
    End Sub
End Module
