Option Strict Off
Option Explicit On
Imports TELTANORKernel
Imports TELTANORConstants
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6


Module HPToIntelConv
    '-------------------------------------------------------------------------------------------------------------------------------------------------------' 
    ' HPToIntel.BAS - Contains functions for converting from HP3000 to VB numeric, datetime, and string data types      ' 
    '   Does not contain conversions from COBOL to VB data types                                     ' 
    '                                                  ' 
    ' HISTORY:                                               ' 
    '   27 Jun 00   Downsized TELTANORLib module              ' 
    '   08 Jul 99   Created  ' 
    '-------------------------------------------------------------------------------------------------------------------------------------------------------' 

#Region "Members"
    ''' <summary>
    ''' Adding this to a nibble of 0 to 9 gives the character code of that digit, from 48 for "0" to
    ''' 57 for "9".
    ''' </summary>
    Private Const VALUE_OFFSET As Short = 48 ' VB version of character 0  
    Private Const YMD_STR_FMT As String = "########" ' FORMAT PATTERN to be used for conversion from Non-Delimited pattern to default pattern

    ' Each CopyMemory reads the field's first bytes, as many as Destination holds (the NumBytes its
    ' callers pass), as an Intel (little-endian) number.
    ' Decimal stands for VB6's 8-byte Currency: the value times 10,000 as a 64-bit integer.
    Private Sub CopyMemory(ByRef Destination As Decimal, ByRef source As String, ByVal NumBytes As Integer)
        Destination = BitConverter.ToInt64(FieldEncoding.GetBytes(source), 0) / 10000D
    End Sub
    Private Sub CopyMemory(ByRef Destination As Short, ByRef source As String, ByVal NumBytes As Integer)
        Destination = BitConverter.ToInt16(FieldEncoding.GetBytes(source), 0)
    End Sub
    Private Sub CopyMemory(ByRef Destination As Integer, ByRef source As String, ByVal NumBytes As Integer)
        Destination = BitConverter.ToInt32(FieldEncoding.GetBytes(source), 0)
    End Sub
#End Region


#Region "Enumerations"
    ''' <summary>
    ''' The values match the results of Sgn, so a sign can multiply a magnitude directly.
    ''' </summary>
    Enum TELTANOR_VBSgnResult
        Positive = 1
        Zero = 0
        Negative = -1
    End Enum

#End Region


#Region "Structures"

    Structure T_HPIntBytes
        <VBFixedString(1), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=1)> Public Byte2() As Char
        <VBFixedString(1), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=1)> Public Byte1() As Char 'BCD byte2   'Within each byte, the less-significant digit is contained in the ls nibble '   and the more significant digit is in the ms nibble.                      'NOTE: When using this as a destination variable in a call to       'CopyMemory, you must use the ByVal keyword.
    End Structure

    Structure T_HPLongBytes
        <VBFixedString(1), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=1)> Public Byte4() As Char
        <VBFixedString(1), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=1)> Public Byte3() As Char
        <VBFixedString(1), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=1)> Public Byte2() As Char
        <VBFixedString(1), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=1)> Public Byte1() As Char 'BCD byte2   'Within each byte, the less significant digit is contained in the ls nibble '   and the more significant digit is in the ms nibble.                      'NOTE: When using this as a destination variable in a call to       'CopyMemory, you must use the ByVal keyword.
    End Structure

    Structure T_Integer
        Dim Value As Short
    End Structure

    Structure T_Long
        Dim Value As Integer
    End Structure
#End Region


#Region "Private Methods"
    ' Returns the mapped (unsigned) value of the digit based on the sign nibble found in the sign position.
    Private Function GetMappedDigitChar_HP(ByRef DigitChar As String) As String
        Select Case DigitChar
            Case "{", "}"
                Return "0"
            Case "A" To "I"
                ' "A" (65) to "I" (73), minus 16, map to "1" (49) to "9" (57) and mark a positive
                ' last digit.
                Return Chr(Asc(DigitChar) - 16)
            Case "J" To "R"
                ' "J" (74) to "R" (82), minus 25, map to "1" to "9" and mark a negative last
                ' digit; "{" and "}" are the positive and negative zero.
                Return Chr(Asc(DigitChar) - 25)
        End Select
    End Function

    ' Returns a string represeting the possibly signed number passed into this function, after replacing
    ' the last or "sign digit" character with the unsigned digit representation which it reprents.
    Private Function MapAndReplaceLastDigit_HP(ByRef HPStr As String) As String
        MapAndReplaceLastDigit_HP = HPStr
        ' The Mid statement changes only the returned copy, so HPStr keeps its sign character for
        ' SignFromHPStr.
        Mid(MapAndReplaceLastDigit_HP, Len(HPStr), 1) = GetMappedDigitChar_HP(Mid(HPStr, Len(HPStr), 1))
    End Function

    Private Function SignFromHPStr(ByRef HPStr As String) As Integer
        ' The caller must pass a non-empty string, since Mid with a start of 0 raises. Any last
        ' character outside these cases leaves the result at 0, so the converted value becomes 0.
        Select Case Mid(HPStr, Len(HPStr), 1)
            Case "{", "A" To "I"
                SignFromHPStr = TELTANOR_VBSgnResult.Positive
            Case "}", "J" To "R"
                SignFromHPStr = TELTANOR_VBSgnResult.Negative
        End Select
    End Function
#End Region


#Region "Public Methods"

    'DESC:      Given a COMP-3 signed number without an embedded decimal
    '           since all those signs are handled elsewhere; also the 
    '           first byte is not of interest.  The last byte holds two
    '           digits one and the other is used for the sign.
    'INPUT :    ByRef HPStr As String
    'RETURN:    Object
    '           STR_PROP_VERS: N/A
    'FUNCS/SUBS:NumLib::IsEven()
    'NOTES:     Test cases:                                 
    '               EQDOL   COMP-3 S9(11)V99 = -52,975,711.94   check = -52975711.94
    '               EQNONSTD    COMP-3 =   S9(13)V9(2)
    '               EQD8A                       COMP-3 = 999999999.99      
    '           The max decimal point position is 4 (ie: 10^-4)
    Public Function COMP3ToVar(ByRef HPStr As String, ByRef DigitsLeft As Integer, ByRef DigitsRight As String) As Object
        Dim i As Integer

        ' Any error during the conversion ends the function through ConvertError, which returns
        ' Nothing instead of raising.
        On Error GoTo ConvertError

        Dim CharArray() As Byte
        CharArray = FieldEncoding.GetBytes(HPStr)
        Dim CharArray2() As Byte 'This will hold a byte array CharArray
        ' The upper bound is twice the byte count of the packed field, after CShort rounds; for
        ' S9(11)V99, 13 digits give (13 + 1) / 2 + 0.1 = 7.1, so 7 bytes and an upper bound of 14.
        ReDim CharArray2(CShort((DigitsLeft + DigitsRight + 1) / 2 + 0.1) * 2)
        'First byte is unused; ignore the High nibble in the last byte.
        ' VALUE_OFFSET should be 48for VB.
        For i = LBound(CharArray) To UBound(CharArray) - 1
            ' Each byte before the last gives its high nibble and then its low nibble as digit
            ' characters, starting at index 1, so index 0 is left at 0.
            CharArray2(i * 2 + 1) = HiNibble(CharArray(i)) + VALUE_OFFSET
            CharArray2(i * 2 + 2) = LoNibble(CharArray(i)) + VALUE_OFFSET
        Next i

        If UpgradeSupport.TELTANORKernelGlobals_definst.NumLib.IsEven(DigitsLeft + DigitsRight) Then
            CharArray2(UBound(CharArray2) - 1) = 0 'ZERO-PAD THE ARRAY
        Else
            ' With an odd digit count, the high nibble of the last byte is the final digit; the
            ' low nibble there is the sign and is read separately below.
            CharArray2(UBound(CharArray2) - 1) = (HiNibble(CharArray(UBound(CharArray))) + VALUE_OFFSET)
        End If

        ' Places that hold no digit (index 0, the pad of an even count, the last place) stay Chr(0).
        Dim Digits As String = Replace(FieldEncoding.GetString(CharArray2), vbNullChar, "")

        If DigitsRight = 0 Then
            ' Up to nine digits always fit an Integer, since 999,999,999 is below 2,147,483,647;
            ' longer fields go to Decimal.
            If DigitsLeft + DigitsRight <= 9 Then
                COMP3ToVar = CInt(Digits)
            Else
                COMP3ToVar = CDec(Digits)
            End If
        ElseIf DigitsRight <= 4 Then
            'Return Double but conversion is LONG TIMES 10^-dec val 
            COMP3ToVar = CDec(Digits) / 10 ^ DigitsRight
        ElseIf DigitsRight > 4 Then
            'Return Double but conversion is LONG TIMES 10^-decval
            COMP3ToVar = CDec(Digits) / 10 ^ DigitsRight
        End If

        ' Only a low sign nibble of &HD makes the result negative; any other sign nibble leaves it
        ' positive. The negation comes after the scaling, so the sign is applied once to the final
        ' value.
        If LoNibble(CharArray(UBound(CharArray))) = &HD Then
            COMP3ToVar = -COMP3ToVar
        End If

ExitConvert:
        Exit Function
ConvertError:
        Resume ExitConvert
    End Function

    Public Function COMPToVBDate(ByRef HPStr As String) As Date
        ' The binary number is converted to its digit string before DateFromYrMoDyStr reads it.
        Dim DateRtn As String = COMPToVar(HPStr, 0)
        Return DateFromYrMoDyStr(DateRtn)
    End Function

    Public Function COMPToVBTime(ByRef HPStr As String) As Date
        ' A binary 1430 becomes the string "1430" before TimeFromHHMMStr reads it.
        Dim TimeRtn As String = COMPToVar(HPStr, 0)
        Return TimeFromHHMMStr(TimeRtn)
    End Function

    'INPUT :    HPStr as string
    'RETURN:    Object
    '           STR_PROP_VERS: Y
    'FUNCS/SUBS: StrReverse(), Len(), Chr(), CVI(), CVL()
    'NOTES:     If all digits are not significant then divide by 10^-num of non sig digits
    '           The max decimal point position is 4 (ie: 10^-4)
    Public Function COMPToVar(ByRef HPStr As String, ByRef DigitsRight As Integer) As Object
        Dim Work As String
        If Len(HPStr) = 2 Then 'ie: 2 bytes
            ' The HP3000 stores the most significant byte first; reversing the characters puts
            ' them in the least-significant-first order that Intel integers use.
            Work = StrReverse(HPStr)
            ' Scaling by 10 ^ DigitsRight yields a Double; a raw value of 12345 with DigitsRight 2
            ' gives 123.45. Only field lengths of 2, 4 and 8 are converted.
            COMPToVar = CVI(Work) / (10 ^ DigitsRight)
        ElseIf Len(HPStr) = 4 Then 'ie: 4 bytes
            Work = StrReverse(HPStr)
            COMPToVar = CVL(Work) / (10 ^ DigitsRight)
        ElseIf Len(HPStr) = 8 Then 'ie: 8 bytes
            Work = StrReverse(HPStr)
            'The compiler treats decimal as a Currency thereby shifting the value
            'a factor of 10,000.  CVC() returns decimal.  To bring it back in line, multiply by
            'the factor.
            COMPToVar = CVC(Work) * 10000 / (10 ^ DigitsRight)
        Else
            ' Any other length gives Nothing, as an unreadable field does in COMP3ToVar.
            COMPToVar = Nothing
        End If
    End Function

    'By Reference Copy statement is useful since we can pass in a Byte converted from a string
    'Using the StrConv function to convert the "string" into a byte(). 
    'This method of copying will allow use access to the memory location
    'to the first element in order to copy the values into the porter array.
    'Hence type casting is conveniently taken care of with this method.

    'DESC:      Given a COMP-6 formatted String, convert thet string into
    '           separate elements for each byte.  In COBOL, COMP-6 represents 
    '           an 8-byte field.  Since the radix point is explicit to the left 
    '           of the first byte, the decimal value must automatically be
    '           be multiplied by (10^(-number_bytes * 2) to move
    '           the implied radix point to the proper position.

    '           INTENT: to use CopyMemory() to aid in doing the conversion.
    'INPUT :    none
    'RETURN:    Integer
    '           STR_PROP_VERS: N/A
    'FUNCS/SUBS: CopyMemory
    'NOTES:
    Public Function CVI(ByRef BCDStr As String) As Short
        Dim hold As Short
        ' Len(hold) limits the copy to the size of the destination: two bytes here and four in
        ' CVL.
        CopyMemory(hold, BCDStr, Len(hold))
        CVI = hold
    End Function

    'NOTES:             if String length is greater than 8 chars for a long then
    '                   use CVC which converts to decimal value.
    '                   TEST: BCDVAL = X"000745A9" = Actual 472233 (actual value in devWorks program) 
    Public Function CVL(ByRef BCDStr As String) As Integer
        Dim hold As Integer
        CopyMemory(hold, BCDStr, Len(hold))
        CVL = hold
    End Function

    'NOTES:             It shifts to the right by 4 places (ie: 10,000) to compensate
    '                   since decimal has intrinsic shift of say X"000745A9" which is:
    '                   sign = 1
    '                   lword = 8
    '                   #ofdecplaces = be_02_07_45_a9 = 02 07 45A9  
    '                                  2 seconds, 7 mins, past midnight, (the a9 is the sign)
    '                    CVC = 534,000 * shift 4  = 534,000 * 10^4 = 5340000000
    Public Function CVC(ByRef BCDStr As String) As Decimal
        Dim hold As Decimal
        CopyMemory(hold, BCDStr, Len(hold))
        CVC = hold
    End Function

    'DESC   :   Converts a string representing a DISPLAY SIGN [TRAILING] number into
    '           to its VB Type equivalent.
    'INPUT :    ByRef HPStr As String
    'RETURN:    MIXED
    'FUNCS/SUBS:
    '           MapAndReplaceLastDigit_HP()
    '           SignFromHPStr()
    'NOTES:
    Public Function HPSignedNumToVar(ByRef HPStr As String, ByRef DigitsRight As Integer) As Object
        ' The trimmed copy is used only to test for blank input, which returns 0.
        Dim sHPStr As String = Trim(HPStr)
        If UpgradeSupport.TELTANORKernelGlobals_definst.StrLib.IsEmpty(sHPStr) Then
            HPSignedNumToVar = 0
            Exit Function
        ElseIf DigitsRight = 0 Then
            If Len(HPStr) <= 9 Then
                ' Len and the conversion use the untrimmed HPStr, so the sign character must be
                ' its very last character. "12J" gives -1 * 121 = -121, and with DigitsRight 2 it
                ' gives -1.21.
                HPSignedNumToVar = CInt(SignFromHPStr(HPStr) * Val(MapAndReplaceLastDigit_HP(HPStr)))
            Else
                HPSignedNumToVar = CDec(SignFromHPStr(HPStr) * Val(MapAndReplaceLastDigit_HP(HPStr))) 'Convert to Decimal
            End If
        ElseIf DigitsRight <= 4 Then
            HPSignedNumToVar = CDec(SignFromHPStr(HPStr) * (Val(MapAndReplaceLastDigit_HP(HPStr)) / (10 ^ DigitsRight))) 'Shift digits to RIGHT
        ElseIf DigitsRight > 4 Then
            HPSignedNumToVar = CDec(SignFromHPStr(HPStr) * (Val(MapAndReplaceLastDigit_HP(HPStr)) / (10 ^ DigitsRight))) 'Shift digits to RIGHT
        End If
    End Function

    'Given a string in HP3000 numeric format ("YYYYMMDD"), return a VB style date type.
    Public Function HPStrToVBDate(ByRef HPStr As String) As Date
        Return DateFromYrMoDyStr(HPStr)
    End Function

    'Given a string in HP3000 string format, return a VB string with trailing spaces
    'omitted.  This function is used when HP string elements are converted to
    'strongly-typed languages like VB (which does not employ a string terminator).
    '(As such, the name of this function was changed from RTString() to HPStrToVBStr()
    '(HPToIntelConv.bas)
    Public Function HPStrToVBStr(ByRef HPStr As String) As String
        Return RTrim(HPStr)
    End Function

    '-------------------------------------------------------------------------------------
    'Replace HPConvertType & HPConvertToDecimalType with this one
    '   This is now passed ByRef rather than ByVal
    Public Function HPTypeToIntelType(ByRef HPType As TELTANORConstants.HP_DataType, ByRef Value As String, Optional ByRef DigitsRight As Integer = 0, Optional ByRef FmtStr As String = "") As Object
        Select Case HPType
            Case HP_DataType.BinaryByte
            Case HP_DataType.BinaryInteger
            Case HP_DataType.BinaryLong
            Case HP_DataType.BinaryReal
            Case HP_DataType.BinaryDecimal
            Case HP_DataType.Date
            Case HP_DataType.VariantInteger
            Case HP_DataType.VariantUnsignedNum
            Case HP_DataType.VariantSignedNum
            Case HP_DataType.VariantString
        End Select

        If UpgradeSupport.TELTANORKernelGlobals_definst.StrLib.IsEmpty(FmtStr) Then
            Exit Function
        Else
            HPTypeToIntelType = VB6.Format(HPTypeToIntelType, FmtStr)
        End If
    End Function

    'Given a string in HP3000 numeric format ("YYYYMMDD"), return a VB style date type.
    Public Function HPUnsignedNumToVBDate(ByRef HPStr As String) As Date
        Return DateFromYrMoDyStr(HPStr)
    End Function

    'Given a string in HP3000 numeric format ("HHMM"), return a VB style Time variable.
    Public Function HPUnsignedNumToVBTime(ByRef HPStr As String) As Date
        Return TimeFromHHMMStr(HPStr)
    End Function

    'DESC   :   Converts a string representing a DISPLAY UNSIGNED number into
    '           to its VB Type equivalent.
    'INPUT :    ByRef HPStr As String
    'RETURN:    MIXED
    'NOTES:
    Public Function HPUnsignedNumToVar(ByRef HPStr As String, ByRef DigitsRight As Integer) As Object
        Dim sHPStr As String = Trim(HPStr)
        ' IsNumeric is tested on the untrimmed HPStr; non-numeric input returns 0 rather than
        ' raising.
        If UpgradeSupport.TELTANORKernelGlobals_definst.StrLib.IsEmpty(sHPStr) Or Not IsNumeric(HPStr) Then
            HPUnsignedNumToVar = 0
            Exit Function
        ElseIf DigitsRight = 0 Then
            If Len(HPStr) <= 9 Then
                HPUnsignedNumToVar = CInt(HPStr)
            Else
                HPUnsignedNumToVar = CDec(HPStr) 'Convert to Decimal
            End If
            'It is unclear whether the If-Else-If logic is redundant.
            'The check for dr <= 4 or dr > 4 is superfluous since DBLS are handled prior to
            'reaching this point.
        ElseIf DigitsRight <= 4 Then
            ' "12345" with DigitsRight 2 gives 12345 / 100 = 123.45.
            HPUnsignedNumToVar = CDec(Val(HPStr) / (10 ^ DigitsRight)) 'Shift digits to RIGHT
        ElseIf DigitsRight > 4 Then
            HPUnsignedNumToVar = CDec(Val(HPStr) / (10 ^ DigitsRight)) 'Shift digits to RIGHT
        End If
    End Function

    'NUM_PACKED_BCD_VALUES_IN_BYTE is assumed to be '2' in function PackedByteToChar
    'lb - 255 gives the correct return values
    Public Function PackedByteToByte(ByRef Value As Byte, ByRef Nibble As TELTANORConstants.HP_Nibble) As Byte
        ' Nibble values other than Hi and Lo leave the result at 0. For &H47, Hi gives 52 ("4")
        ' and Lo gives 55 ("7").
        If Nibble = HP_Nibble.Hi Then
            PackedByteToByte = HiNibble(Value) + VALUE_OFFSET
        ElseIf Nibble = HP_Nibble.Lo Then
            PackedByteToByte = LoNibble(Value) + VALUE_OFFSET
        End If
    End Function

    'PURPOSE:       Given a byte and a nibble indication, return the character
    'NOTES:         NUM_PACKED_BCD_VALUES_IN_BYTE is assumed to be '2'. lb - 97 gives correct
    '               return values.
    '               VALUE_OFFSET allows the conversion of character "0" to digit 0 (ie: 48), "1" to // 1 (ie: 49)
    Public Function PackedByteToChar(ByRef Value As Byte, ByRef Nibble As TELTANORConstants.HP_Nibble) As String
        PackedByteToChar = Chr(PackedByteToByte(Value, Nibble))
    End Function

    'PURPOSE:       Because this function is given a ONE character string, it is assumed to be packed
    Public Function PackedCharToChar(ByRef Char_Renamed As String, ByRef Nibble As TELTANORConstants.HP_Nibble) As String
        PackedCharToChar = PackedByteToChar(Asc(Char_Renamed), Nibble)
    End Function

    'PURPOSE:       Given a String (containing packed bytes), a character index of that string, and
    '               a nibble indication, return the character value.
    '               The function does not assume the given string is packed (as indicated by its name); 
    '               so STR must either be a char array or a 2-char string
    'NOTES:         NUM_PACKED_BCD_VALUES_IN_BYTE is assumed to be '2'. lb - 97 gives correct
    '               return values.
    Public Function PackedStrCharToChar(ByRef s As String, ByRef CharIdx As Integer, ByRef Nibble As TELTANORConstants.HP_Nibble) As String
        ' Mid is 1-based; a CharIdx outside 1 to Len(s) yields an empty string, and Asc of an
        ' empty string raises.
        PackedStrCharToChar = PackedCharToChar(Mid(s, CharIdx, 1), Nibble)
    End Function

    'PURPOSE:       Given a byte and a nibble indication, return the character

    'NOTES:         NUM_PACKED_BCD_VALUES_IN_BYTE is assumed to be  '2'. lb - 97 gives correct
    '               return values.
    '               VALUE_OFFSET allows the conversion of charact "0" to digit 0 (ie: 48), "1" to 1 (ie: 49)
    Public Sub UnpackByte(ByRef Value As Byte, ByRef RtnHiNib As Byte, ByRef RtnLoNib As Byte)
        ' For &H93, RtnHiNib becomes 57 ("9") and RtnLoNib becomes 51 ("3").
        RtnLoNib = LoNibble(Value) + VALUE_OFFSET
        RtnHiNib = HiNibble(Value) + VALUE_OFFSET
    End Sub
#End Region

End Module
