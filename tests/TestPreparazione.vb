Public Class TestPreparazione
    Inherits ProvaDb

    <Fact>
    Public Sub EsistonoTabelle_CreaLeTabelleELeRegistraInOrdertbl()
        Esegui("DROP TABLE cttestate")
        Esegui("DROP TABLE ctrighe")
        Esegui("DELETE FROM ordertbl")
        Inserisci("ordertbl", "ot_order, ot_nometab", 57, "ANAGRA")
        Dim strErrore As String = ""

        Assert.True(oGest.EsistonoTabelle(strErrore))

        Assert.Equal("", strErrore)
        Assert.Equal(58, CInt(Esegui("SELECT ot_order FROM ordertbl WHERE ot_nometab = 'CTTESTATE'")))
        Assert.Equal(59, CInt(Esegui("SELECT ot_order FROM ordertbl WHERE ot_nometab = 'CTRIGHE'")))
        Assert.Equal(0L, CLng(Esegui("SELECT COUNT(*) FROM cttestate")))
        Assert.Equal(0L, CLng(Esegui("SELECT COUNT(*) FROM ctrighe")))
    End Sub

End Class
