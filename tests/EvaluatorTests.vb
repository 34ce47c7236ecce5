<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Every test calls ISHVBXEvaluator members directly, so they share whatever it holds. Test
''' parallelization is off so that myFinalize and the process-wide Trace listener added below never
''' overlap another test.
''' </summary>
Public Class EvaluatorTests

    <Fact>
    Public Sub InitializeReturnsTrue()
        Assert.True(ISHVBXEvaluator.Initialize())
    End Sub

    <Fact>
    Public Sub EvaluatesPlainFormulaAndPassesBlankOnes()
        ' Nothing comes back as Nothing and a blank formula comes back unchanged. A plain numeric
        ' result has no quotes, as 1+2*3 giving 7 shows.
        Assert.Equal("7", ISHVBXEvaluator.VBXEvaluate("1+2*3"))
        Assert.Null(ISHVBXEvaluator.VBXEvaluate(Nothing))
        Assert.Equal("  ", ISHVBXEvaluator.VBXEvaluate("  "))
    End Sub

    <Fact>
    Public Sub SplicesVBXCallIntoFormula()
        ' The VBX_ call's value joins the surrounding concatenation: Kap12.3 yields 12, and "Kap "
        ' & 12 gives Kap 12.
        Assert.Equal("Kap 12", ISHVBXEvaluator.VBXEvaluate("""Kap "" & VBX_TNR(""Kap12.3"")"))
    End Sub

    <Fact>
    Public Sub SplicesNestedCallsWithQuotedArguments()
        ' Inner calls run first: part 2 of a,b;c split at ; is c, and c Like c gives True, so the
        ' text between the brackets is True.
        Assert.Equal("""<True>""", ISHVBXEvaluator.VBXEvaluate("""<"" & VBX_like(VBX_StringPart(""a,b;c"", 2, "";""), ""c"") & "">"""))
        ' Together, TNN and then TVN leave Abc of 1Abc2.
        Assert.Equal("""xAbc""", ISHVBXEvaluator.VBXEvaluate("""x"" & VBX_TVN(VBX_TNN(""1Abc2""))"))
    End Sub

    <Fact>
    Public Sub ReportsExtenderSyntaxErrors()
        ' Extender errors come back as the result text rather than as exceptions, naming the VBX_
        ' function and quoting the whole formula.
        Assert.Equal("TORTERIO_VBExtender SyntaxError at 'VBX_TVN' (missing matching bracket in '""x"" & VBX_TVN(""a1""')", _
                     ISHVBXEvaluator.VBXEvaluate("""x"" & VBX_TVN(""a1"""))
        Assert.Equal("TORTERIO_VBExtender SyntaxError at 'VBX_TVN' (missing parameter in '""x"" & VBX_TVN()')", _
                     ISHVBXEvaluator.VBXEvaluate("""x"" & VBX_TVN()"))
        ' A wrong argument count gives another message form: a line break, then the call with the
        ' blank after the comma removed.
        Assert.Equal("TORTERIO_VBExtender SyntaxError in " & vbCrLf & "VBX_TVN(1,2)", ISHVBXEvaluator.VBXEvaluate("""x"" & VBX_TVN(1, 2)"))
    End Sub

    <Fact>
    Public Sub ReportsScriptErrorThroughTrace()
        Dim listener As New IO.StringWriter
        Trace.Listeners.Add(New TextWriterTraceListener(listener, "test"))
        Try
            ' The listener is removed in Finally so that a failed assertion cannot leave it on the
            ' shared Trace. The German detail line only reaches it through Trace.
            Assert.Equal("TORTERIO_VBExtender SyntaxError in " & vbCrLf & "1 +", ISHVBXEvaluator.VBXEvaluate("1 +"))
        Finally
            Trace.Listeners.Remove("test")
        End Try
        Assert.Contains("Fehler in VB-Evaluation ('1 +')", listener.ToString)
    End Sub

    <Fact>
    Public Sub InitializesAgainAfterFinalize()
        ' VBXEvaluate must still work after myFinalize, so it has to set itself up again on first
        ' use.
        ISHVBXEvaluator.myFinalize()
        Assert.Equal("3", ISHVBXEvaluator.VBXEvaluate("1+2"))
    End Sub

    <Theory>
    <InlineData("VBX_iif(""2>1"", ""ja"", ""nein"")", """ja""")>
    <InlineData("VBX_iif(""2<1"", ""ja"", ""nein"")", """nein""")>
    <InlineData("VBX_StartsWithNUMBER(""1abc"")", "True")>
    <InlineData("VBX_replace(""a-b"", ""-"", ""+"")", "a+b")>
    <InlineData("VBX_TVN(""Abc12"")", "Abc")>
    <InlineData("VBX_TNN(""xxx00Abc"")", "Abc")>
    <InlineData("VBX_StringPart(""a.b.c"", 2, ""."")", """b""")>
    <InlineData("VBX_like(""abc"", ""a*"")", """True""")>
    <InlineData("VBX_like(""abc"", ""b*"")", """False""")>
    Public Sub EvaluatesFormulaFunctions(ByVal Formula As String, ByVal Expected As String)
        Assert.Equal(Expected, ISHVBXEvaluator.VBXEvaluate(Formula))
    End Sub

    <Fact>
    Public Sub StringPartRules()
        Assert.Equal("c", TORTERIOString.TORTERIO_StringPart("a.b.c", 1, "R."))
        Assert.Equal("a", TORTERIOString.TORTERIO_StringPart("a.b.c", 1, "L."))
        Assert.Equal("c", TORTERIOString.TORTERIO_StringPart("a-b.c", 3, "-,."))
        Assert.Equal("", TORTERIOString.TORTERIO_StringPart("a.b", 3, "."))
        Assert.Equal("", TORTERIOString.TORTERIO_StringPart("a.b", 0, "."))
    End Sub

End Class
