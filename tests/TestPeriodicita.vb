''' <summary>
''' Checks how the activities stored in tabatti fix a periodicity. GetTipoAttivita works per company
''' and year, while EsisteDittaTrim and ImpostaQuartoTrim look at the companies whose anaziva row
''' names CG in ai_codditcg.
''' </summary>
Public Class TestPeriodicita
    Inherits ProvaDb

    Private Const ColAtti As String = "codditt, tb_anno, tb_codatti, tb_atmentri"

    <Fact>
    Public Sub EsisteDittaTrimEImpostaQuartoTrim_LeggonoLeAttivitaTrimestrali()
        Const ColAi As String = "codditt, ai_aanno, ai_codditcg, ai_dtinivagr, ai_dtfiivagr"
        Inserisci("tabatti", ColAtti, "CG", Anno, 1, "T")
        Inserisci("tabatti", ColAtti, "CG", Anno, 2, "M")
        Inserisci("anaziva", ColAi, "CG", Anno, "CG", New Date(Anno, 1, 1), New Date(Anno, 12, 31))
        ' TARDI's activity is a lower-case "t", and it joins the group only on 2 October. Neither
        ' TARDI nor CG, which has one quarterly and one monthly activity, makes EsisteDittaTrim
        ' True.
        Inserisci("tabatti", ColAtti, "TARDI", Anno, 1, "t")
        Inserisci("anaziva", ColAi, "TARDI", Anno, "CG", New Date(Anno, 10, 2), New Date(Anno, 12, 31))
        Dim dtt As DataTable = Nothing

        Assert.False(oGest.EsisteDittaTrim("CG", Anno))
        Inserisci("tabatti", ColAtti, "TRIM", Anno, 1, "T")
        Inserisci("anaziva", ColAi, "TRIM", Anno, "CG", New Date(Anno, 1, 1), New Date(Anno, 12, 31))
        ' TRIM, quarterly only and in the group all year, is enough to make it True.
        Assert.True(oGest.EsisteDittaTrim("CG", Anno))

        Assert.True(oGest.ImpostaQuartoTrim("CG", Anno, dtt))
        ' Only activity 1 comes back, and activity 2, which is monthly, is left out.
        Assert.Equal({1S}, dtt.Rows.Cast(Of DataRow).Select(Function(dr) CShort(dr("tb_codatti"))))
    End Sub

    <Fact>
    Public Sub GetTipoAttivita_MensileTrimestraleEntrambeONessuna()
        Inserisci("tabatti", ColAtti, "MM", Anno, 1, "M")
        ' The lower-case "m" still counts as monthly, since MM gives "M".
        Inserisci("tabatti", ColAtti, "MM", Anno, 2, "m")
        Inserisci("tabatti", ColAtti, "TT", Anno, 1, "T")
        Inserisci("tabatti", ColAtti, "EE", Anno, 1, "T")
        Inserisci("tabatti", ColAtti, "EE", Anno, 2, "M")

        Assert.Equal("M", oGest.GetTipoAttivita("MM", Anno))
        Assert.Equal("T", oGest.GetTipoAttivita("TT", Anno))
        Assert.Equal("E", oGest.GetTipoAttivita("EE", Anno))
        ' A year with no activities for MM gives "E".
        Assert.Equal("E", oGest.GetTipoAttivita("MM", Anno + 1))
    End Sub

End Class
