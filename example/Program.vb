''' <summary>
''' Example: a caller's part for one quarter of a company. Arguments: company, year, quarter (1-4).
''' </summary>
Module Program

    ''' <summary>
    ''' Arguments are read by position with no checks: fewer than three make args throw
    ''' IndexOutOfRangeException, and a year or quarter that is not a number makes CInt throw.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Dim strDitta As String = args(0)
        Dim nAnno As Integer = CInt(args(1))
        Dim nTrim As Integer = CInt(args(2))
        Dim strErrore As String = ""

        Dim oApp As New CLE__APP
        ' Every connection takes its database name from oApp when it opens, so both names are set
        ' before any call below reaches a database; DbPrc is the one used for DBPRC queries and
        ' for GetSettingBus.
        oApp.Db.Nome = "sytavan_ditta"
        oApp.DbPrc.Nome = "sytavan_prc"
        Dim oGest As New CLDCTGEST
        oGest.Init(oApp)

        Console.WriteLine("EsistonoTabelle: " & oGest.EsistonoTabelle(strErrore) & " " & strErrore)
        Console.WriteLine("ControllaEsistenzaVoceMenu: " & oGest.ControllaEsistenzaVoceMenu(strErrore) & " " & strErrore)

        ' Gives "M", "T" or "E". TestPeriodicita shows that "E" covers both a mix of activities
        ' and a year with no activities at all.
        Dim strPeriodicita As String = oGest.GetTipoAttivita(strDitta, nAnno)
        Console.WriteLine("GetTipoAttivita: " & strPeriodicita)

        Dim dttLiq As DataTable = Nothing
        ' Exactly one of the four quarter flags is True; for example, nTrim = 2 gives False, True,
        ' False, False. A quarter outside 1-4 sets none of them.
        oGest.Elabora(strDitta, nAnno, strPeriodicita, False, nTrim = 1, nTrim = 2, nTrim = 3, nTrim = 4, dttLiq)
        Dim dIvaDovuta As Decimal = 0
        For Each drLiq As DataRow In dttLiq.Rows
            Console.WriteLine("Elabora: mese " & drLiq("tb_lipemese") & " " & drLiq("tb_lpmentri") & " IVA dovuta " & drLiq("tb_totivadov"))
            dIvaDovuta += CDec(drLiq("tb_totivadov"))
        Next

        ' For nTrim = 2 in 2024 the start is the 1st of month 2*3-2 = 4. The end is 1 June plus
        ' one month less one day, which is 30 June. A quarter outside 1-4 gives month 0 or 13, and
        ' New Date throws.
        Dim strDatini As String = New Date(nAnno, nTrim * 3 - 2, 1).ToString("dd/MM/yyyy")
        Dim strDatfin As String = New Date(nAnno, nTrim * 3, 1).AddMonths(1).AddDays(-1).ToString("dd/MM/yyyy")
        Dim dVp2, dVp3, dVp2Mentri, dVp3Mentri As Decimal
        ' With "E" the totals of both periodicities are added together, with one GetVp2Vp3 call
        ' for each. Otherwise there is a single call with the company's own periodicity.
        For Each strMentri As String In If(strPeriodicita = "E", {"M", "T"}, {strPeriodicita})
            oGest.GetVp2Vp3(strDitta, nAnno, strDatini, strDatfin, strMentri, dVp2Mentri, dVp3Mentri)
            dVp2 += dVp2Mentri
            dVp3 += dVp3Mentri
        Next
        Console.WriteLine("GetVp2Vp3 " & strDatini & "-" & strDatfin & ": VP2 " & dVp2 & ", VP3 " & dVp3)

        Dim nProgr As Integer
        Dim ds As DataSet = Nothing
        ' As TestComunicazioni checks, this gives 1 when the company has no header for the year,
        ' and otherwise the year's highest ctt_progr plus one.
        oGest.GetProgressivo(strDitta, nAnno, nProgr)
        ' Progressive -1 and year 0 give both tables with no rows. They serve only to supply the
        ' columns for NewRow.
        oGest.Apri(strDitta, -1, 0, ds)
        Dim drTesta As DataRow = ds.Tables("CTTESTATE").NewRow()
        drTesta("codditt") = strDitta
        drTesta("ctt_progr") = nProgr
        drTesta("ctt_annoimp") = nAnno
        drTesta("ctt_descr") = "Comunicazione " & nTrim & "° trimestre " & nAnno
        ds.Tables("CTTESTATE").Rows.Add(drTesta)
        Dim drRiga As DataRow = ds.Tables("CTRIGHE").NewRow()
        drRiga("codditt") = strDitta
        drRiga("ctr_progr") = nProgr
        drRiga("ctr_annoimp") = nAnno
        drRiga("ctr_modulo") = 1
        drRiga("ctr_trimestre") = nTrim
        drRiga("ctr_totoperatt") = dVp2
        drRiga("ctr_totoperpass") = dVp3
        drRiga("ctr_ivadovuta") = dIvaDovuta
        ds.Tables("CTRIGHE").Rows.Add(drRiga)
        ' If either INSERT fails, neither row stays, and Salva throws an NTSException that carries
        ' the failing SQL.
        Console.WriteLine("Salva: progressivo " & nProgr & " " & oGest.Salva(strDitta, nProgr, nAnno, ds))

        Dim dsZoom As DataSet = Nothing
        oGest.ApriZoom(strDitta, dsZoom)
        For Each drZoom As DataRow In dsZoom.Tables("ZOOM").Rows
            Console.WriteLine("ApriZoom: " & drZoom("ctt_progr") & " " & drZoom("ctt_annoimp") & " " & drZoom("xx_periodicita") & " " & drZoom("ctt_descr"))
        Next
    End Sub

End Module
