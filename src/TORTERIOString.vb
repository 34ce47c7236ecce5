''' <summary>
''' String-Funktionen der Tools
''' </summary>
''' <remarks></remarks>
Public Class TORTERIOString

    ''' <summary>
    ''' liefert den Teil Nr. Part (ab 1) des Strings, geteilt an jedem der Splitter - sonst ""
    ''' </summary>
    ''' <param name="Str"></param>
    ''' <param name="Part"></param>
    ''' <param name="SplitChar">Kommaseparierte Splitter; ein führendes L/R zählt die Teile von links/rechts</param>
    ''' <remarks>("a.b.c", 2, ".") -> "b"    ("a.b.c", 1, "R.") -> "c"</remarks>
    Public Shared Function TORTERIO_StringPart(ByVal Str As String, ByVal Part As Integer, ByVal SplitChar As String) As String
        Dim fromRight As Boolean = False
        Dim splitters() As String = SplitChar.Split(","c)
        For i As Integer = 0 To splitters.GetUpperBound(0)
            If splitters(i).Length > 1 AndAlso (splitters(i).StartsWith("L") OrElse splitters(i).StartsWith("R")) Then
                fromRight = fromRight OrElse splitters(i).StartsWith("R")
                splitters(i) = Mid(splitters(i), 2)
            End If
        Next
        Dim parts() As String = Str.Split(splitters, StringSplitOptions.None)
        If Part < 1 OrElse Part > parts.Length Then
            Return ""
        End If
        If fromRight Then
            Return parts(parts.Length - Part)
        End If
        Return parts(Part - 1)
    End Function

End Class
