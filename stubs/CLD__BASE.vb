''' <summary>
''' Stand-in for the host framework's data-layer base class: runs the SQL that a derived class
''' builds on the database stand-in (MariaDB through MySqlConnector, started by db.sh), with one
''' transaction at a time, the INSERT text builders, the stored settings and the custom-class
''' hook. SYTAVAN_DB, a MySqlConnector connection string, points it at the server; the database
''' comes from oApp. Only CREATE and ALTER text is adapted from SQL Server's dialect.
''' </summary>
Public Class CLD__BASE

    Public oApp As CLE__APP
    Public CustomClass As Object = Nothing
    Private oTrans As DbTransaction = Nothing

    Public Overridable Sub Init(ByVal oApplicazione As CLE__APP)
        oApp = oApplicazione
    End Sub

    Private Function Connetti(ByVal nDb As CLE__APP.DBTIPO) As MySqlConnection
        Dim csb As New MySqlConnectionStringBuilder(If(Environment.GetEnvironmentVariable("SYTAVAN_DB"), _
                                                       "Server=/tmp/sytavan-mariadb/mysqld.sock;User ID=root"))
        csb.Database = If(nDb = CLE__APP.DBTIPO.DBPRC, oApp.DbPrc.Nome, oApp.Db.Nome)
        Dim cn As New MySqlConnection(csb.ConnectionString)
        cn.Open()
        Return cn
    End Function

    Public Function OpenRecordset(ByVal strSQL As String) As DataTable
        Return OpenRecordset(strSQL, CLE__APP.DBTIPO.DBAZI)
    End Function

    Public Function OpenRecordset(ByVal strSQL As String, ByVal nDb As CLE__APP.DBTIPO) As DataTable
        Dim dtt As New DataTable
        Using cn As MySqlConnection = Connetti(nDb), da As New MySqlDataAdapter(strSQL, cn)
            da.Fill(dtt)
        End Using
        Return dtt
    End Function

    ''' <summary>Adds the result to ds (a new DataSet when Nothing) as the table strTabella.</summary>
    Public Function OpenRecordset(ByVal strSQL As String, Optional ByVal nDb As CLE__APP.DBTIPO = CLE__APP.DBTIPO.DBAZI, _
                                  Optional ByVal strTabella As String = "", Optional ByVal ds As DataSet = Nothing) As DataSet
        If ds Is Nothing Then ds = New DataSet
        Using cn As MySqlConnection = Connetti(nDb), da As New MySqlDataAdapter(strSQL, cn)
            da.Fill(ds, strTabella)
        End Using
        Return ds
    End Function

    ''' <summary>
    ''' Gives the rows that an INSERT, UPDATE or DELETE touched and -1 for any other statement.
    ''' On the connection of ApriTrans the statement joins its transaction.
    ''' </summary>
    Public Function Execute(ByVal strSQL As String, Optional ByVal nDb As CLE__APP.DBTIPO = CLE__APP.DBTIPO.DBAZI, _
                            Optional ByVal cn As DbConnection = Nothing) As Integer
        Dim strTesto As String = strSQL.Trim
        If Regex.IsMatch(strTesto, "^(CREATE|ALTER)\b", RegexOptions.IgnoreCase) Then strTesto = AdattaDDL(strTesto)
        Dim cnUsata As DbConnection = If(cn, Connetti(nDb))
        Try
            Using cmd As DbCommand = cnUsata.CreateCommand()
                cmd.CommandText = strTesto
                If oTrans IsNot Nothing AndAlso oTrans.Connection Is cnUsata Then cmd.Transaction = oTrans
                Dim nRighe As Integer = cmd.ExecuteNonQuery()
                Return If(Regex.IsMatch(strTesto, "^(INSERT|UPDATE|DELETE)\b", RegexOptions.IgnoreCase), nRighe, -1)
            End Using
        Finally
            If cn Is Nothing Then cnUsata.Dispose()
        End Try
    End Function

    Private Shared Function AdattaDDL(ByVal strSQL As String) As String
        Dim s As String = Regex.Replace(strSQL, "\[dbo\]\.", "", RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "\b(TEXTIMAGE_)?ON\s+\[PRIMARY\]", "", RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "\bCONSTRAINT\s+\[?\w+\]?\s+(?=DEFAULT\b)", "", RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "\bCLUSTERED\b", "", RegexOptions.IgnoreCase)
        s = Regex.Replace(s, "\[(\w+)\]", "$1")
        s = Regex.Replace(s, "\bmoney\b", "decimal(19,4)", RegexOptions.IgnoreCase)
        Return Regex.Replace(s, "\bn?varchar\s*\(\s*max\s*\)", "longtext", RegexOptions.IgnoreCase)
    End Function

    ''' <summary>A new open connection to the company database.</summary>
    Public Function ApriDB() As DbConnection
        Return Connetti(CLE__APP.DBTIPO.DBAZI)
    End Function

    Public Sub ApriTrans(ByVal cn As DbConnection)
        oTrans = cn.BeginTransaction()
    End Sub

    Public Sub ChiudiTrans()
        oTrans.Commit()
        oTrans = Nothing
    End Sub

    Public Sub AnnullaTrans()
        oTrans.Rollback()
        oTrans = Nothing
    End Sub

    Public ReadOnly Property IsInTrans As Boolean
        Get
            Return oTrans IsNot Nothing
        End Get
    End Property

    ''' <summary>"(columns)" for an INSERT of a row of dtt: every column but the server-kept ts.</summary>
    Public Function GetQueryInsertField(ByVal dtt As DataTable, ByVal strPrefisso As String) As String
        Return "(" & String.Join(", ", ColonneInsert(dtt).Select(Function(dc) dc.ColumnName)) & ")"
    End Function

    ''' <summary>"(values)" matching GetQueryInsertField; an empty value takes the column's default.</summary>
    Public Function GetQueryInsertValue(ByVal dtt As DataTable, ByVal dr As DataRow, ByVal strPrefisso As String) As String
        Return "(" & String.Join(", ", ColonneInsert(dtt).Select(Function(dc) ValoreSQL(dr(dc)))) & ")"
    End Function

    Private Shared Function ColonneInsert(ByVal dtt As DataTable) As IEnumerable(Of DataColumn)
        Return dtt.Columns.Cast(Of DataColumn)().Where(Function(dc) dc.ColumnName.ToLower <> "ts")
    End Function

    Private Shared Function ValoreSQL(ByVal oVal As Object) As String
        If oVal Is Nothing OrElse IsDBNull(oVal) Then Return "DEFAULT"
        If TypeOf oVal Is String Then Return CStrSQL(oVal)
        If TypeOf oVal Is Date Then Return CDataSQL(oVal)
        If TypeOf oVal Is Boolean Then Return If(CBool(oVal), "1", "0")
        Return Convert.ToString(oVal, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The setting stored in the DBPRC database, else strDefault.</summary>
    Public Function GetSettingBus(ByVal strProgramma As String, ByVal strSezione As String, ByVal strSottoSezione As String, _
                                  ByVal strChiave As String, ByVal strDefault As String, ParamArray oAltri() As Object) As String
        Using cn As MySqlConnection = Connetti(CLE__APP.DBTIPO.DBPRC), _
              cmd As New MySqlCommand("SELECT valore FROM settings WHERE programma = @programma AND sezione = @sezione" & _
                                      " AND sottosezione = @sottosezione AND chiave = @chiave", cn)
            cmd.Parameters.AddWithValue("@programma", strProgramma)
            cmd.Parameters.AddWithValue("@sezione", strSezione)
            cmd.Parameters.AddWithValue("@sottosezione", strSottoSezione)
            cmd.Parameters.AddWithValue("@chiave", strChiave)
            Dim oVal As Object = cmd.ExecuteScalar()
            Return If(oVal Is Nothing OrElse IsDBNull(oVal), strDefault, CStr(oVal))
        End Using
    End Function

    ''' <summary>
    ''' False while no custom class is set. Otherwise calls the custom class's public method with
    ''' the name and parameter types of mbMetodo, passing Params (ByRef values come back in it),
    ''' and hands back its result in oRis.
    ''' </summary>
    Public Function CheckInvokeCustomFunction(ByVal oCustom As Object, ByVal oChiamante As Object, ByVal mbMetodo As System.Reflection.MethodBase, _
                                              ByVal Params As ArrayList, ByRef oRis As Object) As Boolean
        If oCustom Is Nothing Then Return False
        Dim miCustom As System.Reflection.MethodInfo = oCustom.GetType().GetMethod(mbMetodo.Name, _
            mbMetodo.GetParameters().Select(Function(p) p.ParameterType).ToArray())
        If miCustom Is Nothing Then Return False
        Dim oArgs() As Object = Params.ToArray()
        oRis = miCustom.Invoke(oCustom, oArgs)
        For i As Integer = 0 To oArgs.Length - 1
            Params(i) = oArgs(i)
        Next
        Return True
    End Function

End Class
