' Adds automatic posting lines to the shared PRINOT table during the second phase of due-date
' selection: withholding-tax lines, rounding-discount (abbuoni) lines and a cash balancing line.
' Each method works on the row at index nRigaTmp and appends new rows at the end of PRINOT, so
' code that reads "the last row" depends on what was appended just before. The methods share class
' state: dsShared (PRINOT and PAGCOMP), strDatreg, gnCrighe, dTotRitenuta770, nValuta, dCambio and
' bRitenute. Every method handles errors the same way: it either rethrows them as NTSException or
' raises a remote event and returns False.
Option Strict Off
Option Explicit On

Imports BusinessEntity
Imports SytaVan.CErroreNTS
Imports SytaVan.CNConnectionString
Imports SytaVan.CLE__APP
Imports SytaVan.CLE__DATA
Imports SytaVan.CLE__STD
Imports SytaVan.CLE__CNFG
Imports SytaVan.CLN__STD
Imports System.Data.OleDb
Imports System.Reflection

Partial Public Class CLECGPRIN
	Inherits CLE__BASN

    ''' <summary>
    ''' Handles the withholding tax for the payment row nRigaTmp of PRINOT. It uses the group row
    ''' nDttGrRow of dttGr to find the invoice's withholding data, then rewrites the row's amounts.
    ''' When the invoice's withholding was already posted in full, it also appends a pair of
    ''' withholding rows. Returns False when the invoice check fails or an error is handled.
    ''' </summary>
    Public Overridable Function SelezScadFase2_RilevaRitenuta(ByRef dttGr As DataTable, ByVal nRigaTmp As Integer, ByVal nDttGrRow As Integer, ByVal lContoRitenuta As Integer) As Boolean
        ' True means the withholding is left to RitenutePag only. It becomes False only when the
        ' invoice's first withholding record has pn_avere equal to rt_ritenut. False turns on the
        ' scaling by rt_totdoc/rt_7totfat and the insertion of the two withholding rows.
        Dim bRitenuteRiga As Boolean = False
        Dim dtTmp As New DataTable
        Dim dtmpRitenut As New DataTable
        Dim dImportoDa As Decimal = 0
        Dim dImpValDa As Decimal = 0
        Dim dValResiduoRitenuta As Decimal = 0
        Dim dImportoOriginale As Decimal = 0
        Dim dDiffArrotondamento As Decimal
        Dim dResiduoAltriPrev As Decimal = 0
        Dim strDesconto As String = ""
        Try
            ' Resets the movement type so that a row without withholding ends with pn_tipmovr = 0.
            ' Only the withholding branch sets it to 2.
            dsShared.Tables("PRINOT").Rows(nRigaTmp)("pn_tipmovr") = 0
            ' And does not short-circuit, so xx_ritenut is read from the group row even when
            ' bRitenute is False.
            If bRitenute And NTSCDec(dttGr.Rows(nDttGrRow)("xx_ritenut")) <> 0 Then
                ' With a zero account no lookup happens, and strDesconto stays empty when it later
                ' becomes xx_descontrop of the inserted row.
                If lContoRitenuta <> 0 Then
                    'Decodifico la Descrizione
                    oCldPrin.ValCodiceDb(lContoRitenuta.ToString(), strDittaCorrente, "ANAGRA", "N", strDesconto, Nothing, "", "", "")
                End If
                bRitenuteRiga = True
                '------------------------------------------------------------------------------------------------
                'Faccio una select per verificare il totale delle ritenute per la registrazione della fattura 
                'per vedere se l'importo ritenuta e' uguale al totale ( large caso ) solo in questo caso prendo 
                'l'importo dalla registrazione di generazione fattura
                '------------------------------------------------------------------------------------------------
                If Not oCldPrin.RitenutCheckRitenutaRilevataInFattura(strDittaCorrente, dtmpRitenut, dttGr.Rows(nDttGrRow)("sc_datreg").ToString(), NTSCInt(dttGr.Rows(nDttGrRow)("sc_numreg"))) Then Return False
                ' Only the first row returned by the invoice check is examined. The later scaling
                ' relies on this row existing whenever bRitenuteRiga is False.
                If dtmpRitenut.Rows.Count > 0 Then
                    If NTSCDec(dtmpRitenut.Rows(0)("rt_ritenut")) <> 0 Then
                        If NTSCDec(dtmpRitenut.Rows(0)("pn_avere")) = NTSCDec(dtmpRitenut.Rows(0)("rt_ritenut")) Then
                            bRitenuteRiga = False
                            dResiduoAltriPrev = NTSCDec(dtmpRitenut.Rows(0)("rt_altriprev"))
                            If dResiduoAltriPrev <> 0 Then
                                'SQL 30/07/2010 - PER I RECORD DI CORREZIONI DI PARTITARIO, GLI ALTRIPREVENTIVI SONO NEL RECORD
                                'DELLA CORREZIONE E NON SUL PRIMO (VEDI CORPARTI.PRG) E NELLA FATTURA CI SARANNO AL PRIMO RECORD
                                'QUINDI RISCONTRO ERRONEAMENTE L'ALTRIPREVENTIVO MA A QUESTO PUNTO NON STO VERIFICANDO SE ED'UN
                                'RECORD DI CORREZIONE PARTITARIO (DA MIGLIORARE E DA PENSARE DI PIU').
                                If NTSCDec(dsShared.Tables("PRINOT").Rows(nRigaTmp)("xx_importoda")) <> NTSCDec(dtmpRitenut.Rows(0)("rt_7totfat")) - dResiduoAltriPrev Then
                                    ' Scales the other-contributions residue by the share of the
                                    ' invoice being paid, rounded with oCldPrin.TrovaNdec(0)
                                    ' decimals. Example: rt_altriprev 20, rt_7totfat 1020,
                                    ' xx_importoda 500 gives 20 * 500 / 1000 = 10.
                                    dResiduoAltriPrev = ArrDbl((dResiduoAltriPrev * NTSCDec(dsShared.Tables("PRINOT").Rows(nRigaTmp)("xx_importoda"))) / (NTSCDec(dtmpRitenut.Rows(0)("rt_7totfat")) - dResiduoAltriPrev), oCldPrin.TrovaNdec(0))
                                End If
                            End If
                        End If
                    End If
                End If

                With dsShared.Tables("PRINOT").Rows(nRigaTmp)
                    .Item("pn_tipmovr") = 2
                    ' dResiduoAltriPrev is non-zero only when bRitenuteRiga was reset to False.
                    ' Otherwise dImportoOriginale equals xx_importoda unchanged.
                    dImportoDa = NTSCDec(.Item("xx_importoda")) + dResiduoAltriPrev 'Residuo di Altri Preventivi facenti parte del saldaconto
                    dImpValDa = NTSCDec(.Item("xx_impvalda"))
                    dImportoOriginale = dImportoDa
                    dValResiduoRitenuta = dImpValDa
                    '---------------------------------------------------------------------------------------------------------
                    '(9782) - aggiunta condizione, perche non e' sbagliato per la ritenuta ma e' sbagliato comunque
                    '         il residuo di altri preventivi, perche quando c'e' il residuo di altri preventivi, significa
                    '         che i rt_altriprev della prima rilevazione non corrispondono ai pn_avere, ovvero al rt_ritenut,
                    '         in tutti gli altri casi, questo calcolo e' errato (se bRitenute = FALSE), e resterebbe con un
                    '         importo di ritenuta non rilevata.
                    '---------------------------------------------------------------------------------------------------------
                    If Not bRitenuteRiga Then
                        ' Both amounts are multiplied by rt_totdoc/rt_7totfat and rounded to 2
                        ' decimals. Example: amount 500, rt_7totfat 1000 and rt_totdoc 800 give
                        ' 400.
                        dValResiduoRitenuta = System.Math.Round(dValResiduoRitenuta / NTSCDec(dtmpRitenut.Rows(0)("rt_7totfat")) * NTSCDec(dtmpRitenut.Rows(0)("rt_totdoc")), 2) 'PER SCALARE LA RITENUTA IN VALUTA
                        dImportoOriginale = System.Math.Round(dImportoOriginale / NTSCDec(dtmpRitenut.Rows(0)("rt_7totfat")) * NTSCDec(dtmpRitenut.Rows(0)("rt_totdoc")), 2) 'IMPORTO SCADENZA SCALATO DEL RATE OPERATION
                    End If

                    ' Receives the possibly scaled amount and the current last PRINOT row.
                    ' dTotRitenuta770 and the last PAGCOMP row are read right after this call, so
                    ' it must come before the rounding check.
                    Call RitenutePag(NTSCInt(.Item("pn_conto")), NTSCStr(.Item("xx_conto")), NTSCInt(.Item("pn_tipmovr")), NTSCInt(.Item("pn_riga")), dImportoOriginale, NTSCStr(.Item("pn_darave")), False, dsShared.Tables("PRINOT").Rows(dsShared.Tables("PRINOT").Rows.Count - 1), False, True)

                    ' xx_impvalda is overwritten here, but dImpValDa keeps the old value so the
                    ' inserted withholding row can take the difference.
                    dsShared.Tables("PRINOT").Rows(nRigaTmp)("xx_impvalda") = dValResiduoRitenuta

                    'SALVO LA DIFFERENZA PER ARROTONDAMENTI CAUSATI DA DIVISIONI TRA VALORI PIU' PICCOLI
                    dDiffArrotondamento = dImportoOriginale + dTotRitenuta770 - NTSCDec(dsShared.Tables("PRINOT").Rows(nRigaTmp)("xx_importoda"))

                    ' xx_importoda still holds its value from before this call, because it is
                    ' overwritten only inside this If. Example: dImportoOriginale 400.00 +
                    ' dTotRitenuta770 100.01 − 500.00 = 0.01, so the row gets 399.99. Only a
                    ' difference of exactly +0.01 is absorbed. Any other difference leaves
                    ' dImportoOriginale as it is.
                    If Convert.ToDouble(dDiffArrotondamento) = 0.01 Then
                        'modificata sottrazione, prima sottraevo anche dImportoOriginale ma per quello che so io il residuo della 
                        'Ritenuta lo riporto nella rigaritenuta e' quindi inutile riportarlo su quella che mi sto caricando
                        dsShared.Tables("PRINOT").Rows(nRigaTmp)("xx_importoda") = dImportoOriginale - dDiffArrotondamento

                        ' The same cent is removed from the paid, total and compensation amounts
                        ' of the last PAGCOMP row. AcceptChanges then marks that row as Unchanged.
                        With dsShared.Tables("PAGCOMP").Rows(dsShared.Tables("PAGCOMP").Rows.Count - 1)
                            .Item("rtp_imppag") = NTSCDec(.Item("rtp_imppag")) - dDiffArrotondamento
                            .Item("rtp_7totfat") = NTSCDec(.Item("rtp_7totfat")) - dDiffArrotondamento
                            .Item("rtp_compens") = NTSCDec(.Item("rtp_compens")) - dDiffArrotondamento
                        End With
                        dsShared.Tables("PAGCOMP").Rows(dsShared.Tables("PAGCOMP").Rows.Count - 1).AcceptChanges()
                    Else
                        dsShared.Tables("PRINOT").Rows(nRigaTmp)("xx_importoda") = dImportoOriginale
                    End If
                End With

                'INSERISCO LA RILEVAZIONE DELLA RITENUTE SOLO SE NON E' GIA' PRESENTE UN RECORD DI RITENUTE 770 PER SCORPORO ADDEBITI CON COMPETENZE
                If Not bRitenuteRiga Then
                    ' gnCrighe is a counter shared across calls. Both rows added below take this
                    ' same pn_riga value.
                    gnCrighe = gnCrighe + 1
                    dtTmp.Clear()
                    ' Clone copies only the schema. ImportRow then copies every value of row
                    ' nRigaTmp, so the new row keeps its date, partita, currency and pn_darave
                    ' unless they are overwritten below.
                    dtTmp = dsShared.Tables("PRINOT").Clone
                    '-------------------------------------------------------------------------------------------------------
                    'Aggiunto gestione per nn peredere l'importo della Ritenuta 
                    '-------------------------------------------------------------------------------------------------------
                    dtTmp.ImportRow(dsShared.Tables("PRINOT").Rows(nRigaTmp))
                    dtTmp.Rows(0).Item("pn_riga") = gnCrighe

                    ' The currency part not carried by the scaled payment goes on the withholding
                    ' row. Example: dImpValDa 500 and dValResiduoRitenuta 400 leave 100.
                    dtTmp.Rows(0).Item("xx_impvalda") = dImpValDa - dValResiduoRitenuta
                    dtTmp.Rows(0).Item("pn_dareval") = dtTmp.Rows(0).Item("xx_impvalda")

                    dtTmp.Rows(0).Item("pn_dare") = dTotRitenuta770
                    dtTmp.Rows(0).Item("xx_importoda") = dTotRitenuta770

                    dtTmp.Rows(0).Item("pn_tipmovr") = 0
                    dtTmp.Rows(0).Item("pn_controp") = lContoRitenuta
                    dtTmp.Rows(0).Item("xx_descontrop") = strDesconto
                    dtTmp.Rows(0).Item("pn_descr") = oApp.Tr(Me, 129116775576240234, "Rilevata ritenuta")
                    ' ImportRow appends the copy at the end of PRINOT. Row nRigaTmp itself is not
                    ' moved.
                    dsShared.Tables("PRINOT").ImportRow(dtTmp.Rows(0))

                    'INSERIMENTO DI UNA RIGA PER QUADRATURA
                    dtTmp.Clear()
                    ' Balancing row: it credits the withholding account with the same
                    ' dTotRitenuta770 that the copied row debits, with the payment row's account
                    ' as counterpart. The two rows therefore net to zero.
                    dsShared.Tables("PRINOT").Rows.Add(dsShared.Tables("PRINOT").NewRow)
                    With dsShared.Tables("PRINOT").Rows(dsShared.Tables("PRINOT").Rows.Count - 1)
                        .Item("pn_datreg") = strDatreg
                        .Item("pn_riga") = gnCrighe
                        .Item("pn_conto") = lContoRitenuta
                        .Item("pn_annpar") = NTSCInt(dsShared.Tables("PRINOT").Rows(nRigaTmp)("pn_annpar"))
                        .Item("pn_alfpar") = NTSCStr(dsShared.Tables("PRINOT").Rows(nRigaTmp)("pn_alfpar"))
                        .Item("pn_numpar") = NTSCInt(dsShared.Tables("PRINOT").Rows(nRigaTmp)("pn_numpar"))
                        .Item("pn_codvalu") = 0
                        .Item("pn_cambio") = 0
                        .Item("xx_importoda") = dTotRitenuta770
                        .Item("xx_impvalda") = 0
                        .Item("pn_darave") = "A"
                        .Item("pn_dare") = 0
                        .Item("pn_dareval") = 0
                        .Item("pn_avereval") = 0
                        .Item("pn_avere") = dTotRitenuta770
                        .Item("pn_controp") = NTSCInt(dsShared.Tables("PRINOT").Rows(nRigaTmp)("pn_conto"))
                        .Item("pn_descr") = oApp.Tr(Me, 129116685106611328, "Rilevata ritenuta")
                    End With
                End If
                dtmpRitenut.Clear()
            End If
            Return True
        Catch ex As Exception
            ' When the error is not rethrown, execution leaves the Try, and the Boolean function
            ' returns its default False.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Posts the rounding discounts of a partita as one PRINOT row. It totals the settled discount
    ''' due dates in dsTmp's SCADEN table that match the group row's account and partita.
    ''' </summary>
    Public Overridable Function SelezScadFase2_RilevaAbbuoni(ByRef dttGr As DataTable, ByRef dtrGr As DataRow, ByVal nRigaTmp As Integer, ByVal lAbbAtt As Integer, ByVal lAbbPas As Integer, ByVal strTipoCF As String, ByRef dsTmp As DataSet) As Boolean
        Dim dRows() As DataRow = Nothing
        Dim dImp As Decimal = 0
        Dim dImpVal As Decimal = 0
        Dim nInd As Int32 = 0
        Try
            With dsTmp.Tables("SCADEN")
                ' The filter is built by concatenation. Numeric keys are inserted with ToString,
                ' and only sc_alfpar is quoted through CStrSQL.
                dRows = .Select("sc_conto = " & dtrGr("sc_conto").ToString() & _
                                    " AND sc_annpar = " & dtrGr("sc_annpar").ToString() & _
                                    " AND sc_alfpar = " & CStrSQL(dtrGr("sc_alfpar")) & _
                                    " AND sc_numpar = " & dtrGr("sc_numpar").ToString() & _
                                    " AND sc_flsaldato = 'S'" & _
                                    " AND xx_abbuono = 'S'")
            End With
            ' Base and currency amounts are summed separately over all matching rows. An empty
            ' match leaves both totals at zero.
            For nInd = 0 To dRows.Length - 1
                dImpVal += NTSCDec(dRows(nInd)("sc_impval"))
                dImp += NTSCDec(dRows(nInd)("sc_importo"))
            Next
            ' The decision uses the base total only, so a non-zero currency total with a zero base
            ' total adds no row.
            If dImp = 0 Then Return True
            dsShared.Tables("PRINOT").Rows.Add(dsShared.Tables("PRINOT").NewRow)
            With dsShared.Tables("PRINOT").Rows(dsShared.Tables("PRINOT").Rows.Count - 1)
                .Item("pn_datreg") = strDatreg

                ' For both values of strTipoCF, a positive total posts to lAbbPas and a negative
                ' one to lAbbAtt. A zero total cannot reach this point.
                If strTipoCF = "F" Then
                    If dImp < 0 Then
                        .Item("pn_conto") = lAbbAtt
                    Else
                        .Item("pn_conto") = lAbbPas
                    End If
                Else
                    If dImp > 0 Then
                        .Item("pn_conto") = lAbbPas
                    Else
                        .Item("pn_conto") = lAbbAtt
                    End If
                End If

                ' Written after pn_datreg, so the group row's currency and exchange rate replace
                ' whatever the pn_datreg write produced.
                .Item("pn_codvalu") = NTSCInt(dtrGr("sc_codvalu"))
                .Item("pn_cambio") = NTSCDec(dtrGr("sc_cambio"))
                .Item("pn_controp") = dsShared.Tables("PRINOT").Rows(nRigaTmp)("pn_conto")
                .Item("xx_descontrop") = dsShared.Tables("PRINOT").Rows(nRigaTmp)("xx_conto")
                ' The side is chosen by sign, and amounts are stored as positive values. Example:
                ' dImp −3.50 gives pn_darave "A" and pn_avere 3.50.
                If dImp > 0 Then
                    .Item("xx_importoda") = dImp
                    .Item("xx_impvalda") = dImpVal
                    .Item("pn_darave") = "D"
                    .Item("pn_dare") = dImp
                    .Item("pn_dareval") = dImpVal
                    .Item("pn_avere") = 0
                    .Item("pn_avereval") = 0
                Else
                    .Item("xx_importoda") = dImp * -1
                    .Item("xx_impvalda") = dImpVal * -1
                    .Item("pn_darave") = "A"
                    .Item("pn_dare") = 0
                    .Item("pn_dareval") = 0
                    .Item("pn_avere") = dImp * -1
                    .Item("pn_avereval") = dImpVal * -1
                End If
            End With
            ' Commits pending changes on every row of PRINOT, not only the one just added.
            dsShared.Tables("PRINOT").AcceptChanges()
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function


    ''' <summary>
    ''' Base-currency form of the cash posting: it passes bValuta = False.
    ''' </summary>
    Public Overridable Function SelezScadFase2_RilevaCassa(ByRef dtrGr As DataRow, ByVal nRigaTmp As Integer, ByVal lContoCassa As Integer) As Boolean
        Try
            Return SelezScadFase2_RilevaCassa(dtrGr, nRigaTmp, lContoCassa, False)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Appends one cash row on lContoCassa that balances the totals returned by TotDarave. A custom
    ''' override can take over the whole method.
    ''' </summary>
    Public Overridable Function SelezScadFase2_RilevaCassa(ByRef dtrGr As DataRow, ByVal nRigaTmp As Integer, ByVal lContoCassa As Integer, ByVal bValuta As Boolean) As Boolean
        Dim TotValCassa As Decimal = 0
        Dim TotValAttCassa As Decimal = 0
        Dim TotDare As Decimal = 0
        Dim TotAvere As Decimal = 0
        Try
            Dim oObjRet As Object = Nothing
            Dim aParams As New ArrayList(New Object() {dtrGr, nRigaTmp, lContoCassa, bValuta})
            ' When a custom function handles the call, dtrGr is copied back from aParams because
            ' it is passed ByRef, and the custom result is returned unchanged.
            If CheckInvokeCustomFunction(CustomClass, Me, MethodBase.GetCurrentMethod(), aParams, oObjRet) Then
                dtrGr = CType(aParams(0), DataRow)
                Return CBool(oObjRet)
            End If

            ' The four totals are read after this call. If they remain zero, the difference below
            ' is zero and no cash row is added.
            Call TotDarave(TotValCassa, TotValAttCassa, 0, TotDare, TotAvere, 0, 0, True)

            ' The sign test always uses the base totals, even when the row is written in currency.
            If (TotDare - TotAvere <> 0) Then
                dsShared.Tables("PRINOT").Rows.Add(dsShared.Tables("PRINOT").NewRow)
                With dsShared.Tables("PRINOT").Rows(dsShared.Tables("PRINOT").Rows.Count - 1)
                    .Item("pn_datreg") = strDatreg
                    .Item("pn_conto") = lContoCassa

                    If bValuta Then
                        ' The test reads pn_codvalu of the row just added, which OnAddNewRowPRINOT
                        ' set to nValuta when pn_datreg was written. The currency line is kept only
                        ' when nValuta and dCambio are both non-zero and that code matches nValuta.
                        If nValuta = 0 Or dCambio = 0 Or NTSCInt(.Item("pn_codvalu")) <> nValuta Then bValuta = False
                    End If

                    ' With bValuta False the row is posted in base currency with currency code and
                    ' exchange rate cleared.
                    If bValuta Then
                        .Item("pn_codvalu") = nValuta
                        .Item("pn_cambio") = dCambio
                    Else
                        .Item("pn_codvalu") = 0
                        .Item("pn_cambio") = 0
                    End If

                    .Item("pn_controp") = dsShared.Tables("PRINOT").Rows(nRigaTmp)("pn_conto")
                    .Item("xx_descontrop") = dsShared.Tables("PRINOT").Rows(nRigaTmp)("xx_conto")
                    ' A negative balance (more credit than debit) is put on the debit side with
                    ' its sign flipped. Example: TotDare 100 and TotAvere 150 give pn_dare 50 and
                    ' pn_darave "D".
                    If (TotDare - TotAvere) < 0 Then
                        If Not bValuta Then
                            .Item("xx_importoda") = (TotDare - TotAvere) * -1
                        End If
                        ' In the currency case only the currency columns are filled, from
                        ' TotValCassa − TotValAttCassa. The base amounts keep the defaults of the
                        ' new row.
                        If bValuta Then
                            .Item("xx_impvalda") = (TotValCassa - TotValAttCassa) * -1
                        End If
                        .Item("pn_darave") = "D"

                        If Not bValuta Then
                            .Item("pn_dare") = (TotDare - TotAvere) * -1
                        End If
                        If bValuta Then
                            .Item("pn_dareval") = (TotValCassa - TotValAttCassa) * -1
                        End If

                        .Item("pn_avere") = 0
                        .Item("pn_avereval") = 0
                    Else
                        If Not bValuta Then
                            .Item("xx_importoda") = TotDare - TotAvere
                        End If
                        If bValuta Then
                            .Item("xx_impvalda") = TotValCassa - TotValAttCassa
                        End If
                        .Item("pn_darave") = "A"
                        .Item("pn_dare") = 0
                        .Item("pn_dareval") = 0

                        If Not bValuta Then
                            .Item("pn_avere") = TotDare - TotAvere
                        End If
                        If bValuta Then
                            .Item("pn_avereval") = TotValCassa - TotValAttCassa
                        End If
                    End If
                End With
                ' Commits pending changes on the whole PRINOT table, as in the discount posting.
                dsShared.Tables("PRINOT").AcceptChanges()
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function
End Class
