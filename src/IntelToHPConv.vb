Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Module IntelToHPConv

    Private Const MIN_DEC_PLACES As Integer = 0
    Private Const MAX_DEC_PLACES As Integer = 9

    ''' <summary>
    ''' MKC, MKI and MKL use this to copy a numeric value's bytes into a string of the same length,
    ''' in Intel (little-endian) order. Decimal stands for VB6's 8-byte Currency: the value times
    ''' 10,000 as a 64-bit integer.
    ''' </summary>
    Private Sub CopyMemory(ByRef Destination As String, ByRef source As Decimal, ByVal NumBytes As Integer)
        Destination = FieldEncoding.GetString(BitConverter.GetBytes(CLng(source * 10000)), 0, NumBytes)
    End Sub

    Private Sub CopyMemory(ByRef Destination As String, ByRef source As Short, ByVal NumBytes As Integer)
        Destination = FieldEncoding.GetString(BitConverter.GetBytes(source), 0, NumBytes)
    End Sub

    Private Sub CopyMemory(ByRef Destination As String, ByRef source As Integer, ByVal NumBytes As Integer)
        Destination = FieldEncoding.GetString(BitConverter.GetBytes(source), 0, NumBytes)
    End Sub

    Public Function MKC(ByRef Value As Decimal) As String

        'source: MS VB_KB Q139044

        Dim ReturnStr As String

        'allocate the space
        ReturnStr = Space(Len(Value))
        'copy the data to the string
        CopyMemory(ReturnStr, Value, Len(Value))

        'return the value
        MKC = ReturnStr

    End Function

    ''' <summary>
    ''' Len of a Short is 2, so the result is two characters in Intel little-endian order; VarToCOMP
    ''' reverses it so the high-order byte leads.
    ''' </summary>
    Public Function MKI(ByRef Value As Short) As String

        Dim ReturnStr As String

        ReturnStr = Space(Len(Value))
        CopyMemory(ReturnStr, Value, Len(Value))
        MKI = ReturnStr

    End Function

    ''' <summary>
    ''' Len of an Integer is 4; otherwise this works like MKI.
    ''' </summary>
    Public Function MKL(ByRef Value As Integer) As String

        Dim ReturnStr As String

        'allocate the space
        ReturnStr = Space(Len(Value))
        'copy the data to the string
        CopyMemory(ReturnStr, Value, Len(Value))

        'return the value
        MKL = ReturnStr

    End Function

    ''' <summary>
    ''' "V9(3)" and "V999" both give 3; a picture with no V followed by 9 gives 0. Both tests ignore
    ''' case.
    ''' </summary>
    Public Function DecimalPlacesFromPIC(ByRef PICStr As String) As Integer

        'Setup for traditional pic format: V999
        'Setup for newer format: V9(3)
        Dim intReturnValue As Integer

        'test to see if the newer format is being passed it
        If (RegExLib.RegExpr(PICStr, "V9\((\d+)\)", RegExLib.ERegExprFlags.reCaseInsensitive)) Then
            intReturnValue = CInt(RegExLib.RegExprResult(RegExLib.ERegExprResultType.reMatch01))
        Else
            If (RegExLib.RegExpr(PICStr, "V(9+)", RegExLib.ERegExprFlags.reCaseInsensitive)) Then 'test for old style format
                intReturnValue = Len(RegExLib.RegExprResult(RegExLib.ERegExprResultType.reMatch01))
            Else
                intReturnValue = 0
            End If                                                          'do not need to worry about decimal places
        End If

        DecimalPlacesFromPIC = intReturnValue

    End Function

    ''' <summary>
    ''' Turns a picture into a format mask, e.g. "S9(5)V99" becomes "9(5).99", then "00000.99", then
    ''' "00000.00".
    ''' </summary>
    Public Function HPFmtStrFromPIC(ByRef PICStr As String) As String

        'pass in the pictures string already set up

        Dim strPICStr As String
        Dim strTempStr As String

        strPICStr = PICStr
        ' Replace is case-sensitive, so a lowercase "s" or "v" is left in the mask.
        strPICStr = strPICStr.Replace("S", Nothing)
        strPICStr = strPICStr.Replace("V", ".")

        ' Counted runs must be expanded before plain 9s, or the 9 in "9(5)" would become "0" and
        ' leave "(5)" in the mask.
        Do While (RegExLib.RegExpr(strPICStr, "(9\((\d+)\))", RegExLib.ERegExprFlags.reCaseSensitive))
            strTempStr = New String("0", CInt(RegExLib.RegExprResult(RegExLib.ERegExprResultType.reMatch02)))
            strPICStr = RegExLib.RegExprSubst(strTempStr, RegExLib.ERegExprResultType.reMatch)
        Loop

        Do While RegExLib.RegExpr(strPICStr, "(9+)", RegExLib.ERegExprFlags.reCaseSensitive)
            strTempStr = New String("0", Len(RegExLib.RegExprResult(RegExLib.ERegExprResultType.reMatch)))
            strPICStr = RegExLib.RegExprSubst(strTempStr, RegExLib.ERegExprResultType.reMatch)
        Loop

        HPFmtStrFromPIC = strPICStr

    End Function

    Public Function IntelTypeToHPType(ByRef HPType As TELTANORConstants.HP_DataType, ByRef Value As Object, Optional ByRef DigitsLeft As Integer = 0, Optional ByRef DigitsRight As Integer = 0) As String

        'NOTES:
        '   Called only from FormatRoutines.ParseGroup.  At point of call
        '   Value must be string derived from PIC clause such as 9999999V99
        '   with 9's replaced by X's, e.g., XXXXXX et al.  Dollar signs
        '   are stripped in the calling routine.

        Select Case HPType
            Case TELTANORConstants.HP_DataType.teltanorHPTypeByte
                '   COMP-1
            Case TELTANORConstants.HP_DataType.teltanorHPTypeDate_6
                '   COMP-3
            Case TELTANORConstants.HP_DataType.teltanorHPTypeDate_7
                '   COMP-3
            Case TELTANORConstants.HP_DataType.teltanorHPTypeDate_8
                '   COMP-3
            Case TELTANORConstants.HP_DataType.teltanorHPTypeHiVal
                '   09 FLD PIC X(n) VALUE "HIGH-VALUE".
            Case TELTANORConstants.HP_DataType.teltanorHPTypeNumCOMP
                '   COMP-1, -2, -3 and -4
            Case TELTANORConstants.HP_DataType.teltanorHPTypeNumSigned
                '   ASCII Sign trailing, e.g., 128D
            Case TELTANORConstants.HP_DataType.teltanorHPTypeNumUnsigned
                '   No sign, e.g., 128
            Case TELTANORConstants.HP_DataType.teltanorHPTypeStr
            Case TELTANORConstants.HP_DataType.teltanorHPTypeTime_4
                '   COMP-3
        End Select

        'by default return nothing

    End Function

    ''' <summary>
    ''' Only the low four bits of each argument are used, so an ASCII digit can be passed as it is:
    ''' &amp;H35 and &amp;H37 give &amp;H57.
    ''' </summary>
    Public Function PackBytes(ByRef HiNib As Byte, ByRef LoNib As Byte) As Byte

        Dim bytTemp As Byte
        Dim bytTemp1 As Byte

        bytTemp1 = CByte(LoNib And &HF)
        bytTemp = CByte(((HiNib And &HF) * 16) + bytTemp1)
        PackBytes = bytTemp

    End Function

    ''' <summary>
    ''' Unlike DecimalPlacesFromPIC this test is case-sensitive. Both "V99" and "V9(2)" contain
    ''' "V9".
    ''' </summary>
    Public Function PICHasDecPlaces(ByRef PICStr As String) As Boolean

        Dim bHasDecimalPoint As Boolean

        If PICStr.Contains("V9") Then
            bHasDecimalPoint = True
        Else
            bHasDecimalPoint = False
        End If

        PICHasDecPlaces = bHasDecimalPoint

    End Function

    ''' <summary>
    ''' Truncates toward zero: -12.3456 with 2 places gives -12.34. Int alone would floor the
    ''' negative value to -12.35.
    ''' </summary>
    Public Function TruncateCur(ByRef Value As Decimal, ByRef DecPlaces As Integer) As Decimal

        Dim decTmpValue As Decimal
        Dim intScaleFactor As Integer

        On Error GoTo ErrorHandler

        Select Case DecPlaces
            Case 2
                intScaleFactor = 100
            Case 4
                intScaleFactor = 10000
            Case 0
                intScaleFactor = 1
            Case Else
                ' Ten or more places overflow Integer, and negative places round the factor to 0
                ' and divide by zero. Either error jumps to ErrorHandler, and the function returns
                ' 0.
                intScaleFactor = 10 ^ DecPlaces
        End Select

        decTmpValue = (Math.Sign(Value) * _
                        Int(Math.Abs(Value) * intScaleFactor)) / intScaleFactor

        TruncateCur = decTmpValue

