''' <summary>
''' Stand-in for the host framework's conversion and SQL literal helpers, as CLDCTGEST calls
''' them, writing MariaDB's literals. Empty values (Nothing, DBNull, "") give 0, "" or DataVuota.
''' </summary>
Public Module CLN__STD

    Public ReadOnly DataVuota As Date = New Date(1900, 1, 1)

    Public Function NTSCStr(ByVal oVal As Object) As String
        If oVal Is Nothing OrElse IsDBNull(oVal) Then Return ""
        Return CStr(oVal)
    End Function

    Public Function NTSCInt(ByVal oVal As Object) As Integer
        If NTSCStr(oVal).Trim = "" Then Return 0
        Return CInt(oVal)
    End Function

    Public Function NTSCDec(ByVal oVal As Object) As Decimal
        If NTSCStr(oVal).Trim = "" Then Return 0
        Return CDec(oVal)
    End Function

    ''' <summary>Strings are read as dd/MM/yyyy.</summary>
    Public Function NTSCDate(ByVal oVal As Object) As Date
        If TypeOf oVal Is Date Then Return CDate(oVal)
        If NTSCStr(oVal).Trim = "" Then Return DataVuota
        Return Date.ParseExact(NTSCStr(oVal).Trim, "d/M/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None)
    End Function

    Public Function CStrSQL(ByVal oVal As Object) As String
        Return "'" & NTSCStr(oVal).Replace("'", "''") & "'"
    End Function

    Public Function CDataSQL(ByVal oVal As Object) As String
        Return "'" & NTSCDate(oVal).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
    End Function

    Public Function CDblSQL(ByVal oVal As Object) As String
        Return NTSCDec(oVal).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The message for NTSException: where, the exception's text and the SQL that failed.</summary>
    Public Function GestError(ByVal ex As Exception, ByVal oObj As Object, ByVal strSQL As String, ByVal strInfo As String) As String
        Dim strMsg As String = TypeName(oObj) & ": " & ex.Message
        If strSQL <> "" Then strMsg &= vbCrLf & "SQL: " & strSQL
        If strInfo <> "" Then strMsg &= vbCrLf & strInfo
        Return strMsg
    End Function

End Module
