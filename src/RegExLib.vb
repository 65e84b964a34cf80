Imports Microsoft.VisualBasic.Compatibility

''' <summary>
''' All match state lives in module fields, so each RegExpr call replaces the results of the
''' previous one, and two calls cannot be interleaved.
''' </summary>
Friend Module RegExLib

    '::::::::::::::::::
    'This module contains a function to find regular expressions in Text. The
    'regular expression syntax is very similar to VBScript regular expressions.
    ':::::::::::::::::

    '::::::::::::::::
    ' * Regular Expressions in Visual Basic *
    '

    '
    ': function RegExpr() returns TRUE if it found a
    '   match for a given regular expression in Text
    '
    '   (based on PERL regular expressions)
    ':::::::::::::::::
    '
    'Allowed in regular expression:
    '.              any character except newline
    'x*             x, any number of times
    'x+             the same as xx*
    'x?             an optional x
    'x{min, max}    x, at least min times, no more than max times. If Max is
    '               omitted, x may appear any number of times.

    'x*? x+? x?? x{min, max}?
    '               are non-greedy versions of the above regular expressions.
    ':::
    '\X             \ followed by any of [.|()[]+*?{}\] matches this character
    ':::
    '\n             newline
    '\t             horizontal tab
    '\c (X)         control character, e.g. \c (G) embeds Ctrl+G char
    ' \0 up to \037 character specified by its octal value
    '\xH up to \xHH character specified by its hexadecimal value
    ':::
    '\w             [a-zA-Z0-9_] or any accented characters, ? to ÿ
    '\W             any character except those included in \w
    '\d             any digit (the same as [0-9])
    '\D             any character that is not a digit
    '\s             \f\n\r\t and the space character
    '\S             any character except \s
    '^              beginning of Text (or line, in multiline mode)
    '$              end of Text (or line, in multiline mode)
    '\b             word boundary
    '\B             not \b
    '\A             beginning of Text (not affected by multiline mode)
    '\Z             end of Text (not affected by multiline mode)
    '\E             end of text section where special characters including \
    '               are ignored ("\Q" is required at the start of this section).
    ':::
    '(x|y|z)        either x, y or z
    ':::
    '\N             where N is any number from 1 to 9. When used before the matching
    '               has been completed, it matches a previous sub-expression;
    '               otherwise, it represents the text that was matched by the
    '               previously enclosed sub-expression [e.g. (.*)\1].
    '
    'For NO SAVED MATCHES and EXTENDED regular expressions, the RegExpr syntax
    'differs from the Emacs and Perl 5.004 implementations.
    '
    '------------------------
    '(?:x)          x but no sub-expression match is saved
    '(?=x)          x but no match is consumed (zero-width positive look-ahead
    '               assertion; x follows regexpr)
    '(?!x)          x but no match is consumed (zero-width negative look-ahead
    '               assertion; x does not follow regexpr)

    'The following table is similar to that found in the Emacs lisp manual.
    'A similar table is in the manual page for Perl.
    ':::::::::::::::
    '\:  for a character following it, comes literally
    '\   followed by a letter p, where p is one of w, W, s, S, d, D, (, {, ), }, n, |, A,
    '    Z, b, B, e, Q or a digit from 1 to 9, p has a special meaning
    ':::
    '[p, q, r, s]   denotes the corresponding character class, the type of
    '               character p is one of \w, \W, \s, \S, \d, \D, -
    ':::
    '[cx-cy]        denotes a character range from cx to cy
    ':::
    '(cp)           where cp is a component parse that may be a simple character
    '               or regular expression surrounded by \( and \) does not affect
    '               the preceding regular expression; it remembers how part(s) of
    '               the string text match the regular expression, offering a
    '               "back-reference" to refer to a previously matched component
    '               via \1, \2, ..., \7, \8, \9, used within the Search Expression
    '               only.
    ':::
    '\X             X is a character having ASCII code in the range 0 to 31,

    '---------------
    'Function RegExpr takes three parameters:
    '
    ': ";Text"    is a string any part of which may be matched by a regular
    '             expression
    ':::
    ': ";RegularExpression" is a string as described in the section above
    '                        Regex syntax
    ':::
    ': Flags specifies the behaviour of regular expression. It can be a
    '       member of the ERegExprFlags or the sum of those members, e.g.
    '       reCaseSensitive + reSingleLine
    '
    '---------------------------------------------------------------------------
    '** Accessing Regular Expression matches:
    '':::
    'Call RegExpr to obtain the result; if True, use function RegExprResult to
    'obtain any particular match or function RegExprIndex to obtain the starting
    'index of the match and its length.
    'You may alternatively use function RegExprSubst to obtain a modified
    'version of an input string, substituting any matches with
    'the SubstituteString provided.
    '---------------------------------------------------------------------------
    '
    'Enumerations defining the method to be used with regular expression
    Public Enum ERegExprFlags
        ''' <summary>
        ''' reCaseSensitive is zero, so it only means the case-insensitive bit is absent. Flags are
        ''' tested bit by bit and may be added together.
        ''' </summary>
        reCaseSensitive = 0
        reCaseInsensitive = 1
        reSingleline = 2
        reMultiline = 4
    End Enum

    Private MatchResult As Boolean

    'Enumerations defining ways to obtain the result
    Public Enum ERegExprResultType
        ''' <summary>
        ''' Values run from -3 to 31: reMatch is -3, rePreMatch -2, rePostMatch -1, reMatches 0, and
        ''' reMatch01 to reMatch31 are 1 to 31.
        ''' </summary>
        reMatch = -3
        rePreMatch
        rePostMatch
        reMatches
        reMatch01
        reMatch02
        reMatch03
        reMatch04
        reMatch05
        reMatch06
        reMatch07
        reMatch08
        reMatch09
        reMatch10
        reMatch11
        reMatch12
        reMatch13
        reMatch14
        reMatch15
        reMatch16
        reMatch17
        reMatch18
        reMatch19
        reMatch20
        reMatch21
        reMatch22
        reMatch23
        reMatch24
        reMatch25
        reMatch26
        reMatch27
        reMatch28
        reMatch29
        reMatch30
        reMatch31
    End Enum

    '
    'Enumerations defining possible run errors
    Public Enum ERegExprError
        RegExprError_InvalidRange = 20050
        RegExprError_NoMatch = 20051
        RegExprError_InvalidRegExpr = 20052
        RegExprError_InvalidParameter = 20053
        RegExprError_InternalError = 20054
    End Enum

    'Define one Match
    Private Structure TMatch
        ''' <summary>
        ''' StartIndex and EndIndex are one-based, inclusive positions in OriginalText. A nonzero
        ''' StartLevel means the group has been opened, and Matched is set only when its closing
        ''' marker is reached.
        ''' </summary>
        Dim Matched As Boolean
        Dim StartIndex As Integer
        Dim EndIndex As Integer
        Dim StartLevel As Short
        Dim EndLevel As Short
    End Structure
    ''' <summary>
    ''' Indexed by group number, with bounds 0 to 31 because reMatch31 is 31. Group code never
    ''' writes element 0.
    ''' </summary>
    Private Match(RegExLib.ERegExprResultType.reMatch31) As TMatch
    Private MatchStart As Integer
    Private MatchEnd As Integer
    '--------------------------------------------------------------------

    Private OriginalText As String
    Private Const NewLine As String = vbCrLf ' The newline string.
    Private MatchStore() As TMatch
    Private Const MAX_ITERATIONS As Short = 1000
    ''' <summary>
    ''' 31 is the highest group number that fits the marker range Chr(1) to Chr(31) and the result
    ''' enumeration.
    ''' </summary>
    Private Const MAX_MATCHES As Short = 31
    '--------------------------------------------------------------------
    Private EmptyMatch As TMatch

    '
    ':
    'INDEX:: 0=>matched, 1=>start index, 2=>end index
    ':::
    Private Matches As Short 'How many matches so far
    Private Level As Short
    Private FlagsInUse As ERegExprFlags
    Public Function RegExpr(ByVal Text As String, ByVal RegularExpression As String, Optional ByVal Flags As ERegExprFlags = ERegExprFlags.reCaseSensitive) As Boolean
        ' Errors raised anywhere during matching, including from DoRegExpr and ProcessParentheses,
        ' land here. A message box is shown and MatchResult is returned, which is False for any
        ' error, as it is cleared first.
        On Error GoTo err
        MatchResult = False
        If (Flags And RegExLib.ERegExprFlags.reSingleline) <> 0 And (Flags And ERegExprFlags.reMultiline) <> 0 Then
            RaiseError("Cannot specify both reSingleLine and reMultiline at the same time.", ERegExprError.RegExprError_InvalidParameter, "RegExpr")
            Exit Function
        End If
        MatchStart = 0
        MatchEnd = 0
        ' Group numbering in ProcessParentheses counts up from Matches, so Matches has to be zero
        ' before the pattern is processed.
        RemoveMatches(-1)
        ' Level is reset because an error leaves DoRegExpr without decrementing it.
        Level = 0
        FlagsInUse = Flags

        'Save the given Text in private variable to be used later
        OriginalText = Text

        'Expand escape characters into ASCII values
        RegularExpression = ExpandEscapes(RegularExpression)
        ' This must run after ExpandEscapes, because escaping raw control characters first is what
        ' keeps the markers inserted here apart from pattern text. It also numbers the groups from
        ' Matches, which RemoveMatches has set to zero.
        RegularExpression = ProcessParentheses(RegularExpression, "")

        'Scan the text left to right trying to match the expression
        MatchResult = RegExpr2(Text, RegularExpression)
exit_proc:
        RegExpr = MatchResult
        Exit Function
err:
        'An Internal Error Has Occurred.
        MsgBox("Error #" & Err.Number & "" & Err.Description, vbCritical)
        Resume exit_proc
    End Function

    Public Function RegExprResult(Optional ByVal ResultType As ERegExprResultType = ERegExprResultType.reMatch) As Object
        Dim Length, CIdx As Integer
        ' If matching was successful...
        '
        On Error GoTo err
        If MatchResult Then
            ' RegExprIndex handles its own errors: it shows a message and leaves CIdx at 0, and
            ' this function then returns Nothing.
            RegExprIndex(ResultType, CIdx, Length)
            ' An unmatched group and a group count of zero both leave CIdx at 0, so Nothing is
            ' returned rather than an empty string or 0.
            If CIdx > 0 Then
                Select Case ResultType
                    Case ERegExprResultType.reMatches
                        RegExprResult = Matches
                    Case Else
                        ' This reads from OriginalText, which RegExprSubst rewrites. After a
                        ' substitution, results therefore come from the modified text at the
                        ' shifted positions.
                        RegExprResult = Mid(OriginalText, CIdx, Length)
                End Select
            End If
        Else ' Matching was unsuccessful.
            RaiseError("No match on last call to RegExpr, or RegExpr not called at all", _
                ERegExprError.RegExprError_NoMatch, "RegExprResult")
        End If
exit_proc:
        Exit Function
err:
        'An Internal Error Has Occurred.
        MsgBox("Error #" & Err.Number & "" & Err.Description, vbCritical)
        Resume exit_proc
    End Function

    Public Sub RegExprIndex(ByVal ResultType As ERegExprResultType, ByRef StartIndex As Integer, ByRef Length As Integer)
        ' If matching was successful...
        '
        On Error GoTo err
        If MatchResult Then
            ' For text "xaby" matched at positions 2 to 3, rePreMatch gives (1, 1), reMatch gives
            ' (2, 2) and rePostMatch gives (4, 1).
            Select Case ResultType
                Case ERegExprResultType.rePreMatch
                    StartIndex = 1
                    Length = MatchStart - 1
                Case ERegExprResultType.reMatch
                    StartIndex = MatchStart
                    Length = MatchEnd - MatchStart + 1
                Case ERegExprResultType.rePostMatch
                    StartIndex = MatchEnd + 1
                    Length = Len(OriginalText) - MatchEnd
                Case ERegExprResultType.reMatches
                    ' Both outputs carry the group count.
                    StartIndex = Matches
                    Length = Matches
                ' The numeric value of reMatch01 to reMatch31 is the group number and the index
                ' into Match. Only numbers up to the group count of the last pattern are accepted.
                Case ERegExprResultType.reMatch01 To Matches
                    If Match(ResultType).Matched Then
                        StartIndex = Match(ResultType).StartIndex
                        Length = Match(ResultType).EndIndex - StartIndex + 1
                    Else
                        StartIndex = 0
                        Length = 0
                    End If
                Case Matches + 1 To ERegExprResultType.reMatch31
                    RaiseError("No match stored for regular sub-expression #" & ResultType, _
                        ERegExprError.RegExprError_InvalidParameter, "RegExprIndex")
                Case Else
                    RaiseError("Invalid value, parameter ResultType = " & ResultType, _
                        ERegExprError.RegExprError_InvalidParameter, "RegExprIndex")
            End Select
        Else 'Matching was unsuccessful.
            RaiseError("No match on last call to RegExpr, or RegExpr not called at all", _
                ERegExprError.RegExprError_NoMatch, "RegExprIndex")
        End If
exit_proc:
        Exit Sub
err:
        'An Internal Error Has Occurred.
        MsgBox("Error #" & Err.Number & "" & Err.Description, vbCritical)
        Resume exit_proc
    End Sub

    Function RegExprSubst(ByVal SubstituteString As String, Optional ByVal SubExpressionNr As ERegExprResultType = ERegExprResultType.reMatch) As String
        'Substitute the given SubstituteString for whatever was matched by the given subexpression
        Dim SubExprIndex As Integer, SubExprLenth, L1 As Integer
        Dim Index As Byte
        '
        'Find location of subexpression in current (possibly modified)
        'OriginalText string
        RegExprIndex(SubExpressionNr, SubExprIndex, SubExprLenth)
        'Did we find it?
        If SubExprIndex = 0 Then
            GoTo exit_proc
        End If
        'Length of the substitution string
        L1 = Len(SubstituteString)
        'Shift the indexes to make space for substitution
        MoveMatch(MatchStart, MatchEnd, MatchResult, SubExprIndex, SubExprLenth, L1)
        For Index = 1 To Matches Step 1
            MoveMatch(Match(Index).StartIndex, Match(Index).EndIndex, Match(Index).Matched, SubExprIndex, _
                SubExprLenth, L1)
        Next Index

        'Replace the subexpression with the substitution string
        OriginalText = Left(OriginalText, SubExprIndex - 1) & SubstituteString & Mid(OriginalText, SubExprIndex + SubExprLenth)
        RegExprSubst = OriginalText
exit_proc:
        Exit Function
    End Function

    '
    '--------------------------------------------
    'All the remaining procedures in this module are private
    '--------------------------------------------
    '
    Private Sub CheckForMatchEnd(ByVal TextAfter As String, ByRef ExprAfter As String, ByVal Level As Short)
        'Edit the Matches array with the end of the match, if ExprAfter
        'is a closing bracket, there is a start of the match
        'stored at that index of the Matches array and there is no
        'end of the match stored
        'Remove a leading "]" of "(ExprAfter", if one was found
        '
        Dim MatchNr As Short
        Dim LoopExit As Boolean
        '
        Do While LoopExit = False
            MatchNr = GetMatchNr(ExprAfter)
            If MatchNr = 0 Then
                LoopExit = True
            ElseIf Match(MatchNr).StartLevel > 0 Then
                Match(MatchNr).EndLevel = Level
                Match(MatchNr).Matched = True
                ' One-based position of the last consumed character. For example, "abcd" with "cd"
                ' left gives 2.
                Match(MatchNr).EndIndex = Len(OriginalText) - Len(TextAfter)
                ExprAfter = Mid(ExprAfter, 2)
            Else
                LoopExit = True
            End If
        Loop
    End Sub
    '
    '--------------------------------------------
    '
    Private Function MatchAtom(ByRef Text As String, ByVal Atom As String) As Boolean
        '
        'Match the first character of "Text" with the first character of "Atom".
        'If "Atom" is a regular expression, one atom "Atom" may contain more
        'than one character but as an atom it is 1 character or matches 1 character.
        'Also, "\"+character of "Atom" is 1 character!
        '
        'If match succeded then "length of atom"+1 characters will be
        'deleted from the beginning of "Text" and function will return TRUE.
        'If match failed "Text" won't be changed and function will return FALSE.
        '
        Dim CurrentChar, Tmp As String
        Dim RegExprChar As Short
        Dim MatchNr As Byte
        Dim Result As Boolean
        '
        CurrentChar = Left(Text, 1)
        Select Case Atom
            Case Chr(1) To Chr(31) 'Match a matched expression.
                Result = True
                RegExprChar = 0
            Case "^"
                ' IsStartOfText compares with the whole input, so "^" and "\A" match only at
                ' position 1 of the text, not at the start of each attempt made by RegExpr2.
                If IsStartOfText(Text) Then
                    Result = True
                    RegExprChar = 0
                Else 'Not at the start of the entire match string; ^ can still match if
                    'reMultiline and if just after a newline.
                    If (FlagsInUse And ERegExprFlags.reMultiline) <> 0 Then
                        ' In multiline mode "^" also matches where the two characters before the
                        ' position are the CrLf pair.
                        If GetPreviousTextChar(Text, Len(NewLine)) = NewLine Then
                            Result = True
                            RegExprChar = 0
                        End If
                    End If
                End If
            Case "$"
                'Test if characters after $ match
                'test if current char is end of string
                RegExprChar = 0
                If CurrentChar = "" Then 'End of Text
                    Result = True
                ElseIf (FlagsInUse And ERegExprFlags.reMultiline) <> 0 Then 'end of one line
                    If Left(Text, Len(NewLine)) = NewLine Then Result = True
                Else
                    If Text = NewLine Then Result = True
                End If
            Case "." 'Match any character; newline only if reSingleline.
                If (FlagsInUse And ERegExprFlags.reSingleline) <> 0 Then
                    Result = CurrentChar <> ""
                ElseIf Left(Text, Len(NewLine)) <> NewLine And CurrentChar <> "" Then
                    If GetPreviousTextChar(Text) = vbCr Then
                        Result = CurrentChar <> vbLf
                    Else
                        Result = True
                    End If
                End If
                RegExprChar = 1
            Case Else
                If Left(Atom, 1) = "\" Then
                    Select Case Mid(Atom, 2, 1)
                        Case "1" To "9"
                            ' Only one digit is read, so back-references run from \1 to \9.
                            MatchNr = Val(Mid(Atom, 2, 1))
                            If MatchNr <= Matches Then
                                If Match(MatchNr).Matched Then
                                    ' The group's text is compared with the same number of
                                    ' characters ahead, and that many are consumed. An unmatched
                                    ' group fails without raising.
                                    If (FlagsInUse And ERegExprFlags.reCaseInsensitive) <> 0 Then
                                        Tmp = LCase(GetMatchText(MatchNr))
                                        Result = (Tmp = LCase(Left(Text, Len(Tmp))))
                                    Else
                                        Tmp = GetMatchText(MatchNr)
                                        Result = (Tmp = Left(Text, Len(Tmp)))
                                    End If
                                    'length of matched subexpr
                                    RegExprChar = Len(Tmp)
                                End If
                            Else
                                RaiseError("Not so many sub-expressions in this regular expression" & Left(Atom, 2), _
                                    ERegExprError.RegExprError_InvalidRegExpr, "MatchAtom")
                            End If
                        Case "A"
                            If IsStartOfText(Text) Then
                                Result = True
                                RegExprChar = 0
                            End If
                        Case "Z"
                            If CurrentChar = "" Then 'End of Text
                                Result = True
                            ElseIf Text = NewLine Then 'end of one line
                                Result = True
                            End If
                            RegExprChar = 0
                        Case "n" 'VB newline characters == chr (13) & chr (10)
                            If Left(Text, Len(NewLine)) = NewLine Then
                                Result = True
                                RegExprChar = Len(NewLine)
                            End If
                        Case "b"
                            'Condition for \b would be \A or \W on one side
                            'of the current pos and \w on the other side of it
                            If MatchSquareBrackets(CurrentChar, ExpandEscapes("\w")) Then
                                If IsStartOfText(Text) Then
                                    Result = True
                                Else
                                    If MatchSquareBrackets(GetPreviousTextChar(Text), _
                                        ExpandEscapes("\W")) Then Result = True
                                End If
                            Else
                                If MatchSquareBrackets(GetPreviousTextChar(Text), _
                                    ExpandEscapes("\w")) Then Result = True
                            End If
                            RegExprChar = 0
                        Case "B"
                            RegExprChar = 0
                            ' "\b" consumes nothing, so passing Text through does not change it.
                            Result = Not MatchAtom(Text, "\b")
                        Case Else
                            If (FlagsInUse And ERegExprFlags.reCaseInsensitive) <> 0 Then
                                Result = (LCase(CurrentChar) = LCase(Mid(Atom, 2, 1)))
                            Else
                                Result = (CurrentChar = Mid(Atom, 2, 1))
                            End If
                            RegExprChar = 1
                    End Select
                Else
                    If (FlagsInUse And ERegExprFlags.reCaseInsensitive) <> 0 Then
                        Result = (LCase(CurrentChar) = LCase(Atom))
                    Else
                        Result = (CurrentChar = Atom)
                    End If
                    RegExprChar = 1 'This char is 1 character
                End If
        End Select
        MatchAtom = Result
        ' Exactly RegExprChar characters are removed. Zero-width atoms leave Text as it is, and a
        ' failed match never changes it.
        If Result Then Text = Mid(Text, RegExprChar + 1) 'Delete matched text
    End Function
    '
    ':::::::::::::::::::::::::::::::::::::::::::
    'DoRegExpr () expects [Text] to begin at a point immediately following where
    'the most recent match ended. It moves along [Text] until it either finds
    'the regular expression [Expression] or runs out of text.

    'Stopping the processing as soon as possible is very important if the string
    'did not match. If it does not, the next invocation of DoRegExpr() will have a
    'chance to match. The overall time spent in DoRegExpr () has to be reasonable
    'as it is called repeatedly from RegExpr2 ().

    'The loop will only be executed once, unless a disjunction ("|") was found
    'within Expression, in which case the "while" loop will try to match the right
    'expression and the Match array will be restored to the state before processing
    'the right expression if unsuccessful.
    ':::::::::::::::::::::::::::::::::::::::::::

    Private Function DoRegExpr(ByRef Text As String, ByVal Expression As String) As Boolean

        Dim RegExprChar, CurrentChar, OneRegExpr As String
        Dim RightPart As String
        Dim QuantifierKey As String
        Dim ThisMatch As String
        Dim MoreAvailable As Boolean
        Dim CharCount, Count1, Count2 As Short
        Dim ThisText As String
        Dim NoQuestionMark As Boolean
        Dim IsNegated As Boolean
        Dim Backup() As TMatch

        ' An empty expression matches without consuming anything, and every rewritten chain ends
        ' here.
        If Expression = "" Then Return (True)

        Level = Level + 1
        ' Level is the current recursion depth and grows with every element matched and every
        ' quantifier step. A long run matched by a repeated atom can therefore pass MAX_ITERATIONS
        ' and raise. The raise leaves without decrementing Level, and RegExpr resets it on the
        ' next call.
        If Level > MAX_ITERATIONS Then
            RaiseError("Maximum number of iterations exceeded. Possibly an infinite loop.", ERegExprError.RegExprError_InvalidRegExpr, "DoRegExpr")
            GoTo exit_proc
        End If
        ' DivideOr cuts Expression down to the text before the first top-level "|" and puts the
        ' rest in RightPart. The left alternative is therefore always tried first, and "a|b|c" is
        ' tried as "a", then as "b|c".
        If DivideOr(Expression, RightPart) Then
            ThisText = Text
            If DoRegExpr(ThisText, Expression) Then
                Text = ThisText
                DoRegExpr = True
            Else
                ThisText = Text
                If DoRegExpr(ThisText, RightPart) Then
                    Text = ThisText
                    DoRegExpr = True
                End If
            End If
        Else

            ' Group positions are copied before this element is tried so that a failed branch can
            ' restore them below. Matches does not change once ProcessParentheses has run, so the
            ' copy always covers every group.
            If Matches <> 0 Then
                ReDim Backup(Matches)
                For Count1 = 1 To Matches Step 1
                    Backup(Count1) = Match(Count1)
                Next Count1
            End If

            ' RightPart starts as the whole expression, and GetNextRegExpr takes one element and
            ' its quantifier off the front.
            RightPart = Expression
            'The length of the next regex expression is determined only depending
            'on the starting regex (e.g: {} brackets content is not parsed).
            'This behavior means that the following quantifiers (*+?) can refer
            'to the whole group of regex expression.
            OneRegExpr = GetNextRegExpr(RightPart, CurrentChar)

            '{min, max} quantifier
            If CurrentChar Like "{*}" Or CurrentChar Like "{*}[?]" Then
                QuantifierKey = "{"
            Else
                QuantifierKey = CurrentChar
            End If
            Select Case QuantifierKey
                '
                'Match as many of OneRegExpr as possible.
                '
                Case "*"
                    ThisText = Text
                    ' The greedy star is rewritten rather than looped. "a*b" is tried as "aa*b"
                    ' (one more repetition) and, only if that fails, as "b". Each repetition nests
                    ' another call, which counts toward MAX_ITERATIONS.
                    If DoRegExpr(ThisText, OneRegExpr & OneRegExpr & "*" & RightPart) Then
                        DoRegExpr = True
                        Text = ThisText
                    Else
                        ThisText = Text
                        If DoRegExpr(ThisText, RightPart) Then
                            Text = ThisText
                            DoRegExpr = True
                        End If
                    End If
                    '
                    'Match as few of OneRegExpr as possible.
                    '
                Case "*?"
                    ThisText = Text
                    ' The lazy form tries the rest first and only then one more repetition.
                    If DoRegExpr(ThisText, RightPart) Then
                        DoRegExpr = True
                        Text = ThisText
                    Else
                        ThisText = Text
                        If DoRegExpr(ThisText, OneRegExpr & OneRegExpr & "*?" & RightPart) Then
                            DoRegExpr = True
                            Text = ThisText
                        End If
                    End If
                    '
                    'Match as many of OneRegExpr as possible.
                    '
                Case "+", "+?"
                    ThisText = Text
                    'Try greedy match.
                    If DoRegExpr(ThisText, OneRegExpr & OneRegExpr & "*" & Mid(CurrentChar, 2) & RightPart) Then
                        Text = ThisText
                        DoRegExpr = True
                    End If
                    'Note there is no else in this case, unlike the case of "?"& "??".
                    '
                    'Match zero or one occurence of OneRegExpr, minimal match.
                    '
                Case "??"
                    ThisText = Text
                    If DoRegExpr(ThisText, RightPart) Then
                        DoRegExpr = True
                        Text = ThisText
                    Else
                        ThisText = Text
                        If DoRegExpr(ThisText, OneRegExpr & RightPart) Then
                            DoRegExpr = True
                            Text = ThisText
                        End If
                    End If
                Case "?"
                    ThisText = Text
                    If DoRegExpr(ThisText, OneRegExpr & RightPart) Then
                        DoRegExpr = True
                        Text = ThisText
                    Else
                        ThisText = Text
                        If DoRegExpr(ThisText, RightPart) Then
                            DoRegExpr = True
                            Text = ThisText
                        End If
                    End If
                    '
                    '{min, max} quantifier
                    '
                Case "{"
                    ' A trailing "?" selects the lazy form of the brace quantifier.
                    If Right(CurrentChar, 1) = "?" Then
                        CurrentChar = Left(CurrentChar, Len(CurrentChar) - 1)
                        NoQuestionMark = False
                    Else
                        NoQuestionMark = True
                    End If
                    If CurrentChar Like "{*,}" Then 'the {min, } case
                        ThisText = Mid(CurrentChar, 2, Len(CurrentChar) - 2)
                        CharCount = Val(ThisText)
                        If CharCount < 0 Then
                            RaiseError("Count is less than zero in regular expression " & CurrentChar, _
                                ERegExprError.RegExprError_InvalidRange, "DoRegExpr")
                        Else
                            RegExprChar = ""
                            ' "a{2,}" becomes "aaa*", or "aaa*?" when lazy.
                            For Count1 = 1 To CharCount
                                RegExprChar = RegExprChar & OneRegExpr
                            Next Count1
                            If NoQuestionMark Then
                                RegExprChar = RegExprChar & OneRegExpr & "*"
                            Else
                                RegExprChar = RegExprChar & OneRegExpr & "*?"
                            End If
                            ThisText = Text
                            If DoRegExpr(ThisText, RegExprChar & RightPart) Then
                                DoRegExpr = True
                                Text = ThisText
                            End If
                        End If
                    ElseIf CurrentChar Like "{*,*}" Then 'the {min, max} case
                        ThisText = Mid(CurrentChar, 2, Len(CurrentChar) - 2)
                        ' "{2,5}" yields CharCount 2 and Count2 5. The repetition itself is built
                        ' further down.
                        CharCount = Val(NextString(ThisText, ","))
                        Count2 = Val(ThisText)
                        If CharCount > Count2 Then
                            RaiseError("Upper limit is less than lower limit in regular expression " & _
                                CurrentChar, ERegExprError.RegExprError_InvalidRange, "DoRegExpr")
                        ElseIf CharCount < 0 Or Count2 < 0 Then
                            RaiseError("Upper or lower limit is less than zero in regular expression " & _
                                CurrentChar, ERegExprError.RegExprError_InvalidRange, "DoRegExpr")
                        End If
                    ElseIf CurrentChar Like "{*}" Then 'the {count} case
                        ThisText = Mid(CurrentChar, 2, Len(CurrentChar) - 2)
                        CharCount = Val(ThisText)
                        Count2 = CharCount
                        If CharCount < 0 Then
                            RaiseError("Count is less than zero in regular expression " & CurrentChar, _
                                ERegExprError.RegExprError_InvalidRange, "DoRegExpr")
                        End If
                    Else
                        RaiseError("Syntax error in regular expression " & CurrentChar & _
                            ". Expected{Lower_limit, Upper_limit}", ERegExprError.RegExprError_InvalidRange, "DoRegExpr")
                    End If

                    ' The expansion is built and tried only for a positive upper count.
                    If Err.Number = 0 And Count2 > 0 Then
                        If Not NoQuestionMark Then
                            ThisText = "??"
                        Else
                            ThisText = "?"
                        End If
                        RegExprChar = ""
                        ' Each optional repetition is wrapped around the previous ones. For
                        ' example, "a{1,3}" becomes "a(a(a)?)?", and its lazy form becomes
                        ' "a(a(a)??)??". These parentheses carry no markers, so they capture
                        ' nothing.
                        For Count1 = CharCount + 1 To Count2 Step 1
                            RegExprChar = "(" & OneRegExpr & RegExprChar & ")" & ThisText
                        Next Count1
                        For Count1 = 1 To CharCount Step 1
                            RegExprChar = OneRegExpr & RegExprChar
                        Next Count1
                        ThisText = Text
                        If DoRegExpr(ThisText, RegExprChar & RightPart) Then
                            DoRegExpr = True
                            Text = ThisText
                        End If
                    End If
                    '
                    'No repetition control characters.
                    '
                Case ""
                    ' (?...) Extended regex syntax and embedded modifiers.
                    If OneRegExpr Like "([?]=*)" Or OneRegExpr Like "([?]!*)" Then
                        IsNegated = OneRegExpr Like "([?]!*)"
                        '
                        '(?=x)y Match x but do not consume. Match y if x matched.
                        '
                        OneRegExpr = Mid(OneRegExpr, 4, Len(OneRegExpr) - 4)
                        ThisText = Text
                        ' The look-ahead runs on a copy and its remaining text is dropped, so it
                        ' consumes nothing. Groups recorded inside it are kept.
                        MoreAvailable = DoRegExpr(ThisText, OneRegExpr)
                        If IsNegated Then 'Negative look-ahead assertion.
                            MoreAvailable = Not MoreAvailable
                        End If
                        If MoreAvailable Then
                            ThisText = Text
                            If DoRegExpr(ThisText, RightPart) Then
                                DoRegExpr = True
                                Text = ThisText
                            End If
                        End If
                    ElseIf OneRegExpr Like "(*)" Then
                        '
                        '(x)y   Match x, match y.
                        '
                        '   if match('x')
                        'STRING(y) = STRING(x)
                        '       if matches('y')
                        '           match('y')
                        '       return(TRUE)
                        '   else return(FALSE)
                        '
                        'We know (x)y consumes everything if it succeeds,
                        'so the first match determines
                        'that it is the last through.
                        '
                        OneRegExpr = Mid(OneRegExpr, 2, Len(OneRegExpr) - 2)
                        ThisMatch = Left(OneRegExpr, 1)
                        RegExprChar = Right(OneRegExpr, 1)
                        ' Only a group whose first and last characters are both markers saves its
                        ' match. Parentheses made by the {min,max} expansion or by (?:...) do not.
                        If GetMatchNr(ThisMatch) > 0 And GetMatchNr(RegExprChar) > 0 Then
                            OneRegExpr = Mid(OneRegExpr, 2, Len(OneRegExpr) - 2)
                        Else
                            ThisMatch = ""
                            RegExprChar = ""
                        End If
                        ' Each alternative is wrapped with the group's markers and followed by the
                        ' rest of the expression, so the alternative that lets everything after it
                        ' match is the one recorded. The last alternative, which holds no
                        ' top-level "|", is tried after the loop.
                        Do While DivideOr(OneRegExpr, CurrentChar)
                            ThisText = Text
                            If DoRegExpr(ThisText, ThisMatch & OneRegExpr & RegExprChar & RightPart) Then
                                DoRegExpr = True
                                Text = ThisText
                                MoreAvailable = True
                                Exit Do
                            End If
                            OneRegExpr = CurrentChar
                        Loop
                        If Not MoreAvailable Then
                            ThisText = Text
                            If DoRegExpr(ThisText, ThisMatch & OneRegExpr & RegExprChar & RightPart) _
                            Then
                                Text = ThisText
                                DoRegExpr = True
                            End If
                        End If
                    Else
                        '
                        'Just match an atom. Then call RegExpr for the rest ...
                        '
                        Select Case True
                            Case Left(OneRegExpr, 1) = "[" And Right(OneRegExpr, 1) = "]"
                                ' At this point MatchSquareBrackets has already removed the
                                ' matched character, or the CrLf pair, from Text.
                                If MatchSquareBrackets(Text, OneRegExpr) Then
                                    ThisText = Text
                                    MoreAvailable = True
                                End If
                            ' A lone marker opens its group the first time it is met and closes it
                            ' the second time, and neither consumes text. When CheckForMatchStart
                            ' opens the group it strips the code, so CheckForMatchEnd then sees an
                            ' empty string and does nothing.
                            Case OneRegExpr >= Chr(1) And OneRegExpr <= Chr(31) And Len(OneRegExpr) = 1
                                CheckForMatchStart(Text, OneRegExpr, Level)
                                CheckForMatchEnd(Text, OneRegExpr, Level) 'ExprBefore will be set to ""
                                ThisText = Text
                                MoreAvailable = True
                            Case Else
                                ThisText = Text
                                If MatchAtom(ThisText, OneRegExpr) Then MoreAvailable = True
                        End Select
                        'note that ThisText is modified by MatchAtom
                        If MoreAvailable Then 'AND RegExpr ...
                            If DoRegExpr(ThisText, RightPart) Then
                                DoRegExpr = True
                                Text = ThisText 'Only here we change the text
                            End If
                        End If
                    End If
                Case Else
                    RaiseError("Internal error in function RegEx.DoRegExpr(""" & Text & """, """ & Expression & _
                        """)", ERegExprError.RegExprError_InternalError, "DoRegExpr")
            End Select

            ' A failed branch must not leave partly set group positions behind for the branch
            ' tried next.
            If Not DoRegExpr And Matches > 0 Then
                'Restore the match array to the state it was when this procedure was last
                'called with because we are about to return FALSE
                RestoreMatches(Backup)
            End If
        End If

        Level = Level - 1
exit_proc:
        Exit Function
    End Function
    '
    '--------------------------------------------
    '
    Private Function NextString(ByRef Text As String, ByVal Between As String) As String
        'Return a part of "Text" until a Between string occurs,
        'then delete the part returned from Text
        '
        Dim BetweenPos As Short
        '
        BetweenPos = InStr(Text, Between)
        If BetweenPos <> 0 Then
            ' For example, "2,5" with separator "," returns "2" and leaves "5". Without the
            ' separator the whole text is returned and Text is emptied.
            NextString = Left(Text, BetweenPos - 1)
            Text = Mid(Text, BetweenPos + Len(Between))
        Else
            NextString = Text
            Text = ""
        End If
    End Function

    '
    '--------------------------------------------
    '
    Private Function IsQuantifier(ByVal Expression As String) As Boolean
        Dim Ch As String

        Ch = Left(Expression, 1)
        If Ch = "*" Or Ch = "+" Or Ch = "?" Then
            IsQuantifier = True
        ElseIf Ch = "{" Then
            ' "{" counts as a quantifier only when a closing "}" follows; otherwise it is an
            ' ordinary character. Expression is a ByVal copy here, so this check consumes nothing.
            If GetBraces(Expression) <> "" Then IsQuantifier = True
        Else
            IsQuantifier = False
        End If
    End Function
    '
    '--------------------------------------------
    '
    Private Function GetNextRegExpr(ByRef Expression As String, ByRef Quantifier As String) As String
        'Gets the next regular expression and its quantifier from [Expression]
        '
        Dim NextChar As New VB6.FixedLengthString(1)

        NextChar.Value = Left(Expression, 1)
        Select Case NextChar.Value
            Case "\"
                ' An escape is one element of two characters, for example "\." or a "\" followed
                ' by a control character.
                GetNextRegExpr = Left(Expression, 2)
                Expression = Mid(Expression, 3)
            Case "("
                GetNextRegExpr = GetParentheses(Expression)
            Case "["
                GetNextRegExpr = GetSquareBrackets(Expression)
            Case Else
                GetNextRegExpr = NextChar.Value
                Expression = Mid(Expression, 2)
        End Select
        '
        'Get the quantifier
        '
        If IsQuantifier(Expression) Then
            Quantifier = GetQuantifier(Expression)
            ' A second quantifier right after the first, such as "a**", raises. "*?" is read as
            ' one quantifier.
            If IsQuantifier(Expression) Then
                RaiseError("Nested +?*{} in regular expression.", _
                    ERegExprError.RegExprError_InvalidRegExpr, "GetNextRegExpr")
            End If
        Else
            Quantifier = ""
        End If
    End Function
    '
    '------------------------------------------
    '
    Private Function MatchSquareBrackets(ByRef Text As String, ByVal Expression As String)
        '
        'MatchSquareBrackets () checks that there is a string within the brackets which matches
        'the current character.
        '
        Dim Index As Short
        Dim CurrentChar, EndChar As String
        Dim Match, IsNegated As Boolean
        Dim Char1 As New VB6.FixedLengthString(1)
        ' Char2 holds two characters so that a "\n" entry, expanded to the CrLf pair, can be
        ' compared with the next two characters of Text.
        Dim Char2 As New VB6.FixedLengthString(2)
        Dim MatchLength As Byte

        MatchLength = 1
        'Remove the outer [] from [Expression]
        Expression = Mid(Expression, 2, Len(Expression) - 2)

        'Process inverted spans
        If Left(Expression, 1) = "^" Then
            IsNegated = True
            Expression = Mid(Expression, 2)
        End If

        'Need to watch for exhausting Text body - i.e. if current char is null.
        'This avoids the need to mangle Text with an extra chr(0).
        If Text = "" Then Return (False)

        'Save some time and do it once instead of many times
        If (FlagsInUse And ERegExprFlags.reCaseInsensitive) <> 0 Then
            Char1.Value = LCase(Left(Text, 1))
            Char2.Value = LCase(Left(Text, 2))
        Else
            Char1.Value = Left(Text, 1)
            Char2.Value = Left(Text, 2)
        End If
        '
        'Go through Expression looking for a match
        '
        Do While Index < Len(Expression)
            Index = Index + 1
            CurrentChar = Mid(Expression, Index, 1)
            ' Inside the class, "\n" stands for the CrLf pair and any other escaped character is
            ' taken literally, for example "\]".
            If CurrentChar = "\" And Index < Len(Expression) Then
                Index = Index + 1
                CurrentChar = Mid(Expression, Index, 1)
                If LCase(CurrentChar) = "n" Then
                    CurrentChar = NewLine
                End If
            End If
            If (FlagsInUse And ERegExprFlags.reCaseInsensitive) <> 0 Then CurrentChar = LCase(CurrentChar)

            'Check for range
            If Mid(Expression, Index + 1, 1) = "-" And Len(Expression) >= Index + 2 Then
                EndChar = Mid(Expression, Index + 2, 1)
                'Check for backslash quote
                If EndChar = "\" And Index + 2 < Len(Expression) Then
                    Index = Index + 1
                    EndChar = Mid(Expression, Index + 2, 1)
                    If LCase(EndChar) = "n" Then EndChar = NewLine
                End If

                'Ranges only work for single chars.
                If Len(CurrentChar) > 1 Or Len(EndChar) > 1 Then
                    RaiseError("Range start or end longer than 1 character[" & _
                        GetPrintableRegExpr(Expression) & "]", ERegExprError.RegExprError_InvalidRange, "MatchSquareBrackets")
                Else
                    'Lower-case the range end as well for case insensitivity.
                    If (FlagsInUse And ERegExprFlags.reCaseInsensitive) <> 0 Then EndChar = LCase(EndChar)

                    'A range given backwards is an error.
                    If CurrentChar <= EndChar Then
                        If Char1.Value >= CurrentChar And Char1.Value <= EndChar Then
                            Match = True
                            Exit Do
                        End If
                    Else
                        RaiseError("Invalid range in regular expression [" & Expression & _
                            "]", ERegExprError.RegExprError_InvalidRange, "MatchSquareBrackets")
                    End If
                    'Jump past the end of range
                    Index = Index + 2
                End If

            Else 'Plain character, no range
                Select Case Len(CurrentChar)
                    Case 1
                        If CurrentChar = Char1.Value Then
                            Match = True
                            Exit Do 'Got a match
                        End If
                    Case 2
                        If CurrentChar = Char2.Value Then
                            Match = True
                            MatchLength = 2 'Two-char match.
                            Exit Do
                        End If
                    Case Else
                        RaiseError("Internal errorChar1 too long (" & Len(CurrentChar), _
                            ERegExprError.RegExprError_InternalError, "MatchSquareBrackets")
                End Select
            End If
        Loop

        'Invert the IsNot switch to indicate matches characters not within square
        'bracketing
        If IsNegated Then Match = Not Match
        MatchSquareBrackets = Match

        'Remove the chars that matched in Text.
        If Match Then Text = Mid(Text, MatchLength + 1)
    End Function
    '
    '------------------------------------------
    '
    Private Function ExpandEscapes(ByVal Text As String) As String
        'Returns a regular expression with escape characters replaced with
        'the actual ASCII values in order to match special characters like
        ' \n, \x064, etc
        '
        Dim TmpHex As String
        Dim NewText As String
        Dim Index As Short
        Dim ControlCharCode As Short
        Dim StartSquareBracket, IsInQuote As Boolean
        Dim MessageStyle As Object
        Dim Range As String

        While Index < Len(Text)
            'extract the next char
            Index = Index + 1
            If Not IsInQuote Then
                Select Case Mid(Text, Index, 1)
                    '
                    '1)handle non-printable characters (asci 0-31)
                    '
                    Case Chr(0) To Chr(31)
                        NewText = NewText & "\" & Mid(Text, Index, 1)
                    Case "\"
                        Range = ""
                        Select Case Mid(Text, Index + 1, 1)
                            Case "" '---------------------------------metacharacters:
                                NewText = NewText & "\"
                            Case "w" '\w [a-zA-Z0-9]
                                Range = "a-zA-Z0-9_?ÿ"
                            Case "W" ' \W [^a-zA-Z0-9]
                                Range = "^a-zA-Z0-9_?ÿ"
                            Case "t" ' \t tab
                                NewText = NewText & "\" & vbTab
                                Index = Index + 1
                            Case "c" ' \c controll character eg \c (G for Ctrl+G)
                                '64 = Asc ('@'). 31 = Asc ('Z') - 64.
                                ' asci (\c(x)) = asci (x) - 64.
                                If Len(Text) >= Index + 2 Then
                                    ' The letter is read directly after "c". For example, "\cG"
                                    ' gives 71 - 64 = 7.
                                    ControlCharCode = Asc(UCase(Mid(Text, Index + 2, 1))) - 64
                                    'Allow any control code through that we can supply standard,
                                    'well-recognised and allowed for names.
                                    If ControlCharCode < 0 Or ControlCharCode > 31 Then
                                        MsgBox("Invalid control character in regular expression: " & Text, _
                                            MessageStyle, "ExpandEspaces")
                                    Else
                                        NewText = NewText & "\" & Chr(ControlCharCode)
                                        Index = Index + 2
                                    End If
                                Else
                                    MsgBox("Control character missing in regular expression: " & Text, _
                                        MessageStyle, "ExpandEspaces")
                                End If
                            Case "d" ' \d [0-9]
                                Range = "0-9"
                            Case "D" ' \D [^0-9]
                                Range = "^0-9"
                            Case "s" ' \s [ \n\f\r\t]
                                Range = " \n" & vbTab & vbCr & vbLf
                            Case "S" ' \S [^ \n\f\r\t]
                                Range = "^ \n" & vbTab & vbCr & vbLf
                            Case "f"
                                NewText = NewText & "\" & vbFormFeed
                                Index = Index + 1
                            Case "r"
                                NewText = NewText & "\" & vbCr
                                Index = Index + 1
                            Case "a"
                                NewText = NewText & "\" & Chr(7)
                                Index = Index + 1
                            Case "e"
                                NewText = NewText & "\" & Chr(27)
                                Index = Index + 1
                            Case "Q" 'quotes - wholesale suspension of special characters.
                                IsInQuote = True
                                Index = Index + 1
                            Case "b" 'word boundary
                                ' Inside a class "\b" means a backspace; outside a class it is the
                                ' word boundary.
                                If StartSquareBracket Then
                                    NewText = NewText & "\" & vbBack 'return a backspace
                                Else
                                    NewText = NewText & "\b"
                                End If
                                Index = Index + 1
                            Case "0" 'character specified by an octal value [up to 3 characters]
                                ' TmpHex takes "&O" and the digits after "\0", as "&h" in the
                                ' hexadecimal case, so Val reads them as octal.
                                If Mid(Text, Index, 5) Like "\0[0-7][0-7][0-7]" Then
                                    TmpHex = "&O" & Mid(Text, Index + 2, 3)
                                    If Val(TmpHex) > &HFFS Then
                                        TmpHex = "&O" & Mid(Text, Index + 2, 3)
                                    End If
                                ElseIf Mid(Text, Index, 4) Like "\0[0-7][0-7]" Then
                                    TmpHex = "&O" & Mid(Text, Index + 2, 2)
                                ElseIf Mid(Text, Index, 3) Like "\0[0-7]" Then
                                    TmpHex = "&O" & Mid(Text, Index + 2, 1)
                                Else
                                    TmpHex = "&0"
                                End If
                                If Val(TmpHex) < 0 Or Val(TmpHex) > 255 Then
                                    MsgBox("Invalid octal value in regular expression \0" & Mid(TmpHex, 3), _
                                        MessageStyle, "ExpandEspaces")
                                Else
                                    NewText = NewText & GetRegExprChar(CByte(Val(TmpHex)))
                                    Index = Index + Len(TmpHex) - 1
                                End If
                            Case "x" 'character specified by a hexadecimal value
                                ' One or two hex digits are read. For example, "\x41" becomes "A",
                                ' and Index moves to the "1" so the loop continues after it.
                                If Mid(Text, Index + 2, 1) Like "[0-9A-Fa-f]" Then
                                    If Mid(Text, Index + 2, 2) Like "[0-9A-Fa-f][0-9A-Fa-f]" Then
                                        TmpHex = Mid(Text, Index + 2, 2)
                                    Else
                                        TmpHex = Mid(Text, Index + 2, 1)
                                    End If
                                    TmpHex = "&h" & TmpHex
                                    NewText = NewText & GetRegExprChar(CByte(Val(TmpHex)))
                                    Index = Index + Len(TmpHex) - 1
                                Else
                                    NewText = NewText & "x"
                                    Index = Index + 1
                                End If
                            Case Else
                                ' Any other escape keeps its backslash so later stages treat the
                                ' character literally. For example, "\." stays "\.".
                                NewText = NewText & Mid(Text, Index, 2)
                                Index = Index + 1
                        End Select
                        ' Inside brackets the range joins the enclosing class unwrapped; outside
                        ' brackets it becomes a class of its own.
                        If Range <> "" Then
                            If StartSquareBracket Then
                                NewText = NewText & Range
                            Else
                                NewText = NewText & "[" & Range & "]"
                            End If
                            Index = Index + 1
                        End If
                    ' StartSquareBracket tracks whether the scan is inside a class. An escaped "["
                    ' or "]" goes through the "\" case and does not change it.
                    Case "[" 'a possible Square Bracket has beend found
                        StartSquareBracket = True
                        NewText = NewText & Mid(Text, Index, 1)
                    Case "]" 'a possible Square Bracket has beend found
                        StartSquareBracket = False
                        NewText = NewText & Mid(Text, Index, 1)
                    Case Else
                        NewText = NewText & Mid(Text, Index, 1)
                End Select
            Else
                ' Inside \Q...\E only letters, digits and characters 128 to 255 stay bare and
                ' everything else is escaped. A "\" not followed by "E" becomes "\\", and "\E"
                ' ends the section without output.
                Select Case Mid(Text, Index, 1)
                    Case "0" To "9", "A" To "Z", "a" To "z", _
                            Chr(128) To Chr(255)
                        NewText = NewText & Mid(Text, Index, 1)
                    Case "\"
                        If Mid(Text, Index, 2) = "\E" Then
                            IsInQuote = False
                            Index = Index + 1
                        Else
                            NewText = NewText & "\\"
                        End If
                    Case Else
                        NewText = NewText & "\" & Mid(Text, Index, 1)
                End Select
            End If
        End While
        ExpandEscapes = NewText
    End Function
    '
    '------------------------------------------
    '
    Private Function DivideOr(ByRef Part1 As String, ByRef Part2 As String) As Boolean
        'DivideOr() checks for an unescaped disjunction (|) at the top level of
        'Expression. If found, Part1 and Part2 are set to each side of the disjunction.
        'This is used by DoRegExpr () to implement disjunction.
        '
        Dim CurrentChar, TmpText As String
        Dim Count1 As Short
        Dim SaveText As String
        '
        SaveText = Part1

        If InStr(SaveText, "|") <> 0 Then
            For Count1 = 1 To Len(SaveText) Step 1
                CurrentChar = Mid(SaveText, Count1, 1)
                ' Groups and classes are skipped whole so that only a top-level "|" splits the
                ' expression. An escaped character is skipped as well.
                If CurrentChar = "(" Then
                    TmpText = Mid(SaveText, Count1)
                    TmpText = GetParentheses(TmpText)
                    ' Count1 lands on the closing character, and Next moves past it.
                    Count1 = Count1 + Len(TmpText) - 1
                ElseIf CurrentChar = "[" Then
                    TmpText = Mid(SaveText, Count1)
                    TmpText = GetSquareBrackets(TmpText)
                    Count1 = Count1 + Len(TmpText) - 1
                ElseIf CurrentChar = "\" Then
                    Count1 = Count1 + 1
                ElseIf CurrentChar = "|" Then
                    Part1 = Left(SaveText, Count1 - 1)
                    Part2 = Mid(SaveText, Count1 + 1)
                    DivideOr = True
                    Exit Function
                End If
            Next Count1
        Else
            DivideOr = False
        End If
    End Function
    '
    '------------------------------------------
    '
    Private Function GetParentheses(ByRef Expression As String) As String
        'Get a parenthesis subexpression
        'GetParentheses() matches the outermost set of parentheses according to their
        'nesting and any escape characters. It is very similar to GetSquareBrackets().
        'For example, if Expression begins with "(([(\)])\))", everything up to the
        '10th character is returned (as the 2nd left parenthesis is matched by the 1st
        'right parenthesis).
        '
        Dim CurrentChar As String
        Dim Count1 As Short
        Dim InSquareBrackets As Boolean
        Dim ParenLevel As Short
        '
        If Left(Expression, 1) = "(" Then
            For Count1 = 1 To Len(Expression)
                CurrentChar = Mid(Expression, Count1, 1)
                ' Parentheses inside a class and escaped characters do not count toward nesting.
                ' Returns "" when the parentheses do not balance.
                If CurrentChar = "[" Then
                    InSquareBrackets = True
                ElseIf CurrentChar = "]" Then
                    InSquareBrackets = False
                ElseIf CurrentChar = "\" Then
                    Count1 = Count1 + 1
                ElseIf CurrentChar = "(" Then
                    If Not InSquareBrackets Then ParenLevel = ParenLevel + 1
                ElseIf CurrentChar = ")" Then
                    If Not InSquareBrackets Then ParenLevel = ParenLevel - 1
                End If
                If ParenLevel = 0 Then
                    GetParentheses = Mid(Expression, 1, Count1)
                    Expression = Mid(Expression, Count1 + 1)
                    Exit For
                End If
            Next Count1
        End If
    End Function
    '
    '------------------------------------------
    '
    Private Function GetSquareBrackets(ByRef Expression As String) As String
        'GetSquareBrackets () matches the next set of square brackets that
        'GetNextRegExpr () hit. This is used when square brackets are not part of
        'a larger expression, and GetNextRegExpr () wanted to confirm the presence of
        'a character rather than a closure.
        '
        Dim CurrentChar As String
        Dim OkayEndBracket As Short
        Dim Count1 As Short
        '
        If Left(Expression, 1) = "[" Then
            If Mid(Expression, 2, 1) = "^" Then
                ' A "]" directly after "[" or "[^" is a member, not the end, so "[]a]" is one
                ' class. Returns "" when no closing bracket follows.
                OkayEndBracket = 4
            Else
                OkayEndBracket = 3
            End If
            For Count1 = 2 To Len(Expression)
                CurrentChar = Mid(Expression, Count1, 1)
                If CurrentChar = "]" Then
                    If Count1 >= OkayEndBracket Then
                        GetSquareBrackets = Left(Expression, Count1)
                        Expression = Mid(Expression, Count1 + 1)
                        Exit For
                    End If
                ElseIf CurrentChar = "\" Then
                    Count1 = Count1 + 1
                End If
            Next Count1
        End If
    End Function
    '
    '------------------------------------------
    '
    Private Sub RaiseError(ByVal ErrorMsg As String, ByVal ErrorCode As Short, ByVal FunctionName As String)
        ' The source is the assembly name plus ".RegExpr", and the number is one of the
        ' ERegExprError values.
        Err.Raise(ErrorCode, My.Application.Info.AssemblyName & ".RegExpr", "Error in RegExpr." & _
            FunctionName & ": " & ErrorMsg)
    End Sub

    Private Function RegExpr2(ByVal Text As String, ByVal Expression As String) As Boolean
        'RegExpr2 () finds the first match of [Expression] within [Text]
        '
        'If RegExpr2() returns FALSE, MatchResult is undefined.
        'The value MatchResult is True when RegExpr2() returns True.

        Dim Count1 As Short
        Dim ThisText As String

        ' Start positions run up to Len(Text) + 1, so a pattern that can match empty text still
        ' matches at the very end. The first start position that matches wins.
        For Count1 = 1 To Len(Text) + 1
            ThisText = Mid(Text, Count1)
            If DoRegExpr(ThisText, Expression) Then
                MatchStart = Count1
                ' One-based index of the last matched character. For example, text "xaby" with
                ' pattern "ab" gives MatchStart 2 and MatchEnd 3. An empty match gives MatchEnd =
                ' MatchStart - 1.
                MatchEnd = Len(OriginalText) - Len(ThisText)
                RegExpr2 = True
                Exit For
            End If
        Next Count1
    End Function
    '
    '--------------------------------------------
    '
    Private Sub RemoveMatches(ByVal OverLevel As Short)
        'Removes any Match structures that were added because we are about
        'to return
        '
        Dim MaxLoop As Short
        Dim MatchCount As Short

        ' CreateMatch increments Matches before it raises, so Matches can be MAX_MATCHES + 1 after
        ' that error. The cap keeps the loop inside Match.
        If Matches > UBound(Match) Then
            MaxLoop = UBound(Match)
        Else
            MaxLoop = Matches
        End If
        For MatchCount = MaxLoop To 1 Step -1
            Match(MatchCount) = EmptyMatch
        Next MatchCount
        Matches = 0
    End Sub
    '
    '--------------------------------------------
    '
    Private Function ProcessParentheses(ByVal Expr As String, ByVal UntilExpr As String, _
        Optional ByVal NoSavedMatches As Boolean = False) As String
        '
        'ProcessParentheses () returns "sub-expression" (and saves matches if told to do so)
        'until the end of Expr is reached or the next sub-expression has the same
        'value as [UntilExpr]. This is the "sub-expression" in the C Regexp sense of
        ' (), not in the RegExpr sense of GetNextRegExpr()
        '
        Dim RegExpr, CurrentChar As String
        Dim Quantifier As String
        Dim Expression As String
        Dim OKMatch As Boolean
        ' Processing stops once Expr is no longer than UntilExpr; with "" it runs to the end.
        Do While Len(Expr) > Len(UntilExpr)
            Select Case Left(Expr, 1)
                Case "("
                    ' GetParentheses removes the group from Expr. A "(?#...)" group is then
                    ' dropped, because nothing is appended for it.
                    RegExpr = GetParentheses(Expr)
                    '
                    'Non-saving and extended syntax checks.
                    '
                    If RegExpr Like "([?][#]*)" Then
                        '(?#...) comment, ignored.
                    ElseIf RegExpr Like "([!?]*)" Or _
                        RegExpr Like "([?]:*)" Or _
                        RegExpr Like "([?]=*)" Or _
                        RegExpr Like "([?]!*)" Or _
                        RegExpr Like "()" Then 'Empty parentheses.
                        'DoRegExpr() does not check for legal extended RegExprs, except
                        'that this syntax is illegal.
                        If RegExpr Like "([?]:*)" Then
                            Quantifier = ""
                            ' "(?:ab)" becomes "(ab)" with no markers, so it groups but saves
                            ' nothing.
                            RegExpr = Mid(RegExpr, 4, Len(RegExpr) - 4)
                            CurrentChar = ""
                            OKMatch = True
                        ElseIf RegExpr Like "([?]=*)" Or RegExpr Like "([?]!*)" Then
                            ' "?=" or "?!" is kept before the body so that DoRegExpr can recognise
                            ' the look-ahead.
                            Quantifier = Mid(RegExpr, 2, 2)
                            RegExpr = Mid(RegExpr, 4, Len(RegExpr) - 4)
                            CurrentChar = ""
                            OKMatch = True
                        Else
                            Quantifier = ""
                            RegExpr = Mid(RegExpr, 2, Len(RegExpr) - 2)
                            If Not NoSavedMatches Then
                                CreateMatch()
                                'Saving is really just setting this flag to be cleared
                                '.. it's the next call that does the actual saving.
                                CurrentChar = GetMatchCode(Matches)
                            End If
                            OKMatch = False
                        End If
                        'Note that if NoSavedMatches, we ignore such an expression, but
                        'we move along the outer string as we always do.
                        'If not NoSavedMatches, we have the same default behavior of a
                        'sub-expression as befor RegularExpr 1.x usage: it is by default
                        'saved.
                        RegExpr = ProcessParentheses(RegExpr, "")
                        Expression = Expression & "(" & Quantifier & CurrentChar & RegExpr & CurrentChar & ")"
                    ElseIf RegExpr Like "([?]*)" Then 'Unrecognized extended syntax.
                        MsgBox("Invalid extended regular expression syntax" & RegExpr, ERegExprError.RegExprError_InvalidRegExpr, "ProcessParentheses")
                    Else
                        'No closing ")", error.
                        RaiseError("Invalid regular expressionA closing ) expected" & _
                            GetPrintableRegExpr(Expression & RegExpr & Expr), ERegExprError.RegExprError_InvalidRegExpr, "ProcessParentheses")
                        Expression = Expression & RegExpr
                    End If
                Case "\"
                    ' Escapes are copied as two characters so that an escaped "(" or "[" is not
                    ' taken as a group or class.
                    Expression = Expression & Left(Expr, 2)
                    Expr = Mid(Expr, 3)
                Case "["
                    RegExpr = GetSquareBrackets(Expr)

                    If RegExpr <> "" Then
                        Expression = Expression & RegExpr
                    Else
                        'No closing ], an error.
                        RaiseError("Invalid regular expressionA closing ] expected.", ERegExprError.RegExprError_InvalidRegExpr, "ProcessParentheses")
                    End If
                Case Else
                    Expression = Expression & Left(Expr, 1)
                    Expr = Mid(Expr, 2)
            End Select
        Loop

        ProcessParentheses = Expression
    End Function
    '
    '--------------------------------------------
    '
    Private Sub CreateMatch()
        '
        Matches = Matches + 1
        If Matches > MAX_MATCHES Then
            RaiseError("Too many subexpressions in regular expression (max " & MAX_MATCHES & ").", _
                ERegExprError.RegExprError_InvalidRegExpr, "CreateMatch")
        End If

    End Sub
    '
    '--------------------------------------------
    '
    Private Sub CheckForMatchStart(ByVal Text As String, ByRef ExprBefore As String, ByVal Level As Short)
        '
        'Set the start index [StartIndex] of this match to the location of the current
        'match (i.e. the rest of Expression that is left)
        'Remove the leading match code from ExprBefore if one was found.
        '
        Dim MatchNr As Short
        '
        MatchNr = GetMatchNr(ExprBefore)
        If MatchNr <> 0 Then 'Take care of all matches with index numbers over #1
            ' A group that has already matched is reopened, so in a repeated group such as (ab)*
            ' the last repetition is the one recorded.
            If (Match(MatchNr).StartLevel = 0) Or Match(MatchNr).Matched Then
                Match(MatchNr).StartLevel = Level
                Match(MatchNr).Matched = False
                ExprBefore = Mid(ExprBefore, 2)
                ' One-based position in OriginalText of the first character still to match. For
                ' example, "abcd" with "bcd" remaining gives 2. This only holds while Text is a
                ' suffix of OriginalText.
                Match(MatchNr).StartIndex = Len(OriginalText) - Len(Text) + 1
            End If
        End If
    End Sub
    '
    '--------------------------------------------
    '
    Private Sub ClearMatches(ByVal OverLevel As Short, Optional ByVal ClearOnlyEnd As Boolean = False)
        Dim MatchNr As Short
        '
        For MatchNr = Matches To 1 Step -1
            'all groups with min starting level
            If Match(MatchNr).StartLevel >= OverLevel Then
                If Not ClearOnlyEnd Then Match(MatchNr).StartLevel = 0
            End If

            'all groups with min ending level
            If Match(MatchNr).EndLevel >= OverLevel Then
                Match(MatchNr).Matched = False
                Match(MatchNr).EndLevel = 0
            End If
        Next MatchNr
    End Sub
    '
    '--------------------------------------------
    '
    Private Function GetPreviousTextChar(ByVal CurrentText As String, Optional ByRef Length As Byte = 1) As String
        'Identify the previous character before the current text,
        'if current text is not at start
        '(the string is considered to start where the match started)
        '
        If Len(CurrentText) < Len(OriginalText) Then
            'means current text does not represent the origin
            'the start of the expression is found
            If Len(OriginalText) - Len(CurrentText) - Length + 1 > 0 Then
                ' For example, with input "ab" & CrLf & "cd", "cd" remaining and Length 2, this
                ' reads positions 3 to 4, the CrLf pair. It returns "" at the start of the text or
                ' when fewer than Length characters come before the position.
                GetPreviousTextChar = Mid(OriginalText, Len(OriginalText) - Len(CurrentText) - Length + 1, Length)
            End If
        End If
    End Function
    '
    '--------------------------------------------
    '
    Private Function IsStartOfText(ByVal CurrentText As String) As Boolean
        ' Whole strings are compared, so this is true only at position 1 of the input.
        If CurrentText = OriginalText Then
            IsStartOfText = True
        End If
    End Function
    '
    '--------------------------------------------
    '
    Private Function GetMatchCode(ByVal MatchNr As Short) As String
        'identify match by letter code
        GetMatchCode = Chr(MatchNr)
    End Function
    '
    '--------------------------------------------
    '
    Private Function GetMatchNr(ByVal MatchCode As String) As Short
        ' Any single character Chr(1) to Chr(31) is read as group number 1 to 31. Anything else,
        ' including "", gives 0.
        If MatchCode > Chr(0) And MatchCode < Chr(32) Then
            GetMatchNr = Asc(MatchCode)
        End If
    End Function
    '
    '--------------------------------------------
    '
    Private Function GetPrintableRegExpr(ByVal Expr As String) As String

        Dim RegExpr, Result As String

        Do Until Expr = ""
            RegExpr = Left(Expr, 1)
            Select Case RegExpr
                Case "["
                    RegExpr = GetSquareBrackets(Expr)
                    If RegExpr <> "" Then
                        Result = Result & RegExpr
                    Else
                        Result = Result & Left(Expr, 1)
                        Expr = Mid(Expr, 2)
                    End If
                Case "\"
                    Result = Result & Left(Expr, 2)
                    Expr = Mid(Expr, 3)
                ' Markers are dropped so that messages show the pattern as it stands after escape
                ' expansion.
                Case Chr(1) To Chr(31)
                    Expr = Mid(Expr, 2)
                Case Else
                    Result = Result & Left(Expr, 1)
                    Expr = Mid(Expr, 2)
            End Select
        Loop
        GetPrintableRegExpr = Result
    End Function
    '
    '-------------------------------------------
    '
    Private Sub RestoreMatches(ByRef MatchStore() As TMatch)
        Dim Count1 As Short
        '
        For Count1 = 1 To UBound(MatchStore) Step 1
            ' Groups 1 up to the upper bound of the saved array are copied back; DoRegExpr sizes
            ' that array to Matches.
            Match(Count1) = MatchStore(Count1)
        Next Count1
    End Sub
    '
    '--------------------------------------------
    '
    Private Function GetBraces(ByRef Expression As String) As String
        'Get the rest of Expression between braces (including the braces)
        '
        Dim Count1 As Short
        '
        If Left(Expression, 1) = "{" Then
            ' The first "}" ends the braces, and nesting is not considered.
            For Count1 = 1 To Len(Expression)
                If Mid(Expression, Count1, 1) = "}" Then
                    GetBraces = Left(Expression, Count1)
                    Expression = Mid(Expression, Count1 + 1)
                    Exit For
                End If
            Next Count1
        End If
    End Function
    '
    '-------------------------------------------
    '
    Private Function GetQuantifier(ByRef Expression As String) As String
        'Get the quantifier
        Dim Quantifier As String
        Select Case Left(Expression, 1)
            Case "*", "+", "?" 'Identify ?? in *?? +?? ??
                ' "*?", "+?" and "??" are returned as two-character lazy quantifiers.
                If Mid(Expression, 2, 1) = "?" Then
                    GetQuantifier = Left(Expression, 2)
                    Expression = Mid(Expression, 3)
                Else
                    GetQuantifier = Left(Expression, 1)
                    Expression = Mid(Expression, 2)
                End If
            Case "{" 'Parse x{min, max} or any variation of it
                Quantifier = GetBraces(Expression)
                ' "{m,n}?" keeps its "?" so DoRegExpr can choose the lazy form.
                If Left(Expression, 1) = "?" Then
                    Quantifier = Quantifier & "?"
                    Expression = Mid(Expression, 2)
                End If
                GetQuantifier = Quantifier
            Case Else
                RaiseError("Internal error", _
                    ERegExprError.RegExprError_InternalError, "GetQuantifier")
        End Select
    End Function
    '
    '-------------------------------------------
    '
    Private Function GetMatchText(ByVal MatchNr As Byte) As String
        Dim MatchLength, MatchStarts As Integer
        'get the actual piece of text which was matched for the given
        'sub-expression number
        '
        With Match(MatchNr)
            MatchStarts = .StartIndex
            ' Both indexes are inclusive, so a group at 2 to 3 has length 2.
            MatchLength = .EndIndex - MatchStarts + 1
        End With

        GetMatchText = Mid(OriginalText, MatchStarts, MatchLength)
    End Function
    '
    '-------------------------------------------
    '
    Private Sub MoveMatch(ByRef MatchStart As Integer, ByRef MatchEnd As Integer, ByRef Matched As Boolean, _
        ByRef StartIndex As Integer, ByRef Length As Integer, ByRef NewLength As Integer)

        ' A boundary strictly inside the replaced span, not on its first or last character,
        ' invalidates that match and zeroes its positions. A start after the span, and an end on or
        ' after its last character and not before the span, move by NewLength - Length; the others
        ' stay where they are.
        If (MatchStart > StartIndex And MatchStart < StartIndex + Length - 1) Or _
                (MatchEnd > StartIndex And MatchEnd < StartIndex + Length - 1) Then
            'Substitution string is being substituted on or within a match
            Matched = False
            MatchStart = 0
            MatchEnd = 0
        Else 'Substitution string is being substituted before this match
            ' For example, replacing span 3 to 5 (Length 3) with one character moves a group at 7
            ' to 8 so that it sits at 5 to 6.
            If MatchStart > StartIndex + Length - 1 Then
                MatchStart = MatchStart + NewLength - Length
            End If
            If MatchEnd >= StartIndex And MatchEnd >= StartIndex + Length - 1 Then
                MatchEnd = MatchEnd + NewLength - Length
            End If
        End If
    End Sub
    '
    '-------------------------------------------
    '
    Private Function GetRegExprChar(ByVal Ascii As Byte) As String
        'If character given by Ascii parameter has to be escaped, return
        'escape + character, otherwise return character itself
        '
        Select Case Chr(Ascii)
            ' Everything except letters, digits and characters 128 to 255 is escaped, so a
            ' character given by \x or \0 that is a metacharacter or a marker code is matched
            ' literally.
            Case "A" To "Z", "a" To "z", "0" To "9", Chr(128) To Chr(255)

                GetRegExprChar = Chr(Ascii)
            Case Else
                GetRegExprChar = "\" & Chr(Ascii)
        End Select
    End Function

End Module
