'================================================================================
'Class:		LineOrientedFile
'
'Purpose:	This class is designed to provide a quick and easy interface
'			to the intrinsic VB file handling commands.  This class assumes
'			that the file being read is a text file in which each record is
'			a separate line within the file.

'================================================================================

<System.Runtime.InteropServices.ProgId("LineOrientedFile_NET.LineOrientedFile")> Public Class LineOrientedFile
	
	Private mFilename As String
    Private mCurrentPos As Integer
	Private mhFile As Short
	Private mLineBuffer As String
	Private mLinesRead As Integer
	Private mStoppedBeforeEnd As Boolean  'allow Client to terminate read early
	
	Private m_Reading As Boolean  'are we currently reading the file?
	
	'events
	Public Event ReadBegin()
	Public Event ReadEnd(ByRef StoppedBeforeEnd As Boolean)
	Public Event ReadLine()
	
	Private Sub Class_Terminate_Renamed()
		If IsFileOpen() = True Then  'was already open
			CloseFile()
		End If
		
		mLineBuffer = ""
	End Sub
	
	Public ReadOnly Property CurrentLine() As String
		Get
			CurrentLine = mLineBuffer
		End Get
	End Property
	
	Public Property CurrentPos() As Integer
		Get
			CurrentPos = mCurrentPos
		End Get
		Set(ByVal Value As Integer)
			' This only moves the file position; CurrentPos keeps its old value until the next
			' GetNextLine.
			Seek(mhFile, Value)
		End Set
	End Property
	
	Public ReadOnly Property EndOfFile() As Boolean
		Get
			EndOfFile = EOF(mhFile)
		End Get
	End Property
	
	Public Property Filename() As String
		Get
			Filename = mFilename
		End Get
		Set(ByVal Value As String)
			mFilename = Value
		End Set
	End Property
	
	Public ReadOnly Property LinesRead() As Integer
		Get
			LinesRead = mLinesRead
		End Get
	End Property
	
	Public Sub GetNextLine()
		mLinesRead = mLinesRead + 1
        ' The position is taken before LineInput, so CurrentPos is where the current line starts.
        mCurrentPos = Seek(mhFile) 'get the current seek position in the file
		mLineBuffer = LineInput(mhFile)
	End Sub
	
	Public Sub StartReadingFile()
		m_Reading = True
		OpenFile()
		If IsFileOpen() = True Then
			mLinesRead = 0
			mStoppedBeforeEnd = False
			' The file is closed also when a read or a listener raises an error.
			Try
			RaiseEvent ReadBegin()
			' A listener that calls StopReadingFile during ReadLine ends the loop after that line,
			' and the line still counts in LinesRead.
			Do While Not EOF(mhFile) And Not mStoppedBeforeEnd
				GetNextLine()
				RaiseEvent ReadLine()
			Loop 
			' This is True whenever StopReadingFile was called, even if that happened on the last
			' line.
			RaiseEvent ReadEnd(mStoppedBeforeEnd)
			Finally
			CloseFile()
			End Try
		End If
		m_Reading = False
	End Sub
	
	Public Sub StopReadingFile()
		mStoppedBeforeEnd = True
	End Sub
	
	#Region "Private Methods (All inherited from original FileUtil class)"
	
	Private Sub CloseFile()
		FileClose(mhFile)
		mhFile = 0
	End Sub
	
	Private Function IsFileOpen() As Boolean
		' Zero means no file is open.
		If mhFile Then IsFileOpen = True
	End Function
	
	Private Sub OpenFile()
		On Error GoTo ErrHandler
		
		mhFile = FreeFile()
		FileOpen(mhFile, mFilename, OpenMode.Input)
		Exit Sub
		
ErrHandler: 
		' The handle is cleared before raising, so IsFileOpen reports the file as closed.
		mhFile = 0
		RaiseError(Err.Number)
		Resume ExitSub
		
ExitSub: 
		Exit Sub
	End Sub
	
	Private Function GetErrorDesc(ByRef ErrCode As Integer) As String
		GetErrorDesc = ErrorToString(ErrCode)
	End Function
	
	Private Sub RaiseError(ByRef ErrCode As Integer)
        ' Adding vbObjectError keeps these numbers apart from runtime error numbers.
        Err.Raise(vbObjectError + ErrCode, TypeName(Me), GetErrorDesc(ErrCode))
    End Sub

    #End Region

End Class
