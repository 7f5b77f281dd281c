Imports System
Imports System.Runtime.InteropServices

Public Module SCAPI_UTILS

	''' <summary>
	''' Declare with no Ansi, Unicode or Auto keyword marshals these String buffers as ANSI text.
	''' </summary>
	Public Declare Function SHA1Hash Lib "scapi_ope.dll" (ByVal inBuf As String, ByVal inSize As Integer, ByVal outBuf As String, ByRef outSize As Integer, ByRef status As Integer) As Short

	'    Utility functions.
	'********************************************************************************************
	Public Sub BinToStr(ByRef BinIn As String, ByRef StrOut As String, size As Short)
		' record current character position   
		Dim counter As Integer = 0
		Dim EOByte As String	'To store the current byte in hexa format
		Dim Index As Short 'To index current character position

		' size counts characters of BinIn; a size of 0 leaves StrOut unchanged.
		For Index = counter To size - 1
			' Right with a leading "0" pads one-digit values to two characters, so a character of
			' code 10 gives "0A", not "A".
			EOByte = Right("0" & Hex(Asc(Mid$(BinIn, Index + 1, 1))), 2)
			' The hex is appended to whatever StrOut already holds, so callers pass it in empty to
			' get only this conversion.
			StrOut = Trim(StrOut) & EOByte
		Next Index

	End Sub

	'---------------------------------------------------------------------------
	' Procedure : StrToBin
	' DateTime  : 1/3/2013 16:20
	' Abstract 	:Convert hexadecimal string to binary array
	'---------------------------------------------------------------------------
	Public Sub StrToBin(ByRef StrIn As String, ByRef ByteOut() As Byte)
		Dim Dec1, Dec2 As Short
		Dim HexNum, ThisByte As Short 'HexNum = number of bytes (2 Hexa characters each)
		Dim Ln, Index As Short
		Dim Count As Short
		Dim tempstr As String ' to store temp value of Mid$() 


		' Calculate number of Hexa characters Divide by 2
		' i.e one byte needs two hexa characters to be interpreted
		' and stored in byte array
		Ln = Len(StrIn)
		Index = 1
		HexNum = Ln / 2

		ReDim ByteOut(HexNum - 1)

		Dim counter As Integer = 0  ' Assuming lower bound of current array is 0

		For Count = counter To HexNum - 1

			' for one ""Byte"" read two consecutive Character values and convert them
			' into DEC separately

			tempstr = Mid(StrIn, Index, 1)
			' Each character is decoded on its own by HexToDec, two per output byte.
			HexToDec(tempstr, Dec1)
			Index = Index + 1

			' Read next character of the two characters for given byte
			' and convert into DEC value

			tempstr = Mid(StrIn, Index, 1)
			HexToDec(tempstr, Dec2)
			Index = Index + 1

			' High digit first, so "4F" gives 4 * 16 + 15 = 79.
			ThisByte = Dec1 * 16 + Dec2
			ByteOut(Count) = ThisByte

		Next Count
	End Sub

	'---------------------------------------------------------------------------
	' Procedure : StrToBin2
	' DateTime : 1/3/2013 16:10
	' Abstract :Convert string in Hex format to Binary formart *removed unused part of the code*
	'---------------------------------------------------------------------------
	Public Sub StrToBin2(ByRef StrIn As String, ByRef BinOut As String)
		Dim Dec1, Dec2 As Short
		Dim HexNum, ThisByte As Short 'HexNum = number of bytes (2 Hexa characters each)
		Dim Ln, Index As Short
		Dim Count As Short

		' Calculate number of Hexa characters Divide by 2
		' i.e one byte needs two hexa characters to be interpreted
		' and stored in byte array
		Ln = Len(StrIn)
		Index = 1
		HexNum = Ln / 2
		Dim counter As Integer = 0  ' Put minimum bound for field in array

		For Count = counter To HexNum - 1

			' for one ""Byte"" read two consecutive Character values and convert them
			' into DEC separately
			Dim tempstr As String  'to put value of Mid$() in variable
			tempstr = Mid(StrIn, Index, 1)
			HexToDec(tempstr, Dec1)
			Index = Index + 1

			' Read next character of the two characters for given byte
			' and convert into DEC value
			tempstr = Mid(StrIn, Index, 1)
			HexToDec(tempstr, Dec2)
			Index = Index + 1

			ThisByte = Dec1 * 16 + Dec2
			BinOut = BinOut & Chr(ThisByte)
		Next Count

	End Sub
	'---------------------------------------------------------------------------
	' Procedure : StrHexToCharCode
	' DateTime  : 1/3/2013 16:19
	' Abstract  : Convert string in Hexa format to char code
	'---------------------------------------------------------------------------
	Public Sub StrHexToCharCode(ByRef StrIn As String, ByRef StrChar As String)
		Dim Dec1, Dec2 As Short
		Dim HexNum As Short 'HexNum = number of bytes (2 Hexa characters each)
		Dim ByteOut() As Object
		Dim Count, ThisByte, Index As Short

		' Len is stored in a Short, so input longer than 32767 characters overflows here.
		Dim Ln As Short = Len(StrIn)
		Index = 1
		HexNum = Ln / 2
		ReDim ByteOut(HexNum)
		Dim counter As Integer = 0  ' Put minimum bound for field in array

		'----------------------------------------------------------------------------
		' Convert the Hexa value stored in input string variable StrIn into characters
		' and append them to the output variable StrChar,
		' making use of HexToDec function
		' This procedure converts a character into its equivalent decimal value.
		'----------------------------------------------------------------------------

		For Count = counter To HexNum - 1

			' for one ""Byte"" read two consecutive Character values and convert them
			' into DEC separately
			Dim tempstr As String  'to put value of Mid$() in variable

			tempstr = Mid(StrIn, Index, 1)
			HexToDec(tempstr, Dec1)
			Index = Index + 1

			' Read next character of the two characters for given byte
			' and convert into DEC value
			tempstr = Mid(StrIn, Index, 1)
			HexToDec(tempstr, Dec2)
			Index = Index + 1

			' Convert DEC value into CHR value
			ThisByte = Dec1 * 16 + Dec2
			' Appends to the existing StrChar, so "41" adds Chr(65), "A", after anything already
			' there.
			StrChar = StrChar & Chr(ThisByte)

		Next Count

	End Sub
	'---------------------------------------------------------------------------
	' Procedure : HexToDec
	' DateTime : 1/3/2013 16:18
	' Abstract : Hexadecimal to Decimal conversion
	'---------------------------------------------------------------------------
	Public Sub HexToDec(ByRef iHex As String, ByRef oDec As Short)
		'****************************************************************************
		' Converts Hex Val to Decimal equivalent. The Hex (iHex) value is passed
		' to this Function as a string. The Dec value needs to be short data type.
		' The Dec variable (oDec) is passed as a reference
		' and is changed after executing this function
		'****************************************************************************
		Select Case iHex
			Case "A", "a"
				oDec = 10
			Case "B", "b"
				oDec = 11
			Case "C", "c"
				oDec = 12
			Case "D", "d"
				oDec = 13
			Case "E", "e"
				oDec = 14
			Case "F", "f"
				oDec = 15
			Case Else
				' Val returns 0 for an empty or non-numeric string, so any character outside 0-9
				' and A-F decodes as 0.
				oDec = Val(iHex)           'for values 0-9
		End Select
	End Sub


	'------------------------------------------------------------------------------------------------------------
	' Procedure : pinx
	' DateTime  : 11/5/2012 11:52
	' Date      : 18/02/2012
	' Purpose   : CHANGE pin code to "internal" format (compliant with WCA specification)
	' input     : pin code in clear format ("1234" for instance)
	' output    : pin code in internal format
	' precondition : NA
	' postcondition : NA
	'------------------------------------------------------------------------------------------------------------
	Public Sub pinx(ByVal pin As String, ByVal pin_len As Integer, ByRef pin2 As String, ByRef pin2_len As Integer)

		Dim ascii, i As Short
		Dim quotient, remainder As Short
		Dim lpin_len As Short

		' The length is narrowed to Short, so pin_len must stay within 32767.
		lpin_len = pin_len
		For i = 1 To lpin_len
			ascii = Asc(Mid$(pin, i, 1))
			quotient = ascii \ 10
			remainder = ascii Mod 10
			' Output is appended to pin2 and pin2_len is added to, so both must start empty and 0
			' for a fresh result.
			pin2 = pin2 & quotient * 10 & remainder * 10
			pin2_len = pin2_len + 2
		Next

	End Sub

	'---------------------------------------------------------------------------
	' Procedure : StrToHexStr
	' DateTime : 1/3/2013 16:12
	' Abstract :Convert string to string in Hex format
	' Get ANSI Value of Character and convert it into Hexa value of that Character
	'---------------------------------------------------------------------------
	Public Sub StrToHexStr(ByRef StrIn As String, ByRef HexOut As String)
		' Store Hexavalue in Hexout variable.

		' Asc() returns the ANSI value of the first letter of the string
		' (here a single character, e.g. Mid(StrIn,Count,1) ).

		'StrIn : Input string to this function. 
		'Stringlen : Length of StrIn

		Dim Number As Short

		Dim Character As Integer = 1

		Dim Stringlen As Short = Len(StrIn)

		' Mid is 1-based, so the loop runs from 1 to the length; an empty string leaves HexOut
		' unchanged.
		For Count As Short = Character To Stringlen

			' Put current string character into the variable
			'*********************************************************
			Dim rHar As String
			rHar = Mid(StrIn, Count, 1)

			' Asc gives the ANSI code of the single character taken by Mid.
			Number = Asc(rHar)


			' Convert Number which returned as Integer after using Asc function
			' into Hexa Value using Hex Function.
			HexOut = HexOut & Hex(Number).PadLeft(2, "0"c)

		Next Count

	End Sub

End Module
