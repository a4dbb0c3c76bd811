''' <summary>
''' Checks the setup that callers run before use. EsistonoTabelle creates or completes CTTESTATE and
''' CTRIGHE and records them in ordertbl, ControlleEsistenzaCampi reports three optional columns,
''' and ControllaEsistenzaVoceMenu adds the program's menu entry and module right. Tests that drop
''' columns or set the server read-only restore them in Finally, because ProvaDb's constructor and
''' later tests rely on them.
''' </summary>
Public Class TestPreparazione
    Inherits ProvaDb

    <Fact>
    Public Sub EsistonoTabelle_CreaLeTabelleELeRegistraInOrdertbl()
        Esegui("DROP TABLE cttestate")
        Esegui("DROP TABLE ctrighe")
        Esegui("DELETE FROM ordertbl")
        ' With only ANAGRA at 57 in ordertbl, the new tables take the next numbers, CTTESTATE 58
        ' and then CTRIGHE 59.
        Inserisci("ordertbl", "ot_order, ot_nometab", 57, "ANAGRA")
        Dim strErrore As String = ""

        Assert.True(oGest.EsistonoTabelle(strErrore))

        Assert.Equal("", strErrore)
        Assert.Equal(58, CInt(Esegui("SELECT ot_order FROM ordertbl WHERE ot_nometab = 'CTTESTATE'")))
        Assert.Equal(59, CInt(Esegui("SELECT ot_order FROM ordertbl WHERE ot_nometab = 'CTRIGHE'")))
        Assert.Equal(0L, CLng(Esegui("SELECT COUNT(*) FROM cttestate")))
        Assert.Equal(0L, CLng(Esegui("SELECT COUNT(*) FROM ctrighe")))
        Assert.True(EsisteCampo("ctrighe", "ctr_opstraor") And EsisteCampo("ctrighe", "ctr_metodo"))
    End Sub

    Private Function EsisteCampo(ByVal strTabella As String, ByVal strCampo As String) As Boolean
        Return CLng(Esegui("SELECT COUNT(*) FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE()" & _
                           " AND TABLE_NAME = @p0 AND COLUMN_NAME = @p1", strTabella, strCampo)) > 0
    End Function

    <Fact>
    Public Sub EsistonoTabelle_AggiungeICampiMancantiENonCreaNullaInSolaLettura()
        ' Columns missing from an existing table are added back without the table being recreated.
        Esegui("ALTER TABLE ctrighe DROP COLUMN ctr_opstraor, DROP COLUMN ctr_metodo")
        Assert.True(oGest.EsistonoTabelle(""))
        Assert.True(EsisteCampo("ctrighe", "ctr_opstraor") And EsisteCampo("ctrighe", "ctr_metodo"))

        Dim strErrore As String = ""
        Esegui("ALTER TABLE ctrighe DROP COLUMN ctr_metodo")
        ' read_only is global to the server, so the Finally must reset it, or every later test
        ' that writes would fail.
        Esegui("SET GLOBAL read_only = 1")
        Try
            ' A missing column is not added in read-only mode, and neither is a missing table.
            ' Both cases return False with a message containing "sola lettura".
            Assert.False(oGest.EsistonoTabelle(strErrore))
            Assert.Contains("sola lettura", strErrore)
            Assert.False(EsisteCampo("ctrighe", "ctr_metodo"))

            Esegui("DROP TABLE cttestate")
            strErrore = ""
            Assert.False(oGest.EsistonoTabelle(strErrore))
            Assert.Contains("sola lettura", strErrore)
            Assert.False(EsisteCampo("cttestate", "ctt_progr"))
        Finally
            Esegui("SET GLOBAL read_only = 0")
        End Try
    End Sub

    <Fact>
    Public Sub ControlleEsistenzaCampi_DiceQualiCampiFacoltativiEsistono()
        Dim bArt15, bFtfig, bCkfe As Boolean
        ' With all three columns present, every flag is True.
        Assert.True(oGest.ControlleEsistenzaCampi(bArt15, bFtfig, bCkfe))
        Assert.True(bArt15 And bFtfig And bCkfe)

        Esegui("ALTER TABLE tabciva DROP COLUMN tb_art15")
        Esegui("ALTER TABLE anagra DROP COLUMN an_ckfe")
        Try
            oGest.ControlleEsistenzaCampi(bArt15, bFtfig, bCkfe)
            Assert.Equal({False, True, False}, {bArt15, bFtfig, bCkfe})
            Esegui("ALTER TABLE tabduri DROP COLUMN tb_ftfig")
            ' The two-argument form leaves out the an_ckfe flag, and it still returns True when
            ' columns are missing.
            Assert.True(oGest.ControlleEsistenzaCampi(bArt15, bFtfig))
            Assert.False(bArt15 Or bFtfig)
        Finally
            ' IF NOT EXISTS lets this restore only the columns that were dropped, whichever point
            ' the test reached.
            RipristinaCampi()
        End Try
    End Sub

    <Fact>
    Public Sub ControllaEsistenzaVoceMenu_CreaVoceEModuloUnaVolta()
        ' Starting from empty tables, the first call adds BNCTGEST at level 3 under 02, 02, 20 and
        ' enables module 143 with "S", saying so in strErrore.
        Esegui("DELETE FROM sytavan_prc.menupop")
        Esegui("DELETE FROM sytavan_prc.accmoduli")
        Dim strErrore As String = ""

        Assert.True(oGest.ControllaEsistenzaVoceMenu(strErrore))
        Assert.Contains("creata la voce di menu", strErrore)
        Assert.Equal("BNCTGEST", CStr(Esegui("SELECT MnProgr FROM sytavan_prc.menupop WHERE MnLivello = '3' AND MnLiv1 = '02'" & _
                                        " AND MnLiv2 = '02' AND MnLiv3 = '20'")))
        Assert.Equal("S", CStr(Esegui("SELECT mnmd_abilit FROM sytavan_prc.accmoduli WHERE mnmd_nomprog = 'BNCTGEST' AND mnmd_modulo = 143")))

        strErrore = ""
        ' A second call finds both entries, adds nothing, and leaves strErrore empty.
        Assert.True(oGest.ControllaEsistenzaVoceMenu(strErrore))
        Assert.Equal("", strErrore)
        Assert.Equal(1L, CLng(Esegui("SELECT COUNT(*) FROM sytavan_prc.menupop")))
        Assert.Equal(1L, CLng(Esegui("SELECT COUNT(*) FROM sytavan_prc.accmoduli")))
    End Sub

End Class
