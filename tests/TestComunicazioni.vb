''' <summary>
''' Checks the numbering, opening, saving, deleting and zoom listing of the CTTESTATE headers and
''' the CTRIGHE rows, starting from the empty tables that ProvaDb leaves. Rows go in either straight
''' into the database through Inserisci or into the DataSet filled by Apri, through NuovaRiga, and
''' are then written by Salva. The results are read back through the class's own methods or through
''' Esegui. The rows of company ALTRA or of another year are there to show what each method leaves
''' out.
''' </summary>
Public Class TestComunicazioni
    Inherits ProvaDb

    ''' <summary>
    ''' Inserisci pairs its values with these columns by position, so each call's values follow this
    ''' exact order.
    ''' </summary>
    Private Const ColTesta As String = "codditt, ctt_progr, ctt_annoimp, ctt_idinvio, ctt_descr"
    Private Const ColRiga As String = "codditt, ctr_progr, ctr_annoimp, ctr_modulo, ctr_mese, ctr_trimestre"

    <Fact>
    Public Sub GetProgressivoEGetIdInvio_NumeranoUnaNuovaComunicazione()
        Dim nProgr As Integer
        Dim strIdInvio As String = ""
        ' With no headers at all, the first progressive is 1 and the send id is "00000".
        Assert.True(oGest.GetProgressivo("D", Anno, nProgr))
        Assert.Equal(1, nProgr)
        Assert.True(oGest.GetIdInvio("D", strIdInvio))
        Assert.Equal("00000", strIdInvio)

        ' For the progressive, only company D and year Anno count: 2 is the highest, so the next
        ' is 3. GetIdInvio takes no year and gives "00007", the highest id of D, and passes over
        ' ALTRA's "00009".
        Inserisci("cttestate", ColTesta, "D", 1, Anno, "00003", "a")
        Inserisci("cttestate", ColTesta, "D", 2, Anno, "00007", "b")
        Inserisci("cttestate", ColTesta, "D", 5, Anno - 1, "00005", "c")
        Inserisci("cttestate", ColTesta, "ALTRA", 9, Anno, "00009", "d")

        oGest.GetProgressivo("D", Anno, nProgr)
        Assert.Equal(3, nProgr)
        oGest.GetIdInvio("D", strIdInvio)
        Assert.Equal("00007", strIdInvio)
    End Sub

    <Fact>
    Public Sub AperturaSalvataggioECancellazione()
        Dim ds As DataSet = Nothing
        ' Progressive -1 and year 0 give both tables empty, with their columns ready for new rows.
        Assert.True(oGest.Apri("D", -1, 0, ds))
        Assert.Equal(0, ds.Tables("CTTESTATE").Rows.Count)
        Assert.Equal(0, ds.Tables("CTRIGHE").Rows.Count)
        ds.Tables("CTTESTATE").Rows.Add(NuovaRiga(ds.Tables("CTTESTATE"), "codditt", "D", "ctt_progr", 1, "ctt_annoimp", Anno, "ctt_descr", "prima"))
        ds.Tables("CTRIGHE").Rows.Add(NuovaRiga(ds.Tables("CTRIGHE"), "codditt", "D", "ctr_progr", 1, "ctr_annoimp", Anno, "ctr_modulo", 1, "ctr_totoperatt", 1000.5D))
        Assert.True(oGest.Salva("D", 1, Anno, ds))

        Assert.True(oGest.Apri("D", 1, Anno, ds))
        Assert.Equal("prima", CStr(ds.Tables("CTTESTATE").Rows(0)("ctt_descr")))
        ' ctt_prodef was never set on the new header, yet it comes back as "N", the value the
        ' column takes when it is left empty.
        Assert.Equal("N", CStr(ds.Tables("CTTESTATE").Rows(0)("ctt_prodef")))
        Assert.Equal(1000.5D, CDec(ds.Tables("CTRIGHE").Rows(0)("ctr_totoperatt")))

        ' Values changed on rows that Apri loaded are written back by the next Salva, which this
        ' test checks both through GetElaborazione and directly.
        ds.Tables("CTTESTATE").Rows(0)("ctt_descr") = "seconda"
        ds.Tables("CTRIGHE").Rows(0)("ctr_totoperatt") = 7D
        oGest.Salva("D", 1, Anno, ds)
        Dim dtt As DataTable = Nothing
        Assert.True(oGest.GetElaborazione("D", 1, Anno, dtt))
        Assert.Equal("seconda", CStr(dtt.Rows(0)("ctt_descr")))
        Assert.Equal(7D, CDec(Esegui("SELECT ctr_totoperatt FROM ctrighe")))

        ' Once both loaded rows are deleted, Salva removes them from the database, and Apri on
        ' that progressive then gives False.
        ds.Tables("CTRIGHE").Rows(0).Delete()
        ds.Tables("CTTESTATE").Rows(0).Delete()
        oGest.Salva("D", 1, Anno, ds)
        oGest.GetElaborazione("D", 1, Anno, dtt)
        Assert.Equal(0, dtt.Rows.Count)
        Assert.Equal(0L, CLng(Esegui("SELECT COUNT(*) FROM ctrighe")))
        Assert.False(oGest.Apri("D", 1, Anno, ds))
    End Sub

    ''' <summary>
    ''' Takes name and value pairs: each even position is a column name and the next item is its
    ''' value. An odd count makes oCampiValori(i + 1) throw.
    ''' </summary>
    Private Shared Function NuovaRiga(ByVal dtt As DataTable, ParamArray oCampiValori() As Object) As DataRow
        Dim dr As DataRow = dtt.NewRow()
        For i As Integer = 0 To oCampiValori.Length - 1 Step 2
            dr(CStr(oCampiValori(i))) = oCampiValori(i + 1)
        Next
        Return dr
    End Function

    <Fact>
    Public Sub Salva_AnnullaTestaERigheSeUnaIstruzioneFallisce()
        Dim ds As DataSet = Nothing
        oGest.Apri("D", -1, 0, ds)
        ds.Tables("CTTESTATE").Rows.Add(NuovaRiga(ds.Tables("CTTESTATE"), "codditt", "D", "ctt_progr", 1, "ctt_annoimp", Anno))
        ' The two CTRIGHE rows are identical, so the second INSERT fails after the header and the
        ' first row were already written.
        For i As Integer = 1 To 2
            ds.Tables("CTRIGHE").Rows.Add(NuovaRiga(ds.Tables("CTRIGHE"), "codditt", "D", "ctr_progr", 1, "ctr_annoimp", Anno, "ctr_modulo", 1))
        Next

        ' Salva throws instead of returning False. The test then checks that its message names the
        ' failing INSERT and that none of the three rows stayed.
        Dim ex As NTSException = Assert.Throws(Of NTSException)(Function() oGest.Salva("D", 1, Anno, ds))

        Assert.Contains("INSERT INTO CTRIGHE", ex.Message)
        Assert.Equal(0L, CLng(Esegui("SELECT COUNT(*) FROM cttestate")))
        Assert.Equal(0L, CLng(Esegui("SELECT COUNT(*) FROM ctrighe")))
    End Sub

    <Fact>
    Public Sub Salva_SpostaLaRigaAlNuovoModulo()
        Inserisci("cttestate", ColTesta, "D", 1, Anno, "00001", "a")
        Inserisci("ctrighe", ColRiga, "D", 1, Anno, 1, 0, 1)
        Inserisci("ctrighe", ColRiga, "D", 1, Anno, 2, 0, 1)
        Dim ds As DataSet = Nothing
        oGest.Apri("D", 1, Anno, ds)
        ' Changing ctr_modulo of a loaded row from 1 to 3 has to move that row. The result must be
        ' modules 2 and 3, not the old row with a third one added beside it.
        ds.Tables("CTRIGHE").Select("ctr_modulo = 1")(0)("ctr_modulo") = 3

        oGest.Salva("D", 1, Anno, ds)

        Assert.Equal("2,3", CStr(Esegui("SELECT GROUP_CONCAT(ctr_modulo ORDER BY ctr_modulo) FROM ctrighe")))
    End Sub

    <Fact>
    Public Sub ApriZoom_UnaLineaPerRigaConIlTrimestre()
        Inserisci("cttestate", ColTesta, "D", 1, Anno, "00001", "a")
        ' ApriZoom must give one line for each of the three rows of company D, whose labels,
        ' sorted, are the second, third and fourth quarter. The ALTRA row adds no line.
        Inserisci("ctrighe", ColRiga, "D", 1, Anno, 1, 5, 0)
        Inserisci("ctrighe", ColRiga, "D", 1, Anno, 2, 0, 3)
        Inserisci("ctrighe", ColRiga, "D", 1, Anno, 3, 0, 0)
        Inserisci("ctrighe", ColRiga, "ALTRA", 1, Anno, 1, 1, 0)
        Dim ds As DataSet = Nothing

        Assert.True(oGest.ApriZoom("D", ds))

        Assert.Equal({"2° trimestre", "3° trimestre", "4° trimestre"}, _
                     ds.Tables("ZOOM").Rows.Cast(Of DataRow).Select(Function(dr) CStr(dr("xx_periodicita"))).OrderBy(Function(s) s))
    End Sub

End Class
