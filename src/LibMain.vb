Module LibMain

    '===================================================================
    '   These take a reference to a routine in a class module and pass
    '   it through a wrapper in case you want to use it at a point in
    '   your client code where the class object is not visible.  For
    '   example, you are able to access ConvLib.TELTANORDateFromYrMoDyStr
    '   through the convlib object within your class; however, if you
    '   are in standard client code, you will not be able to access
    '   convlib without declaring it or instantiating a new object
    '   of that class.
    '-------------------------------------------------------------------
    '   The public object name in the wrapper is derived from the
    '   instancing property of the public class.  If the instancing
    '   property is something other than "1 - Private", then all you
    '   need to do to utilize the wrapper is declare a public object
    '   of type TELTANORSysLibs.LibMain.  The wrapper initializes itself so
    '   you don't have to.  If the instancing property is privacy, then
    '   you will have to initialize the wrappers yourself.  This is done
    '   by...
    '       <variable> = New ConvLib
    'Where variable is the name of your variable of type TELTANORSyslibs.LibMain.
    'I think you get the idea behind this wrapper method without any
    '   further details here.
    '   -- July 7, 2000

    Public fsStopInIDE As Boolean

    Private mConvLib As ConvLib
    Private mHPLib As HPLib

    ''' <summary>
    ''' Field strings hold one byte a character, as VB's Chr and Asc map them: Windows-1252, the
    ''' ANSI code page.
    ''' </summary>
    Friend ReadOnly FieldEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)

    ''' <summary>
    ''' ConvLib and HP return Nothing until Main has run.
    ''' </summary>
    Sub Main()

        'NOTES:
        '   As of the next building of this DLL, that is pending
        '   update of client code referencing the old classnames,
        '   the following will not be exposed to the public through
        '   wrappers.

        mConvLib = New ConvLib
        mHPLib = New HPLib

    End Sub

    Public ReadOnly Property ConvLib() As ConvLib
        Get
            ConvLib = mConvLib
        End Get
    End Property

    Public ReadOnly Property HP() As HPLib
        Get
            'NOTES:
            '   As of the next building of this DLL, that is pending
            '   update of client code referencing the old classnames,
            '   the following will not be exposed to the public through
            '   wrappers.

            HP = mHPLib
        End Get
    End Property

    ''' <summary>
    ''' Blank input gives FromOADate(0), whose year 1899 the IntelToHPConv date writers output as
    ''' zero. All-zero, invalid or wrong-length input gives FromOADate(1) instead.
    ''' </summary>
    Public Function DateFromYrMoDyStr(ByRef YMDStr As String) As Date

        ' Returns Visual Basic standard date format of 01 arguments are
        ' "CCYYMMDD", "YYMMDD"
        ' following conversions are done
        ' YY >= 50 assume CC = 19
        ' YY < 50 assume CC = 20

        Dim IntCent As Short

        On Error GoTo ErrorHandler

        With TELTANORKernelGlobals_definst.StrLib
            If .IsEmpty(Trim(YMDStr)) Then
                DateFromYrMoDyStr = Date.FromOADate(0)
                Exit Function
            End If
        End With

        If Len(YMDStr) = 8 Then
            If YMDStr = "00000000" Then
                DateFromYrMoDyStr = Date.FromOADate(1)

            Else
                ' DateSerial rolls over out-of-range parts, so month 13 becomes January of the
                ' next year rather than an error. Non-numeric parts raise an error and reach
                ' ErrorHandler.
                DateFromYrMoDyStr = DateSerial( _
                                        CShort(Mid(YMDStr, 1, 4)) _
                                        , CShort(Mid(YMDStr, 5, 2)) _
                                        , CShort(Mid(YMDStr, 7, 2)) _
                                        )

            End If

            Exit Function

        End If

        If Len(YMDStr) = 6 Then
            If YMDStr = "000000" Then
                DateFromYrMoDyStr = Date.FromOADate(1)
                Exit Function
            End If

            ' The century comes from the current year, not a fixed 19 or 20. In the 2000s, YY 49
            ' maps to 2049 and YY 50 to 1950.
            If Int(CDbl(Mid(YMDStr, 1, 2))) < 50 Then
                IntCent = CShort((Year(Now()) \ 100) * 100)
            Else
                IntCent = CShort((Year(Now()) \ 100 - 1) * 100)
            End If

            DateFromYrMoDyStr = DateSerial( _
                        IntCent + CShort(Mid(YMDStr, 1, 2)) _
                        , CShort(Mid(YMDStr, 3, 2)) _
                        , CShort(Mid(YMDStr, 5, 2)) _
                        )
            Exit Function

        End If

        DateFromYrMoDyStr = Date.FromOADate(1)
        Exit Function

ErrorHandler:
        DateFromYrMoDyStr = Date.FromOADate(1)
        Exit Function

    End Function

    ''' <summary>
    ''' &amp;HA7 gives &amp;HA.
    ''' </summary>
    Public Function HiNibble(ByRef Value As Byte) As Byte


        'NOTES:
        '   &H0F = 00001111
        '-- basic conversion using the &H0F mask... only one argument here!

        HiNibble = CByte((Value \ 16) And &HF)


    End Function

    ''' <summary>
    ''' &amp;HA7 gives &amp;H7.
    ''' </summary>
    Public Function LoNibble(ByRef Value As Byte) As Byte


        'NOTES:
        '   This is really Mod()-calculation.
        '   &H0F = 00001111
        '-- basic conversion using the &H0F mask... only one argument here!
        '   just do a logical AND for a Mod-calculation to be like
        '   the old visual basic...
        LoNibble = CByte(Value And &HF)


    End Function

    ''' <summary>
    ''' Blank input and non-numeric input (error 13) give FromOADate(0). Any other length or error
    ''' returns the default Date value, and other errors also show a message box.
    ''' </summary>
    Public Function TimeFromHHMMStr(ByRef TimeStr As String) As Date

        Dim timeTemp As Date
        On Error GoTo ErrorHandler

        With TELTANORKernelGlobals_definst.StrLib
            If .IsEmpty(Trim(TimeStr)) Then
                TimeFromHHMMStr = Date.FromOADate(0)
                Exit Function
            End If
        End With

        If Len(TimeStr) = 4 Then
            ' TimeSerial carries minutes over 59 into the hour instead of failing.
            timeTemp = TimeSerial(CShort(Mid(TimeStr, 1, 2)), CShort(Mid(TimeStr, 3, 2)), 0)
            TimeFromHHMMStr = timeTemp
        End If

ExitPoint:
        Exit Function

ErrorHandler:
        If Err.Number = 13 Then
            TimeFromHHMMStr = Date.FromOADate(0)
        Else
            MsgBox("Error converting TimeStr to date in TimeFromHHMMStr", MsgBoxStyle.OkOnly, Err.Description)
            Resume ExitPoint
        End If

    End Function


End Module
