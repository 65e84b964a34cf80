''' <summary>
''' Builds a field string from hex bytes, as "04 D2", one byte a character as Chr(b) makes it.
''' </summary>
Friend Module Fields
    Friend Function Field(ByVal HexBytes As String) As String
        Field = ""
        For Each HexByte As String In Split(HexBytes)
            Field &= Chr(CInt("&H" & HexByte))
        Next
    End Function
End Module
