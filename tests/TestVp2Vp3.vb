''' <summary>
''' Checks GetVp2Vp3, which totals mi_imponib from moviva over a date range into dVp2 for registers
''' of type V and into dVp3 for type A. It also checks GetAutofatture and GetVp2AttivitScorporo. The
''' constructor sets up company D with monthly activity 1 holding registers V1, A1, V2 and A2, five
''' accounts whose an_pariva and an_ckfe values drive the exclusions, four iva codes and a causal
''' code. Each test then adds only the movements it needs through Movimento, dated 10 February
''' unless another month is given, which falls inside the Dal-Al range.
''' </summary>
Public Class TestVp2Vp3
    Inherits ProvaDb

    ''' <summary>
    ''' The range is passed as d/M/yyyy text, the form that NTSCDate parses.
    ''' </summary>
    Private Shared ReadOnly Dal As String = "01/01/" & Anno, Al As String = "31/03/" & Anno
    Private dVp2, dVp3 As Decimal
    Private ds As DataSet = Nothing

    Public Sub New()
        Inserisci("tabatti", "codditt, tb_anno, tb_codatti, tb_atmentri", "D", Anno, 1, "M")
        For Each strReg As String In {"V1", "A1", "V2", "A2"}
            ' strReg(0) is the register type and the rest is its number; for example, "V2" gives
            ' type "V", number 2.
            Inserisci("tabduri", "codditt, tb_anno, tb_utipreg, tb_unumreg, tb_ucodatti", "D", Anno, strReg(0), CInt(strReg.Substring(1)), 1)
        Next
        ' Account 3 has an_ckfe "E" and account 5 has "I". Account 4's an_pariva, 999, equals the
        ' company's own tb_azpiva set below.
        Inserisci("anagra", "codditt, an_conto, an_pariva, an_ckfe", "D", 1, "111", " ")
        Inserisci("anagra", "codditt, an_conto, an_pariva, an_ckfe", "D", 2, "222", " ")
        Inserisci("anagra", "codditt, an_conto, an_pariva, an_ckfe", "D", 3, "333", "E")
        Inserisci("anagra", "codditt, an_conto, an_pariva, an_ckfe", "D", 4, "999", " ")
        Inserisci("anagra", "codditt, an_conto, an_pariva, an_ckfe", "D", 5, "555", "I")
        Inserisci("tabanaz", "codditt, tb_azpiva", "D", "999")
        Inserisci("tabciva", "tb_codciva, tb_desciva, tb_tipiva, tb_art15", "22", "Iva 22", 1, "N")
        Inserisci("tabciva", "tb_codciva, tb_desciva, tb_tipiva, tb_art15", "4S", "Esente", 4, "S")
        Inserisci("tabciva", "tb_codciva, tb_desciva, tb_tipiva, tb_art15", "415", "Escluso art. 15", 4, "N")
        ' Code 4S has tb_art15 "S", while 415 has the same tb_tipiva 4 but "N". Code 8 has
        ' tb_tipiva 8.
        Inserisci("tabciva", "tb_codciva, tb_desciva, tb_tipiva, tb_art15", "8", "Reverse", 8, "N")
        Inserisci("tabcauc", "tb_codcauc, tb_tipreg2", "1", " ")
    End Sub

    Private Sub Movimento(ByVal strReg As String, ByVal nConto As Integer, ByVal strIva As String, ByVal dImponib As Decimal, _
                          Optional ByVal nMese As Integer = 2)
        Inserisci("moviva", "codditt, mi_datreg3, mi_tregiva, mi_nregiva, mi_contocf, mi_codiva, mi_causale, mi_imponib", _
                  "D", New Date(Anno, nMese, 10), strReg(0), CInt(strReg.Substring(1)), nConto, strIva, "1", dImponib)
    End Sub

    Private Sub Impostazione(ByVal strChiave As String, ByVal strValore As String)
        ' Only one setting exists at a time, because the table is emptied first. Setting
        ' IgnoraRegVendNum therefore drops the earlier IgnoraRegAcqNum.
        Esegui("DELETE FROM sytavan_prc.settings")
        Esegui("INSERT INTO sytavan_prc.settings VALUES ('BSCGLIQI', 'OPZIONI', '.', @p0, @p1)", strChiave, strValore)
    End Sub

    <Fact>
    Public Sub GetVp2Vp3_ImponibiliDiVenditeEAcquistiNelPeriodo()
        Movimento("V1", 1, "22", 1000)
        Movimento("A1", 2, "22", 400)
        ' The April movement falls outside the range, so dVp2 is 1000 and dVp3 is 400.
        Movimento("V1", 1, "22", 50, 4)

        Assert.True(oGest.GetVp2Vp3("D", Anno, Dal, Al, "M", dVp2, dVp3))

        Assert.Equal({1000D, 400D}, {dVp2, dVp3})
        ' With "T" nothing counts, since activity 1 is monthly.
        oGest.GetVp2Vp3("D", Anno, Dal, Al, "T", dVp2, dVp3)
        Assert.Equal({0D, 0D}, {dVp2, dVp3})
    End Sub

    <Fact>
    Public Sub GetVp2Vp3_RegistriEsclusiDaAcquistiEVenditeSeparatamente()
        Movimento("V1", 1, "22", 1000)
        Movimento("A1", 2, "22", 400)
        Movimento("V2", 1, "22", 300)
        Movimento("A2", 2, "22", 200)

        ' IgnoraRegAcqNum "2;5" drops register 2 from dVp3 alone, giving 1000 + 300 and 400.
        Impostazione("IgnoraRegAcqNum", "2;5")
        oGest.GetVp2Vp3("D", Anno, Dal, Al, "M", dVp2, dVp3)
        Assert.Equal({1300D, 400D}, {dVp2, dVp3})

        ' IgnoraRegVendNum then drops register 2 from dVp2 alone, giving 1000 and 400 + 200.
        Impostazione("IgnoraRegVendNum", "2;5")
        oGest.GetVp2Vp3("D", Anno, Dal, Al, "M", dVp2, dVp3)
        Assert.Equal({1000D, 600D}, {dVp2, dVp3})
    End Sub

    <Fact>
    Public Sub GetVp2Vp3_RegolaArt15ETipoIva8()
        Movimento("V1", 1, "4S", 10)
        Movimento("V1", 1, "415", 20)
        Movimento("A1", 2, "4S", 30)
        Movimento("A1", 2, "415", 40)
        Movimento("V1", 1, "8", 5)
        Movimento("A1", 2, "8", 6)

        ' The first call gives 15 = 10 (4S) + 5 (type 8) and 30 (4S). The second, with its later
        ' flags left to their defaults, gives 25 = 20 (415) + 5 and 40 (415). With False neither
        ' type-4 code counts, so only the type-8 sale of 5 is left. The type-8 purchase of 6
        ' counts in none of the calls.
        oGest.GetVp2Vp3("D", Anno, Dal, Al, "M", dVp2, dVp3, True, True, True, False, False, Nothing)
        Assert.Equal({15D, 30D}, {dVp2, dVp3})
        oGest.GetVp2Vp3("D", Anno, Dal, Al, "M", dVp2, dVp3, True)
        Assert.Equal({25D, 40D}, {dVp2, dVp3})
        oGest.GetVp2Vp3("D", Anno, Dal, Al, "M", dVp2, dVp3, False)
        Assert.Equal({5D, 0D}, {dVp2, dVp3})
    End Sub

    <Fact>
    Public Sub GetVp2Vp3_ContiConCkfeIoEEsclusiSoloSeIlCampoEsiste()
        Movimento("V1", 1, "22", 1000)
        Movimento("V1", 3, "22", 70)
        Movimento("V1", 5, "22", 80)

        ' With the next-to-last flag True, accounts 3 and 5 are left out, leaving 1000. With it
        ' False, they count: 1000 + 70 + 80 = 1150.
        oGest.GetVp2Vp3("D", Anno, Dal, Al, "M", dVp2, dVp3, True, True, True, False, False, ds, True, False)
        Assert.Equal(1000D, dVp2)
        oGest.GetVp2Vp3("D", Anno, Dal, Al, "M", dVp2, dVp3, True, True, True, False, False, ds, False, False)
        Assert.Equal(1150D, dVp2)
    End Sub

    <Fact>
    Public Sub GetVp2Vp3InModoControlloEGetAutofatture_ElencanoIMovimenti()
        Movimento("V1", 1, "22", 1000)
        Movimento("V1", 3, "4S", 70)
        Movimento("A1", 2, "4S", 30)
        Movimento("V1", 4, "22", 500)

        ' In this mode each movement is listed, the sales in VP2 and the purchases in VP3. This
        ' includes account 4's sale, whose an_pariva is the company's own, and VP3 also carries
        ' tb_art15.
        oGest.GetVp2Vp3("D", Anno, Dal, Al, "M", dVp2, dVp3, True, True, True, False, True, ds)
        Assert.Equal({"4S"}, ds.Tables("VP3").Rows.Cast(Of DataRow).Select(Function(dr) CStr(dr("mi_codiva"))))
        Assert.Equal({"22", "22", "4S"}, ds.Tables("VP2").Rows.Cast(Of DataRow).Select(Function(dr) CStr(dr("mi_codiva"))).OrderBy(Function(s) s))
        Assert.Equal("S", CStr(ds.Tables("VP3").Rows(0)("tb_art15")))

        ' With the last flag True, VP2 also carries AN_CKFE, and account 3's "E" is its only
        ' non-blank value.
        oGest.GetVp2Vp3("D", Anno, Dal, Al, "M", dVp2, dVp3, True, True, True, False, False, ds, True, True)
        Assert.Equal({"E"}, ds.Tables("VP2").Rows.Cast(Of DataRow).Where(Function(dr) CStr(dr("AN_CKFE")) <> " ").Select(Function(dr) CStr(dr("AN_CKFE"))))

        ds = New DataSet
        ' With this flag on a new DataSet, only account 4's 500 sale is listed and no VP3 table is
        ' added. GetAutofatture returns that same movement.
        oGest.GetVp2Vp3("D", Anno, Dal, Al, "M", dVp2, dVp3, True, True, True, True, False, ds)
        Assert.Null(ds.Tables("VP3"))
        Assert.Equal({500D}, ds.Tables("VP2").Rows.Cast(Of DataRow).Select(Function(dr) CDec(dr("MI_IMPONIB"))))

        Dim dtt As DataTable = Nothing
        Assert.True(oGest.GetAutofatture("D", Anno, Dal, Al, "M", True, dtt))
        Assert.Equal({500D}, dtt.Rows.Cast(Of DataRow).Select(Function(dr) CDec(dr("mi_imponib"))))
    End Sub

    <Fact>
    Public Sub GetVp2AttivitScorporo_SommaIvaLiquidataEIvaDelleVendite()
        ' With no activity of code 2, the result is 0.
        Assert.Equal(0D, oGest.GetVp2AttivitScorporo("D", Anno, 2, "M", "01/02/" & Anno, "29/02/" & Anno))

        Inserisci("tabatti", "codditt, tb_anno, tb_codatti, tb_atmentri, tb_ventilcorr", "D", Anno, 2, "M", "S")
        Inserisci("tabduri", "codditt, tb_anno, tb_utipreg, tb_unumreg, tb_ucodatti", "D", Anno, "C", 3, 2)
        Inserisci("tablipe", "codditt, tb_lipeanno, tb_lipemese, tb_lpmentri, tb_lipecodatti, tb_totivadov", "D", Anno, 2, "M", 2, 1000)
        Inserisci("tablipe", "codditt, tb_lipeanno, tb_lipemese, tb_lpmentri, tb_lipecodatti, tb_totivadov", "D", Anno, 2, "M", 0, 500)
        Inserisci("moviva", "codditt, mi_datreg3, mi_tregiva, mi_nregiva, mi_contocf, mi_codiva, mi_causale, mi_importo, mi_aliqiva", _
                  "D", New Date(Anno, 2, 10), "C", 3, 1, "22", "1", 220, 22)
        Inserisci("moviva", "codditt, mi_datreg3, mi_tregiva, mi_nregiva, mi_contocf, mi_codiva, mi_causale, mi_importo, mi_aliqiva", _
                  "D", New Date(Anno, 2, 10), "V", 1, 1, "22", "1", 110, 22)

        ' 1220 is 1000, activity 2's tb_totivadov, plus 220, the mi_importo of register C3 bound
        ' to activity 2. Activity 0's 500 and the V1 movement's 110 are not added.
        Assert.Equal(1220D, oGest.GetVp2AttivitScorporo("D", Anno, 2, "M", "01/02/" & Anno, "29/02/" & Anno))
    End Sub

End Class
