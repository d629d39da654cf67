''' <summary>
''' Evaluates calculator expressions held as text. prepareforcalc spaces out the tokens and turns
''' spaced + and - into P and S markers, and EnumArgument swaps !NAME tokens for values from the
''' shared variables list. calcBracketEqu reduces the innermost parentheses one at a time through
''' morecomplexequ. morecomplexequ applies one operator at a time by precedence level through
''' calcSimpleEqu, writing each result back into the string until one number remains. The evaluators
''' expect single-space-separated tokens and can append every intermediate string to an optional
''' TextBox.
''' </summary>
Module udecalculator
    ''' <summary>
    ''' Shared store that EnumArgument reads; names are matched without regard to case.
    ''' </summary>
    Public variables As New classvariables()
    ''' <summary>
    ''' Addition and subtraction are carried as P and S so that a minus sign on a number, or the
    ''' sign in the exponent of an "e"-formatted intermediate result, is never taken for an
    ''' operator.
    ''' </summary>
    Public Const operatoraddition As String = "P"
    Public Const operatorsubtration As String = "S"

    ''' <summary>
    ''' Keeps the first startpos characters, then replace, then everything after 1-based position
    ''' endpos; e.g. "ABCDE" with 1 and 3 gives "A" &amp; replace &amp; "DE".
    ''' </summary>
    Private Function replacepartofstr(ByVal data As String, ByRef startpos As Integer, ByRef endpos As Integer, ByVal replace As String) As String
        Dim endofstr As String
        Dim startofstr As String
        If startpos > 0 Then startofstr = Mid(data, 1, startpos) Else startofstr = ""
        If endpos < Len(data) Then endofstr = Mid(data, endpos + 1) Else endofstr = ""
        Return startofstr & replace & endofstr
    End Function

    ''' <summary>
    ''' Uppercases the text and replaces each !NAME token with that variable's value, stopping at
    ''' the first name that isn't defined.
    ''' </summary>
    Public Function EnumArgument(ByVal Argument As String, Optional ByVal txtworkings As TextBox = Nothing) As String

        ' The trailing space means the search for the space after each name always succeeds, so
        ' the name slice and temp2 always have an end.
        If Right(Argument, 1) <> " " Then Argument = Argument & " "

        Argument = UCase(Argument)
        Dim exclam As Integer
        Dim bool As Boolean
        Dim results As String

        Do
            bool = False
            exclam = 0

            bool = InStr(Argument, "!") <> 0
            If bool Then
                exclam = InStr(Argument, "!")
                Dim temp1 As String = Left(Argument, exclam - 1)
                Dim temp2 As String = Mid(Argument, InStr(exclam + 1, Argument, " "))
                ' The slice ends on the space after the name, which RTrim then drops.
                Dim varname As String = RTrim(Mid(Argument, exclam + 1, InStr(exclam + 1, Argument, " ") - exclam))

                If variables.variablenameexists(varname) Then
                    ' Invariant culture keeps "." as the decimal point, which Val later parses.
                    Dim newvalue As String = variables.returnvariable(varname).value.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    Argument = temp1 & newvalue & temp2
                Else
                    ' An unknown name ends the loop, so that marker and any later ones stay in the
                    ' text unreplaced.
                    bool = False
                End If
            End If
        Loop While bool

        If txtworkings IsNot Nothing Then txtworkings.Text &= vbCrLf & Argument

        results = Argument
        Return results
    End Function

    Public Class classvariables
        Public items As New List(Of classvariable)

        Public Class classvariable

            Public name As String
            Public value As Double

            Public Sub New(ByVal _name As String, ByVal _value As Double)
                name = _name
                value = _value
            End Sub

        End Class

        ''' <summary>
        ''' Linear, case-insensitive search returning the first matching index, or -1 when there is
        ''' none.
        ''' </summary>
        Public Function variablenameindex(ByVal searchname As String) As Integer
            Dim x As Integer
            For x = 0 To items.Count - 1
                If items.Item(x).name.ToUpper = searchname.ToUpper Then Return x
            Next
            Return -1
        End Function

        Public Function variablenameexists(ByVal searchname As String) As Boolean
            Dim returnval As Integer = variablenameindex(searchname)
            Return returnval > -1
        End Function

        ''' <summary>
        ''' Returns the entry at the found index of the module-level variables list, or Nothing when
        ''' the name is absent.
        ''' </summary>
        Public Function returnvariable(ByVal searchname As String) As classvariable
            Dim idx As Integer = variablenameindex(searchname)
            If idx > -1 Then
                Return variables.items.Item(idx)
            Else
                Return Nothing
            End If
        End Function

    End Class

    ''' <summary>
    ''' Repeatedly evaluates the innermost bracket group and splices its value back in, then
    ''' evaluates what is left and converts it with Val.
    ''' </summary>
    Public Function calcBracketEqu(ByVal equation As String, Optional ByVal txtworkings As TextBox = Nothing) As Double

        Dim bracket1start, bracket1end As Integer
        Dim bracket1data, bracket1value As String

        '****** This section returns equation to simple number

        Do While (InStr(equation, ")") <> 0)
            ' The first ")" always closes an innermost group, so scanning back to the nearest "("
            ' finds its opening.
            bracket1end = InStr(equation, ")")
            bracket1start = bracket1end

            Do
                bracket1start = bracket1start - 1
            Loop Until (bracket1start = 0 OrElse Mid(equation, bracket1start, 1) = "(")
            ' The content skips "(" and the space after it. For example, in "( 2 P 3 )" with "("
            ' at 1 and ")" at 9, it is Mid(…, 3, 6) = "2 P 3 ".
            bracket1data = Mid(equation, bracket1start + 2, bracket1end - (bracket1start + 2))

            bracket1value = morecomplexequ(bracket1data)

            bracket1value = Trim(bracket1value)
            ' This drops everything from "(" through the character after ")". For example, "4 * (
            ' 2 P 3 ) " becomes "4 * 5.000000e+000 ".
            equation = replacepartofstr(equation, Val(bracket1start) - 1, bracket1end + 1, bracket1value & " ")

            If txtworkings IsNot Nothing Then txtworkings.Text &= vbCrLf & equation
        Loop

        bracket1value = morecomplexequ(equation, txtworkings)

        ' Val accepts the "e" notation that morecomplexequ produces.
        Return Val(bracket1value)
    End Function

    ''' <summary>
    ''' Applies the single operator in a segment such as "2 P 3", split on the first operator found
    ''' in the order ^, *, /, P, S.
    ''' </summary>
    Public Function calcSimpleEqu(ByVal equation As String) As Double
        Dim operat As String
        operat = ""

        Dim data(2) As String


        '****** START - THis section returns a data array from the equation
        If InStr(equation, "^ ") <> 0 Then
            operat = "^ "
        ElseIf InStr(equation, "* ") <> 0 Then
            operat = "* "
        ElseIf InStr(equation, "/ ") <> 0 Then
            operat = "/ "

        ElseIf InStr(equation, "P ") <> 0 Then
            operat = "P "
        ElseIf InStr(equation, "S ") <> 0 Then
            operat = "S "

        End If
        '******  END - This section returns a data array from the equation

        data(0) = Left(equation, InStr(equation, operat) - 1)
        data(1) = Mid(equation, InStr(equation, operat) + 2)

        '****** Start - This section perofms the calculation from data
        Dim returned As Double
        Dim val1 As Double = Val(data(0))
        Dim val2 As Double = Val(data(1))

        Select Case operat
            Case "^ "
                returned = val1 ^ val2
            Case "* "
                returned = val1 * val2
            Case "/ "
                returned = val1 / val2
            Case "P "
                returned = val1 + val2
            Case "S "
                returned = val1 - val2
        End Select

        '****** End - This section performs the calculation from data

        Return returned
    End Function

    ''' <summary>
    ''' Collapses each run of spaces to one, changing the caller's string.
    ''' </summary>
    Public Sub singlespace(ByRef equation As String)
        Dim x As Integer
        x = 0
        Do While x < equation.Length
            If equation.Substring(x, 1) = " " Then
                If x < equation.Length - 1 Then
                    If equation.Substring(x + 1, 1) = " " Then
                        equation = equation.Remove(x + 1, 1)
                        ' Stepping back makes the same position be checked again, so runs longer
                        ' than two are fully removed.
                        x = x - 1
                    End If
                End If
            End If
            x += 1
        Loop
    End Sub

    ''' <summary>
    ''' Normalises spacing so every token stands alone: !NAME tokens and / * ^ ( ) get a space on
    ''' each side, and spaced + and - become P and S.
    ''' </summary>
    Public Function prepareforcalc(ByVal equation As String) As String
        equation = equation.Trim(New Char() {" "})

        Dim charcount As Integer
        charcount = 0
        Do While charcount < equation.Length
            If equation.Substring(charcount, 1) = "!" Then
                If charcount > 0 Then
                    If equation.Substring(charcount - 1, 1) <> " " Then
                        equation = equation.Insert(charcount, " ")
                        charcount += 1
                    End If
                End If
                charcount += 1
                ' The name is taken as the run of letters after "!", and a space is forced after
                ' it.
                Do While charcount < equation.Length AndAlso ((Asc(equation.Substring(charcount, 1).ToUpper) >= Asc("A") And Asc(equation.Substring(charcount, 1).ToUpper) <= Asc("Z")))
                    charcount += 1
                Loop
                If charcount < equation.Length Then
                    If equation.Substring(charcount, 1) <> " " Then
                        equation = equation.Insert(charcount, " ")
                        charcount += 1
                    End If
                End If
            End If
            charcount += 1
        Loop

        singlespace(equation)

        ' + and - are not in this set, so they become operators only if the input already has
        ' spaces around them.
        Dim sigchars As String = "/*^()"
        charcount = 0
        Do While charcount < equation.Length
            If sigchars.Contains(equation.Substring(charcount, 1)) Then
                'space around chrs
                If charcount > 0 Then
                    Dim beforechar As String = equation.Substring(charcount - 1, 1)
                    If beforechar <> " " And Not ((equation.Substring(charcount, 1) = "+" And beforechar = "E") Or (equation.Substring(charcount, 1) = "-" And beforechar = "E")) Then
                        equation = equation.Insert(charcount, " ")
                        charcount += 1
                    End If
                End If

                If charcount < equation.Length - 1 Then
                    Dim beforechar As String = If(charcount > 0, equation.Substring(charcount - 1, 1), "")
                    If equation.Substring(charcount + 1, 1) <> " " And Not ((equation.Substring(charcount, 1) = "+" And beforechar = "E") Or (equation.Substring(charcount, 1) = "-" And beforechar = "E")) Then
                        equation = equation.Insert(charcount + 1, " ")
                        charcount += 1
                    End If
                End If
            End If

            charcount += 1
        Loop

        ' Repeats until no spaced + or - is left, since each pass scans only up to the length it
        ' started with.
        Do While equation.Contains(" + ") Or equation.Contains(" - ")
            If equation.Contains(" + ") Then
                'remplace ' + ' with 'P'
                For charcount = 0 To equation.Length - 3
                    If equation.Substring(charcount, 3) = " + " Then equation = replacepartofstr(equation, charcount, charcount + 3, " P ")
                Next
            End If

            If equation.Contains(" - ") Then
                'remplace ' - ' with 'S'
                For charcount = 0 To equation.Length - 3
                    ' This keeps the leading space and replaces "- ", leaving a doubled space
                    ' before S that singlespace later collapses.
                    If equation.Substring(charcount, 3) = " - " Then equation = replacepartofstr(equation, charcount + 1, charcount + 3, " S ")
                Next
            End If
        Loop

        Return equation
    End Function

    ''' <summary>
    ''' Reduces a bracket-free expression level by level (^, then * and /, then P and S), each time
    ''' taking the leftmost operator of the current level.
    ''' </summary>
    Public Function morecomplexequ(ByVal equation As String, Optional ByVal txtworkings As TextBox = Nothing) As String
        Dim charcount1, charcount2, charcount3, indexpos, workingstringindex As Integer
        Dim workingstringequ As String
        Dim workingstringval As Double
        Dim tempshort, operat As String
        Dim signchars(5) As String
        Dim morecomplete As String
        Dim bool1, fineoper As Boolean

        bool1 = False
        ' With one level per entry, operators within a level run left to right. For example, "8 /
        ' 2 * 2" gives 4 * 2 = 8, and "2 ^ 3 ^ 2" gives 64.
        signchars(0) = "^"
        signchars(1) = "*/"
        signchars(2) = "PS"
        singlespace(equation)
        morecomplete = equation
        Dim line As Integer
        For line = 0 To 2

            indexpos = 0
            ' Keeps the earliest position among the level's operator characters, and indexpos
            ' stays 0 if none occurs.
            For charcount1 = 1 To Len(signchars(line))
                tempshort = Mid(signchars(line), charcount1, 1)
                If InStr(morecomplete, tempshort) <> 0 Then
                    If indexpos = 0 Or InStr(morecomplete, tempshort) < workingstringindex Then
                        indexpos = charcount1
                        workingstringindex = InStr(morecomplete, tempshort)
                    End If
                End If
            Next charcount1

            Do While indexpos <> 0 And bool1 = False
                fineoper = False 'dont perform if value cannot be found
                operat = Mid(signchars(line), indexpos, 1)

                ' Starting left of the space before the operator, this walks back to the space
                ' before the left operand, or to position 1.
                charcount2 = workingstringindex - 2

                Do
                    charcount2 -= 1
                    If charcount2 <= 0 Then 'moves to begninning of equation if no more spaces
                        charcount2 = 1
                        fineoper = True
                    ElseIf Mid(morecomplete, charcount2, 1) = " " Then 'moves to space after previous value
                        fineoper = True
                        charcount2 += 1
                    End If
                Loop Until fineoper
                fineoper = False
                ' Starting at the right operand, this walks to the space after it. Reaching the
                ' last character moves one past it so the slice includes that character.
                charcount3 = workingstringindex + 1
                Do
                    charcount3 += 1
                    If charcount3 = Len(morecomplete) Then 'moves to end of equatuon if no more spaces
                        charcount3 = charcount3 + 1
                        fineoper = True
                    ElseIf Mid(morecomplete, charcount3, 1) = " " Then 'moves to space after next value
                        fineoper = True
                    ElseIf charcount3 > morecomplete.Length Then
                        bool1 = True
                    End If
                Loop Until fineoper Or bool1
                If bool1 = False Then 'does the calculation if no errors
                    singlespace(morecomplete)
                    ' In "2 P 3 * 4", with "*" at 7, the bounds are 5 and 10, so the slice is "3 *
                    ' 4".
                    workingstringequ = Mid(morecomplete, charcount2, charcount3 - charcount2)

                    workingstringval = calcSimpleEqu(workingstringequ)

                    ' Scientific format with six decimals, e.g. 12 becomes "1.200000e+001", and it
                    ' contains no operator characters.
                    workingstringequ = LTrim(workingstringval.ToString("e", System.Globalization.CultureInfo.InvariantCulture))

                    ' This replaces the operands and the space after them, so "2 P 3 * 4" becomes
                    ' "2 P 1.200000e+001 ".
                    morecomplete = replacepartofstr(morecomplete, charcount2 - 1, charcount3, workingstringequ & " ")

                    ' The same level is searched again, and it ends when none of its operators
                    ' remain.
                    indexpos = 0
                    For charcount1 = 1 To Len(signchars(line))
                        If InStr(morecomplete, Mid(signchars(line), charcount1, 1)) <> 0 Then
                            If indexpos = 0 Or InStr(morecomplete, Mid(signchars(line), charcount1, 1)) < workingstringindex Then
                                indexpos = charcount1
                                workingstringindex = InStr(morecomplete, Mid(signchars(line), charcount1, 1))
                            End If
                        End If
                    Next charcount1
                End If

                If txtworkings IsNot Nothing Then txtworkings.Text &= vbCrLf & morecomplete
            Loop
        Next
        Return morecomplete
    End Function

End Module
