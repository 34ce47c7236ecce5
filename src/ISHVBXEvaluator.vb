Imports System.Runtime.Remoting.Channels.Ipc

''' <summary>
''' Klasse zum Evaluieren von VB-Formeln
''' </summary>
''' <remarks></remarks>
Public Class ISHVBXEvaluator
    Private Const ServerExeName As String = "TORTERIO.VBScript.IPC.Server"
    Private Const ServerExeMaxStartTime As Integer = 10 'in seconds

    '' Other vars ########################################################################################################################################################
    Private Shared pEvalCntrl As Object = Nothing
    Public Shared pVBExtender As VBExtender = Nothing
    Private Shared pIpcChannel As IpcChannel = Nothing

    Private Shared pEvalCntrl_InitTriesFailedMax As Integer = 4
    Private Shared pEvalCntrl_InitTries As Integer = 0
    Private Shared pEvalCntrl_DllName As String = "tsc64.dll"

    Private Shared disableCommToServerDueToErrors As Boolean = False
    '' Inits / Finis #####################################################################################################################################################

    ''' <summary>
    ''' Initialisieren des ScriptControls
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function Initialize() As Boolean
        ' Language is set only while fewer than pEvalCntrl_InitTriesFailedMax failures have been
        ' counted, even when CreateObject succeeds.
        Dim success As Boolean = (pEvalCntrl_InitTries < pEvalCntrl_InitTriesFailedMax)
        Try
            ' CreateObject throws when the control is not registered; that case goes to the
            ' registration below.
            Try
                pEvalCntrl = CreateObject("ScriptControl")
            Catch ex As Exception
                pEvalCntrl = Nothing
            End Try

            If pEvalCntrl Is Nothing Then
                pEvalCntrl_InitTries += 1
                Dim loadDll As String = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, pEvalCntrl_DllName)
                If My.Computer.FileSystem.FileExists(loadDll) Then
                    Try
                        ' The call waits for RegSvr32 to exit, so the second CreateObject below
                        ' runs after registration is done. The /s switch suppresses its dialogs.
                        Shell("RegSvr32 /s """ & loadDll & """", _
                              AppWinStyle.MinimizedFocus, _
                              True)
                    Catch ex As Exception
                        TORTERIOMessaging.MessageAdd2("Fehler bei Initialisierung vom MSScriptControl", _
                                                 ex, _
                                                 TORTERIOMessaging.MsgTypes.EX, _
                                                 False, _
                                                 Nothing)
                        pEvalCntrl_InitTries += 1
                    End Try
                Else
                    TORTERIOMessaging.MessageAdd2("Fehler bei Initialisierung vom MSScriptControl, Datei '" & pEvalCntrl_DllName & "' nicht installiert", _
                                             Nothing, _
                                             TORTERIOMessaging.MsgTypes.EX, _
                                             False, _
                                             Nothing)
                    pEvalCntrl_InitTries += 1
                End If
                pEvalCntrl = CreateObject("ScriptControl")
                success = (pEvalCntrl IsNot Nothing)
            End If

            If success Then
                System.Windows.Forms.Application.DoEvents()
                pEvalCntrl.Language = "VBScript"
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Initialisierung vom MSScriptControl", _
                                     ex, _
                                     TORTERIOMessaging.MsgTypes.EX, _
                                     False, _
                                     Nothing)
            pEvalCntrl_InitTries += 1
        End Try

        Try
            If pVBExtender Is Nothing Then
                pVBExtender = New VBExtender
            End If
            ' With the third argument True, the public members of VBExtender are callable in scripts
            ' without the "VBX." qualifier. If pEvalCntrl is Nothing, the exception is caught
            ' here.
            pEvalCntrl.AddObject("VBX", _
                                 pVBExtender, _
                                 True)
        Catch ex As Exception
            Debug.Print("Err Initialize")
            Return False
        End Try

        Return (pEvalCntrl IsNot Nothing) AndAlso (pVBExtender IsNot Nothing)
    End Function

    Private Shared Function isInitialized() As Boolean
        Return (pEvalCntrl IsNot Nothing)
    End Function
    ''' <summary>
    ''' Only the script control is dropped. pVBExtender stays and is reused and re-added by the next
    ''' Initialize.
    ''' </summary>
    Public Shared Sub myFinalize()
        On Error Resume Next
        pEvalCntrl = Nothing
    End Sub

    '' Evaluation ########################################################################################################################################################

    ''' <summary>
    ''' Auswerten einer VB-Formel
    ''' </summary>
    ''' <param name="Formula"></param>
    ''' <remarks>Ergebnis ist immer ein String</remarks>
    Public Shared Function VBXEvaluate(ByVal Formula As String) As String
        Dim erg As String = Nothing

        ' Null, empty and whitespace-only formulas are returned unchanged, without starting the
        ' engine.
        If Formula Is Nothing OrElse Not Formula.Trim.Length > 0 Then
            Return Formula
        End If
        ' When this flag is set, the function returns Nothing without evaluating.
        If disableCommToServerDueToErrors = True Then Exit Function
        Try

            '' init and run command
            If Not isInitialized() Then
                ' The return value is not checked. If initialization left pVBExtender unset, the
                ' exception below turns into the returned text.
                Initialize()
            End If
            erg = pVBExtender.evalVBExtenderFunctions(Formula)
        Catch ex As Exception
            ' The exception message is returned as if it were the result.
            erg = ex.Message
        End Try
        Return erg
    End Function

    '' Eval Class #######################################################################################################################################################
    Public Class VBExtender

        Private Const VBExtenderFunctionPrefix As String = "VBX_"
        Private Const SyntaxErrorText As String = "TORTERIO_VBExtender SyntaxError"

#Region "Funks Def"

        '' ##### extend VBScript functions #####
        ''' <summary>
        ''' Haltet den 2 Parameter nicht aus. In VBScript wird später durch evalExtendVBFunction() iif - durch _iif ersetzt. iif lässt beide PArameter in einem String zu
        ''' </summary>
        ''' <param name="Expression"></param>
        ''' <param name="TrueVal"></param>
        ''' <param name="FalseVal"></param>
        ''' <remarks></remarks>
        Public Function VBX_iif(ByVal Expression, ByVal TrueVal, ByVal FalseVal)
            ' The script engine evaluates the condition again. Both branch values were already
            ' evaluated before this call.
            Dim erg As Boolean = pEvalCntrl.Eval(CStr(Expression))
            If Not erg Then
                ' String results are wrapped in double quotes unless they already start with a
                ' quote, so they are spliced back into the formula as string literals.
                If FalseVal.GetType.Equals(GetType(String)) AndAlso Not FalseVal.ToString.StartsWith("'") AndAlso Not FalseVal.ToString.StartsWith("""") Then
                    Return addQuotes(FalseVal.ToString, """")
                Else
                    Return FalseVal
                End If
            End If
            If TrueVal.GetType.Equals(GetType(String)) AndAlso Not TrueVal.ToString.StartsWith("'") AndAlso Not TrueVal.ToString.StartsWith("""") Then
                Return addQuotes(TrueVal.ToString, """")
            Else
                Return TrueVal
            End If
        End Function

        ''' <summary>
        ''' prüft, ob der string mit einer zahl beginnt
        ''' </summary>
        ''' <param name="Str"></param>
        ''' <remarks></remarks>
        Public Function VBX_StartsWithNUMBER(ByVal Str As String) As String
            'Hilfe  Anfunktionen "TORTERIO_StartsWithNUMBER二..."
            If Not Str Is Nothing AndAlso Str.Length > 0 AndAlso "0123456789".IndexOf(Left(Str, 1)) >= 0 Then
                ' The result is the text "True" or "False". Only ASCII digits count.
                Return True.ToString
            End If
            Return False.ToString
        End Function

        ''' <summary>
        ''' ersetzt einen string (FromStr) durch einen anderen (ToStr)
        ''' </summary>
        ''' <param name="Str"></param>
        ''' <param name="FromStr"></param>
        ''' <param name="ToStr"></param>
        ''' <remarks></remarks>
        Public Function VBX_replace(ByVal Str As String, ByVal FromStr As String, ByVal ToStr As String) As String
            'Hilfe             Anfunktionen "TORTERIO_replace二..."
            Return Str.Replace(FromStr, ToStr)
        End Function

        ''' <summary>
        ''' TVN = Text Vor Zahl, liefert den Text vor der ersten Zahl zurück - sonst ""
        ''' </summary>
        ''' <param name="Str"></param>
        ''' <remarks></remarks>
        Public Function VBX_TVN(ByVal Str As String) As String
            '1xxxAbc -> "" xxxAbc -> xxxAbc -> xxx    Z.B Kapitelnummer
            'Hilfe                                  Anfunktionen "TORTERIO_TextVorNumber二..."
            Dim erg As String = ""
            If Not Str Is Nothing AndAlso Str.Length > 0 Then
                For i As Integer = 0 To Str.Length - 1
                    '!!! hier kein VB-built in "Like"- Operator benutzen, da das hier wieder eine VBScript-Evaluierung auslösen würde !!!
                    If "0123456789".IndexOf(Str(i)) >= 0 Then Exit For
                    ' Characters are collected up to the first digit, so "Abc 12x" gives "Abc".
                    ' Text without digits is returned whole, trimmed.
                    erg &= Str(i)
                Next
            End If
            Return erg.Trim
        End Function
        ''' <summary>
        ''' TNR = Text nach Nummer ( vor diesem Punkt
        ''' </summary>
        ''' <param name="Str"></param>
        ''' <remarks></remarks>
        Public Function VBX_TNR(ByVal Str As String) As String
            '@@@     oder xx.xx.xx   -> xxx      (oder ohne '.' dazwischen)    Z.B Kapitelnummer
            'Hilfe  Anfunktionen "TORTERIO_TextNachRaute二..."
            Dim erg As String = ""
            If Not Str Is Nothing AndAlso Str.Length > 0 Then
                Dim IdxStart As Integer = -1
                For i As Integer = 0 To Str.Length - 1
                    '!!! hier kein VB-built in "Like"- Operator benutzen, da das hier wieder eine VBScript-Evaluierung auslösen würde !!!
                    If "0123456789".IndexOf(Str(i)) >= 0 Then
                        If IdxStart < 0 Then
                            IdxStart = i
                        End If
                    Else
                        If IdxStart >= 0 Then
                            ' Only the first run of digits is returned, and a dot ends it, so
                            ' "Kap12.3 x" gives "12".
                            erg = Mid(Str, IdxStart + 1, i - IdxStart)
                            Exit For
                        End If
                    End If
                Next

                ' This covers a run of digits that reaches the end of the string.
                If erg = "" AndAlso IdxStart >= 0 Then
                    erg = Mid(Str, IdxStart + 1)
                End If
            End If

            Return erg.Trim
        End Function

        ''' <summary>
        ''' letztes Wort (ab Zahl) bis Ende
        ''' </summary>
        ''' <param name="Str"></param>
        ''' <remarks></remarks>
        Public Function VBX_TNN(ByVal Str As String) As String
            'xxx00Abc -> Abc        Z.B Kapitelnamen
            'Hilfe  Anfunktionen "TORTERIO_TextNachNummer二..."
            Dim erg As String = ""
            If Not Str Is Nothing AndAlso Str.Length > 0 Then
                Dim numberFound As Boolean = False
                For i As Integer = 0 To Str.Length - 1
                    '!!! hier kein VB-built in "Like"- Operator benutzen, da das hier wieder eine VBScript Evaluierung auslösen würde !!!
                    If "0123456789".IndexOf(Str(i)) >= 0 Then
                        numberFound = True
                    Else
                        If numberFound = True Then
                            ' Everything after the first run of digits is returned, including
                            ' later digits, so "ab1c2d" gives "c2d". The result is empty when
                            ' there is no digit or the string ends in digits.
                            erg = Mid(Str, i + 1)
                            Exit For
                        End If
                    End If
                Next
            End If
            Return erg.Trim
        End Function

        ''' <summary>
        ''' Spaltet ab: Funkts = als Parameter teiler ausgeben multible auch mit ","
        ''' </summary>
        ''' <param name="Str"></param>
        ''' <param name="Part"></param>
        ''' <param name="SplitChar">(Kamaseparierter String) Der Splitter wird nochmals geteilt und alle Teile werden darauf getestet, ob sie mit L/R anfangen</param>
        ''' <remarks></remarks>
        Public Function VBX_StringPart(ByVal Str As String, ByVal Part As Object, ByVal SplitChar As String) As String
            'Hilfe  Anfunktionen "TORTERIO_StringPart二..."
            If Not Str Is Nothing AndAlso Str.Length > 0 Then
                If Not SplitChar Is Nothing AndAlso SplitChar.Length > 0 Then
                    ' Part goes through CInt. Quotes are stripped from both strings, and the
                    ' result is re-quoted as a literal.
                    Return addQuotes(TORTERIOString.TORTERIO_StringPart(removeQuotes(Str), CInt(Part), removeQuotes(SplitChar)), """")
                Else
                    ' An empty separator returns Str unchanged, with whatever quotes it had.
                    Return Str
                End If
            End If
            Return ""
        End Function

        ''' <summary>
        ''' überprüft, ob context zu wildcard-string passt
        ''' </summary>
        ''' <param name="Str1"></param>
        ''' <param name="Str2"></param>
        ''' <remarks>Beispiel     TextVorNummer(Struktureigenschaft("ID")) = "@@@xxxx@@"</remarks>
        Public Function VBX_like(ByVal Str1 As String, ByVal Str2 As String) As String
            'Hilfe     Anfunktionen "TORTERIO_like二..."
            If Not Str1 Is Nothing AndAlso Str1.Length > 0 AndAlso Not Str2 Is Nothing AndAlso Str2.Length > 0 Then
                ' This uses the VB.NET Like operator and not VBScript. The result is a quoted
                ' "True" or "False". An empty argument gives "".
                Return addQuotes((removeQuotes(Str1) Like removeQuotes(Str2)).ToString, """")
            End If
            Return ""
        End Function


#End Region

        Private Function removeQuotes(ByVal Str As String) As String
            If Not Str Is Nothing AndAlso Str.Length > 0 Then
                Dim erg As String = Str
                If erg.StartsWith("'") AndAlso erg.EndsWith("'") Then
                    ' Only one pair of matching outer quotes is removed.
                    erg = Mid(erg, 2, erg.Length - 2)
                ElseIf erg.StartsWith("""") AndAlso erg.EndsWith("""") Then
                    erg = Mid(erg, 2, erg.Length - 2)
                End If
                Return erg
            End If
            Return Str
        End Function
        Private Function addQuotes(ByVal Str As String, ByVal QuoteChar As String) As String
            If Not Str Is Nothing AndAlso Str.Length > 0 Then

                ' Existing outer quotes are stripped first, so a value is never quoted twice.
                Return QuoteChar & removeQuotes(Str) & QuoteChar
            End If
            ' Null or empty input becomes an empty string literal.
            Return QuoteChar & QuoteChar
        End Function
        ''' <summary>
        ''' A result to be spliced into a formula: text that the script engine would read as a name
        ''' becomes a string literal. Numbers, literals and error texts stay as they are.
        ''' </summary>
        Private Function asLiteral(ByVal Str As String) As String
            If IsNumeric(Str) OrElse Str.StartsWith("'") OrElse Str.StartsWith("""") OrElse Str.StartsWith(SyntaxErrorText) Then
                Return Str
            End If
            Return addQuotes(Str, """")
        End Function
        ''' <summary>
        ''' finds all ISHVBScriptExtender-functions and runs them. the results will be herein-serted
        ''' </summary>
        ''' <param name="FormulaStr"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function evalVBExtenderFunctions(ByVal FormulaStr As String) As String
            Dim erg As String = ""
            If Not FormulaStr Is Nothing AndAlso FormulaStr.Length > 0 Then
                Dim idxStart As Integer = FormulaStr.ToUpper.IndexOf(VBExtenderFunctionPrefix.ToUpper)
                ' Index 0 means the text is itself a call. It goes whole to the script engine,
                ' which finds VBX_ functions through the members added at Initialize. Only the
                ' first prefix found by this case-insensitive search is expanded per pass.
                If idxStart >= 1 Then ' at idx0 the vbs-script is started, skip this case
                    Dim preStr As String = Left(FormulaStr, idxStart)
                    Dim postStr As String = Mid(FormulaStr, idxStart + 1)
                    're-get VBXfunc() without preString etc
                    Dim funcName As String = postStr.Split("("c)(0)
                    Dim bracketEndIdx As Integer = findMatchingBracket(postStr)
                    If bracketEndIdx > 1 Then
                        Dim nextPostStr As String = Mid(postStr, bracketEndIdx + 1)
                        ' This takes the text between the brackets. For postStr "VBX_TVN(a1)+1",
                        ' funcName has length 7 and the bracket is at 11, so Mid(postStr, 9, 2)
                        ' gives "a1" and nextPostStr is "+1".
                        Dim params As String = Mid(postStr, funcName.Length + 2, bracketEndIdx - funcName.Length - 2)
                        Dim paramStrings() As String = splitFunctionParameter(params)
                        ' A call with an empty argument list, such as VBX_x(), yields no
                        ' parameters and ends up in the missing-parameter message.
                        If Not paramStrings Is Nothing AndAlso paramStrings.GetUpperBound(0) >= 0 Then
                            For k As Integer = 0 To paramStrings.GetUpperBound(0)
                                ' Each argument is reduced first, so nested calls and plain
                                ' expressions become values before the outer call is rebuilt. A
                                ' quoted literal argument stays quoted because of the re-quoting
                                ' after Eval below.
                                paramStrings(k) = asLiteral(evalVBExtenderFunctions(paramStrings(k).Trim))
                            Next
                            Dim func2Eval As String = funcName & "(" & Join(paramStrings, ",") & ")"
                            ' The rebuilt call starts with the prefix, so this recursion always
                            ' lands in the script-engine branch.
                            Dim evalResult As String = evalVBExtenderFunctions(func2Eval)
                            ' The result is spliced back in and the whole text is scanned again.
                            ' This handles later VBX_ calls in the rest of the formula, until no
                            ' prefix remains past position 0. An error text quotes the call, so it
                            ' is returned as it is.
                            If evalResult.StartsWith(SyntaxErrorText) Then
                                erg = evalResult
                            Else
                                erg = evalVBExtenderFunctions(preStr & asLiteral(evalResult) & nextPostStr)
                            End If
                        Else
                            erg = SyntaxErrorText & " at '" & funcName & "' (missing parameter in '" & FormulaStr & "')"
                        End If
                    Else
                        erg = SyntaxErrorText & " at '" & funcName & "' (missing matching bracket in '" & FormulaStr & "')"
                    End If
                Else ' run vbscript:
                    Try

                        erg = pEvalCntrl.Eval(FormulaStr).ToString
                        ' Eval drops the quotes of a string literal. Putting them back keeps the
                        ' value a literal when it is joined into the caller's call text. Quotes
                        ' are added only when the result has neither a leading nor a trailing
                        ' quote.
                        If FormulaStr.StartsWith("'") AndAlso FormulaStr.EndsWith("'") Then
                            If Not erg.StartsWith("'") AndAlso Not erg.EndsWith("'") Then erg = "'" & erg & "'"
                        ElseIf FormulaStr.StartsWith("""") AndAlso FormulaStr.EndsWith("""") Then
                            If Not erg.StartsWith("""") AndAlso Not erg.EndsWith("""") Then erg = """" & erg & """"
                        End If
                    Catch ex As Exception
                        TORTERIOMessaging.MessageAdd("Fehler in VB-Evaluation ('" & FormulaStr & "')", _
                                                "TORTERIO.TORTERIOTools.ISHVBXEvaluator.evalVBExtenderFunctions", _
                                                ex, _
                                                TORTERIOMessaging.MsgTypes.show_exception Or TORTERIOMessaging.MsgTypes.ES_Message, _
                                                False, _
                                                Nothing)
                        ' Errors come back as text in place of a result and are not thrown to the
                        ' caller.
                        erg = SyntaxErrorText & " in " & vbCrLf & FormulaStr
                    End Try
                End If
            End If
            Return erg
        End Function

        Private Function findMatchingBracket(ByVal FormulaStr As String) As Integer
            Dim erg As Integer = -1
            If Not FormulaStr Is Nothing AndAlso FormulaStr.Length > 0 Then
                Dim bracketCount As Integer = 0
                Dim bracketOpend As Boolean = False
                Dim quoteOpend As Integer = 0 'must be 0 or 1
                ' Double quotes count the same as single quotes, so brackets inside either kind of
                ' literal are ignored. A quote character of the other style inside a literal still
                ' toggles the state.
                Dim subStr As String = FormulaStr.Replace(""""c, "'"c)
                For i As Integer = 1 To subStr.Length
                    Select Case Mid(subStr, i, 1)
                        Case "'"
                            If quoteOpend = 1 Then
                                quoteOpend = 0
                            Else
                                quoteOpend = 1
                            End If
                        Case "("
                            If quoteOpend = 0 Then
                                bracketCount += 1
                                bracketOpend = True
                            End If
                        Case ")"
                            If quoteOpend = 0 Then
                                bracketCount -= 1
                            End If
                        Case Else
                            'do nothing
                    End Select
                    If quoteOpend < 0 Then
                        'error
                        Exit For
                    End If
                    ' This returns the 1-based position of the bracket that closes the first "(".
                    ' For "F(a(b))x" that is 7. It returns -1 if the brackets never balance.
                    If bracketOpend = True AndAlso bracketCount = 0 Then
                        erg = i
                        Exit For
                    End If
                Next
            End If
            Return erg
        End Function
        Private Function splitFunctionParameter(ByVal ParamStr As String) As String()
            Dim erg(-1) As String
            If Not ParamStr Is Nothing AndAlso ParamStr.Length > 0 Then
                Dim bracketCount As Integer = 0
                Dim subParamSTr As String = ""
                Dim quoteOpend As Integer = 0 'must be 0 or 1
                Dim paramCountOpen As Integer = 0
                ' The scan runs on a copy with unified quotes, but characters are copied from
                ' ParamStr, so each part keeps its own quote style.
                Dim subStr As String = ParamStr.Replace(""""c, "'"c)
                For i As Integer = 1 To ParamStr.Length
                    Dim readChar As Char = Mid(subStr, i, 1)
                    subParamSTr &= Mid(ParamStr, i, 1)
                    Select Case readChar
                        Case "'"c
                            If quoteOpend = 1 Then
                                quoteOpend = 0
                            Else
                                quoteOpend = 1
                            End If
                        Case "("c
                            If quoteOpend = 0 Then
                                paramCountOpen += 1
                            End If
                        Case ")"c
                            If quoteOpend = 0 Then
                                paramCountOpen -= 1
                            End If
                        Case ","c
                            ' Splitting happens only at commas outside literals and brackets. For
                            ' "'x,y',f(1,2),3" the parts are "'x,y'", "f(1,2)" and "3".
                            If quoteOpend = 0 AndAlso paramCountOpen = 0 Then
                                ReDim Preserve erg(erg.GetUpperBound(0) + 1)
                                erg(erg.GetUpperBound(0)) = Left(subParamSTr, subParamSTr.Length - 1)
                                subParamSTr = ""
                            End If
                        Case Else
                            'do nothing
                    End Select
                    ' The last part is added only if quotes and brackets are balanced at the end.
                    ' A trailing comma adds no empty part, but "a,,b" gives "a", "" and "b". Empty
                    ' input gives an array with upper bound -1.
                    If i = ParamStr.Length AndAlso subParamSTr.Length > 0 AndAlso quoteOpend = 0 AndAlso paramCountOpen = 0 Then
                        ReDim Preserve erg(erg.GetUpperBound(0) + 1)
                        erg(erg.GetUpperBound(0)) = subParamSTr
                        subParamSTr = ""
                    End If
                Next

            End If
            Return erg
        End Function

    End Class

End Class
