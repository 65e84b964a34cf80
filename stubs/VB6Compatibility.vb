' Stand-in for Microsoft.VisualBasic.Compatibility.VB6, the VB6 compatibility library, which is
' not on this machine. It holds only Format and FixedLengthString, as src/ uses them.
Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support

        ''' <summary>
        ''' Formats as VB6's Format did. For a Date, y, d and h are read in either case and h is the
        ''' 24-hour clock; m or mm right after h or hh is minutes, else the month. So "YYYYMMDD"
        ''' gives "20240315" and "HHMM" gives "1430". Other values go to the runtime's Format.
        ''' </summary>
        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            If Not TypeOf Expression Is Date Then Return Strings.Format(Expression, Style)

            Dim NetStyle As New System.Text.StringBuilder
            Dim AfterHour As Boolean
            For Each Letter As Char In Style
                Select Case Char.ToLower(Letter)
                    Case "h"c
                        AfterHour = True
                        NetStyle.Append("H"c)
                    Case "m"c
                        NetStyle.Append(If(AfterHour, "m"c, "M"c))
                    Case "y"c, "d"c
                        AfterHour = False
                        NetStyle.Append(Char.ToLower(Letter))
                    Case Else
                        NetStyle.Append(Letter)
                End Select
            Next
            Return Strings.Format(Expression, NetStyle.ToString())
        End Function

    End Module

    ''' <summary>
    ''' Holds exactly the given number of characters, as VB6's String * n did: a longer value is
    ''' cut and a shorter one padded with spaces.
    ''' </summary>
    Public Class FixedLengthString
        Private ReadOnly mLength As Integer
        Private mValue As String

        Public Sub New(ByVal MaxChars As Integer)
            mLength = MaxChars
            Value = ""
        End Sub

        Public Property Value() As String
            Get
                Return mValue
            End Get
            Set(ByVal NewValue As String)
                mValue = Strings.Left(NewValue & Space(mLength), mLength)
            End Set
        End Property
    End Class

End Namespace
