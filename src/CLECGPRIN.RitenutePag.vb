' Builds the withholding-tax payment record in the shared PAGCOMP table for one journal line, and
' sets the class totals dTotRitenuta770, dTotEnasarco and dTotContrpercip from that record or from
' the VISRITPAG screen. RitenutePag reads the registration date and number from class state
' (strDatreg, lNumeroReg) and expects dsShared to already hold PAGCOMP and CAUCSET, plus SCADEN or
' RITENUT when its path needs them. Control runs from finding the payee code, through dropping or
' keeping an earlier PAGCOMP row for the same line, to linking the payment to a withholding
' progressive, either automatically from a rebuilt SALDI table or through the VISSERITF screen.
' The linked progressive's remaining amounts are then split in proportion to the amount paid and
' written as a new rate; when no link is made, a placeholder row with rate -1 is written instead.
' Screens are reached only through ThrowRemoteEvent, whose RetValue carries the user's choice
' back.
Imports System.Data.SqlClient

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__STD
Imports SytaVan.CLN_SQL
Imports SytaVan.CLE_VBTOSQL

Partial Public Class CLECGPRIN
    Inherits CLE__BASN


    ''' <summary>
    ''' lConto is the journal account, dImporto the amount paid on line nRiga, and dtrRiga the
    ''' journal row whose pn_dare, pn_scadenz and partita columns are read. bCancPrecRk forces any
    ''' earlier PAGCOMP row for the line to be rebuilt, and bTotDoc makes proportions use rt_7totfat
    ''' instead of rt_totdoc. bSilent allows a link without asking when the open balances leave a
    ''' clear candidate. Nothing is returned; the effect is the PAGCOMP change and the three class
    ''' totals.
    ''' </summary>
    Overridable Sub RitenutePag(ByVal lConto As Integer, ByVal strDesconto As String, ByVal lTipmovr As Integer, ByVal nRiga As Integer, ByVal dImporto As Decimal, ByVal strSegno As String, ByVal bCancPrecRk As Boolean, ByRef dtrRiga As DataRow, ByVal bTotDoc As Boolean, ByVal bSilent As Boolean)
        ' Reused: first for the existing PAGCOMP row of this line, later for the rows of the
        ' linked progressive and for the RITENUT fallback.
        Dim drWRK() As DataRow = Nothing
        'Dal 4.02.160
        Dim w_Errore As Boolean = False

        Dim RetEvent As NTSEventArgs = Nothing
        Dim w_Appo As Integer = 0
        Dim w_codperc As Integer = 0

        Dim drTemp As DataRow = Nothing

        'Ritenute/Percipienti progressive
        Dim w_RitReg As Boolean = False
        ' True means an earlier row is kept or a link has been found; False leads to the link
        ' search or to the placeholder row.
        Dim w_Salvato As Boolean = True
        Dim w_Rk() As DataRow = Nothing

        Dim w_TmpRk() As DataRow = Nothing
        Dim strMod770 As String = ""
        ' Reused: first for the account row read from ANAGRA, then for the withholding record of
        ' the linked progressive, and cleared after each use.
        Dim dtmp As New DataTable()
        Dim w_TipoConto As String = ""
        Dim lnumrata As Integer = 0
        Dim strDatS As String = ""
        Dim strLegDatreg As String = ""
        Dim lLegNumreg As Integer = 0
        Dim lLegRigareg As Integer = 0
        Dim lLegProgr As Integer = 0
        ' Holds the stored payment totals first, then the in-memory sums from PAGCOMP, under the
        ' same column aliases.
        Dim dtmpTotCompens As New DataTable()
        Dim grpTotComp As CLEGROUPBY = Nothing

        Dim dQuota As Decimal = 0
        ' Each dTot* collects, for one column, what earlier payments of the linked progressive
        ' already took, from the database and from PAGCOMP in memory.
        Dim dTotPagato As Decimal = 0
        Dim dTotCompens As Decimal = 0
        Dim dTotNONSOGG As Decimal = 0
        Dim dTotIVA As Decimal = 0
        Dim dTotRitenut As Decimal = 0
        Dim dTotPrritenutdit As Decimal = 0
        Dim dTotPrritenutper As Decimal = 0
        Dim dTotAltriprev As Decimal = 0
        Dim dTotNONSOGGIVA As Decimal = 0
        Dim dTotNoncon As Decimal = 0
        Dim dTotQuopro As Decimal = 0
        Dim dTotRitsos As Decimal = 0
        Dim dTotImpenp As Decimal = 0
        Dim dTotAltsom As Decimal = 0
        Dim dTotRegtra As Decimal = 0
        Dim dTotRegsos As Decimal = 0
        Dim dTotImpopr As Decimal = 0
        Dim dTotRitpre As Decimal = 0
        Dim dTotImppre As Decimal = 0
        Dim dTotTotfat As Decimal = 0

        Dim strCampoTotale As String = "" 'Contiene la colonna letta in ritenut; può essere rt_7totfat oppure rt_totdoc
        Try
            'Verifico se la ditta corrente è abilitata alle ritenute prof.
            If (lModuliExAbilitatiDitt And 512) <> 0 Then
                ' Bit 512 of lModuliExAbilitatiDitt is passed on as the Boolean flag; a result of
                ' 0 means no payee was found.
                w_codperc = oCldPrin.RitenuteGetCodPercipiente(strDittaCorrente, True, lConto, Nothing)
            Else
                w_codperc = oCldPrin.RitenuteGetCodPercipiente(strDittaCorrente, False, lConto, Nothing)
            End If
            If w_codperc = 0 Then
                ' On this path PAGCOMP is untouched and the three class totals keep whatever an
                ' earlier call left in them.
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128153300786634289, "Gestione ritenute/percipienti: Non è stato trovato nessun percipiente nella rispettiva anagrafica con codice uguale a quello impostato! Impossibile aprire la schermata per l'inserimento dei dati relativi al pagamento della ritenuta.")))
            Else
                w_Salvato = True
                'Cerco le ritenute in base alla prog. di allocazione
                drWRK = dsShared.Tables("PAGCOMP").Select("rtp_datreg = " & CDataSQL(strDatreg) & " AND rtp_numreg = " & lNumeroReg.ToString & " AND rtp_rigareg = " & nRiga.ToString)
                ' The filter combines the class registration keys with this call's nRiga, and only
                ' the first match is examined; an empty result means there is nothing to keep.
                If drWRK.Length = 0 Then
                    w_Salvato = False
                Else
                    'Lascio tutto in caricamento se la prog. esiste e ho già un importo maggiore di quello passato oppure l'importo è Nullo oppure è cambiato il percipiente
                    If NTSCInt(drWRK(0)!rtp_numrata) = -1 Or (ArrDbl(NTSCDec(drWRK(0)!rtp_imppag) + NTSCDec(IIf(((lTipmovr = 5)), drWRK(0)!rtp_impritenut, 0)), oCldPrin.TrovaNdec(0)) <> ArrDbl(dImporto, oCldPrin.TrovaNdec(0))) Or ((w_codperc = NTSCInt(drWRK(0)!rtp_conto))) = False Or bCancPrecRk = True Then
                        'Cancello per ricreare
                        drWRK(0).Delete()
                        ' The row is rebuilt when it is a placeholder (rate -1), when its paid
                        ' amount (plus its withheld amount for movement type 5) differs from
                        ' dImporto after rounding to TrovaNdec(0) decimals, when the payee
                        ' changed, or when the caller asks. For example, 800 paid plus 200
                        ' withheld on type 5 against a dImporto of 1000 keeps the row. Delete only
                        ' marks the row; a later AcceptChanges removes it.
                        w_Salvato = False
                    End If
                End If
                ' Movement type 5 sets w_RitReg, which is passed to GetSaldiFattureRitenute and
                ' sent as -1 in the VISSERITF request. strMod770 gets 4 or 2 by strTregiva1 for
                ' type 5, and otherwise 3 or 1 depending on whether pn_dare is positive.
                If lTipmovr = 5 Then
                    w_RitReg = True
                    If strTregiva1 = "A" Then
                        strMod770 = "4"
                    Else
                        strMod770 = "2"
                    End If
                Else
                    w_RitReg = False
                    If NTSCDec(dtrRiga("pn_dare")) > 0 Then
                        strMod770 = "3"
                    Else
                        strMod770 = "1"
                    End If
                End If
                ' Entered only when no earlier row survives; a kept row skips this block and goes
                ' to VISRITPAG with w_Errore still False.
                If w_Salvato = False Then
                    'Devo rilevare il tipo conto selezionato
                    oCldPrin.ValCodiceDb(lConto.ToString, strDittaCorrente, "ANAGRA", "N", "", dtmp, "", "", "")
                    ' Rows(0) assumes ValCodiceDb found the account, so an empty result throws
                    ' into the Catch. Type S skips the link search and leads straight to the
                    ' placeholder row.
                    w_TipoConto = dtmp.Rows(0)!an_tipo.ToString
                    dtmp.Clear()
                    If w_TipoConto <> "S" Then
                        'Devo gestire lo sbilanciamento calcolando i saldi
                        'Dal 6.16.24 Le rk prof in regime di cassa si padroneggiano come le rk 770
                        'Vado alla ricerca dei saldi e manipolo il residuo parziale opportunamente
                        For w_Appo = 0 To dsShared.Tables.Count - 1
                            ' Any SALDI table from a previous call is dropped so
                            ' GetSaldiFattureRitenute can build it again for this payee; the loop
                            ' must exit once the collection has changed.
                            If dsShared.Tables(w_Appo).TableName = "SALDI" Then
                                dsShared.Tables(w_Appo).Clear()
                                dsShared.Tables.Remove("SALDI")
                                Exit For
                            End If
                        Next
                        ' Balances are requested with the sign, amount and line keys, a customer
                        ' flag when the account type is C, and an invoice flag when the
                        ' registration is VAT or the first CAUCSET row has movement type Fattura.
                        ' Later steps read rx_datreg, rx_numreg, rx_rigareg, rx_residuo and
                        ' rt_progr from SALDI.
                        oCldPrin.GetSaldiFattureRitenute(strDittaCorrente, w_codperc, strSegno, dsShared, dImporto, strDatreg, lNumeroReg, nRiga, IIf(w_TipoConto = "C", True, False), IIf(bRegistrazIva Or NTSCInt(dsShared.Tables("CAUCSET").Rows(0)!cs_tipmovr) = TipoMovr.Fattura, True, False), w_RitReg)
                        ' w_Errore becomes True only when a link is chosen without asking; it
                        ' stays False when the VISSERITF screen must be shown.
                        w_Errore = False 'Se torna false allora è ok!
                        If bSilent Then
                            'Controllo se nel database era già stato aperto in questo giro!
                            If dsShared.Tables("SALDI").Rows.Count > 0 Then
                                ' With a scheduled line, the candidate must belong to the
                                ' registration that opened the matching SCADEN entry; otherwise
                                ' only a single open balance is accepted.
                                If dtrRiga("pn_scadenz").ToString = "S" Then
                                    w_Rk = dsShared.Tables("SCADEN").Select("sc_conto = " & dtrRiga("pn_conto").ToString & " AND sc_annpar = " & dtrRiga("pn_annpar").ToString & " AND sc_alfpar = " & CStrSQL(dtrRiga("pn_alfpar")) & " AND sc_numpar = " & dtrRiga("pn_numpar").ToString & " AND sc_integr = " & CStrSQL(strPnint))
                                    If w_Rk.Length > 0 Then
                                        ' Among first-line balances of that registration whose
                                        ' residual is at least dImporto, the ascending sort makes
                                        ' the smallest sufficient one win: residuals 500, 300 and
                                        ' 150 for a dImporto of 200 pick 300.
                                        w_TmpRk = dsShared.Tables("SALDI").Select("rx_datreg = " & CDataSQL(NTSCDate(w_Rk(0)("sc_datreg"))) & " AND rx_numreg = " & w_Rk(0)("sc_numreg").ToString & " AND rx_rigareg = 1 AND rx_residuo >= " & CDblSQL(dImporto), "rx_residuo ASC")
                                        If w_TmpRk.Length > 0 Then
                                            'Trovato....lo scrivo automaticamente
                                            w_Errore = True
                                            w_Salvato = True
                                            'Save Record Automatici
                                            strLegDatreg = NTSCDate(w_TmpRk(0)!rx_datreg).ToShortDateString()
                                            lLegNumreg = NTSCInt(w_TmpRk(0)!rx_numreg)
                                            lLegRigareg = NTSCInt(w_TmpRk(0)!rx_rigareg)
                                            lLegProgr = NTSCInt(w_TmpRk(0)!rt_progr)
                                        End If
                                    End If
                                Else
                                    ' Unlike the scheduled case, when two or more balances exist
                                    ' none is chosen automatically, even if one of them covers the
                                    ' amount.
                                    If dsShared.Tables("SALDI").Rows.Count = 1 And NTSCDec(dsShared.Tables("SALDI").Rows(0)!rx_residuo) >= dImporto Then
                                        'Trovato....lo scrivo automaticamente
                                        w_Errore = True
                                        w_Salvato = True
                                        'Save Record Automatici
                                        strLegDatreg = NTSCDate(dsShared.Tables("SALDI").Rows(0)!rx_datreg).ToShortDateString()
                                        lLegNumreg = NTSCInt(dsShared.Tables("SALDI").Rows(0)!rx_numreg)
                                        lLegRigareg = NTSCInt(dsShared.Tables("SALDI").Rows(0)!rx_rigareg)
                                        lLegProgr = NTSCInt(dsShared.Tables("SALDI").Rows(0)!rt_progr)
                                    End If
                                End If
                            End If
                        End If
                        If w_Errore = False Then
                            ' The request is amount|account|description|flag, with the flag -1 for
                            ' movement type 5; the screen answers date|number|line|progressive, or
                            ' an empty string.
                            RetEvent = New NTSEventArgs("VISSERITF:", dImporto.ToString & "|" & lConto.ToString & "|" & strDesconto & "|" & IIf(w_RitReg, "-1", "0").ToString)
                            ThrowRemoteEvent(RetEvent)
                            If RetEvent.RetValue = "" Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128153371091638339, "Gestione ritenute/percipienti: ATTENZIONE: la causale prevede la selezione di una ritenuta." & vbCrLf & "Riaprire la schermata e selezionare un documento.")))
                                'Modifica 4.02.165
                                'Uscita senza dati di legame (Automatici)
                                w_Salvato = False
                                ' Clearing the link leaves w_Salvato False, so the placeholder
                                ' branch below records the line and exits.
                                strLegDatreg = ""
                                lLegNumreg = 0
                                lLegRigareg = 0
                                lLegProgr = 0
                            Else
                                'Carico le informazioni di legame richiamando la schermata apposita 
                                w_Salvato = True
                                ' Four parts are read by index; a reply with fewer parts makes
                                ' Split's index throw into the Catch.
                                strLegDatreg = RetEvent.RetValue.Split("|"c)(0)
                                lLegNumreg = NTSCInt(RetEvent.RetValue.Split("|"c)(1))
                                lLegRigareg = NTSCInt(RetEvent.RetValue.Split("|"c)(2))
                                lLegProgr = NTSCInt(RetEvent.RetValue.Split("|"c)(3))
                            End If
                        End If
                    End If
                    ' Inside this block w_Salvato is True only after an automatic match or a
                    ' VISSERITF choice, so lLegProgr names the progressive being paid.
                    If w_TipoConto <> "S" And w_Salvato Then
                        'Trova la sua progressiva per poterci caricare direttamente il record.
                        'Se invece la progr non esiste è necessario caricare la nuova riga 
                        drWRK = dsShared.Tables("PAGCOMP").Select("rtp_progr = " & lLegProgr.ToString, "rtp_numrata DESC")
                        If drWRK.Length > 0 Then
                            lnumrata = NTSCInt(drWRK(0)!rtp_numrata)
                        Else
                            lnumrata = oCldPrin.RitenuteGetMaxNumrataPag(strDittaCorrente, lLegProgr)
                        End If
                        'Trovo la data scadenza rata....1 mese + piccolo scorrimento giorni
                        lnumrata += 1
                        'Dal 4.02.688 l'ultimo giorno del mese + 16 giorni circa 
                        strDatS = NTSCDate(FineMese(strDatreg)).AddDays(16).ToShortDateString
                        ' Stored payments of the progressive are summed first. The call receives
                        ' the registration date and number but not nRiga, and a False result
                        ' leaves the method before any row is added.
                        If oCldPrin.RitenuteGetSummPagatoNoRegCorr(strDittaCorrente, lLegProgr, strDatreg, lNumeroReg, dtmpTotCompens) = False Then Exit Sub
                        If dtmpTotCompens.Rows.Count > 0 Then
                            With dtmpTotCompens.Rows(0)
                                dTotPagato = NTSCDec(!Pagato)
                                dTotCompens = NTSCDec(!Compens)
                                dTotNONSOGG = NTSCDec(!Nonsogg)
                                dTotIVA = NTSCDec(!IVA)
                                dTotRitenut = NTSCDec(!Ritenut)
                                dTotPrritenutdit = NTSCDec(!Prritenutdit)
                                dTotPrritenutper = NTSCDec(!Prritenutper)
                                dTotAltriprev = NTSCDec(!Altriprev)
                                dTotNONSOGGIVA = NTSCDec(!Nonsoggiva)
                                dTotNoncon = NTSCDec(!Noncon)
                                dTotQuopro = NTSCDec(!Quopro)
                                dTotRitsos = NTSCDec(!Ritsos)
                                dTotImpenp = NTSCDec(!Impenp)
                                dTotAltsom = NTSCDec(!Altsom)
                                dTotRegtra = NTSCDec(!Regtra)
                                dTotRegsos = NTSCDec(!Regsos)
                                dTotImpopr = NTSCDec(!Impopr)
                                dTotRitpre = NTSCDec(!Ritpre)
                                dTotImppre = NTSCDec(!Imppre)
                                dTotTotfat = NTSCDec(!Totfat)
                            End With
                        End If
                        ' Cleared so the grouping below can fill the same table with the in-memory
                        ' sums.
                        dtmpTotCompens.Clear()
                        grpTotComp = New CLEGROUPBY()
                        ' Rows in memory for the same progressive are then added, excluding only
                        ' this exact line, so payments entered on other lines and not yet saved
                        ' are counted too.
                        If grpTotComp.NTSGroupBy(dsShared.Tables("PAGCOMP"), dtmpTotCompens, "sum(rtp_imppag) as PAGATO, sum(rtp_compens) as compens, sum(rtp_nonsogg) as nonsogg, sum(rtp_iva) as iva, sum(rtp_impritenut) as ritenut, sum(rtp_prritendit) as prritenutdit, sum(rtp_prritenper) as prritenutper, sum(rtp_altriprev) as altriprev, sum(rtp_nonsoggiva) as nonsoggiva, sum(rtp_7noncon) as noncon, sum(rtp_7quopro) as quopro, sum(rtp_7ritsos) as ritsos, sum(rtp_7impenp) as impenp, sum(rtp_7altsom) as altsom, sum(rtp_7regtra) as regtra, sum(rtp_7regsos) as regsos, sum(rtp_7impopr) as impopr, sum(rtp_7ritpre) as ritpre, sum(rtp_7imppre) as imppre, sum(rtp_7totfat) as totfat ", "rtp_progr = " & lLegProgr.ToString & " AND NOT (rtp_datreg = " & CDataSQL(strDatreg) & " AND rtp_numreg = " & lNumeroReg.ToString & " AND rtp_rigareg = " & nRiga.ToString & ") ", "") = False Then Exit Sub
                        If dtmpTotCompens.Rows.Count > 0 Then
                            With dtmpTotCompens.Rows(0)
                                dTotPagato += NTSCDec(!Pagato)
                                dTotCompens += NTSCDec(!Compens)
                                dTotNONSOGG += NTSCDec(!Nonsogg)
                                dTotIVA += NTSCDec(!IVA)
                                dTotRitenut += NTSCDec(!Ritenut)
                                dTotPrritenutdit += NTSCDec(!Prritenutdit)
                                dTotPrritenutper += NTSCDec(!Prritenutper)
                                dTotAltriprev += NTSCDec(!Altriprev)
                                dTotNONSOGGIVA += NTSCDec(!Nonsoggiva)
                                dTotNoncon += NTSCDec(!Noncon)
                                dTotQuopro += NTSCDec(!Quopro)
                                dTotRitsos += NTSCDec(!Ritsos)
                                dTotImpenp += NTSCDec(!Impenp)
                                dTotAltsom += NTSCDec(!Altsom)
                                dTotRegtra += NTSCDec(!Regtra)
                                dTotRegsos += NTSCDec(!Regsos)
                                dTotImpopr += NTSCDec(!Impopr)
                                dTotRitpre += NTSCDec(!Ritpre)
                                dTotImppre += NTSCDec(!Imppre)
                                dTotTotfat += NTSCDec(!Totfat)
                            End With
                        End If
                        dtmpTotCompens.Clear()
                        ' With bTotDoc, the already-paid base becomes the summed rt_7totfat
                        ' shares, so the top and bottom of the quota refer to the same column.
                        If bTotDoc Then
                            strCampoTotale = "rt_7totfat" 'Torna il parametro per cui proporzionare la rk
                            dTotPagato = dTotTotfat
                        Else
                            strCampoTotale = "rt_totdoc"
                        End If
                        ' The new row is the last one in PAGCOMP, which the With block addresses
                        ' by index; the fixed defaults are written before the link data.
                        dsShared.Tables("PAGCOMP").Rows.Add(dsShared.Tables("PAGCOMP").NewRow())
                        With dsShared.Tables("PAGCOMP").Rows(dsShared.Tables("PAGCOMP").Rows.Count - 1)
                            !codditt = strDittaCorrente
                            !rtp_flcont = "S"   'Gestione contributi
                            !rtp_7prost = 0
                            !rtp_7procb = 0
                            !rtp_7indep = "N"
                            !rtp_7annop = 0
                            !rtp_7verra = "A"
                            !rtp_7codage = 0
                            !rtp_7impage = 0
                            !rtp_7cdstra = 0
                            !rtp_7contra = "N"
                            !rtp_7cdstpr = 0
                            !rtp_7contpr = "N"
                            ' RitenuteLegRitenutaRkAll fills dtmp with the withholding record of
                            ' lLegProgr; a False result exits with the new row already added but
                            ' not accepted.
                            If RitenuteLegRitenutaRkAll(lLegProgr, dtmp) = False Then Exit Sub

                            If dtmp.Rows.Count > 0 Then
                                drTemp = dtmp.Rows(0)
                                ' dQuota is this payment's share of what is still open. A total of
                                ' 1000 with 400 already paid and a dImporto of 300 gives 300/600 =
                                ' 0.5, so a withheld 200 of which 80 is taken yields (200 - 80) x
                                ' 0.5 = 60. When the total equals the paid sum, the Decimal
                                ' division throws into the Catch.
                                dQuota = dImporto / (NTSCDec(drTemp(strCampoTotale)) - dTotPagato) 'Totdoc era stato copiato pari all'importo rata di scadenza
                                !rtp_progr = drTemp!rt_progr
                                !rtp_numrata = lnumrata
                                !rtp_imppag = dImporto
                                !rtp_datpag = NTSCDate(strDatreg)
                                !rtp_impritenut = Math.Round((NTSCDec(drTemp!rt_ritenut) - dTotRitenut) * dQuota, 2)
                                !rtp_prritendit = Math.Round((NTSCDec(drTemp!rt_prritenutdit) - dTotPrritenutdit) * dQuota, 2)
                                !rtp_prritenper = Math.Round((NTSCDec(drTemp!rt_prritenutper) - dTotPrritenutper) * dQuota, 2)
                                '29.04.164 nuova colonna in PAGCOMP
                                !rtp_datscad = NTSCDate(strDatS)
                                'Dal 4.02.688 15 gg dalla data di scadenza rata
                                !rtp_prdatscad = NTSCDate(strDatS)
                                !rtp_datreg = NTSCDate(strDatreg)
                                !rtp_numreg = lNumeroReg
                                !rtp_rigareg = nRiga
                                !rtp_7tipo = drTemp!rt_7tipo
                                !rtp_7seqfil = drTemp!rt_7seqfil
                                !rtp_7annoc = drTemp!rt_7annoc
                                !rtp_7cdcau = drTemp!rt_codtpco
                                !rtp_7cdtri = drTemp!rt_7cdtri
                                !rtp_7alicom = drTemp!rt_7alicom
                                !rtp_7totfat = Math.Round((NTSCDec(drTemp!rt_7totfat) - dTotTotfat) * dQuota, 2)
                                !rtp_iva = Math.Round((NTSCDec(drTemp!rt_iva) - dTotIVA) * dQuota, 2)
                                !rtp_nonsogg = Math.Round((NTSCDec(drTemp!rt_nonsogg) - dTotNONSOGG) * dQuota, 2)
                                !rtp_nonsoggiva = Math.Round((NTSCDec(drTemp!rt_nonsoggiva) - dTotNONSOGGIVA) * dQuota, 2)
                                !rtp_compens = Math.Round((NTSCDec(drTemp!rt_compens) - dTotCompens) * dQuota, 2)
                                !rtp_altriprev = Math.Round((NTSCDec(drTemp!rt_altriprev) - dTotAltriprev) * dQuota, 2)
                                !rtp_7noncon = Math.Round((NTSCDec(drTemp!rt_7noncon) - dTotNoncon) * dQuota, 2)
                                !rtp_7quopro = Math.Round((NTSCDec(drTemp!rt_7quopro) - dTotQuopro) * dQuota, 2)
                                !rtp_7ritsos = Math.Round((NTSCDec(drTemp!rt_7ritsos) - dTotRitsos) * dQuota, 2)
                                !rtp_7impenp = Math.Round((NTSCDec(drTemp!rt_7impenp) - dTotImpenp) * dQuota, 2)
                                !rtp_7altsom = Math.Round((NTSCDec(drTemp!rt_7altsom) - dTotAltsom) * dQuota, 2)
                                !rtp_7regtra = Math.Round((NTSCDec(drTemp!rt_7regtra) - dTotRegtra) * dQuota, 2)
                                !rtp_7regsos = Math.Round((NTSCDec(drTemp!rt_7regsos) - dTotRegsos) * dQuota, 2)
                                !rtp_7impopr = Math.Round((NTSCDec(drTemp!rt_7impopr) - dTotImpopr) * dQuota, 2)
                                !rtp_7ritpre = Math.Round((NTSCDec(drTemp!rt_7ritpre) - dTotRitpre) * dQuota, 2)
                                !rtp_7imppre = Math.Round((NTSCDec(drTemp!rt_7imppre) - dTotImppre) * dQuota, 2)
                                '29.04.164 rtp_7alipre 
                                !rtp_7alipre = drTemp!rt_7alipre
                                !rtp_tipomov = IIf(nRiga = 1 And NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF)!cs_tipmovr) = TipoMovr.ContabilSenzaDoc And bRegistrazIva, "N", "P").ToString
                                'Selezione percentuali ....(Dal 3.03.123 in poi solo per le ritenute 770R)
                                !rtp_perrite = drTemp!rt_perrite
                                !rtp_percomp = drTemp!rt_percomp
                                !rtp_prperritedit = drTemp!rt_prperritedit
                                !rtp_prperriteper = drTemp!rt_prperriteper
                                !rtp_prpercomp = drTemp!rt_prpercomp
                                'Dal 4.02.210 carico anche il conto di riferimento
                                !rtp_conto = drTemp!rt_conto
                                ' Under bTotDoc the paid amount is rebuilt from the rounded parts
                                ' so that it agrees with them: compensation 1000, other funds 40,
                                ' VAT 220, withheld 200 and payee contribution 60 give 1000 - 40 +
                                ' 220 - 200 - 60 = 920.
                                If bTotDoc Then
                                    !rtp_imppag = Math.Round(NTSCDec(!rtp_compens) + NTSCDec(!rtp_nonsogg) - NTSCDec(!rtp_altriprev) + NTSCDec(!rtp_iva) - NTSCDec(!rtp_impritenut) - NTSCDec(!rtp_prritenper) + NTSCDec(!rtp_nonsoggiva), 2)
                                End If
                                dtmp.Clear()
                            Else
                                ' Without a stored record, the line's own RITENUT row in dsShared
                                ' is used, keyed by this registration and the linked line number;
                                ' drWRK(0) throws if nothing matches.
                                drWRK = dsShared.Tables("RITENUT").Select("rt_datreg = " & CDataSQL(strDatreg) & " AND rt_numreg = " & lNumeroReg.ToString & " AND rt_rigareg = " & lLegRigareg.ToString)
                                drTemp = drWRK(0)
                                ' No earlier payments are subtracted here: the whole record is
                                ' scaled by dImporto over rt_totdoc, so 250 over 1000 takes a
                                ' quarter of each amount.
                                dQuota = dImporto / NTSCDec(drTemp!rt_totdoc)
                                'Semplificato al massimo....data registrazione....num registrazione....singolo importo agganciato a caso
                                !rtp_progr = drTemp!rt_progr
                                !rtp_numrata = lnumrata
                                !rtp_imppag = dImporto
                                !rtp_datpag = NTSCDate(strDatreg)
                                !rtp_impritenut = Math.Round(NTSCDec(drTemp!rt_ritenut) * dQuota, 2)
                                !rtp_prritendit = Math.Round(NTSCDec(drTemp!rt_prritenutdit) * dQuota, 2)
                                !rtp_prritenper = Math.Round(NTSCDec(drTemp!rt_prritenutper) * dQuota, 2)
                                '29.04.164 nuova colonna in PAGCOMP
                                !rtp_datscad = NTSCDate(strDatS)
                                'Dal 4.02.688 15 gg dalla data di scadenza rata
                                !rtp_prdatscad = NTSCDate(strDatS)
                                !rtp_datreg = NTSCDate(strDatreg)
                                !rtp_numreg = lNumeroReg
                                !rtp_rigareg = nRiga
                                !rtp_7tipo = drTemp!rt_7tipo
                                !rtp_7seqfil = drTemp!rt_7seqfil
                                !rtp_7annoc = drTemp!rt_7annoc
                                !rtp_7cdcau = drTemp!rt_codtpco
                                !rtp_7cdtri = drTemp!rt_7cdtri
                                !rtp_7alicom = drTemp!rt_7alicom
                                !rtp_7totfat = Math.Round(NTSCDec(drTemp!rt_7totfat) * dQuota, 2)
                                !rtp_iva = Math.Round(NTSCDec(drTemp!rt_iva) * dQuota, 2)
                                !rtp_nonsogg = Math.Round(NTSCDec(drTemp!rt_nonsogg) * dQuota, 2)
                                !rtp_nonsoggiva = Math.Round(NTSCDec(drTemp!rt_nonsoggiva) * dQuota, 2)
                                !rtp_compens = Math.Round(NTSCDec(drTemp!rt_compens) * dQuota, 2)
                                !rtp_altriprev = Math.Round(NTSCDec(drTemp!rt_altriprev) * dQuota, 2)
                                !rtp_7noncon = Math.Round(NTSCDec(drTemp!rt_7noncon) * dQuota, 2)
                                !rtp_7quopro = Math.Round(NTSCDec(drTemp!rt_7quopro) * dQuota, 2)
                                !rtp_7ritsos = Math.Round(NTSCDec(drTemp!rt_7ritsos) * dQuota, 2)
                                !rtp_7impenp = Math.Round(NTSCDec(drTemp!rt_7impenp) * dQuota, 2)
                                !rtp_7altsom = Math.Round(NTSCDec(drTemp!rt_7altsom) * dQuota, 2)
                                !rtp_7regtra = Math.Round(NTSCDec(drTemp!rt_7regtra) * dQuota, 2)
                                !rtp_7regsos = Math.Round(NTSCDec(drTemp!rt_7regsos) * dQuota, 2)
                                !rtp_7impopr = Math.Round(NTSCDec(drTemp!rt_7impopr) * dQuota, 2)
                                !rtp_7ritpre = Math.Round(NTSCDec(drTemp!rt_7ritpre) * dQuota, 2)
                                !rtp_7imppre = Math.Round(NTSCDec(drTemp!rt_7imppre) * dQuota, 2)
                                '29.04.164 rtp_7alipre 
                                !rtp_7alipre = drTemp!rt_7alipre
                                !rtp_tipomov = IIf(nRiga = 1 And NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF)!cs_tipmovr) = TipoMovr.ContabilSenzaDoc And bRegistrazIva, "N", "P").ToString
                                'Selezione percentuali....(Dal 3.03.123 in poi solo per le ritenute 770R)
                                !rtp_perrite = drTemp!rt_perrite
                                !rtp_percomp = drTemp!rt_percomp
                                !rtp_prperritedit = drTemp!rt_prperritedit
                                !rtp_prperriteper = drTemp!rt_prperriteper
                                !rtp_prpercomp = drTemp!rt_prpercomp
                                'Dal 4.02.210 carico anche il conto di riferimento
                                !rtp_conto = drTemp!rt_conto
                            End If
                        End With
                        ' AcceptChanges sets the added row to Unchanged and removes for good any
                        ' row deleted earlier in this call.
                        dsShared.Tables("PAGCOMP").AcceptChanges()
                    Else
                        'Lascio qualcosina di informato come i dati storici!
                        dsShared.Tables("PAGCOMP").Rows.Add(dsShared.Tables("PAGCOMP").NewRow())
                        ' The placeholder keeps the payee and amount with progressive 0 and rate
                        ' -1; rate -1 makes the next call for this line delete and rebuild it.
                        With dsShared.Tables("PAGCOMP").Rows(dsShared.Tables("PAGCOMP").Rows.Count - 1)
                            !codditt = strDittaCorrente
                            !rtp_datreg = NTSCDate(strDatreg)
                            !rtp_numreg = lNumeroReg
                            !rtp_rigareg = nRiga
                            !rtp_conto = w_codperc
                            !rtp_progr = 0
                            !rtp_numrata = -1
                            !rtp_imppag = dImporto
                            !rtp_datpag = NTSCDate(strDatreg)
                        End With
                        dsShared.Tables("PAGCOMP").AcceptChanges()
                        ' Exiting here skips both the VISRITPAG screen and the update of the three
                        ' class totals.
                        Exit Sub
                    End If
                End If
                'Setto gli elementi in scrittura
                If w_Errore Then
                    'La ritenuta in origine l'avevo cercata. Ora la recupero!
                    w_Rk = dsShared.Tables("PAGCOMP").Select("rtp_datreg = " & CDataSQL(strDatreg) & " AND rtp_numreg = " & lNumeroReg.ToString & " AND rtp_rigareg = " & dtrRiga("pn_riga").ToString)
                    ' The row just written is found again by the pn_riga of dtrRiga rather than by
                    ' nRiga, so both must name the same line for the totals to be read.
                    If w_Rk.Length > 0 Then
                        ' The competence year becomes the year of the payment date, which for a
                        ' row built above is the year of strDatreg.
                        w_Rk(0)("rtp_7annoc") = NTSCDate(w_Rk(0)("rtp_datpag")).Year
                        ' The three class totals take this row's rtp_impritenut, rtp_prritendit
                        ' and rtp_prritenper amounts.
                        dTotRitenuta770 = NTSCDec(w_Rk(0)("rtp_impritenut"))
                        dTotEnasarco = NTSCDec(w_Rk(0)("rtp_prritendit"))
                        dTotContrpercip = NTSCDec(w_Rk(0)("rtp_prritenper"))
                    End If
                    ' Accepts the year change so the row stays Unchanged like the rest of PAGCOMP.
                    dsShared.Tables("PAGCOMP").AcceptChanges()
                Else
                    ' In every other case, including a row kept from an earlier call, the
                    ' VISRITPAG screen supplies three values separated by "|". They are read into
                    ' dTotRitenuta770, dTotEnasarco and dTotContrpercip, and a reply with
                    ' fewer parts throws.
                    RetEvent = New NTSEventArgs("VISRITPAG:", nRiga.ToString & "|" & strDesconto)
                    ThrowRemoteEvent(RetEvent)
                    dTotRitenuta770 = NTSCDec(RetEvent.RetValue.Split("|"c)(0))
                    dTotEnasarco = NTSCDec(RetEvent.RetValue.Split("|"c)(1))
                    dTotContrpercip = NTSCDec(RetEvent.RetValue.Split("|"c)(2))
                End If
            End If
        Catch ex As Exception
            ' GestErrorCallThrow decides whether the error is shown through an event or rethrown
            ' as NTSException.
            If Not GestErrorCallThrow() Then
                ' Any failure above, such as a missing account row, an empty RITENUT match, a zero
                ' divisor or a short screen reply, ends here; PAGCOMP changes already made before
                ' the failure stay in place.
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Else
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
        End Try

    End Sub


End Class
