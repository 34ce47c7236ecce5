' Evaluates each command-line argument as a formula and prints it with its result.
Module Program
    Sub Main(ByVal Args() As String)
        For Each formula As String In Args
            Console.WriteLine(formula & "  ->  " & ISHVBXEvaluator.VBXEvaluate(formula))
        Next
    End Sub
End Module
