' Stand-in for TELTANORKernel, the maker's kernel COM library, which is not to be had here.
' It holds only the members that src/ uses: Globals with StrLib and NumLib, and GenLib.
Namespace TELTANORKernel

    Public Interface Globals
        ReadOnly Property StrLib() As StrLib
        ReadOnly Property NumLib() As NumLib
    End Interface

    Public Class GlobalsClass
        Implements Globals

        Private ReadOnly mStrLib As New StrLib
        Private ReadOnly mNumLib As New NumLib

        Public ReadOnly Property StrLib() As StrLib Implements Globals.StrLib
            Get
                Return mStrLib
            End Get
        End Property

        Public ReadOnly Property NumLib() As NumLib Implements Globals.NumLib
            Get
                Return mNumLib
            End Get
        End Property
    End Class

    Public Interface GenLib
    End Interface

    Public Class GenLibClass
        Implements GenLib
    End Class

    Public Class StrLib
        ''' <summary>
        ''' True for an empty string; callers pass Trim(...) to test for blank input.
        ''' </summary>
        Public Function IsEmpty(ByVal Value As String) As Boolean
            Return Len(Value) = 0
        End Function
    End Class

    Public Class NumLib
        Public Function IsEven(ByVal Value As Integer) As Boolean
            Return Value Mod 2 = 0
        End Function
    End Class

End Namespace
