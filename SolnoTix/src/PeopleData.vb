' Reads a person's record from a smart card through the SCAPI_COM and SCAPI_OPE calls and copies
' it into a new PeopleData. load_data lists the readers, opens one, selects an applet, reads one
' fixed 5670-character block, and then cuts fields out of that block at fixed offsets. num2date
' turns the card's 8-digit Buddhist-era dates into Thai-language date text. After a successful
' open, load_data closes the reader on each of its returns.
Imports System.IO
Imports System
Imports System.Globalization

Public Class PeopleData

    ''' <summary>
    ''' Thirteen characters taken from offset 4 of the card block; filled only when AddressType is
    ''' not MOI5_AID.
    ''' </summary>
    Public pid As String
    Public title As String
    Public fname As String
    Public mname As String
    Public lname As String

    Public e_title As String
    Public e_fname As String
    Public e_mname As String
    Public e_lname As String

    ''' <summary>
    ''' Text from num2date, or "-" when the stored date cannot be parsed.
    ''' </summary>
    Public dob As String

    Public sex As String
    Public address As String

    ''' <summary>
    ''' Both dates come from num2date or fall back to "-"; date_expire also takes the lifetime word
    ''' when the card stores 99999999.
    ''' </summary>
    Public date_issue As String
    Public date_expire As String

    ''' <summary>
    ''' Photo taken from offsets 379 to 5496 of the block; set only outside the MOI5_AID branch.
    ''' </summary>
    Public image As System.IO.MemoryStream

    Public home_number As String
    Public mobile_number As String

    ''' <summary>
    ''' Set True on the returned object only after every field for the chosen branch has been
    ''' parsed.
    ''' </summary>
    Public process_status As Boolean

    ''' <summary>
    ''' The eight '#'-separated address parts exactly as read, untrimmed; addr6 to addr8 keep any
    ''' subdistrict, district or province prefix that address strips.
    ''' </summary>
    Public addr1 As String
    Public addr2 As String
    Public addr3 As String
    Public addr4 As String
    Public addr5 As String
    Public addr6 As String
    Public addr7 As String
    Public addr8 As String

    ''' <summary>
    ''' Raw single character from offset 225; load_data writes it on the instance it runs on, not on
    ''' the returned object.
    ''' </summary>
    Public gender_code As String

    ''' <summary>
    ''' Returns Nothing if listing, opening, applet selection or reading fails, so callers must
    ''' check for Nothing before use. The AddressType value picks both the card applet and which
    ''' fields are filled.
    ''' </summary>
    Public Function load_data(paraSmartCardReaderName As String, AddressType As String) As SolnoTix.PeopleData
        Dim plresult As Short
        Dim iReader As Int32
        Dim iErrArray, iDataLen, iLen, iStart As Int32
        Dim sFileContent As String
        Dim reader_list() As String

        ' Results go into this new object rather than into Me, so callers must read fields from
        ' the return value.
        Dim people As New SolnoTix.PeopleData

        ' Changes only the current instance; the returned object's flag is set separately at the
        ' end.
        process_status = False


        'load list reader
        plresult = SCAPI_COM.List_Reader(reader_list, iErrArray)
        If plresult <> SCAPI_STATUS.SCAPI_SUCCESS Then
            SCAPI_STATUS.error_msg("List_Reader", plresult, iErrArray)
            Return Nothing
        End If

        ' A blank name falls back to the first reader that List_Reader returned.
        If paraSmartCardReaderName.Trim <> "" Then
            plresult = SCAPI_COM.Open_Reader(paraSmartCardReaderName, iReader, iErrArray)
        Else
            plresult = SCAPI_COM.Open_Reader(reader_list(0), iReader, iErrArray)
        End If
        If plresult <> SCAPI_STATUS.SCAPI_SUCCESS Then
            SCAPI_STATUS.error_msg("Open_Reader", plresult, iErrArray)
            Return Nothing
        End If
        'select applet
        If AddressType = "MOI5_AID" Then
            plresult = SCAPI_COM.Select_Applet(SCAPI_COM.MOI5_AID, iErrArray)
        ElseIf AddressType = "NHSO_AID" Then
            plresult = SCAPI_COM.Select_Applet(SCAPI_COM.NHSO_AID, iErrArray)
        ElseIf AddressType = "ADM_AID" Then
            plresult = SCAPI_COM.Select_Applet(SCAPI_COM.ADM_AID, iErrArray)
        Else
            plresult = SCAPI_COM.Select_Applet(SCAPI_COM.MOI_AID, iErrArray)
        End If

        If plresult <> SCAPI_STATUS.SCAPI_SUCCESS Then
            SCAPI_COM.close_reader()
            SCAPI_STATUS.error_msg("Select_Applet", plresult, iErrArray)
            Return Nothing
        End If

        'READ CARD DATA
        iStart = 0
        iDataLen = 0
        ' The buffer is pre-filled with 5670 spaces, the length Read_Data is given. The highest
        ' offset used below is 5497 + 160 = 5657, so every Substring stays inside the buffer.
        iLen = 5670
        sFileContent = StrDup(iLen, " ")
        plresult = SCAPI_OPE.Read_Data(iReader, iStart, iDataLen, iLen, sFileContent, iErrArray)
        If plresult <> SCAPI_STATUS.SCAPI_SUCCESS Then
            SCAPI_COM.close_reader()
            SCAPI_STATUS.error_msg("Read_Data", plresult, iErrArray)
            Return Nothing
        End If

        ' This branch fills only the address fields, read from offset 15; pid, names, dates and
        ' image stay Nothing.
        If AddressType = "MOI5_AID" Then
            Dim address() As String
            people.address = ""
            people.addr1 = ""
            people.addr2 = ""
            people.addr3 = ""
            people.addr4 = ""
            people.addr5 = ""
            people.addr6 = ""
            people.addr7 = ""
            people.addr8 = ""
            ' Trim runs on the whole 160-character slice before splitting, so padding at its ends
            ' is dropped but each part keeps its own spaces. The split must give at least eight
            ' parts, or the indexing below throws.
            address = sFileContent.Substring(15, 160).Trim.Split("#"c)
            If address(0).Trim <> "" Then
                people.address &= address(0) & " "
                people.addr1 = address(0)
            End If
            If address(1).Trim <> "" Then
                people.address &= address(1) & " "
                people.addr2 = address(1)
            End If
            If address(2).Trim <> "" Then
                people.address &= address(2) & " "
                people.addr3 = address(2)
            End If
            If address(3).Trim <> "" Then
                people.address &= address(3) & " "
                people.addr4 = address(3)
            End If
            If address(4).Trim <> "" Then
                people.address &= address(4) & " "
                people.addr5 = address(4)
            End If
            ' Parts 5 to 7 are subdistrict, district and province. Any existing prefix is removed
            ' and one short prefix is added, with the Bangkok terms used when part 7 is the
            ' Bangkok name; for example, a part 7 of "จังหวัดเชียงใหม่" is added as "จ.เชียงใหม่
            ' ".
            If address(5).Trim <> "" Then
                If address(7).Trim <> "กรุงเทพมหานคร" Then
                    people.address &= "ต." & address(5).Replace("ตำบล", "").Replace("ต.", "") & " "
                Else
                    people.address &= "แขวง" & address(5).Replace("ตำบล", "").Replace("ต.", "").Replace("แขวง", "") & " "
                End If
                people.addr6 = address(5)
            End If
            If address(6).Trim <> "" Then
                If address(7).Trim <> "กรุงเทพมหานคร" Then
                    people.address &= "อ." & address(6).Replace("อำเภอ", "").Replace("อ.", "") & " "
                Else
                    people.address &= "เขต" & address(6).Replace("อำเภอ", "").Replace("อ.", "").Replace("เขต", "") & " "
                End If
                people.addr7 = address(6)
            End If
            If address(7).Trim <> "" Then
                If address(7).Trim <> "กรุงเทพมหานคร" Then
                    people.address &= "จ." & address(7).Replace("จังหวัด", "").Replace("จ.", "") & " "
                Else
                    ' Inside Bangkok the province name is added with no prefix.
                    people.address &= address(7).Replace("จังหวัด", "").Replace("จ.", "") & " "
                End If
                people.addr8 = address(7)
            End If

        Else
            Dim addr() As String

            ' Layout used here: pid 4–16, Thai name 17–116, English name 117–216, birth date
            ' 217–224, sex code 225, issue 359–366, expiry 367–374, photo 379–5496, address
            ' 5497–5656.
            people.pid = sFileContent.Substring(4, 13)
            ' Each 100-character name field holds title, first, middle and last name separated by
            ' '#', so it must split into at least four parts.
            Dim name() As String = sFileContent.Substring(17, 100).Split("#"c)
            people.title = name(0).Trim()
            people.fname = name(1).Trim()
            people.mname = name(2).Trim
            people.lname = name(3).Trim
            Dim name_en() As String = sFileContent.Substring(117, 100).Split("#"c)
            people.e_title = name_en(0).Trim()
            people.e_fname = name_en(1).Trim()
            people.e_mname = name_en(2).Trim()
            people.e_lname = name_en(3).Trim()
            Try
                people.dob = num2date(sFileContent.Substring(217, 8))
            Catch ex As Exception
                people.dob = "-"
            End Try
            gender_code = sFileContent.Substring(225, 1)
            ' Code 1 gives the male word and any other digit gives the female word. A non-numeric
            ' character makes CInt throw, and this line is outside any Try.
            If CInt(sFileContent.Substring(225, 1)) = 1 Then
                people.sex = "ชาย"
            Else
                people.sex = "หญิง"
            End If


            Try
                people.date_issue = num2date(sFileContent.Substring(359, 8))
            Catch ex As Exception
                people.date_issue = "-"
            End Try

            ' For 99999999, num2date builds year 9456 with month 99, so parsing fails and the
            ' catch maps that exact text to the lifetime word.
            Try
                people.date_expire = num2date(sFileContent.Substring(367, 8))
            Catch ex As Exception
                If sFileContent.Substring(367, 8).Trim = "99999999" Then
                    people.date_expire = "ตลอดชีพ"
                Else
                    people.date_expire = "-"
                End If
            End Try


            people.address = ""
            people.addr1 = ""
            people.addr2 = ""
            people.addr3 = ""
            people.addr4 = ""
            people.addr5 = ""
            people.addr6 = ""
            people.addr7 = ""
            people.addr8 = ""

            ' Builds the address in the same way as the MOI5_AID branch, but from offset 5497
            ' instead of 15.
            addr = sFileContent.Substring(5497, 160).Trim.Split("#"c)
            If addr(0).Trim <> "" Then
                people.address &= addr(0) & " "
                people.addr1 = addr(0)
            End If
            If addr(1).Trim <> "" Then
                people.address &= addr(1) & " "
                people.addr2 = addr(1)
            End If
            If addr(2).Trim <> "" Then
                people.address &= addr(2) & " "
                people.addr3 = addr(2)
            End If
            If addr(3).Trim <> "" Then
                people.address &= addr(3) & " "
                people.addr4 = addr(3)
            End If
            If addr(4).Trim <> "" Then
                people.address &= addr(4) & " "
                people.addr5 = addr(4)
            End If
            If addr(5).Trim <> "" Then
                If addr(7).Trim <> "กรุงเทพมหานคร" Then
                    people.address &= "ต." & addr(5).Replace("ตำบล", "").Replace("ต.", "") & " "
                Else
                    people.address &= "แขวง" & addr(5).Replace("ตำบล", "").Replace("ต.", "").Replace("แขวง", "") & " "
                End If
                people.addr6 = addr(5)
            End If
            If addr(6).Trim <> "" Then
                If addr(7).Trim <> "กรุงเทพมหานคร" Then
                    people.address &= "อ." & addr(6).Replace("อำเภอ", "").Replace("อ.", "") & " "
                Else
                    people.address &= "เขต" & addr(6).Replace("อำเภอ", "").Replace("อ.", "").Replace("เขต", "") & " "
                End If
                people.addr7 = addr(6)
            End If
            If addr(7).Trim <> "" Then
                If addr(7).Trim <> "กรุงเทพมหานคร" Then
                    people.address &= "จ." & addr(7).Replace("จังหวัด", "").Replace("จ.", "") & " "
                Else
                    people.address &= addr(7).Replace("จังหวัด", "").Replace("จ.", "") & " "
                End If
                people.addr8 = addr(7)
            End If

            ' The photo characters are turned back into bytes with the platform's default encoding
            ' and wrapped in a MemoryStream.
            people.image = New MemoryStream(System.Text.Encoding.Default.GetBytes(sFileContent.Substring(379, 5118)))
        End If


        ' Reached only when no parsing step above threw; the reader is closed here before the
        ' filled object is returned.
        people.process_status = True
        SCAPI_COM.close_reader()
        Return people

    End Function

    ''' <summary>
    ''' Takes yyyymmdd with a Buddhist-era year and returns the Thai "dd MMMM " text followed by the
    ''' original four-digit year. For example, "25300115" is parsed as 1987-01-15 and returns "15
    ''' มกราคม 2530". An invalid date makes this function throw, and the callers catch that.
    ''' </summary>
    Private Shared Function num2date(ymd As String) As String
        Dim m() As String = {"", "", "", "", ""}
        ' Subtracting 543 gives a Gregorian year, so the invariant-culture parse below accepts the
        ' date.
        m(0) = (CInt(ymd.Substring(0, 4)) - 543).ToString
        m(1) = "-"
        m(2) = ymd.Substring(4, 2)
        m(3) = "-"
        m(4) = ymd.Substring(6, 2)
        Dim str_date As String = String.Concat(m)

        Dim ci As CultureInfo = New CultureInfo("th-TH", True)
        Dim d As DateTime = DateTime.Parse(str_date, CultureInfo.InvariantCulture)
        ' Only the day and the month name come from the th-TH culture. The year is appended from
        ' the input rather than formatted, so it stays in the Buddhist era.
        Dim thai_date As String = d.ToString("dd MMMM ", ci) & ymd.Substring(0, 4)
        Return thai_date

    End Function

End Class