ErrorHandler:

    End Function

    ''' <summary>
    ''' Same rule as TruncateCur with 2 places, but with no error trap, so an overflow reaches the
    ''' caller.
    ''' </summary>
    Public Function TruncateCur_2(ByRef Value As Decimal) As Decimal

        'copy of TruncateCur to handle specific case(s)

        Dim decTmpValue As Decimal

        decTmpValue = (Math.Sign(Value) * _
                        Int(Math.Abs(Value) * 100)) / 100

        TruncateCur_2 = decTmpValue

    End Function

    ''' <summary>
    ''' Same rule as TruncateCur with 4 places, again with no error trap.
    ''' </summary>
    Public Function TruncateCur_4(ByRef Value As Decimal) As Decimal

        'copy of TruncateCur to handle specific case(s)

        Dim decTmpValue As Decimal

        decTmpValue = (Math.Sign(Value) * _
                        Int(Math.Abs(Value) * 10000)) / 10000

        TruncateCur_4 = decTmpValue

    End Function

    Public Function VarToCOMP(ByRef Value As Object, ByRef DigitsLeft As Integer, ByRef DigitsRight As Integer) As String

        'THIS ROUTINE DOES NOT FULLY SUPPORT DIGITS RIGHT > 10

        Dim ReturnStr As String
        Dim int2ByteVal As Short
        Dim intLenVal As Integer
        Dim int4ByteVal As Integer
        Dim curMKCValue As Decimal

        ' The field width depends on the total digits: 1 to 4 gives a 2-byte field, 5 to 9 gives 4
        ' bytes, and 10 or more uses MKC. A total of 0 matches no case and returns Nothing.
        intLenVal = DigitsLeft + DigitsRight

        Select Case intLenVal
            Case 1 To 4
                ' The value is scaled to an integer, e.g. 12.5 with one right digit stores 125.
                ' CShort rounds, and anything past 32767 raises an error.
                int2ByteVal = CShort((Value * (10 ^ DigitsRight)))
                ReturnStr = StrReverse(MKI(int2ByteVal))
            Case 5 To 9
                int4ByteVal = CInt((Value * (10 ^ DigitsRight)))
                ReturnStr = StrReverse(MKL(int4ByteVal))
            Case Is >= 10
                ' With two right digits, 123.45 becomes 12345 / 10000 = 1.2345 before MKC.
                curMKCValue = CDec((Value * (10 ^ DigitsRight)) / 10000)
                ReturnStr = StrReverse(MKC(curMKCValue))
        End Select

        VarToCOMP = ReturnStr

    End Function

    Public Function VarToCOMP3(ByRef Value As Object, ByRef DigitsLeft As Integer, ByRef DigitsRight As Integer) As String

        'Converts a variant to a packed map
        'DIGITS                              Bytes Required
        'LEFT        RIGHT       TOTAL              PIC
        '   2           0           2                X(1)
        '   1           0           1                X(01)
        '   0           2           2          V9(2)
        '   1           1           2          9V9
        '   2           1           3          99V9
        '   1           2           3          9V99
        '   2           2           4          999V99

        '   note that if TotalDig is odd, then add 1


        Dim ReturnStr As String
        Dim Bytes() As Byte
        Dim TotalDigits As String
        Dim MyBytes() As Byte
        Dim i As Integer

        ' Value is ByRef, so non-numeric input is also set to 0 in the caller's variable.
        If IsNumeric(Value) = False Then Value = 0
        TotalDigits = New String("0", DigitsLeft + DigitsRight)
        ' The sign is dropped here and written later as a nibble. The mask pads with leading
        ' zeros, e.g. -12.3 with 2 and 1 digits formats as "123".
        Bytes = FieldEncoding.GetBytes(VB6.Format(Math.Abs(Value * (10 ^ DigitsRight)), TotalDigits))
        ' Two digits a byte, then the sign byte: 4 digits take 3 bytes and 3 digits take 2, so the
        ' upper bound is half the digit count.
        ReDim MyBytes((DigitsLeft + DigitsRight) \ 2)

        For i = 0 To UBound(MyBytes) - 1
            On Error Resume Next
            MyBytes(i) = IntelToHPConv.PackBytes(Bytes(i * 2), Bytes(i * 2 + 1))
            On Error GoTo 0
        Next i

        ' The sign goes in the last byte's low nibble: C for zero or positive, D for negative.
        ' With an even digit count the high nibble is 0.
        If TELTANORKernelGlobals_definst.NumLib.IsEven(DigitsLeft + DigitsRight) = True Then
            If Value < 0 Then
                MyBytes(UBound(MyBytes)) = IntelToHPConv.PackBytes(0, &HD)
            Else
                MyBytes(UBound(MyBytes)) = IntelToHPConv.PackBytes(0, &HC)
            End If

        Else        'odd number of digits!
            ' With an odd digit count, the last digit shares the sign byte as its high nibble.
            If Value < 0 Then
                MyBytes(UBound(MyBytes)) = IntelToHPConv.PackBytes(Bytes(UBound(Bytes)), &HD)
            Else
                MyBytes(UBound(MyBytes)) = IntelToHPConv.PackBytes(Bytes(UBound(Bytes)), &HC)
            End If

        End If
        ReturnStr = FieldEncoding.GetString(MyBytes)

        VarToCOMP3 = ReturnStr

    End Function

    Public Function VarToHPSignedNum(ByRef Value As Object, ByRef DigitsLeft As Integer, ByRef DigitsRight As Integer) As String

        Dim vntExtractedValue As Object
        Dim strTotalDig As String
        Dim strReturnStr As String

        ' Format pads with leading zeros but never truncates, so a value too wide for the field
        ' yields a longer string.
        strTotalDig = New String("0", DigitsLeft + DigitsRight)

        ' -12.34 with 2 and 2 digits gives 1234, and the last digit then becomes "M", so the
        ' result is "123M". The sign comes from the unscaled Value, so -0.001 gives "000}".
        vntExtractedValue = Int(Math.Abs(Value * (10 ^ DigitsRight)))
        strReturnStr = VB6.Format(vntExtractedValue, strTotalDig)
        VarToHPSignedNum = MapAndReplaceLastDigit(Value, strReturnStr)

    End Function

    Public Function VarToHPUnsignedNum(ByRef Value As Object, ByRef DigitsLeft As Integer, ByRef DigitsRight As Integer) As String

        Dim strTotalDig As String
        Dim vntExtractedValue As Object
        Dim decVarToHPUnsignedNum As String

        ' A string is returned unchanged, with no padding to the field width.
        If VarType(Value) = VariantType.String Then
            decVarToHPUnsignedNum = CStr(Value)
        Else
            strTotalDig = New String("0", DigitsLeft + DigitsRight)
            ' 12.5 with 3 and 1 digits gives 125, formatted as "0125".
            vntExtractedValue = Int(CDec(Value * (10 ^ DigitsRight)))
            decVarToHPUnsignedNum = VB6.Format(vntExtractedValue, strTotalDig)
        End If

        VarToHPUnsignedNum = decVarToHPUnsignedNum

    End Function

    Public Function VBDateToCOMP(ByRef Value As Date) As String

        Dim tempRetVal As String
        Dim tempValue As Object
        Dim DigitsLeft As Integer
        Dim DigitsRight As Integer

        ' A year of 1899 marks an empty date, as produced by DateFromYrMoDyStr and
        ' TimeFromHHMMStr. It is written as zero.
        If Year(Value) = "1899" Then
            tempValue = "0"
            DigitsLeft = 8
            DigitsRight = 0
            tempRetVal = VarToCOMP(tempValue, DigitsLeft, DigitsRight)
        Else
            tempValue = VB6.Format(Value, "YYYYMMDD")
            DigitsRight = 8
            DigitsLeft = 0
            ' The digit arguments are swapped, but the total is 8 either way. That selects the
            ' 4-byte branch, which holds any YYYYMMDD value.
            tempRetVal = VarToCOMP(tempValue, DigitsRight, DigitsLeft)
        End If
        VBDateToCOMP = tempRetVal

    End Function

    Public Function VBDateToHPStr(ByRef Value As Date, ByRef HPLen As Integer) As String

        'NOTES:
        '   Called only from FormatRoutines.ParseGroup

        If Year(Value) = "1899" Then
            VBDateToHPStr = "0"
            Exit Function
        End If

        If HPLen = 8 Then
            VBDateToHPStr = VB6.Format(Value, "YYYYMMDD")
            Exit Function
        End If

        If HPLen = 6 Then
            VBDateToHPStr = VB6.Format(Value, "YYMMDD")
            Exit Function
        End If

    End Function

    Public Function VBDateToHPUnsignedNum(ByRef Value As Date) As String

        Dim tempRetVal As String
        Dim tempValue As Object
        Dim DigitsLeft As Integer
        Dim DigitsRight As Integer

        If Year(Value) = "1899" Then
            tempValue = "0"
            DigitsLeft = 8
            DigitsRight = 0
            ' "0" is a string, so it passes through VarToHPUnsignedNum unpadded and stays one
            ' character.
            tempRetVal = VarToHPUnsignedNum(tempValue, DigitsLeft, DigitsRight)
        Else
            tempValue = VB6.Format(Value, "YYYYMMDD")
            DigitsRight = 8
            DigitsLeft = 0
            tempRetVal = VarToHPUnsignedNum(tempValue, DigitsRight, DigitsLeft)
        End If
        VBDateToHPUnsignedNum = tempRetVal

    End Function

    Public Function VBStrToHPStr(ByRef VBStr As String, ByRef HPLen As Integer) As String

        'INPUTS: VBStr is any length VB string
        '        HPLen is the HP field length

        Dim decVBStrToHPStr As String

        'make the string desired length
        decVBStrToHPStr = Space(HPLen)
        'right-pad final data HP string
        Mid(decVBStrToHPStr, 1) = VBStr

        VBStrToHPStr = decVBStrToHPStr

    End Function

    Public Function VBTimeToCOMP(ByRef Value As Date) As String

        'NOTES:
        '   see FormatRoutines.ParseGroup

        Dim decVBTimeToCOMP As String
        Dim decFormattedValue As Object
        Dim DigitsLeft As Integer
        Dim DigitsRight As Integer

        'format the time variable into "HHMM" format
        decFormattedValue = VB6.Format(Value, "HHMM")

        DigitsLeft = 4
        DigitsRight = 0
        ' Four digits select the 2-byte branch of VarToCOMP; the largest HHMM value, 2359, fits a
        ' Short.
        decVBTimeToCOMP = VarToCOMP(decFormattedValue, DigitsLeft, DigitsRight)

        VBTimeToCOMP = decVBTimeToCOMP


    End Function

    Public Function VBTimeToHPUnsignedNum(ByRef Value As Date) As String

        'NOTES:
        '   see FormatRoutines.ParseGroup

        Dim decVBTimeToUnsignedNum As String
        Dim decFormattedValue As Object
        Dim DigitsLeft As Integer
        Dim DigitsRight As Integer

        'format the time variable into "HHMM" format
        decFormattedValue = VB6.Format(Value, "HHMM")

        DigitsLeft = 4
        DigitsRight = 0
        decVBTimeToUnsignedNum = VarToHPUnsignedNum(decFormattedValue, DigitsLeft, DigitsRight)

        VBTimeToHPUnsignedNum = decVBTimeToUnsignedNum

    End Function

    Private Function GetMappedDigitChar(ByRef Value As Object, ByRef DigitChar As String) As String

        'Strings that represents HP numeric, signed data that is not
        '   packed decimal must have a sign built into the last digit.
        'Essentially, the last digit is mapped to another character.
        'Positive numbers:  0 = { 1 = A  2 = B  3 = C  ..... 9 = I)
        'Negative numbers:  0 = } 1 = J  2 = K  3 = L ...... 9 = R)

        'NOTES:
        '   1.  Value should be strictly numeric.
        '   2.  DigitChar should only be one character!

        Select Case Math.Sign(Value) 'TELTANOR_VBSgnResult
            Case HPToIntelConv.TELTANOR_VBSgnResult.Positive, HPToIntelConv.TELTANOR_VBSgnResult.Zero
                Select Case DigitChar
                    Case "0" : Return "{"
                    Case "1" To "9" : Return Chr(Asc(DigitChar) + 16)
                End Select
            Case HPToIntelConv.TELTANOR_VBSgnResult.Negative
                Select Case DigitChar
                    Case "0" : Return "}"
                    Case "1" To "9" : Return Chr(Asc(DigitChar) + 25)
                End Select
        End Select

    End Function

    Private Function MapAndReplaceLastDigit(ByRef Value As Object, ByRef HPStr As String) As String

        'USAGE:
        '   Need to map one, and only one, position of HPStr for
        '   building expression on input parsing.
        '   --Written 10-Apr-2001

        MapAndReplaceLastDigit = HPStr
        ' HPStr must not be empty, because Mid with start 0 raises an error. If the mapped
        ' character is Nothing, the string is left unchanged.
        Mid(MapAndReplaceLastDigit, Len(HPStr), 1) = GetMappedDigitChar(Value, Mid(HPStr, Len(HPStr), 1))

    End Function

End Module
