''' <summary>
''' Meldungen der Tools, werden als Zeile in System.Diagnostics.Trace geschrieben
''' </summary>
''' <remarks></remarks>
Public Class TORTERIOMessaging

    <Flags()> _
    Public Enum MsgTypes
        EX = 1
        show_exception = 2
        ES_Message = 4
    End Enum

    ''' <summary>
    ''' Meldung mit Quelle ausgeben
    ''' </summary>
    ''' <remarks>Die letzten beiden Parameter werden nicht ausgewertet</remarks>
    Public Shared Sub MessageAdd(ByVal Message As String, ByVal Source As String, ByVal Ex As Exception, ByVal MsgType As MsgTypes, ByVal ShowDialog As Boolean, ByVal Owner As Object)
        Dim erg As String = MsgType.ToString & ": "
        If Not Source Is Nothing AndAlso Source.Length > 0 Then
            erg &= Source & ": "
        End If
        erg &= Message
        If Not Ex Is Nothing Then
            erg &= " (" & Ex.Message & ")"
        End If
        Trace.WriteLine(erg)
    End Sub

    ''' <summary>
    ''' Meldung ohne Quelle ausgeben
    ''' </summary>
    Public Shared Sub MessageAdd2(ByVal Message As String, ByVal Ex As Exception, ByVal MsgType As MsgTypes, ByVal ShowDialog As Boolean, ByVal Owner As Object)
        MessageAdd(Message, Nothing, Ex, MsgType, ShowDialog, Owner)
    End Sub

End Class
