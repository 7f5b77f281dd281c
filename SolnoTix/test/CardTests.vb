Imports DOPOnLineInterfaceClassLibrary

''' <summary>
''' The card jobs through the scapi_ope.dll stand-in and its card file (stubs/data/card.txt).
''' </summary>
Public Class CardTests

    <Fact>
    Public Sub LoadDataMOIReadsTheWholeRecord()
        ' Reading with the MOI_AID applet name fills the personal fields, the address and the
        ' image from the card file, and sets process_status.
        Dim card As PeopleData = New PeopleData().load_data("", "MOI_AID")

        Assert.Equal("1101700230701", card.pid)
        Assert.Equal("Somchai", card.fname)
        Assert.Equal("Jaidee", card.e_lname)
        Assert.Equal("ชาย", card.sex)
        ' The date of birth is checked only at its start and end, so its middle part is not
        ' pinned.
        Assert.StartsWith("15", card.dob)
        Assert.EndsWith("2520", card.dob)
        Assert.Equal("Bangkok", card.addr8)
        Assert.EndsWith("จ.Bangkok ", card.address)
        ' Only the byte count of the image is compared, not its content.
        Assert.Equal(5118, card.image.Length)
        Assert.True(card.process_status)
    End Sub

    <Fact>
    Public Sub LoadDataMOI5ReadsTheAddressAloneInTheBangkokForm()
        Dim card As PeopleData = New PeopleData().load_data("", "MOI5_AID")

        ' The MOI5_AID read fills only the address fields, so pid stays Nothing.
        Assert.Null(card.pid)
        Assert.Equal("กรุงเทพมหานคร", card.addr8)
        Assert.Equal("99/1 หมู่ที่ 3 ซอยสุริยวงศ์ 2 ถนนสุรวงศ์ แขวงสุริยวงศ์ เขตบางรัก กรุงเทพมหานคร ", card.address)
    End Sub

    <Fact>
    Public Sub LoadDataOfAnAppletTheCardLacksThrowsTheSelectStep()
        Dim ex = Assert.Throws(Of Exception)(Sub() Call New PeopleData().load_data("", "NHSO_AID"))
        ' Errors read as "step : SCAPI error : status", so the message names the step that failed.
        Assert.Equal("Select_Applet : SCAPI error : APPLICATION NOT EXIST", ex.Message)
    End Sub

    <Fact>
    Public Sub WithoutACardEveryReadFailsAsNoCardPresent()
        ' Pointing SCAPI_CARD_FILE at a path that does not exist makes every read behave as if no
        ' card were inserted.
        Environment.SetEnvironmentVariable("SCAPI_CARD_FILE", "/nonexistent/card.txt")
        Try
            Dim ex = Assert.Throws(Of Exception)(Sub() Call New PeopleData().load_data("", "MOI_AID"))
            Assert.Equal("List_Reader : SCAPI error : NO CARD PRESENT", ex.Message)
            ' Here get_list_of_reader throws, so the caller never gets back an instance with a
            ' nonzero ErrorCode.
            Assert.Throws(Of Exception)(Sub() Call New SmartCardManipulate().get_list_of_reader())
        Finally
            ' Clearing the variable in Finally makes later tests read the default card file again,
            ' even if an assertion above fails.
            Environment.SetEnvironmentVariable("SCAPI_CARD_FILE", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub ConversionsKeepEveryByteAndPinCharacter()
        Dim bytes() As Byte = Nothing
        SCAPI_UTILS.StrToBin("4142", bytes)
        Assert.Equal(New Byte() {65, 66}, bytes)

        Dim bin As String = ""
        SCAPI_UTILS.StrToBin2("4142", bin)
        Assert.Equal("AB", bin)

        Dim hex As String = ""
        ' The tab is 0x09 and "A" is 0x41, so the hex text is "0941".
        SCAPI_UTILS.StrToHexStr(vbTab & "A", hex)
        Assert.Equal("0941", hex)

        Dim pin As String = ""
        Dim pinLength As Integer = 0
        SCAPI_UTILS.pinx("12", 2, pin, pinLength)
        Assert.Equal("4090500", pin)
        Assert.Equal(4, pinLength)
    End Sub

    <Fact>
    Public Sub GetListOfReaderListsTheReader()
        Dim readers As SmartCardManipulate = New SmartCardManipulate().get_list_of_reader()

        Assert.Equal(0, readers.ErrorCode)
        ' On success ErrorCode is 0 and the list holds each reader name in the order it was
        ' returned.
        Assert.Equal({"ACS ACR39U ICC Reader 00 00"}, readers.ListOfSmartCardReader)
    End Sub

    <Fact>
    Public Sub GetOfficerInforReadsPidAndCardID()
        Dim officer = New OfficerInfoForOnLineValidationWithDOPA().getOfficerInfor()

        Assert.Equal("1101700230701", officer.pid)
        Assert.Equal("0100ABCD12345678", officer.cid)
    End Sub

End Class
