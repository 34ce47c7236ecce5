''' <summary>
''' Stand-in for the Windows Script Control (a COM component that does not exist off Windows).
''' CreateObject("ScriptControl") finds this class by its ProgId in the program's folder. It
''' evaluates single VBScript expressions: number, string and Boolean literals, brackets, the
''' operators - * / + - &amp; = &lt;&gt; &lt; &lt;= &gt; &gt;= Not And Or, names, and calls of the
''' members of the object added with AddMembers True.
''' </summary>
<ProgId("ScriptControl")> _
Public Class ScriptControl

    ''' <summary>
    ''' Eval here refuses any Language but VBScript. The Windows Script Control also runs JScript,
    ''' but here JScript makes Eval throw too.
    ''' </summary>
    Public Property Language As String

    Private pMembersOf As Object = Nothing

    ''' <summary>
    ''' Name is ignored, and an object added with AddMembers False is dropped. Script code can reach
    ''' an object only through its members, never by its name, unlike the Windows Script Control,
    ''' which makes each added object known by Name. A later call with AddMembers True replaces the
    ''' earlier object.
    ''' </summary>
    Public Sub AddObject(ByVal Name As String, ByVal [Object] As Object, ByVal AddMembers As Boolean)
        If AddMembers Then
            pMembersOf = [Object]
        End If
    End Sub

    Public Function Eval(ByVal Expression As String) As Object
        If Language <> "VBScript" Then
            Throw New InvalidOperationException("The script engine has no language")
        End If
        ' A parser of its own for each call, as Eval is called again from within a called member.
        Return New Parser(Expression, pMembersOf).Run()
    End Function

    Private Class Parser
        Private ReadOnly pText As String
        Private ReadOnly pMembersOf As Object
        Private pPos As Integer = 0

        Public Sub New(ByVal Text As String, ByVal MembersOf As Object)
            pText = Text
            pMembersOf = MembersOf
        End Sub

        Public Function Run() As Object
            Dim erg As Object = ParseOr()
            SkipBlanks()
            If pPos < pText.Length Then
                Throw SyntaxError()
            End If
            Return erg
        End Function

        ' Precedence, lowest first: Or, And, Not, comparisons, &, + -, * /, unary minus.
        Private Function ParseOr() As Object
            Dim erg As Object = ParseAnd()
            While Accept("Or")
                erg = erg Or ParseAnd()
            End While
            Return erg
        End Function

        Private Function ParseAnd() As Object
            Dim erg As Object = ParseNot()
            While Accept("And")
                erg = erg And ParseNot()
            End While
            Return erg
        End Function

        Private Function ParseNot() As Object
            If Accept("Not") Then
                Return Not ParseNot()
            End If
            Return ParseCompare()
        End Function

        Private Function ParseCompare() As Object
            Dim erg As Object = ParseConcat()
            Do
                If Accept("<>") Then
                    erg = erg <> ParseConcat()
                ElseIf Accept("<=") Then
                    erg = erg <= ParseConcat()
                ElseIf Accept(">=") Then
                    erg = erg >= ParseConcat()
                ElseIf Accept("<") Then
                    erg = erg < ParseConcat()
                ElseIf Accept(">") Then
                    erg = erg > ParseConcat()
                ElseIf Accept("=") Then
                    erg = erg = ParseConcat()
                Else
                    Return erg
                End If
            Loop
        End Function

        Private Function ParseConcat() As Object
            Dim erg As Object = ParseSum()
            While Accept("&")
                erg = erg & ParseSum()
            End While
            Return erg
        End Function

        Private Function ParseSum() As Object
            Dim erg As Object = ParseProduct()
            Do
                If Accept("+") Then
                    erg = erg + ParseProduct()
                ElseIf Accept("-") Then
                    erg = erg - ParseProduct()
                Else
                    Return erg
                End If
            Loop
        End Function

        Private Function ParseProduct() As Object
            Dim erg As Object = ParseUnary()
            Do
                If Accept("*") Then
                    erg = erg * ParseUnary()
                ElseIf Accept("/") Then
                    erg = erg / ParseUnary()
                Else
                    Return erg
                End If
            Loop
        End Function

        Private Function ParseUnary() As Object
            If Accept("-") Then
                Return -ParseUnary()
            End If
            Return ParsePrimary()
        End Function

        Private Function ParsePrimary() As Object
            If Accept("(") Then
                Dim erg As Object = ParseOr()
                Expect(")")
                Return erg
            End If
            If pPos >= pText.Length Then
                Throw SyntaxError()
            End If
            Dim start As Integer = pPos
            If pText(pPos) = """"c Then
                Return ParseString()
            ElseIf Char.IsDigit(pText(pPos)) Then
                SkipWhile(AddressOf Char.IsDigit)
                If pPos < pText.Length - 1 AndAlso pText(pPos) = "."c AndAlso Char.IsDigit(pText(pPos + 1)) Then
                    pPos += 1
                    SkipWhile(AddressOf Char.IsDigit)
                End If
                Return Val(pText.Substring(start, pPos - start))
            ElseIf Not IsNameChar(pText(pPos)) Then
                Throw SyntaxError()
            End If
            SkipWhile(AddressOf IsNameChar)
            Dim name As String = pText.Substring(start, pPos - start)
            If String.Compare(name, "True", True) = 0 OrElse String.Compare(name, "False", True) = 0 Then
                Return CBool(name)
            End If
            Dim args As New List(Of Object)
            If Accept("(") Then
                If Not Accept(")") Then
                    Do
                        args.Add(ParseOr())
                    Loop While Accept(",")
                    Expect(")")
                End If
            ElseIf pMembersOf Is Nothing OrElse pMembersOf.GetType.GetMember(name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase).Length = 0 Then
                ' An undeclared variable is Empty.
                Return Nothing
            End If
            Return CallByName(pMembersOf, name, CallType.Method, args.ToArray)
        End Function

        ' A string literal; "" stands for one quote inside it.
        Private Function ParseString() As Object
            Dim erg As String = ""
            Do
                Dim closing As Integer = pText.IndexOf(""""c, pPos + 1)
                If closing < 0 Then
                    Throw SyntaxError()
                End If
                erg &= pText.Substring(pPos + 1, closing - pPos - 1)
                pPos = closing + 1
                If pPos >= pText.Length OrElse pText(pPos) <> """"c Then
                    Return erg
                End If
                erg &= """"
            Loop
        End Function

        ' Takes Token if it comes next; a word only as a whole word, in any case.
        Private Function Accept(ByVal Token As String) As Boolean
            SkipBlanks()
            If pText.Length - pPos < Token.Length OrElse String.Compare(pText.Substring(pPos, Token.Length), Token, True) <> 0 Then
                Return False
            End If
            If IsNameChar(Token(0)) AndAlso pPos + Token.Length < pText.Length AndAlso IsNameChar(pText(pPos + Token.Length)) Then
                Return False
            End If
            pPos += Token.Length
            Return True
        End Function

        Private Sub Expect(ByVal Token As String)
            If Not Accept(Token) Then
                Throw SyntaxError()
            End If
        End Sub

        Private Sub SkipBlanks()
            SkipWhile(AddressOf Char.IsWhiteSpace)
        End Sub

        Private Sub SkipWhile(ByVal Test As Func(Of Char, Boolean))
            While pPos < pText.Length AndAlso Test(pText(pPos))
                pPos += 1
            End While
        End Sub

        Private Shared Function IsNameChar(ByVal c As Char) As Boolean
            Return Char.IsLetterOrDigit(c) OrElse c = "_"c
        End Function

        Private Function SyntaxError() As Exception
            Return New InvalidOperationException("Syntax error at character " & (pPos + 1) & " of '" & pText & "'")
        End Function
    End Class

End Class
