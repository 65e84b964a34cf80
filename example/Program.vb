''' <summary>
''' Reads the text file named on the command line, each line an HP signed display field and its
''' digits right (as "00012J 2"), and prints the value the library reads from the field and the
''' field it writes back from that value.
''' </summary>
Module Program

    Private Entry As Object
    Private WithEvents Reader As New LineOrientedFile

    Sub Main(ByVal Args() As String)
        Entry = CreateObject("Globals_Renamed_NET.Globals_Renamed")
        Reader.Filename = Args(0)
        Reader.StartReadingFile()
    End Sub

    Private Sub Reader_ReadLine() Handles Reader.ReadLine
        Dim Line As String = Reader.CurrentLine
        Dim Field As String = Left(Line, InStrRev(Line, " ") - 1)
        Dim DigitsRight As Integer = CInt(Mid(Line, InStrRev(Line, " ") + 1))
        Dim Value As Object = Entry.ConvLib.HPSignedNumToVar(Field, DigitsRight)

        Console.WriteLine(Line & " -> " & CStr(Value) & " -> " & _
            Entry.ConvLib.VarToHPSignedNum(Value, Len(Field) - DigitsRight, DigitsRight))
    End Sub

End Module
