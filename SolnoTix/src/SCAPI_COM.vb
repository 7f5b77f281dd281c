''' <summary>
''' Wraps the reader-level entry points of scapi_ope.dll: listing readers, opening one and probing
''' its card, selecting an applet, and closing. Each wrapper calls the DLL, copies the DLL's status
''' into err_code and returns the DLL's Short rc, which is SCAPI_STATUS.SCAPI_SUCCESS (0) on
''' success. List_Reader and Open_Reader set the same debug mask before their DLL call. No handle
''' passes between the calls, so the reader opened by Open_Reader and the applet chosen by
''' Select_Applet are state held inside the DLL, which the SCAPI_OPE calls then act on.
''' </summary>
Public Module SCAPI_COM
    ''' <summary>
    ''' Holds the trimmed atr text from the last Open_Reader whose GetCardStatus succeeded; a failed
    ''' open leaves the earlier value in place.
    ''' </summary>
    Public m_atr As String
    Public m_card_type As Integer
    Public m_share_data As Integer
    Public m_authorize As Integer


    Public Const CARD_UNKNOWN As Short = 20
    Public Const CARD_JCOP_20 As Short = 21
    Public Const CARD_GXP_PROR3 As Short = 22
    Public Const CARD_ST_DP66_A As Short = 23
    Public Const CARD_ST_DP66_B As Short = 24
    Public Const CARD_JCOP_31_26 As Integer = 26
    Public Const CARD_JCOP_31_27 As Short = 27
    Public Const CARD_KONA26CC As Short = 28
    Public Const CARD_JCOP241R3 As Short = 29
    Public Const CARD_JTOP20IDv2 As Short = 30
    Public Const CARD_JTOP20IDv2L2 As Short = 31
    Public Const CARD_SAM_SRV As Short = 99

    ''' <summary>
    ''' Each AID is 16 hex characters, which Select_Applet turns into 8 bytes.
    ''' </summary>
    Public Const MOI_AID = "A000000054480001"
    Public Const MOI5_AID = "A000000054480005"
    Public Const NHSO_AID = "A000000054480083"
    Public Const ADM_AID = "A000000084060002"

    Public Const BUFSIZE As Short = 5000
    Public Const APPLET_VERSION_SIZE As Short = 5
    Public Const LASER_ID_SIZE As Short = 33
    Public Const AID_BUFSIZE As Short = 33


    ''' <summary>
    ''' Each flag is a single distinct bit, so the sums passed to SetDebugOption equal a bitwise Or;
    ''' DEBUG1 + DEBUG2 + DEBUG8 is &amp;H83.
    ''' </summary>
    Public Const DEBUG1 As Short = &H1       '/* log for yyScrset */
    Public Const DEBUG2 As Short = &H2       '/* log for yyScrget */
    Public Const DEBUG3 As Short = &H4       '/* log for excute() value */
    Public Const DEBUG4 As Short = &H8       '/* log for Card Command and Response */
    Public Const DEBUG5 As Short = &H10      '/* log for BioCardAPI Command and Response */
    Public Const DEBUG6 As Short = &H20      '/* log for Other */
    Public Const DEBUG7 As Short = &H40      '/* log for Encode */
    Public Const DEBUG8 As Short = &H80      '/* log for Decode */

    ''' <summary>
    ''' Every declaration returns a Short rc and reports a detail code through its ByRef status;
    ''' String arguments passed ByVal act as output areas, which is why the wrappers fill them with
    ''' spaces to a fixed length before calling.
    ''' </summary>
    Public Declare Function LicenseManager Lib "scapi_ope.dll" (ByRef status As Integer) As Short
    Public Declare Function SetDebugOption Lib "scapi_ope.dll" (ByVal debug_level As Integer) As Short
    Public Declare Function ListReader Lib "scapi_ope.dll" (ByVal List_Reader As String, ByRef status As Integer) As Short
    Public Declare Function OpenReader Lib "scapi_ope.dll" (ByVal reader_name As String, ByRef status As Integer) As Short
    Public Declare Function CloseReader Lib "scapi_ope.dll" Alias "CloseReader" () As Short
    Public Declare Function GetCardStatus Lib "scapi_ope.dll" (ByVal atr As String, ByRef atrLen As Integer, _
         ByVal timeOut As Integer, ByRef cardType As Integer, ByRef status As Integer) As Short
    Public Declare Function SelectApplet Lib "scapi_ope.dll" (ByRef aid As Byte, ByVal aid_size As Integer, ByRef status As Integer) As Short
    Public Declare Function GetCardInfo Lib "scapi_ope.dll" (ByVal card_sn As String, ByVal chip As String, ByVal os As String, _
                                                             ByVal pre_perso As String, ByVal perso As String, ByRef status As Integer) As Short

    Public Function List_Reader(ByRef reader_list As String(), ByRef err_code As Integer) As Short
        Dim rc As Short = 0
        Dim status As Integer = 0
        Dim list_str As String
        Dim r_list As New List(Of String)
        Dim tmp_str As String
        Dim r_len As Integer
        Dim r_name As String

        ' After the call, Trim drops the padding the DLL did not overwrite; if nothing was written
        ' the string becomes empty and the parse loop does not run.
        list_str = New [String](" "c, 1000)

        SetDebugOption(DEBUG1 + DEBUG2 + DEBUG8)
        rc = ListReader(list_str, status)
        If rc <> SCAPI_STATUS.SCAPI_SUCCESS Then
            err_code = status
            Return rc
        End If
        list_str = list_str.Trim
        ' The list is a run of entries, each a two-digit length followed by that many characters
        ' of name. For "05Alpha04Beta", "05" gives 5, the name is "Alpha" and the rest is
        ' "04Beta", which yields "Beta" and leaves an empty string.
        Do While list_str <> ""
            Try
                tmp_str = list_str.Substring(0, 2)
                r_len = CInt(tmp_str)
                r_name = list_str.Substring(2, r_len)
                r_list.Add(r_name)
                list_str = list_str.Substring(r_len + 2)
            Catch ex As Exception
                list_str = ""
            End Try
        Loop
        reader_list = r_list.ToArray
        Return rc
    End Function
    Public Function Open_Reader(ByVal reader_name As String, ByRef card_type As Integer, ByRef err_code As Integer) As Short
        Dim rc As Short = 0
        Dim status As Integer = 0
        Dim atr As String
        Dim atr_len As Integer
        Dim timeout As Integer
        Dim cardsn As String
        Dim chip As String
        Dim os As String
        Dim preperso As String
        Dim perso As String

        SetDebugOption(DEBUG1 + DEBUG2 + DEBUG8)
        rc = OpenReader(reader_name, status)
        If rc <> SCAPI_STATUS.SCAPI_SUCCESS Then
            err_code = status
            Return rc
        End If

        ' atr_len is ByRef: it carries in the 100-character capacity of atr and holds whatever the
        ' DLL writes back.
        atr_len = 100
        atr = Space(atr_len)
        timeout = 200
        rc = GetCardStatus(atr, atr_len, timeout, card_type, status)
        If rc <> SCAPI_STATUS.SCAPI_SUCCESS Then
            err_code = status
            Return rc
        End If

        m_atr = Trim(atr)
        ' These five 1000-character buffers are local and dropped on return; only the rc and
        ' status of GetCardInfo reach the caller, and err_code is set even on success.
        cardsn = New String(" "c, 1000)
        chip = New String(" "c, 1000)
        os = New String(" "c, 1000)
        perso = New String(" "c, 1000)
        preperso = New String(" "c, 1000)
        rc = GetCardInfo(cardsn, chip, os, perso, preperso, status)
        err_code = status

        Return rc
    End Function
    Public Function Select_Applet(ByVal aid_s As String, ByRef err_code As Integer) As Short
        Dim rc As Short = 0
        Dim status As Integer = 0
        Dim aid_l As Integer
        Dim aid As Byte()

        ' Two hex characters make one byte, so a 16-character AID gives aid_l = 8.
        aid_l = Len(aid_s) / 2
        StrToBin(aid_s, aid)
        ' Passing aid(0) by reference hands the DLL the address of the first byte, together with
        ' the count aid_l.
        rc = SelectApplet(aid(0), aid_l, status)
        err_code = status
        Return rc
    End Function
    ''' <summary>
    ''' Counterpart to Open_Reader; CloseReader's rc is dropped, so no failure is reported.
    ''' </summary>
    Public Sub close_reader()
        CloseReader()
    End Sub
End Module
