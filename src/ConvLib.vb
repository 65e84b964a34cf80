' Provides a single COM-registered object whose public methods convert values between HP-encoded
' strings and .NET types such as Date, Decimal and Object, in both directions. Every method except
' one forwards its arguments unchanged to HPToIntelConv or IntelToHPConv and returns that result
' where there is one, so the real conversion logic lives in those helpers. All parameters are
' ByRef, so any change a helper makes to an argument reaches the caller's variable.
' HPUnsignedNumToVBTime is the only method that traps errors from its helper. The object keeps no
' state, so its methods can be called in any order.
Option Strict On
Option Explicit On 
Imports System.Runtime.InteropServices

''' <summary>
''' COM clients create this class by the ProgId string, so changing it breaks late-bound callers
''' that use the old name.
''' </summary>
<ProgId("ConvLib_NET.ConvLib")> Public Class ConvLib
	
	'***************************************************************************
	
	'    Program Doc...
	
	'        System: 6700
	
	'   Date of SCO: 04/01/98
	
	'***************************************************************************

#Region " DateTime Related Declarations "
	
	''' <summary>
	''' Runs only from New and has no body. The notes describe a convention: VB-side values are .NET
	''' Date values, and HP-side values are passed and returned here as strings.
	''' </summary>
	Private Sub Class_Initialize_Renamed() 'UPGRADE_NOTE: Class_Initialize was upgraded to Class_Initialize_Renamed.
		' Any Date/Time fields for the VB side variables are stored as a VB
		'   date/time.
		
		' Any Date/Time fields for the NONVB side variables are stored as a HP
		'   date/time.
		
	End Sub
	
	''' <summary>
	''' The result is typed Object so the helper can return whatever numeric type it chooses.
	''' DigitsLeft and DigitsRight describe the field layout and are passed straight through.
	''' </summary>
	Public Function COMP3ToVar(ByRef HPStr As String, ByRef DigitsLeft As Integer, ByRef DigitsRight As String) As Object
		
		COMP3ToVar = HPToIntelConv.COMP3ToVar(HPStr, DigitsLeft, DigitsRight)
	End Function
	
	Public Function COMPToVar(ByRef HPStr As String, ByRef DigitsRight As Integer) As Object
		
		COMPToVar = HPToIntelConv.COMPToVar(HPStr, DigitsRight)
	End Function
	
	Public Function COMPToVBDate(ByRef HPStr As String) As Date
		
		COMPToVBDate = HPToIntelConv.COMPToVBDate(HPStr)
	End Function
	
	Public Function COMPToVBTime(ByRef HPStr As String) As Date
		
		COMPToVBTime = HPToIntelConv.COMPToVBTime(HPStr)
	End Function
	
	Public Function HPSignedNumToVar(ByRef HPStr As String, ByRef DigitsRight As Integer) As Object
		
		HPSignedNumToVar = HPToIntelConv.HPSignedNumToVar(HPStr, DigitsRight)
	End Function
	
	Public Function HPStrToVBDate(ByRef HPStr As String) As Date
		
		HPStrToVBDate = HPToIntelConv.HPStrToVBDate(HPStr)
	End Function
	
	Public Function HPStrToVBStr(ByRef HPStr As String) As String
		
		HPStrToVBStr = HPToIntelConv.HPStrToVBStr(HPStr)
	End Function
	
	Public Function HPUnsignedNumToVar(ByRef HPStr As String, ByRef DigitsRight As Integer) As Object
		
		HPUnsignedNumToVar = HPToIntelConv.HPUnsignedNumToVar(HPStr, DigitsRight)
	End Function
	
	Public Function HPUnsignedNumToVBDate(ByRef HPStr As String) As Date
		
		HPUnsignedNumToVBDate = HPToIntelConv.HPUnsignedNumToVBDate(HPStr)
	End Function
	
	Public Function HPUnsignedNumToVBTime(ByRef HPStr As String) As Date
		
		'uses fractional day
		
		'To detect error on fractional day.
		On Error GoTo Handle_HPUnsignedNumToVBTime_Error
		
		' A runtime error inside the helper jumps to the handler below instead of reaching the
		' caller.
		HPUnsignedNumToVBTime = HPToIntelConv.HPUnsignedNumToVBTime(HPStr)
		
		Exit Function
		
