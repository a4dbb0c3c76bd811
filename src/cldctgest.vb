Imports System.Data.Common
Imports SytaVan.CLN__STD

''' <summary>
''' Data access for the quarterly VAT settlement communications. Headers live in CTTESTATE, keyed by
''' company, progressive and tax year. Rows live in CTRIGHE, whose key adds ctr_modulo. Database
''' failures surface as NTSException built with the last SQL text, so a False return covers only the
''' conditions each method checks itself.
''' </summary>
Public Class CLDCTGEST
    Inherits CLD__BASE

    ''' <summary>
    ''' Controlla l'esistenza delle tabelle CTESTATE E CTRIGHE.
    ''' </summary>
    ''' <param name="strError"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function EsistonoTabelle(ByRef strError As String) As Boolean
        Dim strSQL As String = ""
        Dim dttTemp As New DataTable
        Dim nRet As Integer

        nRet = 0

        Try
            strError = ""

            'Controllo che esista la tabella CTTESTATE
            strSQL = " SELECT 1 FROM INFORMATION_SCHEMA.TABLES " & _
                     " WHERE TABLE_TYPE='BASE TABLE' " & _
                     " AND TABLE_NAME = 'CTTESTATE'"

            dttTemp = OpenRecordset(strSQL)

            If dttTemp.Rows.Count = 0 Then

                'se la tabella non esiste, lo segnalo
                '------------------------------------------------------------
                'prima di segnalarlo, controllo se il DB è in SOLA LETTURA
                '------------------------------------------------------------
                strSQL = "SELECT name, is_read_only FROM sys.databases WHERE name = " & _
                         CStrSQL(oApp.Db.Nome)

                dttTemp = OpenRecordset(strSQL)

                ' Rows(0) assumes sys.databases lists the connected database by name. The
                ' read-only case returns before any CREATE, so the caller gets a message rather
                ' than a failed statement.
                If dttTemp.Rows(0)("is_read_only") Then
                    '---------------------------------------
                    'se il DB è in SOLA LETTURA, avverto
                    '---------------------------------------
                    strError = oApp.Tr(Me, 131389678087383106, _
                    "ATTENZIONE: nel database mancano le tabelle per la gestione di questo programma, ma non posso crearle perchè il DB è in sola lettura.")

                    Return False
                Else

                    ' Key: company, progressive, tax year. ts is a timestamp column that SQL
                    ' Server changes on every write to the row.
                    strSQL = "CREATE TABLE [dbo].[cttestate] (" & _
                        "[ts] [timestamp] NULL," & _
                        "[ctt_progr] [int] NOT NULL CONSTRAINT [DF_CTTESTATE_instid]  DEFAULT ((0))," & _
                        "[ctt_annoimp] [smallint] NOT NULL CONSTRAINT [DF_CTTESTATE_ctt_annoimp]  DEFAULT ((0))," & _
                        "[ctt_ultmese] [smallint] NOT NULL CONSTRAINT [DF_CTTESTATE_ctt_ultmese]  DEFAULT ((0))," & _
                        "[ctt_codcarica] [smallint] NOT NULL CONSTRAINT [DF_CTTESTATE_ctt_codcarica]  DEFAULT ((0))," & _
                        "[ctt_imppres] [smallint] NOT NULL CONSTRAINT [DF_CTTESTATE_ctt_imppres]  DEFAULT ((0))," & _
                        "[ctt_dataimp] [datetime] NULL," & _
                        "[ctt_prodef] [varchar](1) NOT NULL CONSTRAINT [DF_cttestate_ctt_prodef]  DEFAULT ('N')," & _
                        "[codditt] [varchar](12) NOT NULL CONSTRAINT [DF_cttestate_codditt]  DEFAULT ('PROVA')," & _
                        "[ctt_codfis] [varchar](16) NOT NULL CONSTRAINT [DF_cttestate_ctt_codfis]  DEFAULT (' ')," & _
                        "[ctt_codfisdich] [varchar](16) NOT NULL CONSTRAINT [DF_cttestate_ctt_codfisdich]  DEFAULT (' ')," & _
                        "[ctt_codfisinter] [varchar](16) NOT NULL CONSTRAINT [DF_cttestate_ctt_codfisinter]  DEFAULT (' ')," & _
                        "[ctt_codfissoc] [varchar](16) NOT NULL CONSTRAINT [DF_cttestate_ctt_codfissoc]  DEFAULT (' ')," & _
                        "[ctt_descr] [varchar](255) NOT NULL CONSTRAINT [DF_cttestate_ctt_descr]  DEFAULT (' ')," & _
                        "[ctt_firmadich] [varchar](1) NOT NULL CONSTRAINT [DF_cttestate_ctt_firmadich]  DEFAULT ('N')," & _
                        "[ctt_firmainter] [varchar](1) NOT NULL CONSTRAINT [DF_cttestate_ctt_firmainter]  DEFAULT ('N')," & _
                        "[ctt_flconferma] [varchar](1) NOT NULL CONSTRAINT [DF_cttestate_ctt_flconferma]  DEFAULT ('N')," & _
                        "[ctt_idsoftware] [varchar](255) NULL," & _
                        "[ctt_liqgruppo] [varchar](1) NOT NULL CONSTRAINT [DF_cttestate_ctt_liqgruppo]  DEFAULT ('N')," & _
                        "[ctt_nomefile] [varchar](255) NULL," & _
                        "[ctt_pariva] [varchar](11) NOT NULL CONSTRAINT [DF_cttestate_ctt_pariva]  DEFAULT (' ')," & _
                        "[ctt_parivacontroll] [varchar](11) NOT NULL CONSTRAINT [DF_cttestate_ctt_parivacontroll]  DEFAULT (' ')," & _
                        "[ctt_note] [varchar](max) NULL," & _
                        "[ctt_idinvio] [varchar](10) NOT NULL CONSTRAINT [DF_cttestate_ctt_idinvio]  DEFAULT (' ')," & _
                    " CONSTRAINT [PK_cttestate] PRIMARY KEY CLUSTERED " & _
                    "(" & _
                        "[codditt] ASC," & _
                        "[ctt_progr] ASC," & _
                        "[ctt_annoimp] Asc" & _
                    ") ON [PRIMARY]" & _
                    ") ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]"

                    ' Every "varchar" in the text becomes "nvarchar", including any inside a
                    ' column or constraint name. New names must not contain that word.
                    If oApp.Db.SQLUnicode Then strSQL = strSQL.Replace("varchar", "nvarchar")
                    nRet = Execute(strSQL)
                    If nRet = 0 Then
                        strError = oApp.Tr(Me, 131389713647502203, "Errore durante la creazione della tabella CTTESTATE.")
                        Return False
                    End If
                End If
            End If

            ' Registration in ORDERTBL is checked even when the table already existed. A run that
            ' created the table but failed to register it is therefore completed on the next call.
            strSQL = " select ot_order from ordertbl" & _
                    " where ot_nometab = 'CTTESTATE'"

            dttTemp = OpenRecordset(strSQL)

            'se la tabella non è censita nella ORDERTBL lo aggiunge
            If dttTemp.Rows.Count = 0 Then

                strSQL = " select max(ot_order) as max from ordertbl "

                dttTemp = OpenRecordset(strSQL)

                If dttTemp.Rows.Count > 0 Then
                    ' The new entry goes after the highest existing ot_order, so a maximum of 57
                    ' gives 58.
                    nRet = NTSCInt(dttTemp.Rows(0)("max"))
                Else
                    strError &= oApp.Tr(Me, 131498740720437434, _
                                     "Errore durante la creazione della tabella CTTESTATE" & vbCrLf & _
                                     "(tabella creata correttamente, ma non aggiunta alla ORDERTBL).")
                    Return False
                End If

                strSQL = " INSERT INTO ordertbl (" & _
                            "ot_order, ot_nometab, ot_descr, ot_instid, " & _
                            "ot_sw, ot_perditta, ot_istmp, ot_aggiorna) " & _
                         " VALUES (" & (nRet + 1) & _
                            ", 'CTTESTATE', 'Comunicazioni trimestrali Liquidazioni IVA (testa)'" & _
                            ", 0, 'Business', 'S', 'N', 'N')"

                nRet = Execute(strSQL)
                If nRet = 0 Then
                    strError &= oApp.Tr(Me, 131498740720437433, _
                                            "Errore durante la creazione della tabella CTTESTATE" & vbCrLf & _
                                            "(tabella creata correttamente, ma non aggiunta alla ORDERTBL).")
                    Return False
                End If

            End If

            'Controllo che esista la tabella CTRIGHE
            strSQL = " SELECT 1 FROM INFORMATION_SCHEMA.TABLES " & _
                     " WHERE TABLE_TYPE='BASE TABLE' " & _
                     " AND TABLE_NAME = 'CTRIGHE'"

            dttTemp = OpenRecordset(strSQL)

            If dttTemp.Rows.Count = 0 Then

                'se la tabella non esiste, lo segnalo
                '------------------------------------------------------------
                'prima di segnalarlo, controllo se il DB è in SOLA LETTURA
                '------------------------------------------------------------
                strSQL = "SELECT name, is_read_only FROM sys.databases WHERE name = " & _
                         CStrSQL(oApp.Db.Nome)

                dttTemp = OpenRecordset(strSQL)

                If dttTemp.Rows(0)("is_read_only") Then
                    '---------------------------------------
                    'se il DB è in SOLA LETTURA, avverto
                    '---------------------------------------
                    strError = oApp.Tr(Me, 131389678087383107, _
                    "ATTENZIONE: nel database mancano le tabelle per la gestione di questo programma, ma non posso crearle perchè il DB è in sola lettura.")

                    Return False
                Else

                    ' The key adds ctr_modulo, so one header can own several rows, one per module.
                    strSQL = "CREATE TABLE [dbo].[ctrighe] (" & _
                        "[ts] [timestamp] NULL," & _
                        "[ctr_progr] [int] NOT NULL CONSTRAINT [DF_CTRIGHE_instid]  DEFAULT ((0))," & _
                        "[ctr_mese] [smallint] NOT NULL CONSTRAINT [DF_CTRIGHE_ctr_mese]  DEFAULT ((0))," & _
                        "[ctr_trimestre] [smallint] NOT NULL CONSTRAINT [DF_CTRIGHE_ctr_trimestre]  DEFAULT ((0))," & _
                        "[ctr_eventiecc] [smallint] NOT NULL CONSTRAINT [DF_CTRIGHE_ctr_eventiecc]  DEFAULT ((0))," & _
                        "[ctr_totoperatt] [money] NOT NULL CONSTRAINT [DF_CTRIGHE_ctr_totoperatt]  DEFAULT ((0))," & _
                        "[ctr_totoperpass] [money] NOT NULL CONSTRAINT [DF_CTRIGHE_ctr_totoperpass]  DEFAULT ((0))," & _
                        "[ctr_ivaesig] [money] NOT NULL CONSTRAINT [DF_CTRIGHE_ctr_ivaesig]  DEFAULT ((0))," & _
                        "[ctr_ivadetr] [money] NOT NULL CONSTRAINT [DF_CTRIGHE_ctr_ivadetr]  DEFAULT ((0))," & _
                        "[ctr_ivadovuta] [money] NOT NULL CONSTRAINT [DF_CTRIGHE_ctr_ivadovuta]  DEFAULT ((0))," & _
                        "[ctr_ivacred] [money] NOT NULL CONSTRAINT [DF_CTRIGHE_ctr_ivacred]  DEFAULT ((0))," & _
                        "[ctr_debprec] [money] NOT NULL CONSTRAINT [DF_CTRIGHE_ctr_debprec]  DEFAULT ((0))," & _
                        "[ctr_credprec] [money] NOT NULL CONSTRAINT [DF_CTRIGHE_ctr_credprec]  DEFAULT ((0))," & _
                        "[ctr_credannoprec] [money] NOT NULL CONSTRAINT [DF_CTRIGHE_ctr_credannoprec]  DEFAULT ((0))," & _
                        "[ctr_versautoue] [money] NOT NULL CONSTRAINT [DF_CTRIGHE_ctr_versautoUE]  DEFAULT ((0))," & _
                        "[ctr_credimposta] [money] NOT NULL CONSTRAINT [DF_CTRIGHE_ctr_credimposta]  DEFAULT ((0))," & _
                        "[ctr_interdov] [money] NOT NULL CONSTRAINT [DF_CTRIGHE_ctr_interdov]  DEFAULT ((0))," & _
                        "[ctr_accdov] [money] NOT NULL CONSTRAINT [DF_CTRIGHE_ctr_accdov]  DEFAULT ((0))," & _
                        "[ctr_impvers] [money] NOT NULL CONSTRAINT [DF_CTRIGHE_ctr_impvers]  DEFAULT ((0))," & _
                        "[ctr_impcred] [money] NOT NULL CONSTRAINT [DF_CTRIGHE_ctr_impcred]  DEFAULT ((0))," & _
                        "[ctr_annoimp] [smallint] NOT NULL CONSTRAINT [DF_CTRIGHE_ctr_annoimp]  DEFAULT ((0))," & _
                        "[ctr_modulo] [smallint] NOT NULL CONSTRAINT [DF_CTRIGHE_ctr_modello]  DEFAULT ((0))," & _
                        "[codditt] [varchar](12) NOT NULL CONSTRAINT [DF_ctrighe_codditt]  DEFAULT ('PROVA')," & _
                        "[ctr_subforn] [varchar](1) NOT NULL CONSTRAINT [DF_ctrighe_ctr_subforn]  DEFAULT ('N')," & _
                         "CONSTRAINT [PK_ctrighe] PRIMARY KEY CLUSTERED " & _
                        "(" & _
                            "[codditt] ASC," & _
                            "[ctr_progr] ASC," & _
                            "[ctr_annoimp] ASC," & _
                            "[ctr_modulo] Asc" & _
                         ") ON [PRIMARY]" & _
                        ") ON [PRIMARY]"

                    If oApp.Db.SQLUnicode Then strSQL = strSQL.Replace("varchar", "nvarchar")
                    nRet = Execute(strSQL)
                    If nRet = 0 Then
                        strError = oApp.Tr(Me, 131389713647502202, "Errore durante la creazione della tabella CTRIGHE.")
                        Return False
                    End If
                End If
            End If

            ' Each listed column is added only if missing. NOT NULL with a default makes SQL
            ' Server fill existing rows with that default. A new column needs both an entry in
            ' this array and a Case below.
            For Each strField As String In {"ctr_opstraor", "ctr_metodo"}
                strSQL = " SELECT syscolumns.* " & _
                " FROM (sysobjects INNER JOIN syscolumns ON sysobjects.id = syscolumns.id) " & _
                " LEFT JOIN syscomments ON syscolumns.cdefault = syscomments.id " & _
                " WHERE sysobjects.name = 'ctrighe' AND syscolumns.name = " & CStrSQL(strField)

                dttTemp = OpenRecordset(strSQL)

                If dttTemp.Rows.Count = 0 Then
                    '------------------------------------------------------------
                    'prima di segnalarlo, controllo se il DB è in SOLA LETTURA
                    '------------------------------------------------------------
                    strSQL = "SELECT name, is_read_only FROM sys.databases WHERE name = " & _
                             CStrSQL(oApp.Db.Nome)

                    dttTemp = OpenRecordset(strSQL)

                    If dttTemp.Rows(0)("is_read_only") Then
                        '---------------------------------------
                        'se il DB è in SOLA LETTURA, avverto
                        '---------------------------------------
                        strError = oApp.Tr(Me, 131389678087383108, _
                        "ATTENZIONE: nel database mancano alcuni campi nelle tabelle per la gestione di questo programma, ma non posso crearli perchè il DB è in sola lettura.")

                        Return False
                    Else

                        strSQL = " ALTER TABLE CTRIGHE ADD "

                        Select Case strField
                            Case "ctr_opstraor"
                                strSQL &= "ctr_opstraor varchar(1) NOT NULL default ('N')"
                            Case "ctr_metodo"
                                strSQL &= "ctr_metodo smallint NOT NULL default ((0))"
                        End Select

                        'se il database è in Unicode
                        If oApp.Db.SQLUnicode Then
                            strSQL = strSQL.Replace("varchar", "nvarchar")
                        End If

                        nRet = Execute(strSQL)
                        If nRet = 0 Then
                            strError = oApp.Tr(Me, 131389713647502205, _
                                                  "Errore durante l'aggiornamento della tabella CTRIGHE.")
                            Return False
                        End If
                    End If
                End If
            Next

            strSQL = " select ot_order from ordertbl" & _
                        " where ot_nometab = 'CTRIGHE'"

            dttTemp = OpenRecordset(strSQL)

            'se la tabella non è censita nella ORDERTBL lo aggiunge
            If dttTemp.Rows.Count = 0 Then

                strSQL = " select max(ot_order) as max from ordertbl "

                dttTemp = OpenRecordset(strSQL)

                If dttTemp.Rows.Count > 0 Then
                    nRet = NTSCInt(dttTemp.Rows(0)("max"))
                Else
                    strError &= oApp.Tr(Me, 131498740720437435, _
                                     "Errore durante la creazione della tabella CTRIGHE" & vbCrLf & _
                                     "(tabella creata correttamente, ma non aggiunta alla ORDERTBL).")
                    Return False
                End If

                strSQL = " INSERT INTO ordertbl (" & _
                            "ot_order, ot_nometab, ot_descr, ot_instid, " & _
                            "ot_sw, ot_perditta, ot_istmp, ot_aggiorna) " & _
                         " VALUES (" & (nRet + 1) & _
                            ", 'CTRIGHE', 'Comunicazioni trimestrali Liquidazioni IVA (corpo)'" & _
                            ", 0, 'Business', 'S', 'N', 'N')"

                nRet = Execute(strSQL)
                If nRet = 0 Then
                    strError &= oApp.Tr(Me, 131498740720437436, _
                                            "Errore durante la creazione della tabella CTRIGHE" & vbCrLf & _
                                            "(tabella creata correttamente, ma non aggiunta alla ORDERTBL).")
                    Return False
                End If

            End If

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Controlla l'esistenza dei campi necessari per il corregte funzionamento del programma.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Function ControlleEsistenzaCampi(ByRef bTb_art15 As Boolean, ByRef bTb_ftfig As Boolean, ByRef bAn_ckfe As Boolean) As Boolean
        Dim strSQL As String = ""
        Dim dttTemp As New DataTable

        Try
            'metto come parametri facoltativi, cosi mantengo retrocompatibile
            'il codice già scritto
            Dim Params As New ArrayList(New Object() {bTb_art15, bTb_ftfig, bAn_ckfe})
            Dim ris As Object = Nothing
            ' If a custom class handles the call, its flags are copied back from Params in the
            ' order art15, ftfig, ckfe, and its return value is used.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), Params, ris) Then
                bTb_art15 = Params(0)
                bTb_ftfig = Params(1)
                bAn_ckfe = Params(2)
                Return ris
            End If

            ' Each flag is True only when its column exists. GetVp2Vp3 references tb_art15,
            ' tb_ftfig and an_ckfe only when the matching flag is True.
            strSQL = " select syscolumns.* from (sysobjects inner join syscolumns ON sysobjects.id = syscolumns.id) " & _
                     " LEFT JOIN syscomments ON syscolumns.cdefault = syscomments.id " & _
                     " WHERE sysobjects.name = 'tabciva' and syscolumns.name = 'tb_art15'"

            dttTemp = OpenRecordset(strSQL)

            If dttTemp.Rows.Count > 0 Then
                bTb_art15 = True
            Else
                bTb_art15 = False
            End If

            strSQL = " select syscolumns.* from (sysobjects inner join syscolumns ON sysobjects.id = syscolumns.id) " & _
                    " LEFT JOIN syscomments ON syscolumns.cdefault = syscomments.id " & _
                    " WHERE sysobjects.name = 'tabduri' and syscolumns.name = 'tb_ftfig'"

            dttTemp = OpenRecordset(strSQL)

            If dttTemp.Rows.Count > 0 Then
                bTb_ftfig = True
            Else
                bTb_ftfig = False
            End If

            strSQL = " select syscolumns.* from (sysobjects inner join syscolumns ON sysobjects.id = syscolumns.id) " & _
                    " LEFT JOIN syscomments ON syscolumns.cdefault = syscomments.id " & _
                    " WHERE sysobjects.name = 'anagra' and syscolumns.name = 'an_ckfe'"

            dttTemp = OpenRecordset(strSQL)

            If dttTemp.Rows.Count > 0 Then
                bAn_ckfe = True
            Else
                bAn_ckfe = False
            End If

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))

        Finally
            dttTemp.Clear()
            dttTemp.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Controlla l'esistenza della voce di menu per far partire da BUSiness il programma
    ''' </summary>
    ''' <param name="strError"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function ControllaEsistenzaVoceMenu(ByRef strError As String) As Boolean
        Dim strSQL As String = ""
        Dim dttTemp As New DataTable
        Dim nRet As Integer = 0

        Try
            strSQL = " SELECT * FROM MENUPOP where MnLivello = '3' and MnLiv1 = '02' and MnLiv2 = '02'" & _
                      " and MnLiv3 = '20'"

            dttTemp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBPRC)

            ' The menu entry and module access rows live in the DBPRC database, not in the company
            ' database.
            If dttTemp.Rows.Count = 0 Then
                strSQL = " INSERT INTO MENUPOP (MnLivello, MnLiv1, MnLiv2," & _
                  " MnLiv3, MnDescr, MnProgr, MnParam, MnCaption," & _
                  " MnNomtabella, MnLungcodice, " & _
                  " MnLungdescr, MnCodstringa, MnSw, MnChlocdit)" & _
                  " values ('3', '02', '02', '20', 'Comunicazioni Liquidazioni IVA'," & _
                  " 'BNCTGEST', NULL, NULL, NULL, 0, 0, 'N', 'Business', 'N')"

                nRet = Execute(strSQL, CLE__APP.DBTIPO.DBPRC)
                If nRet = 0 Then
                    strError = oApp.Tr(Me, 131439131696092521, _
                    "Attenzione! Si è verificato un errore durante la creazione della voce di menu" & vbCrLf & _
                    "del programma 'Comunicazioni Liquidazioni IVA'." & vbCrLf & _
                    "Voce di menu non creata.")
                    Return False
                Else
                    ' True is returned with strError set to an informational message when the
                    ' entry was created. The caller must therefore check strError even on success.
                    strError = oApp.Tr(Me, 131439141890715300, _
                    "Attenzione!" & vbCrLf & _
                    "E' stata creata la voce di menu 'Comunicazioni Liquidazioni IVA' (2-2-J)." & vbCrLf & _
                    "Sarà visibile dopo il riavvio di Business.")
                End If
            End If

            strSQL = " select * from accmoduli" & _
                    " where mnmd_nomprog = 'BNCTGEST' and mnmd_modulo = 143"

            dttTemp = OpenRecordset(strSQL, CLE__APP.DBTIPO.DBPRC)

            If dttTemp.Rows.Count = 0 Then

                strSQL = " insert into accmoduli (mnmd_nomprog, mnmd_modulo, mnmd_abilit) " & _
                         " values ('BNCTGEST', 143, 'S')"

                nRet = Execute(strSQL, CLE__APP.DBTIPO.DBPRC)

            End If

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        Finally
            dttTemp.Clear()
            dttTemp.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Ricava il primo progressivo libero per la ditta e l'anno passati come parametri.
    ''' </summary>
    ''' <param name="strDitta">Ditta da controllare.</param>
    ''' <param name="nAnno">Anno di imposta.</param>
    ''' <param name="nProgressivo">Parametro di ritorno contenente il primo progressivo libero.</param>
    ''' <returns>TRUE se ricava il nuovo progressivo, FALSE altrimenti.</returns>
    Public Overridable Function GetProgressivo(ByVal strDitta As String, ByVal nAnno As Integer, ByRef nProgressivo As Integer) As Boolean

        Dim strSQL As String = ""
        Dim dttTemp As New DataTable

        Try
            ' MAX always yields one row, NULL when the company has no header in that year. The
            ' first progressive there is therefore NTSCInt's conversion of NULL plus one.
            ' Numbering is per company and tax year, matching the header key.
            strSQL = " SELECT max(ctt_progr) as progr" & _
                     " FROM CTTESTATE" & _
                     " where codditt = " & CStrSQL(strDitta) & _
                     " AND ctt_annoimp = " & nAnno

            dttTemp = OpenRecordset(strSQL)

            If dttTemp.Rows.Count > 0 Then
                nProgressivo = NTSCInt(dttTemp.Rows(0)("progr")) + 1
            Else
                nProgressivo = 1
            End If
            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Ricava il tipo di attività svolta dalla ditta nell'anno specificato.
    ''' </summary>
    ''' <param name="strDitta">Ditta da controllare.</param>
    ''' <param name="nAnno">Anno di imposta.</param>
    ''' <returns>String "M" (attività mensile), "T" (attività trimestrale), "E" (ditta svolge entrambe le periodicità di acquisizione dati).</returns>
    Public Overridable Function GetTipoAttivita(ByVal strDitta As String, ByVal nAnno As Integer) As String

        Dim strSQL As String = ""
        Dim dttTemp As New DataTable

        Try
            strSQL = " select tb_atmentri from tabatti " & _
                      " where codditt = " & CStrSQL(strDitta) & _
                      " and tb_anno = " & nAnno

            dttTemp = OpenRecordset(strSQL)

            If dttTemp.Rows.Count = 0 Then
                'la committente non ha nessuna attività, l'entrata è sia mensile che trimestrale
                Return "E"
            End If

            ' DataTable.Select compares text case-insensitively by default, so 'm' and 't' count
            ' as M and T. Mixed or other values give "E".
            If dttTemp.Select("tb_atmentri = 'M'").Length = dttTemp.Rows.Count Then
                'entrata mensile
                Return "M"
            ElseIf dttTemp.Select("tb_atmentri = 'T'").Length = dttTemp.Rows.Count Then
                'entrata trimestrale
                Return "T"
            Else
                'sia mensile che trimestrale
                Return "E"
            End If

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        Finally
            dttTemp.Clear()
            dttTemp.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Carica le tabelle relative alla testata e al corpo della dichiarazione trimestrale.
    ''' </summary>
    ''' <param name="strDitta">Ditta da ricercare.</param>
    ''' <param name="nNumProgr">Progressivo della dichiarazione.</param>
    ''' <param name="nAnno">Anno di imposta.</param>
    ''' <param name="ds">Dataset contenente le tabelle della testata e del corpo.</param>
    ''' <returns>La funzione restituisce TRUE in caso di riuscita, FALSE altrimenti.</returns>
    Public Overridable Function Apri(ByVal strDitta As String, ByVal nNumProgr As Integer, _
                                     ByVal nAnno As Integer, ByRef ds As Data.DataSet) As Boolean
        Dim strSQL As String = ""

        Try
            'carica testata
            strSQL = " SELECT cttestate.*" & _
                      " from CTTESTATE" & _
                      " where codditt = " & CStrSQL(strDitta) & _
                      " And ctt_progr = " & nNumProgr & _
                      " and ctt_annoimp = " & nAnno

            ds = OpenRecordset(strSQL, , "CTTESTATE", Nothing)

            ' Passing -1 and 0 for a new communication skips this check. The queries then match
            ' nothing and return True with empty CTTESTATE and CTRIGHE tables that carry the
            ' column schema. For any other values, a missing header returns False before the rows
            ' are read.
            If ds.Tables("CTTESTATE").Rows.Count = 0 And nNumProgr <> -1 And nAnno <> 0 Then
                Return False
            End If

            'carica corpo
            strSQL = " SELECT ctrighe.*" & _
                     " from CTRIGHE " & _
                     " WHERE CODDITT = " & CStrSQL(strDitta) & _
                     " and ctr_progr = " & nNumProgr & _
                     " and ctr_annoimp = " & nAnno

            ' Adds CTRIGHE to the same dataset. Salva later reads both tables by these names.
            ds = OpenRecordset(strSQL, , "CTRIGHE", ds)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Ricava le informazioni necessarie per l'elaborazione del programma.
    ''' </summary>
    ''' <param name="strDitta">Ditta committente.</param>
    ''' <param name="nAnno">Anno di imposta.</param>
    ''' <param name="strPeriodicita">Tipo di attività (M, T, E).</param>
    ''' <param name="bIvaDiGruppo">Se TRUE, indica un'ditta iscritta all'iva di gruppo, FALSE altrimenti.</param>
    ''' <param name="dttOut">DataTable contenente i risultati dell'elaborazione.</param>
    ''' <returns></returns>
    Public Overridable Function Elabora(ByVal strDitta As String, ByVal nAnno As Integer, _
                                        ByVal strPeriodicita As String, ByVal bIvaDiGruppo As Boolean, _
                                        ByVal b1Trim As Boolean, _
                                        ByVal b2trim As Boolean, ByVal b3trim As Boolean, _
                                        ByVal b4trim As Boolean, ByRef dttOut As DataTable) As Boolean

        Dim strSQL As String = Nothing
        Dim strMesi As String = ""
        Dim strMeseTrim As String = ""

        Try
            'ricava le informazioni inerenti alle liquidazioni IVA effettuate nell'anno
            'considerato
            strSQL = " SELECT TABLIPE.*" & _
                     " from tablipe " & _
                     " WHERE CODDITT = " & CStrSQL(strDitta) & _
                     " and tb_lipeanno = " & nAnno & _
                     " and tb_lipecodatti = " & NTSCInt(IIf(bIvaDiGruppo, -1, 0)) '-1 iva gruppo

            'modifica della query in base al periodo di cui sto facendo la liquidazione
            If b1Trim = True Then
                ' The first true flag wins, and with none set the fourth quarter is used, so
                ' b4trim itself is never tested. For example, b2trim selects monthly settlements
                ' 4, 5 and 6 and the quarterly one stored under month 6.
                strMesi = "1,2,3"
                strMeseTrim = "3"
            ElseIf b2trim = True Then
                strMesi = "4,5,6"
                strMeseTrim = "6"
            ElseIf b3trim = True Then
                strMesi = "7,8,9"
                strMeseTrim = "9"
            Else
                strMesi = "10,11,12"
                strMeseTrim = "12"
            End If

            ' A periodicity other than M, T or E adds no month filter and returns every settlement
            ' of the year.
            Select Case strPeriodicita

                Case "M"
                    strSQL &= " AND tb_lpmentri = 'M' AND tb_lipemese in (" & strMesi & ")"
                Case "T"
                    strSQL &= " AND tb_lpmentri = 'T' AND tb_lipemese = " & strMeseTrim
                Case "E"
                    strSQL &= " and ((tb_lpmentri = 'M' and tb_lipemese in (" & strMesi & "))" & _
                              " or (tb_lpmentri = 'T' and tb_lipemese = " & strMeseTrim & "))"
            End Select

            'aggiunge l'ordinamento per riprodurre le liquidazioni in ordine cronologico
            strSQL &= " ORDER BY tb_lipemese, tb_lpmentri"

            ' Only rows with tb_lipecodatti -1 (group VAT) or 0 are returned. Other activity codes
            ' never appear here.
            dttOut = OpenRecordset(strSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Apre le tabelle per visualizzare le coomunicazioni trimestrali già prodotte.
    ''' </summary>
    ''' <param name="strDitta">Dita da controllare.</param>
    ''' <param name="dttOut">DataTable di ritorno.</param>
    ''' <returns>TRUE in caso di successo, FALSE altrimenti.</returns>
    Public Overridable Function GetElaborazione(ByVal strDitta As String, ByVal nProgr As Integer, ByVal nAnno As Integer, ByRef dttOut As DataTable) As Boolean

        Dim strSQL As String = ""

        Try

            strSQL = " SELECT CTTESTATE.*" & _
                      " FROM CTTESTATE " & _
                      " where codditt = " & CStrSQL(strDitta) & _
                      " and ctt_progr = " & nProgr & _
                      " and ctt_annoimp = " & nAnno

            dttOut = OpenRecordset(strSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Salva le modifiche alla testata e al corpo della dichiarazione trimestrale.
    ''' </summary>
    ''' <param name="strDitta">Ditta committente della dichiarazione.</param>
    ''' <param name="nNumProgr">Progressivo della dichiarazione.</param>
    ''' <param name="nAnno">Anno di imposta della dichiarazione.</param>
    ''' <param name="ds">Dataset contenente le tabelle della testata e del corpo della dichiarazione.</param>
    ''' <returns>TRUE se le informazioni sono state salvate con successo, FALSE altrimenti.</returns>
    Public Overridable Function Salva(ByVal strDitta As String, ByVal nNumProgr As Integer, _
                                      ByVal nAnno As Integer, ByRef ds As DataSet) As Boolean
        Dim myCnAd As Common.DbConnection = Nothing 'Connessione per il controllo ed eventuale aggiornamento
        Dim strSQL As String = ""
        Dim dr, dr1() As DataRow 'Riga della tabella
        Dim idx As Integer = 0 'Indice delle righe

        Try
            myCnAd = ApriDB()
            ApriTrans(myCnAd)

            '---------------
            '*** CTTESTATE ***
            '---------------
            'CANCELLAZIONI
            'flag hanno subito delle cancellazioni?
            'effettuo le cancellazioni sul database
            dr1 = ds.Tables("CTTESTATE").Select("", "", DataViewRowState.Deleted)
            ' Header deletions use the method's company, progressive and year, not the deleted
            ' row's values. ds must therefore hold only the communication those parameters
            ' identify.
            idx = dr1.Length - 1

            ' AcceptChanges on a deleted row detaches it from the table. The loop walks the array
            ' returned by Select, so removing rows does not shift its indices.
            While idx >= 0

                strSQL = " DELETE FROM CTTESTATE " & _
                         " WHERE CODDITT = " & CStrSQL(strDitta) & _
                         " AND CTT_PROGR = " & nNumProgr & _
                         " AND ctt_annoimp = " & nAnno

                Execute(strSQL, , myCnAd)

                'Accetto le cancellazioni effettuate
                dr1(idx).AcceptChanges()

                idx -= 1
            End While

            'NUOVE RIGHE
            'flag sono state aggiunte righe?
            'effettua gli insert sul database
            dr1 = ds.Tables("CTTESTATE").Select("", "", DataViewRowState.Added)
            idx = 0

            Do While idx <= dr1.Length - 1

                strSQL = " INSERT INTO CTTESTATE " & _
                         GetQueryInsertField(ds.Tables("CTTESTATE"), "ctt_") & _
                         " VALUES " & GetQueryInsertValue(ds.Tables("CTTESTATE"), dr1(idx), "ctt_")

                Execute(strSQL, , myCnAd)

                ' Each row is accepted right after its own statement runs, before the commit. If a
                ' later statement throws and the transaction is rolled back, rows already
                ' processed are no longer marked as changed in ds.
                dr1(idx).AcceptChanges()
                idx += 1
            Loop

            'EVENTUALI MODIFICHE
            'flag hanno subito modifiche?
            'se si, eseguo gli update delle righe sul database
            dr1 = ds.Tables("CTTESTATE").Select("", "", DataViewRowState.ModifiedCurrent)
            idx = 0

            While idx <= dr1.Length - 1

                dr = dr1(idx)
                ' The UPDATE never sets codditt, progressive or year. The header is matched by the
                ' method parameters, so those key values cannot change through a save.
                strSQL = " UPDATE CTTESTATE " & _
                            " set ctt_descr = " & CStrSQL(dr("ctt_descr")) & _
                            ", ctt_codfis = " & CStrSQL(dr("ctt_codfis")) & _
                            ", ctt_pariva = " & CStrSQL(dr("ctt_pariva")) & _
                            ", ctt_parivacontroll = " & CStrSQL(dr("ctt_parivacontroll")) & _
                            ", ctT_ultmese = " & NTSCInt(dr("ctt_ultmese")) & _
                            ", ctt_liqgruppo = " & CStrSQL(dr("ctt_liqgruppo")) & _
                            ", ctt_codfisdich = " & CStrSQL(dr("ctt_codfisdich")) & _
                            ", ctt_codcarica = " & NTSCInt(dr("ctt_codcarica")) & _
                            ", ctt_codfissoc = " & CStrSQL(dr("ctt_codfissoc")) & _
                            ", ctt_firmadich = " & CStrSQL(dr("ctt_firmadich")) & _
                            ", ctt_codfisinter = " & CStrSQL(dr("ctt_codfisinter")) & _
                            ", ctt_imppres = " & NTSCInt(dr("ctt_imppres")) & _
                            ", ctt_dataimp = " & CDataSQL(NTSCDate(dr("ctt_dataimp"))) & _
                            ", ctt_firmainter = " & CStrSQL(dr("ctt_firmainter")) & _
                            ", ctt_flconferma = " & CStrSQL(dr("ctt_flconferma")) & _
                            ", ctt_idsoftware = " & CStrSQL(dr("ctt_idsoftware")) & _
                            ", ctt_nomefile = " & CStrSQL(dr("ctt_nomefile")) & _
                            ", ctt_note = " & CStrSQL(dr("ctt_note")) & _
                            ", ctt_prodef = " & CStrSQL(dr("ctt_prodef")) & _
                            ", ctt_idinvio = " & CStrSQL(dr("ctt_idinvio")) & _
                            " where codditt = " & CStrSQL(strDitta) & _
                            " and ctt_progr = " & nNumProgr & _
                            " and ctt_annoimp = " & nAnno

                Execute(strSQL, , myCnAd)

                'Accetto le modifiche effettuate
                dr1(idx).AcceptChanges()

                idx += 1
                dr = Nothing
            End While

            '---------------
            '*** CTRIGHE ***
            '---------------
            'CANCELLAZIONI
            'flag hanno subito delle cancellazioni?
            'effettuo le cancellazioni sul database
            dr1 = ds.Tables("CTRIGHE").Select("", "", DataViewRowState.Deleted)
            ' Row deletions run before inserts, so a module removed and added again in the same
            ' save does not clash with the key (company, progressive, year, module). Deleted rows
            ' expose only their original version, hence DataRowVersion.Original for ctr_modulo.
            idx = dr1.Length - 1

            While idx >= 0

                strSQL = " DELETE FROM CTRIGHE" & _
                            " WHERE codditt = " & CStrSQL(strDitta) & _
                            " and ctr_progr = " & nNumProgr & _
                            " and ctr_annoimp = " & nAnno & _
                            " and ctr_modulo = " & NTSCInt(dr1(idx)("ctr_modulo", DataRowVersion.Original))

                Execute(strSQL, , myCnAd)

                'Accetto le cancellazioni effettuate
                dr1(idx).AcceptChanges()

                idx -= 1
            End While

            'NUOVE RIGHE
            'flag sono state aggiunte righe?
            'effettua gli insert sul database
            dr1 = ds.Tables("CTRIGHE").Select("", "", DataViewRowState.Added)
            idx = 0

            Do While idx <= dr1.Length - 1

                strSQL = " INSERT INTO CTRIGHE " & _
                            GetQueryInsertField(ds.Tables("CTRIGHE"), "ctr_") & _
                            " VALUES " & GetQueryInsertValue(ds.Tables("CTRIGHE"), dr1(idx), "ctr_")

                Execute(strSQL, , myCnAd)

                dr1(idx).AcceptChanges()
                idx += 1
            Loop

            'EVENTUALI MODIFICHE
            'flag hanno subito modifiche?
            'se si, eseguo gli update delle righe sul database
            dr1 = ds.Tables("CTRIGHE").Select("", "", DataViewRowState.ModifiedCurrent)
            idx = 0

            While idx <= dr1.Length - 1

                dr = dr1(idx)
                ' ctr_modulo may change. The WHERE matches the original module and SET writes the
                ' current one, so the row moves to the new module key.
                strSQL = " UPDATE CTRIGHE " & _
                            " SET ctr_mese = " & NTSCInt(dr("ctr_mese")) & _
                            ", ctr_trimestre = " & NTSCInt(dr("ctr_trimestre")) & _
                            ", ctr_subforn = " & CStrSQL(dr("ctr_subforn")) & _
                            ", ctr_eventiecc = " & NTSCInt(dr("ctr_eventiecc")) & _
                            ", ctr_totoperatt = " & CDblSQL(NTSCDec(dr("ctr_totoperatt"))) & _
                            ", ctr_totoperpass = " & CDblSQL(NTSCDec(dr("ctr_totoperpass"))) & _
                            ", ctr_ivaesig = " & CDblSQL(NTSCDec(dr("ctr_ivaesig"))) & _
                            ", ctr_ivadetr = " & CDblSQL(NTSCDec(dr("ctr_ivadetr"))) & _
                            ", ctr_ivadovuta = " & CDblSQL(NTSCDec(dr("ctr_ivadovuta"))) & _
                            ", ctr_ivacred = " & CDblSQL(NTSCDec(dr("ctr_ivacred"))) & _
                            ", ctr_debprec = " & CDblSQL(NTSCDec(dr("ctr_debprec"))) & _
                            ", ctr_credprec = " & CDblSQL(NTSCDec(dr("ctr_credprec"))) & _
                            ", ctr_credannoprec = " & CDblSQL(NTSCDec(dr("ctr_credannoprec"))) & _
                            ", ctr_versautoue = " & CDblSQL(NTSCDec(dr("ctr_versautoue"))) & _
                            ", ctr_credimposta = " & CDblSQL(NTSCDec(dr("ctr_credimposta"))) & _
                            ", ctr_interdov = " & CDblSQL(NTSCDec(dr("ctr_interdov"))) & _
                            ", ctr_accdov = " & CDblSQL(NTSCDec(dr("ctr_accdov"))) & _
                            ", ctr_impvers = " & CDblSQL(NTSCDec(dr("ctr_impvers"))) & _
                            ", ctr_impcred = " & CDblSQL(NTSCDec(dr("ctr_impcred"))) & _
                            ", ctr_modulo = " & NTSCInt(dr("ctr_modulo")) & _
                            " WHERE codditt = " & CStrSQL(strDitta) & _
                            " AND ctr_progr = " & nNumProgr & _
                            " AND ctr_annoimp = " & nAnno & _
                            " AND ctr_modulo = " & NTSCInt(dr("ctr_modulo", DataRowVersion.Original))

                Execute(strSQL, , myCnAd)

                'Accetto le modifiche effettuate
                dr1(idx).AcceptChanges()

                idx += 1
                dr = Nothing
            End While

            ' Commits header and rows together. An exception anywhere above rolls back both and
            ' closes the connection before rethrowing.
            ChiudiTrans()
            myCnAd.Close()

            Return True
        Catch ex As Exception
            If IsInTrans Then AnnullaTrans()
            If Not myCnAd Is Nothing Then
                If myCnAd.State = ConnectionState.Open Then myCnAd.Close()
            End If
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Lists one line per CTRIGHE row joined to its header, so a communication appears once per
    ''' module. When ctr_mese is 0 the label comes from ctr_trimestre; otherwise it is the quarter
    ''' of the month. A trimestre outside 1-3 or a month outside 1-9 gets the fourth-quarter label.
    ''' </summary>
    Public Overridable Function ApriZoom(ByVal strDitta As String, ByRef ds As DataSet) As Boolean

        Dim strSQL As String = ""

        Try
            strSQL = " SELECT ctt_progr, ctt_descr, ctt_annoimp, ctr_mese, ctr_trimestre, " & _
                        " case when ctr_mese = 0" & _
                        " then" & _
                        " (case when ctr_trimestre = 1 then '1° trimestre'" & _
                        " when ctr_trimestre = 2 then '2° trimestre'" & _
                        " when ctr_trimestre = 3 then '3° trimestre'" & _
                        " else '4° trimestre'" & _
                        " end) " & _
                        " else  (case when ctr_mese between 1 And 3 then '1° trimestre'" & _
                        " when ctr_mese between 4 and 6 then '2° trimestre'" & _
                        " when ctr_mese between 7 and 9 then '3° trimestre'" & _
                        " else '4° trimestre'" & _
                        " end) " & _
                        " end as xx_periodicita " & _
                        " FROM CTTESTATE " & _
                        " INNER JOIN CTRIGHE ON ctrighe.codditt = cttestate.codditt and ctt_progr = ctr_progr" & _
                            " and ctt_annoimp = ctR_annoimp " & _
                        " WHERE cttestate.codditt = " & CStrSQL(strDitta)

            ds = OpenRecordset(strSQL, , "ZOOM", Nothing)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Controlla se esiste una committente trimestrale con cui calcolare Vp2 e Vp3.
    ''' </summary>
    ''' <param name="strDitta">Committente da ricercare.</param>
    ''' <param name="nAnno">Anno di imposta.</param>
    ''' <returns>TRUE se esiste almeno una committente trimestrale appartenente al gruppo IVA,
    ''' FALSE in tutti gli altri casi.</returns>
    Public Overridable Function EsisteDittaTrim(ByVal strDitta As String, ByVal nAnno As Integer) As Boolean

        Dim strSQL As String = ""
        Dim dttTemp As New DataTable

        Try
            ' Looks for another company in strDitta's VAT group for that year that has a quarterly
            ' activity. Its membership must span the whole fourth quarter: starting on 1 October
            ' or earlier and ending on 31 December or later. The date strings are day/month/year.
            ' The controlling company itself is excluded.
            strSQL = " SELECT distinct codditt, tb_anno, tb_atmentri" & _
                      " FROM tabatti" & _
                      " where tb_anno = " & nAnno & _
                      " and tb_atmentri = 't' " & _
                      " and codditt <> " & CStrSQL(strDitta) & _
                      " and codditt in " & _
                      " (select codditt from anaziva " & _
                      " where ai_codditcg = " & CStrSQL(strDitta) & _
                      " and ai_aanno = " & nAnno & _
                      " and ai_dtinivagr <= " & CDataSQL(NTSCDate("01/10/" & nAnno)) & _
                      " and ai_dtfiivagr >= " & CDataSQL(NTSCDate("31/12/" & nAnno)) & _
                      ")"

            dttTemp = OpenRecordset(strSQL)

            If dttTemp.Rows.Count > 0 Then 'Esiste almeno una committente trimestrale con l'iva di gruppo
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Ricava l'ultimo id invio per la ditta passata come parametro.
    ''' </summary>
    ''' <param name="strDitta">Ditta da ricercare.</param>
    ''' <param name="strIDInvio">Parametro contenente il massimo id invio.</param>
    ''' <returns>TRUE se riuscito, FALSE altrimenti.</returns>
    ''' <remarks></remarks>
    Public Overridable Function GetIdInvio(ByVal strDitta As String, ByRef strIdInvio As String) As Boolean

        Dim strSQL As String = ""
        Dim dttTemp As New DataTable

        Try
            ' MAX on a varchar column compares text. Ids order correctly only while they all have
            ' the same width and zero padding. With no header, or a blank maximum, "00000" is
            ' returned.
            strSQL = " Select max(ctt_idinvio) As ID " & _
                     " FROM cttestate" & _
                     " WHERE codditt = " & CStrSQL(strDitta)

            dttTemp = OpenRecordset(strSQL)

            If dttTemp.Rows.Count > 0 AndAlso _
               NTSCStr(dttTemp.Rows(0)("ID")).Trim <> "" Then
                strIdInvio = NTSCStr(dttTemp.Rows(0)("ID"))
            Else
                strIdInvio = "00000"
            End If

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Imposta come quarto trimestre le liquidazioni annuali.
    ''' </summary>
    ''' <param name="strDitta">Dita da controllare.</param>
    ''' <param name="nAnno">Anno di imposta</param>
    ''' <param name="dttOut">DataTable contenente le informazioni da ricavare.</param>
    ''' <returns>TRUE in caso di successo, FALSE in caso di errore.</returns>
    Public Overridable Function ImpostaQuartoTrim(ByVal strDitta As String, ByVal nAnno As Integer, _
                                                   ByRef dttOut As DataTable) As Boolean

        Dim strSQL As String = ""

        Try

            strSQL = " SELECT *" & _
                     " FROM TABATTI " & _
                     " WHERE codditt = " & CStrSQL(strDitta) & _
                     " and tb_atmentri = 'T'" & _
                     " AND tb_anno = " & nAnno

            dttOut = OpenRecordset(strSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Ricava la somma dei movimenti stornati nell'esercizio successivo tramite il programma
    ''' "Liquidazione IVA" per il mese indicato.
    ''' </summary>
    ''' <param name="strDitta">Ditta da controllare.</param>
    ''' <param name="nAnno">Anno di imposta.</param>
    ''' <param name="nMese">Mese di liquidazione da verificare.</param>
    ''' <param name="strLpmentri">Identificativo mensile o trimestrale.</param>
    ''' <returns>Importo degli estremi IVA nella valuta di conto.</returns>
    Public Overridable Function GetEstromiss(ByVal strDitta As String, ByVal nAnno As Integer, _
                                             ByVal nMese As Integer, _
                                             ByVal strLpmentri As String) As Decimal

        Dim strSQL As String = ""
        Dim dttTemp As New DataTable

        Try
            ' Sums only storni with origin 'V' for the given settlement month and periodicity.
            strSQL = " SELECT sum(es_importo) as xx_importo" & _
                      " FROM ESTROMIS " & _
                      " where codditt = " & CStrSQL(strDitta) & _
                      " and es_lipeanno = " & nAnno & _
                      " and es_lipemese = " & nMese & _
                      " and es_lpmentri = " & CStrSQL(strLpmentri) & _
                      " and es_origestr = 'V' " 'V = VP2

            dttTemp = OpenRecordset(strSQL)

            If dttTemp.Rows.Count = 0 Then
                Return 0
            Else
                Return NTSCDec(dttTemp.Rows(0)("xx_importo"))
            End If

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        Finally
            dttTemp.Clear()
            dttTemp.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Ricava la somma degli estremi IVA stornati nell'anno successivo operati nella liquidazione
    ''' mensile del mese trimestrale di marzo.
    ''' </summary>
    ''' <param name="strDitta">Ditta da controllare.</param>
    ''' <param name="nAnno">Anno di imposta.</param>
    ''' <param name="nMese">Mese (ultimo mese scelto per la liquidazione).</param>
    ''' <returns>Importo degli estremi IVA nella valuta di conto.</returns>
    Public Overridable Function EstromisDaMensATrim(ByVal strDitta As String, ByVal nAnno As Integer, _
                                                    ByVal nMese As Integer) As Decimal

        Dim strSQL As String = ""
        Dim dttTemp As New DataTable

        Try
            ' Origin 'M' and monthly settlements only. GetEstromiss differs: it takes the
            ' periodicity as a parameter and sums origin 'V'.
            strSQL = " select sum(es_importo) as xx_importo" & _
                      " from estromis " & _
                      " where codditt = " & CStrSQL(strDitta) & _
                      " and es_lipeanno = " & nAnno & _
                      " and es_lpmentri = 'M' " & _
                      " and es_lipemese = " & nMese & _
                      " and es_origestr = 'M'"

            dttTemp = OpenRecordset(strSQL)

            If dttTemp.Rows.Count > 0 Then Return NTSCDec(dttTemp.Rows(0)("xx_importo"))

            Return 0

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        Finally
            dttTemp.Clear()
            dttTemp.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Ricava il rigo VP2 e VP3 da compilare per la comunicazione trimestrale.
    ''' </summary>
    ''' <param name="strDitta">Ditta da verificare.</param>
    ''' <param name="nAnnoIva">Anno di imposta.</param>
    ''' <param name="strDatini">Data di inizio liquidazione.</param>
    ''' <param name="strDatfin">Data di fine liquidazione.</param>
    ''' <param name="strMentri">Mentri (periodicità trimestrale o mensile).</param>
    ''' <param name="dVp2">Parametro di ritorno, contenente l'importo VP2.</param>
    ''' <param name="dVp3">Parametro di ritorno, contenente l'importo VP3.</param>
    ''' <param name="bIncludiArt15">True o False.</param>
    ''' <returns>TRUE se riesce a determinare i valori da inserire, FALSE in caso contrario.</returns>
    ''' <remarks></remarks>
    Public Overridable Function GetVp2Vp3(ByVal strDitta As String, ByVal nAnnoIva As Integer, _
                                        ByVal strDatini As String, ByVal strDatfin As String, _
                                        ByVal strMentri As String, _
                                        ByRef dVp2 As Decimal, ByRef dVp3 As Decimal, bIncludiArt15 As Boolean, _
                                        bTb_art15 As Boolean, _
                                        bTb_ftfig As Boolean, _
                                        bDaControlloAutofatture As Boolean, bDaControlloArt15 As Boolean, _
                                        ByRef ds As DataSet, _
                                        bAn_ckfe As Boolean, _
                                        bDaControlloContiEsclusi As Boolean) As Boolean

        Dim dttTemp1 As New DataTable
        Dim strSQL As String = ""
        Dim strPass As String
        Dim strReg2 As String = ""

        Try
            'metto come parametri facoltativi, cosi mantengo retrocompatibile
            'il codice già scritto
            Dim Params As New ArrayList(New Object() {strDitta, nAnnoIva, _
                                       strDatini, strDatfin, _
                                       strMentri, dVp2, _
                                       dVp3, bIncludiArt15, _
                                       bTb_art15, _
                                       bTb_ftfig, _
                                       bDaControlloAutofatture, bDaControlloArt15, _
                                       ds, bAn_ckfe, bDaControlloContiEsclusi})
            Dim ris As Object = Nothing
            ' When a custom class handles this call, its result is returned as is. The ByRef
            ' outputs are read back from Params by position: 5 and 6 are dVp2 and dVp3, and 12 is
            ' ds. Reordering the array breaks this mapping.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodBase.GetCurrentMethod(), Params, ris) Then
                dVp2 = NTSCDec(Params(5))
                dVp3 = NTSCDec(Params(6))
                ds = Params(12)
                Return ris
            End If

            ' Reset so that any query skipped by the chosen mode leaves 0 rather than the caller's
            ' value.
            dVp2 = 0
            dVp3 = 0

            'leggo l'elenco dei numeri di registro da non considerare
            strReg2 = GetSettingBus("BSCGLIQI", "OPZIONI", ".", "IgnoraRegVendNum", " ", " ", " ")
            ' Both settings are semicolon-separated register numbers inlined into NOT IN as a
            ' comma list, so "3;5" becomes "not in (3,5)". The default of a single space trims to
            ' empty and adds no filter. The purchase list applies to VP3 and the sales list to
            ' VP2.
            strPass = GetSettingBus("BSCGLIQI", "OPZIONI", ".", "IgnoraRegAcqNum", " ", " ", " ")

            ' Only one mode applies, tested in the order autofatture, art. 15, excluded accounts.
            ' The control modes select detail columns for display. The default selects only the
            ' summed taxable amount.
            If bDaControlloAutofatture Then
                strSQL = " SELECT MI_DATREG, MI_NUMREG, MI_ANNPAR, MI_ALFPAR, MI_NUMPAR, MI_IMPONIB "
            ElseIf bDaControlloArt15 Then
                strSQL = " select mi_codiva, tabciva.tb_desciva, TABCIVA.TB_TIPIVA, mi_datreg, mi_numreg, mi_annpar, mi_alfpar, mi_numpar " & _
                        NTSCStr(IIf(bTb_art15, ", tabciva.tb_art15", ""))
            ElseIf bDaControlloContiEsclusi Then
                strSQL = " SELECT MI_DATREG, MI_NUMREG, MI_ANNPAR, MI_ALFPAR, MI_NUMPAR, MI_IMPONIB, AN_CKFE, AN_CONTO, AN_DESCR1 "
            Else
                strSQL = "SELECT sum(mi_imponib) as xx_imponib "
            End If

            ' Inner joins drop any movement whose account, register, activity, VAT code or causale
            ' has no match. The register goes through tabduri to reach the activity, whose
            ' tb_atmentri separates monthly from quarterly movements.
            strSQL &= " FROM moviva INNER JOIN anagra ON moviva.codditt = anagra.codditt" & _
                                    " AND moviva.mi_contocf = anagra.an_conto " & _
                     " INNER JOIN tabduri ON moviva.codditt = tabduri.codditt" & _
                                    " AND moviva.mi_tregiva = tabduri.tb_utipreg" & _
                                    " AND moviva.mi_nregiva = tabduri.tb_unumreg " & _
                     " INNER JOIN tabatti ON tabduri.codditt = tabatti.codditt" & _
                                    " AND tabduri.tb_ucodatti = tabatti.tb_codatti" & _
                                    " AND tabduri.tb_anno = tabatti.tb_anno " & _
                     " INNER JOIN tabciva ON moviva.mi_codiva = tabciva.tb_codciva" & _
                     " INNER JOIN tabcauc ON moviva.mi_causale = tabcauc.tb_codcauc"

            If bDaControlloAutofatture Then
                strSQL &= " inner join tabanaz on tabanaz.codditt = moviva.codditt "
            End If

            ' The VP2 query below is derived from this exact text by string Replace. "AND
            ' mi_tregiva = 'A'", the purchase register exclusion and the tb_tipiva condition must
            ' keep their spacing and case. If they change, the Replace finds nothing and VP2 is
            ' silently computed over purchase registers. Anagra rows with an_ckfe 'I' or 'E' are
            ' left out only when that column exists and the excluded-accounts check is off. In
            ' that check they are selected instead, with AN_CKFE in the select list.
            strSQL &= " WHERE moviva.codditt = " & CStrSQL(strDitta) & _
                    " AND mi_integr = 'N'" & _
                    " AND mi_tipoivaed <> 'P'" & _
                      NTSCStr(IIf(bTb_ftfig, " AND tabduri.tb_ftfig = 'N'", "")) & _
                         " AND mi_tregiva = 'A'" & _
                         " AND tabduri.tb_anno = " & nAnnoIva.ToString & _
                         " AND tabatti.tb_atmentri = " & CStrSQL(strMentri) & _
                         " AND mi_datreg3 >= " & CDataSQL(strDatini) & _
                         " AND mi_datreg3 <= " & CDataSQL(strDatfin) & _
                         NTSCStr(IIf(bAn_ckfe And Not bDaControlloContiEsclusi, " and anagra.an_ckfe <> 'I' and anagra.an_ckfe <> 'E'", "")) 'aggiunta

            If strPass.Trim <> "" Then
                strSQL &= " and mi_nregiva not in (" & strPass.Replace(";", ",") & ") "
            End If

            If bIncludiArt15 Then
                ' With bIncludiArt15, tipiva 4 codes also count when tb_art15 is 'S'. If that
                ' column is absent (bTb_art15 False), a code counts when its description contains
                ' "15". The IIf text carries both closing parentheses for the inner and outer
                ' group.
                strSQL &= " AND (tabciva.tb_tipiva <= 3 OR (tabciva.tb_tipiva = 4 AND " & NTSCStr(IIf(bTb_art15, "tabciva.tb_art15 = 'S'))", "tabciva.tb_desciva like '%15%'))"))
            Else
                strSQL &= " AND tabciva.tb_tipiva <= 3 "
            End If

            ' Self-invoices are movements whose counterparty VAT number equals the company's own
            ' in tabanaz.
            If bDaControlloAutofatture Then
                strSQL &= " and tabanaz.tb_azpiva = anagra.an_pariva "
            End If

            ' Self-invoice checks run only the VP2 query, so dVp3 stays 0 in that mode.
            If bDaControlloAutofatture = False Then
                If bDaControlloArt15 Or bDaControlloContiEsclusi Then
                    ' The art. 15 and excluded-accounts checks return the purchase rows themselves
                    ' in a new dataset table "VP3" instead of a total. ds is replaced and dVp3
                    ' stays 0.
                    ds = OpenRecordset(strSQL, , "VP3", Nothing)
                Else
                    dttTemp1 = OpenRecordset(strSQL)
                    ' A SUM without GROUP BY always returns exactly one row, NULL when no movement
                    ' matches. The conversion of that NULL is left to NTSCDec.
                    If dttTemp1.Rows.Count > 0 Then dVp3 = NTSCDec(dttTemp1.Rows(0)("xx_imponib"))
                    dttTemp1.Clear()
                End If
            End If

            '---------------------------------------------------------------------------------
            'il valore di VP2 corrisponde alla somma degli imponibili delle fatture emesse
            'nella data
            '---------------------------------------------------------------------------------

            'metto mi_tregiva = "A" in modo così che sostituisco in automatico le posizioni
            'del set
            strSQL = strSQL.Replace("AND mi_tregiva = 'A'", "AND mi_tregiva IN ('V', 'C') AND tabcauc.tb_tipreg2 = ' '")

            ' Removes the purchase register exclusion added for VP3. The search text must match
            ' what was appended above, minus its trailing space. The sales exclusion list is then
            ' applied to VP2 only.
            If strPass.Trim <> "" Then
                strSQL = strSQL.Replace("and mi_nregiva not in (" & strPass.Replace(";", ",") & ")", "")
            End If

            If strReg2.Trim <> "" Then
                strSQL &= " AND mi_nregiva not in (" & strReg2.Replace(";", ",") & ")"
            End If


            If bIncludiArt15 Then
                ' For sales, tipiva 8 is accepted alongside tipiva up to 3. Only the leading OR is
                ' rewritten, so the art. 15 condition stays as built above.
                strSQL = strSQL.Replace(" AND (tabciva.tb_tipiva <= 3 OR ", " AND (tabciva.tb_tipiva <= 3 OR " & _
                                        "tabciva.tb_tipiva = 8 OR ")
            Else
                ' Matches the text appended on the Else branch above, including its trailing
                ' space.
                strSQL = strSQL.Replace("AND tabciva.tb_tipiva <= 3 ", "AND (tabciva.tb_tipiva <= 3 OR tabciva.tb_tipiva = 8)")
            End If

            If bDaControlloAutofatture Or bDaControlloArt15 Or bDaControlloContiEsclusi Then
                ' In autofatture mode the VP3 query never ran, so ds is the caller's object and
                ' must not be Nothing here. In the art. 15 and excluded-accounts modes it already
                ' holds the "VP3" table, and "VP2" is added beside it.
                If ds.Tables.Count > 0 Then
                    ds = OpenRecordset(strSQL, , "VP2", ds)
                Else
                    ds = OpenRecordset(strSQL, , "VP2", Nothing)
                End If
            Else
                ' Same single-row SUM as for VP3. Registers V and C are read, with causali whose
                ' tb_tipreg2 is blank.
                dttTemp1 = OpenRecordset(strSQL)
                If dttTemp1.Rows.Count > 0 Then dVp2 = NTSCDec(dttTemp1.Rows(0)("xx_imponib"))
                dttTemp1.Clear()
            End If

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        Finally
            dttTemp1.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Ricava l'ammontare di ritenute da sommare al valore VP2 e VP3.
    ''' </summary>
    ''' <param name="strDitta">Ditta da controllare.</param>
    ''' <param name="nAnno">Anno di imposta.</param>
    ''' <param name="nMese">Mese di liquidazione.</param>
    ''' <param name="strMentri">Periodicità IVA.</param>
    ''' <returns>Importo della ritenute aggiunte a VP2 e VP3 sulla base del valore quota vendite dei
    ''' movimenti iva.</returns>
    Public Overridable Function GetVp2AttivitScorporo(ByVal strDitta As String, ByVal nAnno As Integer, _
                                       ByVal nMese As Integer, ByVal strMentri As String, _
                                       ByVal strDtini As String, ByVal strDtfin As String) As Decimal

        Dim dttTemp As New DataTable
        Dim strSQL As String = ""
        Dim dTotIvaVen As Decimal = 0 'Quota vendite
        Dim strReg2 As String = ""

        Try
            'controlla che la ditta abbia scorporato l'iva per almeno una delle attività svolte
            strSQL = "SELECT SUM(tb_totivadov) as xx_totivadov" & _
                   " FROM tablipe" & _
                   " INNER JOIN tabatti ON tablipe.codditt = tabatti.codditt" & _
                   " AND tablipe.tb_lipeanno = tabatti.tb_anno " & _
                   " AND tablipe.tb_lipecodatti = tabatti.tb_codatti " & _
                   " WHERE tablipe.codditt = " & CStrSQL(strDitta) & _
                   " AND tablipe.tb_lipeanno = " & nAnno & _
                   " AND tablipe.tb_lipemese = " & nMese & _
                   " AND tablipe.tb_lpmentri = " & CStrSQL(strMentri) & _
                   " AND (tabatti.tb_ventilcorr <> 'N' OR tabatti.tb_74ter <> 'N' OR tabatti.tb_beniusat <> 'N')" & _
                   " AND tablipe.tb_lipecodatti > 0"

            ' Sums settlements only for activities with tb_ventilcorr, tb_74ter or tb_beniusat
            ' other than 'N'. tb_lipecodatti > 0 leaves out codes 0 and -1, the ones Elabora
            ' reads.
            dttTemp = OpenRecordset(strSQL)

            If dttTemp.Rows.Count > 0 Then
                dTotIvaVen = NTSCDec(dttTemp.Rows(0)("xx_totivadov"))
            End If

            ' Only an exact total of 0 skips the second query. A negative total still goes on.
            If dTotIvaVen = 0 Then
                'la ditta non ha scorporato per nessuna attività,NON è necessario ricavare le ritenute
                'da sommare a VP2/VP3
                Return 0
            End If

            'leggo l'elenco dei numeri di registro da non considerare
            strReg2 = GetSettingBus("BSCGLIQI", "OPZIONI", ".", "IgnoraRegVendNum", " ", " ", " ")

            'estrae la somma delle ritenute detratte alle competenze dell'impresa
            strSQL = "SELECT sum(mi_importo) as xx_ivadamoviva " & _
                     " FROM moviva" & _
                     " INNER JOIN tabduri ON moviva.codditt = tabduri.codditt " & _
                     " AND moviva.mi_tregiva = tabduri.tb_utipreg " & _
                     " AND moviva.mi_nregiva = tabduri.tb_unumreg" & _
                     " INNER JOIN tabatti ON tabduri.codditt = tabatti.codditt " & _
                     " AND tabduri.tb_ucodatti = tabatti.tb_codatti" & _
                     " AND tabduri.tb_anno = tabatti.tb_anno" & _
                     " WHERE moviva.codditt = " & CStrSQL(strDitta) & _
                     " AND mi_aliqiva <> 0 " & _
                     " AND mi_importo <> 0 " & _
                     " AND mi_tregiva in ('V', 'C')" & _
                     " AND mi_datreg3 BETWEEN " & CDataSQL(strDtini) & _
                     " AND " & CDataSQL(strDtfin) & _
                     " AND tabduri.tb_anno = " & nAnno & _
                     " AND tabatti.tb_atmentri = " & CStrSQL(strMentri) & _
                     " AND (tabatti.tb_ventilcorr <> 'N' OR tabatti.tb_74ter <> 'N' OR tabatti.tb_beniusat <> 'N')"

            ' The same sales register exclusion as for VP2.
            If strReg2.Trim <> "" Then
                strSQL &= " AND mi_nregiva not in (" & strReg2.Replace(";", ",") & ")"
            End If

            dttTemp = OpenRecordset(strSQL)

            If dttTemp.Rows.Count > 0 Then
                ' Subtracting the negated sum adds it. A tablipe total of 1000 with movement VAT
                ' of 220 gives 1220.
                dTotIvaVen -= NTSCDec(dttTemp.Rows(0)("xx_ivadamoviva")) * (-1)
            End If

            Return dTotIvaVen

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        Finally
            dttTemp.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Controlla l'esistenza dei campi necessari per il corregte funzionamento del programma.
    ''' variante che chiude sui mantiene come campi ant 15 e ft figurativa SEMPRE TRUE
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Function ControlleEsistenzaCampi(ByRef bTb_art15 As Boolean, ByRef bTb_ftfig As Boolean) As Boolean
        Try
            ' The third flag is passed as a literal, so the an_ckfe check still runs but its
            ' result is discarded.
            Return ControlleEsistenzaCampi(bTb_art15, bTb_ftfig, False)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Ricava l'importo utile ad impostare IVA esigibile o detraibile nella liquidazione 
    ''' finale di anno in caso di iva di gruppo.
    ''' </summary>
    ''' <param name="strDitta">Ditta committente.</param>
    ''' <param name="nAnno">Anno di imposta.</param>
    ''' <param name="strInizioElaborazione">Data di inizio periodo da elaborare.</param>
    ''' <param name="strFineElaborazione">Data di fine periodo da elaborare.</param>
    ''' <param name="strTipoElab">Tipologia di elaborazione.</param>
    ''' <param name="dttOut">DataTable contenente il risultato della query.</param>
    ''' <returns>TRUE se operazione riuscita, FALSE altrimenti.</returns>
    ''' <remarks></remarks>
    Public Overridable Function ImpostaIvaEsigDetrGruppo(ByVal strDitta As String _
                                                        , ByVal nAnno As Integer _
                                                        , ByVal strInizioElaborazione As String _
                                                        , ByVal strFineElaborazione As String _
                                                        , ByVal strTipoElab As String _
                                                        , ByRef dttOut As DataTable) As Boolean

        Dim strSQL As String = ""
        Dim strMese As String = ""

        Try
            'controllo la data di inizio elaborazione per capire in quale trimestre cadiamo

            Select Case strInizioElaborazione

                ' strInizioElaborazione must be exactly the first day of a quarter written as
                ' "dd/MM/" plus nAnno, with leading zeros. Any other value leaves strMese empty,
                ' the WHERE becomes " and  and ", and the query throws. A strTipoElab other than M
                ' or T reads both periodicities.
                Case "01/01/" & nAnno                           'primo trimestre
                    If strTipoElab = "M" Then                   'elaborazione mensile
                        strMese = " tb_lpmentri = 'M' and tb_lipemese between 1 and 3 "
                    ElseIf strTipoElab = "T" Then               'elaborazione trimestrale
                        strMese = " TB_LPMENTRI = 't' AND TB_LIPEMESE = 3 "
                    Else                                        'entrambe
                        strMese = " ((tb_lpmentri = 'm' and tb_lipemese between 1 and 3) OR (tb_lpmentri = 't' and tb_lipemese = 3))"
                    End If

                Case "01/04/" & nAnno                           'secondo trimestre
                    If strTipoElab = "M" Then                   'elaborazione mensile
                        strMese = " tb_lpmentri = 'M' and tb_lipemese between 4 and 6 "
                    ElseIf strTipoElab = "T" Then
                        strMese = " TB_LPMENTRI = 't' AND TB_LIPEMESE = 6 "
                    Else                                        'entrambe
                        strMese = " ((tb_lpmentri = 'm' and tb_lipemese between 4 and 6) OR (tb_lpmentri = 't' and tb_lipemese = 6))"
                    End If

                Case "01/07/" & nAnno                                     'terzo trimestre
                    If strTipoElab = "M" Then                             'elaborazione mensile
                        strMese = " tb_lpmentri = 'M' and tb_lipemese between 7 and 9 "
                    ElseIf strTipoElab = "T" Then
                        strMese = " TB_LPMENTRI = 't' AND TB_LIPEMESE = 9 "
                    Else                                                  'entrambe
                        strMese = " ((tb_lpmentri = 'm' and tb_lipemese between 7 and 9) OR (tb_lpmentri = 't' and tb_lipemese = 9))"
                    End If

                Case "01/10/" & nAnno                                     'quarto trimestre
                    If strTipoElab = "M" Then                             'elaborazione mensile
                        strMese = " tb_lpmentri = 'M' and tb_lipemese between 10 and 12 "
                    ElseIf strTipoElab = "T" Then
                        strMese = " TB_LPMENTRI = 't' AND TB_LIPEMESE = 12 "
                    Else                                                  'entrambe
                        strMese = " ((tb_lpmentri = 'm' and tb_lipemese between 10 and 12) OR (tb_lpmentri = 't' and tb_lipemese = 12))"
                    End If

            End Select

            ' Per group company: VAT to pay plus interest minus VAT credit, so 500 + 5 - 200 =
            ' 305. Only tb_lipecodatti 0 rows are read. Only companies whose group membership
            ' covers the whole period are included.
            strSQL = " select tb_ivadavers + tb_interessi - tb_ivaacredi as SOMMA " & _
                     " FROM TABLIPE " & _
                     " where tb_lipeanno = " & nAnno & _
                     " and tb_lipecodatti = 0 " & _
                     " and " & strMese & _
                     " and codditt IN (SELECT codditt from ANAZIVA " & _
                     "                 where ai_aanno = " & nAnno & _
                     "                 and ai_codditcg = " & CStrSQL(strDitta) & _
                     "                 and ai_dtinivagr <= " & CDataSQL(strInizioElaborazione) & _
                     "                 and ai_dtfiivagr >= " & CDataSQL(strFineElaborazione) & _
                     ")"

            dttOut = OpenRecordset(strSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try


    End Function

    ''' <summary>
    ''' Ricava le informazioni necessarie per l'elaborazione del programma.
    ''' </summary>
    ''' <param name="strDitta">Ditta committente.</param>
    ''' <param name="nAnnoIva">Anno di imposta.</param>
    ''' <param name="strDatini">Data di inizio elaborazione delle informazioni compresa.</param>
    ''' <param name="strDatfin">Data di fine elaborazione delle informazioni compresa.</param>
    ''' <param name="strMentri">Tipo di attività (M, T, E).</param>
    ''' <param name="bIncludiArt15">TRUE se sono da considerare gli effetti dell'art15.</param>
    ''' <param name="dttOut">DataTable contenente i risultati dell'elaborazione.</param>
    ''' <returns>TRUE se riuscito, FALSE altrimenti.</returns>
    Public Overridable Function GetAutofatture(ByVal strDitta As String, ByVal nAnnoIva As Integer, _
                                        ByVal strDatini As String, ByVal strDatfin As String, _
                                        ByVal strMentri As String, ByVal bIncludiArt15 As Boolean, _
                                        ByRef dttOut As DataTable) As Boolean

        Dim strSQL As String = ""
        Dim bTb_art15 As Boolean = False
        Dim strReg2 As String = ""

        Try

            ' dttOut is reused for the column check and then overwritten by the main query.
            If bIncludiArt15 Then
                'controllo se esiste il campo tb_art15
                strSQL = " select syscolumns.* from (sysobjects inner join syscolumns ON sysobjects.id = syscolumns.id) " & _
                         " LEFT JOIN syscomments ON syscolumns.cdefault = syscomments.id " & _
                         " WHERE sysobjects.name = 'tabciva' and syscolumns.name = 'tb_art15'"

                dttOut = OpenRecordset(strSQL)

                If dttOut.Rows.Count > 0 Then bTb_art15 = True
            End If

            'leggo l'elenco dei numeri di registro da non considerare
            strReg2 = GetSettingBus("BSCGLIQI", "OPZIONI", ".", "IgnoraRegVendNum", " ", " ", " ")

            ' Self-invoices: movements on registers V and C whose counterparty VAT number equals
            ' the company's own. tb_ftfig is always filtered here, so tabduri must have that
            ' column.
            strSQL = " SELECT * " & _
                     " FROM moviva INNER JOIN anagra ON moviva.codditt = anagra.codditt" & _
                                    " AND moviva.mi_contocf = anagra.an_conto " & _
                     " INNER JOIN tabduri ON moviva.codditt = tabduri.codditt" & _
                                    " AND moviva.mi_tregiva = tabduri.tb_utipreg" & _
                                    " AND moviva.mi_nregiva = tabduri.tb_unumreg " & _
                     " INNER JOIN tabatti ON tabduri.codditt = tabatti.codditt" & _
                                    " AND tabduri.tb_ucodatti = tabatti.tb_codatti" & _
                                    " AND tabduri.tb_anno = tabatti.tb_anno " & _
                     " INNER JOIN tabciva ON moviva.mi_codiva = tabciva.tb_codciva" & _
                     " INNER JOIN tabcauc ON moviva.mi_causale = tabcauc.tb_codcauc" & _
                     " INNER JOIN tabanaz  on TABANAZ.CODDITT = moviva.codditt " & _
                     " WHERE moviva.codditt = " & CStrSQL(strDitta) & _
                             " AND mi_integr = 'N'" & _
                             " AND mi_tipoivaed <> 'P'" & _
                             " AND tabduri.tb_ftfig = 'N'" & _
                             " AND mi_tregiva IN ('V', 'C')" & _
                             " AND tabcauc.tb_tipreg2 = ' '" & _
                             " AND tabduri.tb_anno = " & nAnnoIva.ToString & _
                             " AND tabatti.tb_atmentri = " & CStrSQL(strMentri) & _
                             " AND mi_datreg3 >= " & CDataSQL(strDatini) & _
                             " AND mi_datreg3 <= " & CDataSQL(strDatfin) & _
                             " and anagra.an_pariva = tabanaz.tb_azpiva "

            If strReg2.Trim <> "" Then
                strSQL &= " AND mi_nregiva not in (" & strReg2.Replace(";", ",") & ")"
            End If

            ' The same VAT code rule as the sales side of GetVp2Vp3, including tipiva 8.
            If bIncludiArt15 Then
                strSQL &= " AND (tabciva.tb_tipiva <= 3 OR tabciva.tb_tipiva = 8 OR " & _
                            "(tabciva.tb_tipiva = 4 AND " & NTSCStr(IIf(bTb_art15, "tabciva.tb_art15 ='S'))", "tabciva.tb_desciva like '%15%'))"))
            Else
                strSQL &= "AND (tabciva.tb_tipiva <= 3 OR tabciva.tb_tipiva = 8)"
            End If

            dttOut = OpenRecordset(strSQL)

            Return True

        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, strSQL, oApp.InfoError))
        End Try

    End Function

    ''' <summary>
    ''' Ricava il rigo VP2 e VP3 da compilare per la comunicazione trimestrale.
    ''' </summary>
    ''' <param name="strDitta">Ditta da verificare.</param>
    ''' <param name="nAnnoIva">Anno di imposta.</param>
    ''' <param name="strDatini">Data di inizio liquidazione.</param>
    ''' <param name="strDatfin">Data di fine liquidazione.</param>
    ''' <param name="strMentri">Mentri (periodicità trimestrale o mensile).</param>
    ''' <param name="dVp2">Parametro di ritorno, contenente l'importo VP2.</param>
    ''' <param name="dVp3">Parametro di ritorno, contenente l'importo VP3.</param>
    ''' <param name="bIncludiArt15">True o False.</param>
    ''' <returns>TRUE se riesce a determinare i valori da inserire, FALSE in caso contrario.</returns>
    ''' <remarks></remarks>
    Public Overridable Function GetVp2Vp3(ByVal strDitta As String, ByVal nAnnoIva As Integer, _
                                        ByVal strDatini As String, ByVal strDatfin As String, _
                                        ByVal strMentri As String, _
                                        ByRef dVp2 As Decimal, ByRef dVp3 As Decimal, bIncludiArt15 As Boolean, _
                                        bTb_art15 As Boolean, _
                                        bTb_ftfig As Boolean, _
                                        bDaControlloAutofatture As Boolean, bDaControlloArt15 As Boolean, _
                                        ByRef ds As DataSet) As Boolean
        Try
            ' Turns off the excluded-accounts check and the an_ckfe filter.
            Return GetVp2Vp3(strDitta, nAnnoIva, _
                               strDatini, strDatfin, _
                               strMentri, dVp2, _
                               dVp3, bIncludiArt15, _
                               bTb_art15, _
                               bTb_ftfig, _
                               bDaControlloAutofatture, bDaControlloArt15, _
                               ds, False, _
                               False)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Ricava il rigo VP2 e VP3 da compilare per la comunicazione trimestrale.
    ''' OVERLOAD CHE CHIUDE SUI NEW PARAMETRI ENTRATI DOPO LA CONTROLLA AUTOFATTURE VAR15 E FTFIG
    ''' </summary>
    ''' <param name="strDitta">Ditta da verificare.</param>
    ''' <param name="nAnnoIva">Anno di imposta.</param>
    ''' <param name="strDatini">Data di inizio liquidazione.</param>
    ''' <param name="strDatfin">Data di fine liquidazione.</param>
    ''' <param name="strMentri">Mentri (periodicità trimestrale o mensile).</param>
    ''' <param name="dVp2">Parametro di ritorno, contenente l'importo VP2.</param>
    ''' <param name="dVp3">Parametro di ritorno, contenente l'importo VP3.</param>
    ''' <returns>TRUE se riesce a determinare i valori da inserire, FALSE in caso contrario.</returns>
    ''' <remarks></remarks>
    Public Overridable Function GetVp2Vp3(ByVal strDitta As String, ByVal nAnnoIva As Integer, _
                                        ByVal strDatini As String, ByVal strDatfin As String, _
                                        ByVal strMentri As String, _
                                        ByRef dVp2 As Decimal, ByRef dVp3 As Decimal) As Boolean
        ' Art. 15 codes are always included. The overload below shows what the remaining flags
        ' default to.
        Try
            'passo sempre il parametro, in modo che la ft fig e gli art 15 siano considerati sempre
            Return GetVp2Vp3(strDitta, nAnnoIva, strDatini, strDatfin, strMentri, dVp2, dVp3, True)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
        End Try
    End Function

    ''' <summary>
    ''' Ricava il rigo VP2 e VP3 da compilare per la comunicazione trimestrale.
    ''' OVERLOAD CHE CHIUDE SU PARAMETRI GENERALI, E CONSIDERA LA FT FIGURATIVA L'ART 15
    ''' X MANTENERE LA RETROCOMPATIOBILITA DI UN OVERLOAD PRECEDENTE
    ''' </summary>
    ''' <param name="strDitta">Ditta da verificare.</param>
    ''' <param name="nAnnoIva">Anno di imposta.</param>
    ''' <param name="strDatini">Data di inizio liquidazione.</param>
    ''' <param name="strDatfin">Data di fine liquidazione.</param>
    ''' <param name="strMentri">Mentri (periodicità trimestrale o mensile).</param>
    ''' <param name="dVp2">Parametro di ritorno, contenente l'importo VP2.</param>
    ''' <param name="dVp3">Parametro di ritorno, contenente l'importo VP3.</param>
    ''' <returns>TRUE se riesce a determinare i valori da inserire, FALSE in caso contrario.</returns>
    ''' <remarks></remarks>
    Public Overridable Function GetVp2Vp3(ByVal strDitta As String, ByVal nAnnoIva As Integer, _
                                        ByVal strDatini As String, ByVal strDatfin As String, _
                                        ByVal strMentri As String, _
                                        ByRef dVp2 As Decimal, ByRef dVp3 As Decimal, bIncludiArt15 As Boolean) As Boolean
        Try
            ' No control mode and ds Nothing: with every flag False only totals are computed and
            ' ds is never read. bTb_art15 False matches art. 15 codes by a description containing
            ' "15". bTb_ftfig False adds no tb_ftfig filter.
            Return GetVp2Vp3(strDitta, nAnnoIva, strDatini, strDatfin, strMentri, dVp2, dVp3, bIncludiArt15, _
                             False, False, False, False, Nothing)
        Catch ex As Exception
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
        End Try
    End Function


End Class
