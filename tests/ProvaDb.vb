<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Base of the tests: a CLDCTGEST joined to the database stand-in as a caller joins it, on host
''' tables emptied before each test, with CTTESTATE and CTRIGHE in place and empty.
''' </summary>
Public MustInherit Class ProvaDb

    Protected Const Anno As Integer = 2024
    Protected ReadOnly oApp As New CLE__APP
    Protected ReadOnly oGest As New CLDCTGEST

    Protected Sub New()
        oApp.Db.Nome = "sytavan_ditta"
        oApp.DbPrc.Nome = "sytavan_prc"
        oGest.Init(oApp)
        For Each strTabella As String In {"tablipe", "tabatti", "anaziva", "moviva", "anagra", "tabduri", _
                                          "tabciva", "tabcauc", "tabanaz", "estromis", "sytavan_prc.settings"}
            Esegui("DELETE FROM " & strTabella)
        Next
        Assert.True(oGest.EsistonoTabelle(""))
        Esegui("DELETE FROM cttestate")
        Esegui("DELETE FROM ctrighe")
    End Sub

    ''' <summary>Adds back the optional columns that a test dropped.</summary>
    Protected Sub RipristinaCampi()
        For Each strCampo As String In {"tabciva ADD COLUMN IF NOT EXISTS tb_art15", "tabduri ADD COLUMN IF NOT EXISTS tb_ftfig", _
                                        "anagra ADD COLUMN IF NOT EXISTS an_ckfe"}
            Esegui("ALTER TABLE " & strCampo & " varchar(1) NOT NULL DEFAULT 'N'")
        Next
    End Sub

    ''' <summary>Runs strSQL on the company database with oValori as @p0, @p1, ...</summary>
    Protected Function Esegui(ByVal strSQL As String, ParamArray oValori() As Object) As Object
        Dim csb As New MySqlConnectionStringBuilder(If(Environment.GetEnvironmentVariable("SYTAVAN_DB"), _
                                                       "Server=/tmp/sytavan-mariadb/mysqld.sock;User ID=root"))
        csb.Database = oApp.Db.Nome
        Using cn As New MySqlConnection(csb.ConnectionString), cmd As New MySqlCommand(strSQL, cn)
            cn.Open()
            For i As Integer = 0 To oValori.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, oValori(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Inserts one row: strColonne is the column list, oValori its values.</summary>
    Protected Sub Inserisci(ByVal strTabella As String, ByVal strColonne As String, ParamArray oValori() As Object)
        Esegui("INSERT INTO " & strTabella & " (" & strColonne & ") VALUES (" & _
               String.Join(", ", oValori.Select(Function(o, i) "@p" & i)) & ")", oValori)
    End Sub

End Class
