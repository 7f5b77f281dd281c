''' <summary>
''' Wraps the native AMI_REQUEST and AMI_SESSION exports of AMI32.DLL. Fixed-width byte structures
''' lay out each request and reply body, and a set of Declare overloads lets the interop marshaler
''' copy them to and from native memory. request_random is the only routine that makes a call: it
''' fills a GetRandom request with code 9080 and the officer's PID and card id, sends it, and turns
''' the reply's 32-byte random field into a binary string plus a text form twice as long. Results
''' leave three ways at once: ByRef string parameters, the return value, and public module fields
''' that every call overwrites.
''' </summary>
Public Module RND_Renamed
#Region "Request Service Arguments"
	Public m_sname As String
	Public m_hname As String
	Public m_sid As String
	Public CN As Integer
	Public CS As Integer
	Public mode As Integer
	Public valid As Integer
	Public sbuf As String
	Public rbuf As String
	Public rsize As Integer
	Public ssize As Integer
	Public size As Integer
	''' <summary>
	''' Copy of the Short that AMI_REQUEST returned to the latest request_random call. Being
	''' module-wide, each call replaces the previous value.
	''' </summary>
	Public rc As Short
	Public err_code As Integer
	''' <summary>
	''' request_random declares a local status of the same name, so the DLL's status output goes to
	''' that local and to ProcessStatus, never to this field.
	''' </summary>
	Public status As Integer

	Public m_authorize_fp As Integer
	Public m_adm_status As Integer
	Public m_adm_version As String
	Public m_laser_id As String
	Public m_fp_option As Integer
	''' <summary>
	''' request_random sets these four from the 9080 reply. m_random_bin holds the converted xxx
	''' bytes. m_random_str holds the Bin2Str form of them. m_random_str_len is set to twice
	''' m_random_bin_len, for example 32 and 64.
	''' </summary>
	Public m_random_bin As String
	Public m_random_str As String
	Public m_random_bin_len As Integer
	Public m_random_str_len As Integer
	Public m_cryptogram_str As String
	Public m_cryptogram_str_len As Integer
	Public m_cid_str As String
	Public m_cid_str_len As Integer
	Public m_atr_str As String
	Public m_atr_str_len As Integer
	''' <summary>
	''' request_random overwrites PID and cid with its officer arguments before building the
	''' request, so after a call they hold the last values sent.
	''' </summary>
	Public PID As String
	Public cid As String
	Public m_xxx_str As String
	Public m_xxx_str_len As Integer
	Public m_pid_str_len As Integer
	Public m_int_key_id As Integer
	Public m_envelope_str As String
	Public m_envelope_str_len As Integer
	Private reader_name As String

	Public Enum match_status
		Match_0_OK = 0
		Match_1_Fail = 1
		Match_2_Error = 2
	End Enum

	''' <summary>
	''' Request body sent by request_random with code "9080". Marshalled inline as 4 + 13 + 16 = 33
	''' bytes, and that 33 is the send size request_random passes.
	''' </summary>
	Public Structure GetRandom
		''' <summary>
		''' Interop width comes from MarshalAs SizeConst. VBFixedArray does not allocate the array,
		''' so each field stays Nothing until code assigns a byte array to it.
		''' </summary>
		<VBFixedArray(4)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=4)> Public Code() As Byte		'  request
		<VBFixedArray(13)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=13)> Public PID() As Byte
		<VBFixedArray(16)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=16)> Public cid() As Byte       '  Card ID
	End Structure

	''' <summary>
	''' Reply layout that request_random reads: 4 + 5 + 32 = 41 bytes, which is also the reply_max
	''' and initial reply_size it passes.
	''' </summary>
	Public Structure ReplyGetRandomX                       ' Reply of Request 9080
		<VBFixedArray(4)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=4)> Public Code() As Byte		'  request
		<VBFixedArray(5)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=5)> Public Returnx() As Byte	'  return code
		''' <summary>
		''' request_random converts this field into m_random_bin and, through Bin2Str, into
		''' m_random_str.
		''' </summary>
		<VBFixedArray(32)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=32)> Public xxx() As Byte     '  Random
	End Structure
	''' <summary>
	''' Request layout bound to the second overload together with ReplyGet9081, 320 bytes in all.
	''' Its first three fields match GetRandom byte for byte, so the same PID and card id bytes fit
	''' both. It then adds a 32-byte xxx, as wide as the random field of ReplyGetRandomX, and a
	''' 255-byte yyy.
	''' </summary>
	Public Structure Get9081			   ' Request 9081
		<VBFixedArray(4)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=4)> Public Code() As Byte		'  request
		<VBFixedArray(13)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=13)> Public PID() As Byte
		<VBFixedArray(16)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=16)> Public cid() As Byte
		<VBFixedArray(32)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=32)> Public xxx() As Byte       '  Random
		<VBFixedArray(255)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=255)> Public yyy() As Byte
	End Structure
	''' <summary>
	''' 73-byte reply for request 9081. The first 41 bytes line up with ReplyGetRandomX, and token
	''' starts at offset 41.
	''' </summary>
	Public Structure ReplyGet9081			   ' Reply of Request 9081
		<VBFixedArray(4)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=4)> Public Codey() As Byte		'  request
		<VBFixedArray(5)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=5)> Public Returnx() As Byte	'  return code
		<VBFixedArray(32)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=32)> Public xxx() As Byte       '  Random
		<VBFixedArray(32)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=32)> Public token() As Byte
	End Structure
	''' <summary>
	''' One request layout shared by five overloads, each with a different reply type, so the reply
	''' variable's type at the call site decides which Declare is used. The total is 189 bytes.
	''' ReqPID starts at offset 128, ReqCID at 141 and ReqXXX at 157.
	''' </summary>
	Public Structure GetPOP
		<VBFixedArray(4)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=4)> Public Reqno() As Byte
		<VBFixedArray(9)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=9)> Public ReqId() As Byte
		<VBFixedArray(4)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=4)> Public ReqPw() As Byte
		<VBFixedArray(48)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=48)> Public ReqKey() As Byte
		<VBFixedArray(1)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=1)> Public ReplyCode() As Byte
		<VBFixedArray(1)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=1)> Public ReqLevel() As Byte
		<VBFixedArray(61)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=61)> Public ActiveField() As Byte
		<VBFixedArray(13)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=13)> Public ReqPID() As Byte
		<VBFixedArray(16)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=16)> Public ReqCID() As Byte
		<VBFixedArray(32)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=32)> Public ReqXXX() As Byte
	End Structure
	''' <summary>
	''' 313-byte reply: the common 73-byte head (4-byte code, 5-byte return code, 64-byte
	''' ActiveField) followed by eight 30-byte name fields.
	''' </summary>
	Public Structure ReplyEnglishName
		<VBFixedArray(4)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=4)> Public Reqno() As Byte
		<VBFixedArray(5)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=5)> Public returnCode() As Byte
		<VBFixedArray(64)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=64)> Public ActiveField() As Byte
		<VBFixedArray(30)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=30)> Public ENTitle() As Byte
		<VBFixedArray(30)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=30)> Public ENFName() As Byte
		<VBFixedArray(30)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=30)> Public ENMName() As Byte
		<VBFixedArray(30)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=30)> Public ENLName() As Byte
		<VBFixedArray(30)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=30)> Public THTitle() As Byte
		<VBFixedArray(30)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=30)> Public THFName() As Byte
		<VBFixedArray(30)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=30)> Public THMName() As Byte
		<VBFixedArray(30)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=30)> Public THLName() As Byte
	End Structure
	''' <summary>
	''' 769-byte reply after the same 73-byte head. The offsets of later fields depend on every
	''' width above them, so changing any SizeConst shifts all that follow.
	''' </summary>
	Public Structure ReplyHouse
		<VBFixedArray(4)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=4)> Public Reqno() As Byte

		<VBFixedArray(5)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=5)> Public returnCode() As Byte
		<VBFixedArray(64)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=64)> Public ActiveField() As Byte

		<VBFixedArray(11)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=11)> Public HouseID() As Byte
		<VBFixedArray(40)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=40)> Public DepartmentName() As Byte
		<VBFixedArray(16)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=16)> Public HouseNumber() As Byte
		<VBFixedArray(2)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=2)> Public Moo() As Byte
		<VBFixedArray(25)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=25)> Public Alley() As Byte
		<VBFixedArray(25)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=25)> Public Soi() As Byte
		<VBFixedArray(25)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=25)> Public Road() As Byte

		<VBFixedArray(40)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=40)> Public Subdistrict() As Byte
		<VBFixedArray(40)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=40)> Public District() As Byte
		<VBFixedArray(40)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=40)> Public Province() As Byte
		<VBFixedArray(30)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=30)> Public HouseType() As Byte
		<VBFixedArray(8)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=8)> Public BuildingApproveDate() As Byte
		<VBFixedArray(8)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=8)> Public ExpireDate() As Byte
		<VBFixedArray(48)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=48)> Public HousingName() As Byte
		<VBFixedArray(48)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=48)> Public BuildingName() As Byte
		<VBFixedArray(7)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=7)> Public BuildingLocation() As Byte
		<VBFixedArray(5)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=5)> Public ZipCode() As Byte
		<VBFixedArray(40)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=40)> Public HouseManner() As Byte
		<VBFixedArray(6)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=6)> Public HouseSize() As Byte
		<VBFixedArray(8)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=8)> Public LivingSize() As Byte
		<VBFixedArray(10)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=10)> Public LandHoldingDocument() As Byte
		<VBFixedArray(12)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=12)> Public LandHoldingNumber() As Byte
		<VBFixedArray(10)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=10)> Public LandHoldingSize() As Byte
		<VBFixedArray(130)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=130)> Public TelephoneNumber() As Byte
		<VBFixedArray(12)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=12)> Public DocumentNumberOfApproval() As Byte
		<VBFixedArray(50)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=50)> Public CommunityName() As Byte
	End Structure
	''' <summary>
	''' 2716-byte reply: the 73-byte head, 595 bytes of named fields ending with HDesc at offset
	''' 448, then a 2048-byte Reserve tail.
	''' </summary>
	Public Structure ReplyPOP
		<VBFixedArray(4)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=4)> Public Reqno() As Byte
		<VBFixedArray(5)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=5)> Public returnCode() As Byte
		<VBFixedArray(64)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=64)> Public ActiveField() As Byte
		<VBFixedArray(13)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=13)> Public PID() As Byte
		<VBFixedArray(30)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=30)> Public Title() As Byte
		<VBFixedArray(24)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=24)> Public FNAME() As Byte
		<VBFixedArray(24)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=24)> Public LNAME() As Byte
		<VBFixedArray(4)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=4)> Public Sex() As Byte
		<VBFixedArray(8)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=8)> Public Dob() As Byte
		<VBFixedArray(30)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=30)> Public Nat() As Byte
		<VBFixedArray(24)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=24)> Public HStat() As Byte
		<VBFixedArray(24)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=24)> Public PStat() As Byte
		<VBFixedArray(8)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=8)> Public DMoveIn() As Byte
		<VBFixedArray(3)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=3)> Public age() As Byte
		<VBFixedArray(13)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=13)> Public FPID() As Byte
		<VBFixedArray(13)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=13)> Public MPID() As Byte
		<VBFixedArray(24)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=24)> Public FFName() As Byte
		<VBFixedArray(24)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=24)> Public MFName() As Byte
		<VBFixedArray(30)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=30)> Public FNat() As Byte
		<VBFixedArray(30)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=30)> Public MNat() As Byte
		<VBFixedArray(30)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=30)> Public ChangeNat() As Byte
		<VBFixedArray(8)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=8)> Public DChangeNat() As Byte
		<VBFixedArray(11)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=11)> Public Hid() As Byte
		<VBFixedArray(220)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=220)> Public HDesc() As Byte
		<VBFixedArray(2048)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=2048)> Public Reserve() As Byte
	End Structure
	''' <summary>
	''' At 40110 bytes this is the largest layout. Passing it ByRef has the marshaler copy the whole
	''' block to native memory and back on every call.
	''' </summary>
	Public Structure ReplyPopImage
		<VBFixedArray(4)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=4)> Public Reqno() As Byte
		<VBFixedArray(5)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=5)> Public returnCode() As Byte
		<VBFixedArray(64)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=64)> Public ActiveField() As Byte
		''' <summary>
		''' RequestID starts at offset 73 and ImageSize at 105. ImageBytes follows at 110 with a
		''' fixed 40000 bytes, so no more than that can come back.
		''' </summary>
		<VBFixedArray(32)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=32)> Public RequestID() As Byte
		<VBFixedArray(5)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=5)> Public ImageSize() As Byte
		<VBFixedArray(40000)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=40000)> Public ImageBytes() As Byte
	End Structure

	''' <summary>
	''' 452-byte reply carrying mostly short code fields instead of the longer text fields of
	''' ReplyPOP. The five 30-byte opt fields fill its last 150 bytes, from offset 302.
	''' </summary>
	Public Structure ReplyPopWithCode
		<VBFixedArray(4)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=4)> Public Reqno() As Byte
		<VBFixedArray(5)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=5)> Public returnCode() As Byte
		<VBFixedArray(64)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=64)> Public ActiveField() As Byte
		<VBFixedArray(13)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=13)> Public PID() As Byte
		<VBFixedArray(3)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=3)> Public TitleCode() As Byte
		<VBFixedArray(24)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=24)> Public FName() As Byte
		<VBFixedArray(24)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=24)> Public LName() As Byte
		<VBFixedArray(1)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=1)> Public GenderCode() As Byte
		<VBFixedArray(8)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=8)> Public DateOfBirth() As Byte
		<VBFixedArray(3)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=3)> Public NationalCode() As Byte
		<VBFixedArray(3)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=3)> Public HStatCode() As Byte
		<VBFixedArray(1)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=1)> Public PStatCode() As Byte
		<VBFixedArray(8)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=8)> Public DateMoveIn() As Byte
		<VBFixedArray(3)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=3)> Public age() As Byte
		<VBFixedArray(13)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=13)> Public FPID() As Byte
		<VBFixedArray(13)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=13)> Public MPID() As Byte
		<VBFixedArray(24)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=24)> Public FFName() As Byte
		<VBFixedArray(24)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=24)> Public MFName() As Byte
		<VBFixedArray(3)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=3)> Public FNatCode() As Byte
		<VBFixedArray(3)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=3)> Public MNatCode() As Byte
		<VBFixedArray(1)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=1)> Public ChangeNatCode() As Byte
		<VBFixedArray(8)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=8)> Public DateChangeNat() As Byte
		<VBFixedArray(11)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=11)> Public HouseID() As Byte
		<VBFixedArray(16)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=16)> Public HouseNo() As Byte
		<VBFixedArray(4)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=4)> Public AlleyCode() As Byte
		<VBFixedArray(4)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=4)> Public SoiCode() As Byte
		<VBFixedArray(4)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=4)> Public RoadCode() As Byte
		<VBFixedArray(8)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=8)> Public LocationCode() As Byte
		<VBFixedArray(2)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=2)> Public optPStatCode() As Byte
		<VBFixedArray(30)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=30)> Public optFName() As Byte
		<VBFixedArray(30)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=30)> Public optMName() As Byte
		<VBFixedArray(30)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=30)> Public optLName() As Byte
		<VBFixedArray(30)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=30)> Public optFatherName() As Byte
		<VBFixedArray(30)> <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=30)> Public optMotherName() As Byte
	End Structure


	''' <summary>
	''' Every overload binds to the same AMI_REQUEST export, and VB picks one from the static types
	''' of send_data and reply_data, so a new reply layout needs its own Declare line. ByRef
	''' structures are marshalled in and copied back out after the call, which is how reply fields
	''' get filled. VBByRefStr likewise copies any change to HOSTNAME back into the caller's
	''' variable.
	''' </summary>
	Public Declare Function AMI_REQUEST Lib "AMI32.DLL" (<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef HOSTNAME As String, ByRef send_data As GetRandom, ByRef send_size As Integer, ByRef reply_data As ReplyGetRandomX, ByRef reply_imax As Integer, ByRef reply_size As Integer, ByRef TimeLimit As Integer, ByRef status As Integer) As Short
	''' <summary>
	''' Pairs Get9081 with ReplyGet9081; the third argument carries the send size and the fifth the
	''' reply limit, as in the other struct overloads.
	''' </summary>
	Public Declare Function AMI_REQUEST Lib "AMI32.DLL" (<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef HOSTNAME As String, ByRef send_data As Get9081, ByRef send_size As Integer, ByRef reply_data As ReplyGet9081, ByRef reply_max As Integer, ByRef reply_size As Integer, ByRef TimeLimit As Integer, ByRef status As Integer) As Short
	Public Declare Function AMI_REQUEST Lib "AMI32.DLL" (<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef HOSTNAME As String, ByRef send_data As GetPOP, ByRef send_size As Integer, ByRef reply_data As ReplyPOP, ByRef reply_max As Integer, ByRef reply_size As Integer, ByRef TimeLimit As Integer, ByRef status As Integer) As Short
	Public Declare Function AMI_REQUEST Lib "AMI32.DLL" (<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef HOSTNAME As String, ByRef send_data As GetPOP, ByRef send_size As Integer, ByRef reply_data As ReplyPopWithCode, ByRef reply_max As Integer, ByRef reply_size As Integer, ByRef TimeLimit As Integer, ByRef status As Integer) As Short
	Public Declare Function AMI_REQUEST Lib "AMI32.DLL" (<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef HOSTNAME As String, ByRef send_data As GetPOP, ByRef send_size As Integer, ByRef reply_data As ReplyHouse, ByRef reply_max As Integer, ByRef reply_size As Integer, ByRef TimeLimit As Integer, ByRef status As Integer) As Short
	Public Declare Function AMI_REQUEST Lib "AMI32.DLL" (<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef HOSTNAME As String, ByRef send_data As GetPOP, ByRef send_size As Integer, ByRef reply_data As ReplyEnglishName, ByRef reply_max As Integer, ByRef reply_size As Integer, ByRef TimeLimit As Integer, ByRef status As Integer) As Short
	Public Declare Function AMI_REQUEST Lib "AMI32.DLL" (<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef HOSTNAME As String, ByRef send_data As GetPOP, ByRef send_size As Integer, ByRef reply_data As ReplyPopImage, ByRef reply_max As Integer, ByRef reply_size As Integer, ByRef TimeLimit As Integer, ByRef status As Integer) As Short
	' The one-string requests (5000, 6000) of LINKAGECENTER: the reply bytes go to reply_data.
	Public Declare Function AMI_REQUEST Lib "AMI32.DLL" (<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.VBByRefStr)> ByRef HOSTNAME As String, ByVal send_data As String, ByRef send_size As Integer, ByVal reply_data As IntPtr, ByRef reply_max As Integer, ByRef reply_size As Integer, ByRef TimeLimit As Integer, ByRef status As Integer) As Short
	''' <summary>
	''' session_name is marshalled by value as an ANSI string, and name_size is passed by reference.
	''' </summary>
	Public Declare Function AMI_SESSION Lib "AMI32.DLL" (ByVal session_name As String, ByRef name_size As Integer) As Short
#End Region

	''' <summary>
	''' Sends request 9080 and returns AMI_REQUEST's Short result as text. Every ByRef output is
	''' filled whether or not the call succeeded, so callers judge the outcome from the return
	''' value, ProcessStatus and ProcessReturnxCheck.
	''' </summary>
	Function request_random(ByVal OfficerPID As String, ByVal OfficerCID As String, ByRef OfficerPRITEFENRandomString As String, ByRef OfficerPRITEFENRandomStringLength As String, ByRef OfficerPRITEFENRandomStringBin As String, ByRef OfficerPRITEFENRandomStringBinLength As String, ByRef ProcessStatus As String, ByRef ProcessReturnxCheck As String, ByRef IKNOErrorMessage As String) As String
		' These assignments write the public module fields, so the officer values stay visible to
		' other code after the call.
		PID = OfficerPID
		cid = OfficerCID
		Dim msg As ReplyGetRandomX
		Dim ret As Short
		Dim Returnx As String
		Dim msg1 As GetRandom
		Dim reply_max, reply_size As Integer
		' This local shadows the module-level status, so the module field is left untouched.
		Dim status As Integer
		Dim TimeLimit As Integer

		' Passed by reference in the TimeLimit position of the call.
		TimeLimit = 100
		' The request number is written as text into the 4-byte Code field, matching the request
		' that ReplyGetRandomX is labelled as answering.
		msg1.Code = str2byte("9080")
		msg1.PID = str2byte(PID)
		' Only the card id is trimmed before conversion; PID goes in as given.
		msg1.cid = str2byte(cid.Trim)
		' Despite its name, this value is the send size: SizeOf(GetRandom) = 33, passed as the
		' third argument.
		Dim reply_imax As Integer = System.Runtime.InteropServices.Marshal.SizeOf(msg1)
		' Both start at SizeOf(ReplyGetRandomX) = 41. Because reply_size is ByRef it may come back
		' changed, but nothing below reads it.
		reply_max = System.Runtime.InteropServices.Marshal.SizeOf(msg)
		reply_size = System.Runtime.InteropServices.Marshal.SizeOf(msg)

		Dim HostName As String = ""
		' msg1 being GetRandom and msg being ReplyGetRandomX select the first AMI_REQUEST
		' overload. After the call, msg holds the copied-back reply bytes.
		ret = AMI_REQUEST(HostName, msg1, reply_imax, msg, reply_max, reply_size, TimeLimit, status)
		' Keeps a copy of the result in the module-wide rc before anything else is read.
		rc = ret
		' The reply is read even when ret reports failure, so on failure these fields hold
		' whatever the marshaler copied back.
		m_random_bin = byte2str(msg.xxx)
		' Length is taken from a second byte2str of the same bytes. If that gives a 32-character
		' string, m_random_bin_len becomes 32 and m_random_str_len 64.
		m_random_bin_len = Len(byte2str(msg.xxx))
		m_random_str_len = m_random_bin_len * 2
		' Bin2Str receives the binary string with its length. The doubled length stored above is
		' what request_random reports as the text form's length.
		m_random_str = Bin2Str(m_random_bin, m_random_bin_len)

		' The 5-byte return-code field becomes text. It goes to ProcessReturnxCheck and is also
		' the key passed to ShowErrIkno.
		Returnx = byte2str(msg.Returnx)

		' The local status filled by the DLL is turned into text, for example 0 becomes "0".
		ProcessStatus = status.ToString
		' Lengths leave as strings, for example "64" here and "32" for the binary length below.
		OfficerPRITEFENRandomStringLength = m_random_str_len.ToString
		OfficerPRITEFENRandomString = m_random_str
		OfficerPRITEFENRandomStringBinLength = m_random_bin_len.ToString
		OfficerPRITEFENRandomStringBin = m_random_bin
		ProcessReturnxCheck = Returnx
		' The error text comes from ShowErrIkno for the reply's return code, not for ret or
		' status.
		IKNOErrorMessage = ShowErrIkno(Returnx)
		' Short.ToString adds no padding, so Trim leaves values such as "0" or "-1" unchanged.
		request_random = ret.ToString.Trim
	End Function

End Module
