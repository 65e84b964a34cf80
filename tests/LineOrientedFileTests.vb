Imports Xunit

''' <summary>
''' LineOrientedFile reads a text file line by line and tells its listener by events.
''' </summary>
Public Class LineOrientedFileTests
    Implements IDisposable

    Private WithEvents Reader As New LineOrientedFile
    Private ReadOnly Seen As New List(Of String)
    Private ReadOnly Path As String = IO.Path.GetTempFileName()
    ''' <summary>
    ''' Zero by default, which LinesRead never equals since counting starts at 1. Reading therefore
    ''' stops early only when a test sets it.
    ''' </summary>
    Private StopAtLine As Integer

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own temp file holding three
    ''' CRLF-ended lines.
    ''' </summary>
    Public Sub New()
        IO.File.WriteAllText(Path, "one" & vbCrLf & "two" & vbCrLf & "three" & vbCrLf)
        Reader.Filename = Path
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(Path)
    End Sub

    Private Sub Reader_ReadBegin() Handles Reader.ReadBegin
        Seen.Add("begin")
    End Sub

    Private Sub Reader_ReadLine() Handles Reader.ReadLine
        ' CurrentPos is the 1-based start of the line in the file. "one" plus CRLF is five
        ' characters, so "two" starts at 6 and "three" at 11.
        Seen.Add(Reader.LinesRead & " " & Reader.CurrentPos & " " & Reader.CurrentLine)
        ' Calling StopReadingFile inside the handler ends the read after this line, and ReadEnd
        ' then reports True.
        If Reader.LinesRead = StopAtLine Then Reader.StopReadingFile()
    End Sub

    Private Sub Reader_ReadEnd(ByRef StoppedBeforeEnd As Boolean) Handles Reader.ReadEnd
        Seen.Add("end " & StoppedBeforeEnd)
    End Sub

    <Fact>
    Public Sub ReadsEveryLine()
        Reader.StartReadingFile()
        Assert.Equal({"begin", "1 1 one", "2 6 two", "3 11 three", "end False"}, Seen)
    End Sub

    <Fact>
    Public Sub StopReadingFileEndsAfterThatLine()
        StopAtLine = 2
        Reader.StartReadingFile()
        Assert.Equal({"begin", "1 1 one", "2 6 two", "end True"}, Seen)
    End Sub

    <Fact>
    Public Sub MissingFileRaisesFileNotFound()
        Reader.Filename = Path & ".missing"
        Dim Number As Integer
        Try
            Reader.StartReadingFile()
        Catch
            Number = Err.Number
        End Try
        ' 53 is VB's file-not-found number, raised offset by vbObjectError, and no event fires,
        ' not even ReadBegin.
        Assert.Equal(vbObjectError + 53, Number)
        Assert.Empty(Seen)
    End Sub
End Class