Handle_HPUnsignedNumToVBTime_Error: 
		' On this path the function result was never assigned, so the caller gets the default Date
		' (midnight, 1 January of year 1). Because HPStr is ByRef, the caller's input string is
		' also replaced with "0000".
		HPStr = "0000"
		
	End Function
	
	Public Function PackBytes(ByRef HiNib As Byte, ByRef LoNib As Byte) As Byte
		
		PackBytes = IntelToHPConv.PackBytes(HiNib, LoNib)
	End Function
	
	''' <summary>
	''' Nibble, of type TELTANORConstants.HP_Nibble, tells the helper which half of Value to read.
	''' The same parameter works the same way in the three packed-char methods below.
	''' </summary>
	Public Function PackedByteToByte(ByRef Value As Byte, ByRef Nibble As TELTANORConstants.HP_Nibble) As Byte
		
		PackedByteToByte = HPToIntelConv.PackedByteToByte(Value, Nibble)
	End Function
	
	Public Function PackedByteToChar(ByRef Value As Byte, ByRef Nibble As TELTANORConstants.HP_Nibble) As String
		
		PackedByteToChar = HPToIntelConv.PackedByteToChar(Value, Nibble)
	End Function
	
	Public Function PackedCharToChar(ByRef Char_Renamed As String, ByRef Nibble As TELTANORConstants.HP_Nibble) As String
		
		PackedCharToChar = HPToIntelConv.PackedCharToChar(Char_Renamed, Nibble)
	End Function
	
	Public Function PackedStrCharToChar(ByRef S As String, ByRef CharIdx As Integer, ByRef Nibble As TELTANORConstants.HP_Nibble) As String
		
		PackedStrCharToChar = HPToIntelConv.PackedStrCharToChar(S, CharIdx, Nibble)
	End Function
	
	''' <summary>
	''' TruncateCur takes the decimal-place count as an argument. TruncateCur_2 and TruncateCur_4
	''' forward to their own helpers rather than to this one, so a change to TruncateCur does not
	''' affect them.
	''' </summary>
	Public Function TruncateCur(ByRef Value As Decimal, ByRef DecPlaces As Integer) As Decimal
		
		TruncateCur = IntelToHPConv.TruncateCur(Value, DecPlaces)
	End Function
	
	Public Function TruncateCur_2(ByRef Value As Decimal) As Decimal
		
		TruncateCur_2 = IntelToHPConv.TruncateCur_2(Value)
	End Function
	
	Public Function TruncateCur_4(ByRef Value As Decimal) As Decimal
		
		TruncateCur_4 = IntelToHPConv.TruncateCur_4(Value)
	End Function
	
	''' <summary>
	''' Returns nothing directly; the two halves come back only through the ByRef RtnHiNib and
	''' RtnLoNib arguments.
	''' </summary>
	Public Sub UnpackByte(ByRef Value As Byte, ByRef RtnHiNib As Byte, ByRef RtnLoNib As Byte)
		
		HPToIntelConv.UnpackByte(Value, RtnHiNib, RtnLoNib)
	End Sub
	
	''' <summary>
	''' Value is typed Object, so the caller may pass any type the helper accepts. DigitsLeft and
	''' DigitsRight describe the target field and are passed through unchanged, as in the three
	''' methods that follow.
	''' </summary>
	Public Function VarToCOMP(ByRef Value As Object, ByRef DigitsLeft As Integer, ByRef DigitsRight As Integer) As String
		
		VarToCOMP = IntelToHPConv.VarToCOMP(Value, DigitsLeft, DigitsRight)
	End Function
	
	Public Function VarToCOMP3(ByRef Value As Object, ByRef DigitsLeft As Integer, ByRef DigitsRight As Integer) As String
		
		VarToCOMP3 = IntelToHPConv.VarToCOMP3(Value, DigitsLeft, DigitsRight)
	End Function
	
	Public Function VarToHPSignedNum(ByRef Value As Object, ByRef DigitsLeft As Integer, ByRef DigitsRight As Integer) As String
		
		VarToHPSignedNum = IntelToHPConv.VarToHPSignedNum(Value, DigitsLeft, DigitsRight)
	End Function
	
	Public Function VarToHPUnsignedNum(ByRef Value As Object, ByRef DigitsLeft As Integer, ByRef DigitsRight As Integer) As String
		
		VarToHPUnsignedNum = IntelToHPConv.VarToHPUnsignedNum(Value, DigitsLeft, DigitsRight)
	End Function
	
	Public Function VBDateToHPUnsignedNum(ByRef Value As Date) As String
		
		VBDateToHPUnsignedNum = IntelToHPConv.VBDateToHPUnsignedNum(Value)
	End Function
	
	Public Function VBTimeToHPUnsignedNum(ByRef Value As Date) As String
		
		VBTimeToHPUnsignedNum = IntelToHPConv.VBTimeToHPUnsignedNum(Value)
	End Function
	
	
	Public Function VBDateToCOMP(ByRef Value As Date) As String
		
		VBDateToCOMP = IntelToHPConv.VBDateToCOMP(Value)
	End Function
	
	''' <summary>
	''' HPLen, here and in VBStrToHPStr, is handed to the helper, which decides how the result fits
	''' that length.
	''' </summary>
	Public Function VBDateToHPStr(ByRef Value As Date, ByRef HPLen As Integer) As String
		
		VBDateToHPStr = IntelToHPConv.VBDateToHPStr(Value, HPLen)
	End Function
	
	Public Function VBStrToHPStr(ByRef VBStr As String, ByRef HPLen As Integer) As String
		
		VBStrToHPStr = IntelToHPConv.VBStrToHPStr(VBStr, HPLen)
	End Function
	
	Public Function VBTimeToCOMP(ByRef Value As Date) As String
		
		VBTimeToCOMP = IntelToHPConv.VBTimeToCOMP(Value)
	End Function
#End Region 
	
	''' <summary>
	''' This constructor is the only caller of Class_Initialize_Renamed, so any start-up work added
	''' there runs once per instance.
	''' </summary>
	Public Sub New()
		MyBase.New()
		Class_Initialize_Renamed()
	End Sub
	
	Private Sub Class_Terminate_Renamed() 'UPGRADE_NOTE: Class_Terminate was upgraded to Class_Terminate_Renamed.
		
	End Sub
End Class
