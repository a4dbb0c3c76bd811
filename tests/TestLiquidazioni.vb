''' <summary>
''' Checks the methods that read stored figures for a period. Elabora reads tablipe for one quarter
''' and periodicity, GetEstromiss and EstromisDaMensATrim read estromis for one month, and
''' ImpostaIvaEsigDetrGruppo sums a group's companies over a date range. Each test inserts rows that
''' should be picked next to rows that should not, so every assertion shows exactly which rows
''' count.
''' </summary>
Public Class TestLiquidazioni
    Inherits ProvaDb

    Private Const Col As String = "codditt, tb_lipeanno, tb_lipemese, tb_lpmentri, tb_lipecodatti, tb_totivadov"

    <Fact>
    Public Sub Elabora_LeggeLeLiquidazioniDelTrimestrePerPeriodicita()
        ' The months go in out of order, and the "M" read must give them back as 4, 5, 6.
        For Each nMese As Integer In {6, 4, 5}
            Inserisci("tablipe", Col, "D", Anno, nMese, "M", 0, nMese)
        Next
        ' For "T" in the second quarter only the month-6 row of activity 0 counts, giving 60.
        ' Month 3 lies outside the quarter, and the activity -1 row is read only by the call whose
        ' fourth argument is True.
        Inserisci("tablipe", Col, "D", Anno, 6, "T", 0, 60)
        Inserisci("tablipe", Col, "D", Anno, 3, "T", 0, 30)
        Inserisci("tablipe", Col, "D", Anno, 6, "T", -1, 99)
        Dim dtt As DataTable = Nothing

        Assert.True(oGest.Elabora("D", Anno, "T", False, False, True, False, False, dtt))
        Assert.Equal({60D}, dtt.Rows.Cast(Of DataRow).Select(Function(dr) CDec(dr("tb_totivadov"))))

        oGest.Elabora("D", Anno, "M", False, False, True, False, False, dtt)
        Assert.Equal({4S, 5S, 6S}, dtt.Rows.Cast(Of DataRow).Select(Function(dr) CShort(dr("tb_lipemese"))))

        ' With "E" and the fourth argument True, the result is just the activity -1 row, 99.
        oGest.Elabora("D", Anno, "E", True, False, True, False, False, dtt)
        Assert.Equal({99D}, dtt.Rows.Cast(Of DataRow).Select(Function(dr) CDec(dr("tb_totivadov"))))
    End Sub

    <Fact>
    Public Sub GetEstromiss_SommaGliStorniDelMesePerOrigine()
        Const ColEs As String = "codditt, es_lipeanno, es_lipemese, es_lpmentri, es_origestr, es_importo"
        Inserisci("estromis", ColEs, "D", Anno, 3, "T", "V", 100)
        Inserisci("estromis", ColEs, "D", Anno, 3, "T", "V", 50)
        Inserisci("estromis", ColEs, "D", Anno, 3, "M", "V", 7)
        Inserisci("estromis", ColEs, "D", Anno, 3, "M", "M", 40)
        Inserisci("estromis", ColEs, "D", Anno, 2, "M", "M", 9)

        ' 150 is 100 + 50, the "T" rows of month 3 with origin "V". For "M" only the origin "V"
        ' row, 7, counts. EstromisDaMensATrim gives 40 instead, the month-3 "M" row of origin "M",
        ' and leaves out month 2's 9.
        Assert.Equal(150D, oGest.GetEstromiss("D", Anno, 3, "T"))
        Assert.Equal(7D, oGest.GetEstromiss("D", Anno, 3, "M"))
        Assert.Equal(0D, oGest.GetEstromiss("D", Anno, 6, "T"))
        Assert.Equal(40D, oGest.EstromisDaMensATrim("D", Anno, 3))
    End Sub

    <Fact>
    Public Sub ImpostaIvaEsigDetrGruppo_SommaIvaDelleDitteDelGruppoNelTrimestre()
        Const ColAi As String = "codditt, ai_aanno, ai_codditcg, ai_dtinivagr, ai_dtfiivagr"
        Inserisci("anaziva", ColAi, "MEMBRO", Anno, "CG", New Date(Anno, 1, 1), New Date(Anno, 12, 31))
        Inserisci("anaziva", ColAi, "TARDI", Anno, "CG", New Date(Anno, 2, 1), New Date(Anno, 12, 31))
        For Each strDitta As String In {"MEMBRO", "TARDI"}
            Inserisci("tablipe", "codditt, tb_lipeanno, tb_lipemese, tb_lpmentri, tb_lipecodatti, tb_ivadavers, tb_interessi, tb_ivaacredi", _
                      strDitta, Anno, 2, "M", 0, 500, 5, 200)
        Next
        Dim dtt As DataTable = Nothing

        ' TARDI joins the group on 1 February, after the start of the range, while MEMBRO is in
        ' for the whole year.
        Assert.True(oGest.ImpostaIvaEsigDetrGruppo("CG", Anno, "01/01/" & Anno, "31/03/" & Anno, "M", dtt))

        ' The result is one row of 305, which is 500 + 5 - 200 for a single company, not 610 for
        ' both.
        Assert.Equal({305D}, dtt.Rows.Cast(Of DataRow).Select(Function(dr) CDec(dr("SOMMA"))))
    End Sub

End Class
