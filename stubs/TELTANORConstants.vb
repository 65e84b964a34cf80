' Stand-in for TELTANORConstants, the maker's constants library, which is not to be had here.
' It holds only the enumerations and members that src/ uses.
Namespace TELTANORConstants

    Public Enum HP_Nibble
        Hi
        Lo
    End Enum

    Public Enum HP_DataType
        BinaryByte
        BinaryInteger
        BinaryLong
        BinaryReal
        BinaryDecimal
        [Date]
        VariantInteger
        VariantUnsignedNum
        VariantSignedNum
        VariantString
        teltanorHPTypeByte
        teltanorHPTypeDate_6
        teltanorHPTypeDate_7
        teltanorHPTypeDate_8
        teltanorHPTypeHiVal
        teltanorHPTypeNumCOMP
        teltanorHPTypeNumSigned
        teltanorHPTypeNumUnsigned
        teltanorHPTypeStr
        teltanorHPTypeTime_4
    End Enum

End Namespace
