''' <summary>
''' Stand-in for the host framework's application object: the names of the two databases, the
''' error context and the translation call that CLDCTGEST uses. There are no translations here,
''' so Tr gives the text back.
''' </summary>
Public Class CLE__APP

    Public Enum DBTIPO
        DBAZI = 0 'database della ditta
        DBPRC = 1 'database di MENUPOP, accmoduli e impostazioni
    End Enum

    Public Class CLE__DB
        Public Nome As String = ""
        Public SQLUnicode As Boolean = False
    End Class

    Public Db As New CLE__DB
    Public DbPrc As New CLE__DB
    Public InfoError As String = ""

    Public Function Tr(ByVal oObj As Object, ByVal lId As Long, ByVal strTesto As String) As String
        Return strTesto
    End Function

End Class
