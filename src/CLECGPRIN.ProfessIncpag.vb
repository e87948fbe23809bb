' Builds or refreshes the PRINCPAG payment/collection record for one journal row of a
' professional's account, then notifies the UI. ProfessIncpag first checks whether an existing
' PRINCPAG row for the current registration and row still matches the amount and account, and
' keeps it if so. Otherwise it drops that row and has oCldPrin load open invoice balances into
' dsShared. It then asks the UI through a VISSELPRO remote event which invoice is being settled
' and picks a cash/bank account from the other PRINOT rows. Finally it adds a new PRINCPAG row
' with invoice amounts scaled to the paid amount. It reads class state set beforehand (strDatreg,
' lNumeroReg, bRegistrazIva, nCsrigaCF, the withholding totals) and raises VISPROFPG whenever
' execution reaches the end of the Try block.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.SqlClient

Imports Microsoft.VisualBasic
Imports SytaVan.CLN__STD
Imports SytaVan.CLN__STR
Imports SytaVan.CLU__STR

Partial Public Class CLECGPRIN
    Inherits CLE__BASN


    ''' <summary>
    ''' lConto is the professional's account and dImporto the amount on journal row nRiga.
    ''' strMovcron selects the kind of movement, and "8" is handled as a withholding payment.
    ''' bCancPrecRk forces the existing PRINCPAG row to be rebuilt. dtrContr is the PRINOT row being
    ''' processed, read for its pn_dare and pn_riga.
    ''' </summary>
    Public Overridable Sub ProfessIncpag(ByVal lConto As Integer, ByVal strDesconto As String, ByVal strMovcron As String, ByVal nRiga As Integer _
                        , ByVal dImporto As Decimal, ByVal strSegno As String, ByVal bCancPrecRk As Boolean _
                        , ByRef dtrContr As DataRow)
        Dim strChiave As String = ""
        Dim dtrr() As DataRow
        Dim dt As New DataTable
        Dim bRet As Boolean = True
        Dim bRitAcconto As Boolean
        Dim strTipork As String = ""
        Dim i As Integer

        Dim nConcasban As Integer = 0
        Dim strDesconcb As String = ""
        Dim nSerieIncoPag As Integer = 0

        Dim nNumeroIncoPa As Integer = 0
        Dim dImportoRitenut As Decimal
        Dim dttTabrtac As New DataTable
        Dim dtrCprin As DataRow
        Dim strTipoAnagr As String = ""
        Try
            ' Nothing is done, not even the VISPROFPG event, when the entry is not for a
            ' professional or when the account or the amount is zero.
            If Not bProfessionista Then Exit Sub
            If lConto = 0 Then Exit Sub
            If dImporto = 0 Then Exit Sub
            ' Only the first PRINCPAG row matching registration date, number and row is examined.
            dtrr = dsShared.Tables("PRINCPAG").Select("rxp_datreg = " & CDataSQL(strDatreg) & " AND rxp_numreg = " & lNumeroReg.ToString & " AND rxp_rigareg = " & nRiga.ToString)
            If dtrr.Length = 0 Then
                bRet = False
            Else
                ' bRet stays True only when the existing row is still consistent: its rxp_rigaregr
                ' is not -1, its stored total equals dImporto (rxp_impdoc for movement 8,
                ' rxp_totincpag otherwise), the account is unchanged and no rebuild was requested.
                ' Any mismatch deletes the row so it is recreated below.
                If NTSCInt(dtrr(0)("rxp_rigaregr")) = -1 Or _
                   (NTSCDec(dtrr(0)("rxp_totincpag")) <> dImporto And strMovcron <> "8") Or _
                   (NTSCDec(dtrr(0)("rxp_impdoc")) <> dImporto And strMovcron = "8") Or _
                    lConto <> NTSCInt(dtrr(0)("rxp_conto")) Or _
                    bCancPrecRk Then
                    dtrr(0).Delete()
                    bRet = False
                End If
            End If
            ' Sets the row type: 4 or 2 for withholding payments, depending on whether strTregiva1
            ' is "A". Otherwise it is 3 when the counterpart row has a positive debit and 1 when
            ' it does not.
            If strMovcron = "8" Then
                bRitAcconto = True
                If strTregiva1 = "A" Then
                    strTipork = "4"
                Else
                    strTipork = "2"
                End If
            Else
                bRitAcconto = False
                If NTSCDec(dtrContr("pn_dare")) > 0 Then
                    strTipork = "3"
                Else
                    strTipork = "1"
                End If
            End If
            ' The rest runs only when there is no valid row to keep.
            If bRet = False Then
                Call oCldPrin.ValCodiceDb(lConto.ToString, strDittaCorrente, "ANAGRA", "N", "", dt)
                ' an_tipo decides whether invoices are looked up at all. For type "S" the new row
                ' is always a plain collection/payment record.
                strTipoAnagr = dt.Rows(0)("an_tipo").ToString

                dt.Clear()

                If strTipoAnagr <> "S" Then
                    'sequenza operazioni saldi crediti debiti
                    For i = 0 To dsShared.Tables.Count - 1
                        If dsShared.Tables(i).TableName = "SALDI" Then
                            dsShared.Tables(i).Clear()
                            dsShared.Tables.Remove("SALDI")
                            Exit For
                        End If
                    Next

                    If bRitAcconto Then
                        ' For a withholding payment the amount excludes the withholding, Enasarco
                        ' and contribution totals held by the class. For example, 1000 with totals
                        ' 200, 0 and 40 gives 760, and that reduced amount is also what gets
                        ' stored later.
                        dImporto = dImporto - (dTotRitenuta770 + dTotEnasarco + dTotContrpercip)
                    End If

                    ' The two flags passed are whether the account is a customer (type "C") and
                    ' whether this is a VAT registration whose causal row at nCsrigaCF has
                    ' cs_movcron other than 8.
                    Call oCldPrin.GetSaldiFattureProfess(strDittaCorrente, lConto, strSegno, dsShared, dImporto, strDatreg, lNumeroReg, nRiga, IIf(strTipoAnagr = "C", True, False), IIf(bRegistrazIva And NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF)("cs_movcron")) <> 8, True, False), bRitAcconto)

                    ' The UI receives "amount|account|description|-1 or 0", where the last part
                    ' flags a withholding payment. It must answer in RetValue with
                    ' "key|series|number" of the chosen invoice.
                    Dim ThrowRet As NTSEventArgs = New NTSEventArgs("VISSELPRO:", dImporto.ToString & "|" & lConto.ToString & "|" & strDesconto & "|" & IIf(bRitAcconto, "-1", "0").ToString)

                    ThrowRemoteEvent(ThrowRet)
                    ' An empty answer shows a warning and leaves the Try, so no row is added and
                    ' VISPROFPG is not raised.
                    If ThrowRet.RetValue = "" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128128311485511282, "Gestione professionisti: ATTENZIONE: la causale prevede la selezione di una fattura da saldare." & vbCrLf & "Riaprire la schermata e selezionare un documento.")))
                        Exit Try
                    End If
                    strChiave = ThrowRet.RetValue.Split("|"c)(0)
                    nSerieIncoPag = NTSCInt(ThrowRet.RetValue.Split("|"c)(1))
                    nNumeroIncoPa = NTSCInt(ThrowRet.RetValue.Split("|"c)(2))
                    ' Series 0 means no invoice was chosen, which is accepted without a warning
                    ' only for movements 7 and 0. In every series-0 case bRet becomes False, so
                    ' the row below is a collection-only record.
                    If nSerieIncoPag = 0 And strMovcron <> "7" And strMovcron <> "0" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128128312579663821, "Gestione professionisti: ATTENZIONE: la causale prevede la selezione di una fattura da saldare." & vbCrLf & "Riaprire la schermata e selezionare un documento.")))
                        bRet = False
                    Else
                        bRet = True
                    End If
                End If
                ' A bank/cash account is sought only when PRINOT holds more than one row, or more
                ' than two rows in a VAT registration.
                If (dsShared.Tables("PRINOT").Rows.Count > 1 And Not bRegistrazIva) Or (dsShared.Tables("PRINOT").Rows.Count > 2 And bRegistrazIva) Then
                    nConcasban = 0
                    strDesconcb = ""
                    If strMovcron = "1" Or strMovcron = "2" Or strMovcron = "3" Or strMovcron = "4" Or strMovcron = "6" Then
                        'attribuzione banca
                        For i = 0 To dsShared.Tables("PRINOT").Rows.Count - 1
                            dtrCprin = dsShared.Tables("PRINOT").Rows(i)
                            If NTSCInt(dtrCprin("pn_riga")) >= NTSCInt(dtrContr("pn_riga")) Then
                                Exit For
                            Else
                                Call oCldPrin.ValCodiceDb(dtrCprin("pn_conto").ToString, strDittaCorrente, "ANAGRA", "N", "", dt)
                                If NTSCInt(dt.Rows(0)("an_totcron")) = 16 Then
                                    nConcasban = NTSCInt(dtrCprin("pn_conto"))
                                    strDesconcb = dtrCprin("xx_conto").ToString.Trim
                                    Exit For
                                End If
                                dtrCprin = Nothing
                            End If
                        Next
                        dt.Clear()
                    End If
                    If nConcasban = 0 Then
                        ' This fallback loop runs backwards, and each earlier row overwrites the
                        ' previous choice. The result is the lowest-index row whose pn_riga is
                        ' below the counterpart's: with pn_riga 1, 2, 3 and counterpart 3, row 1
                        ' is chosen.
                        For i = dsShared.Tables("PRINOT").Rows.Count - 1 To 0 Step -1
                            dtrCprin = dsShared.Tables("PRINOT").Rows(i)
                            If NTSCInt(dtrCprin("pn_riga")) < NTSCInt(dtrContr("pn_riga")) Then
                                nConcasban = NTSCInt(dtrCprin("pn_conto"))
                                strDesconcb = dtrCprin("xx_conto").ToString.Trim
                            End If
                            dtrCprin = Nothing
                        Next
                    End If

                Else
                    nConcasban = 0
                    strDesconcb = ""
                End If

                'dati da fatture 
                If strTipoAnagr <> "S" And bRet Then
                    ' Loads the withholding data of the chosen invoice into dt, which is read
                    ' again when filling the new row.
                    Call oCldPrin.ProfessLegPrfattRkAll(strDittaCorrente, strChiave, nSerieIncoPag, nNumeroIncoPa, dt)
                    If strMovcron = "8" Then
                        If dt.Rows.Count > 0 Then
                            ' The withholding share follows the invoice ratio rx_ritenut /
                            ' rx_totdoc, rounded to TrovaNdec(0) decimals. For example, 610 with
                            ' ritenut 200 and totdoc 1220 gives 100, leaving 510; with no invoice
                            ' rows the share stays 0.
                            dImportoRitenut = ArrDbl((dImporto * NTSCDec(dt.Rows(0)("rx_ritenut"))) / NTSCDec(dt.Rows(0)("rx_totdoc")), oCldPrin.TrovaNdec(0))
                        End If
                        dImporto = ArrDbl(dImporto - dImportoRitenut, oCldPrin.TrovaNdec(0))
                        ' dTotRitenutaProf is overwritten with this row's share, not accumulated.
                        dTotRitenutaProf = dImportoRitenut
                    End If
                End If
                ' The new row is then addressed as the last row of PRINCPAG.
                dsShared.Tables("PRINCPAG").Rows.Add(dsShared.Tables("PRINCPAG").NewRow)
                With dsShared.Tables("PRINCPAG").Rows(dsShared.Tables("PRINCPAG").Rows.Count - 1)
                    .Item("codditt") = strDittaCorrente
                    .Item("rxp_datreg") = NTSCDate(strDatreg)
                    .Item("rxp_numreg") = lNumeroReg
                    .Item("rxp_rigareg") = nRiga
                    .Item("rxp_dtincp") = NTSCDate(strDatreg)
                    .Item("rxp_tipork") = strTipork
                    .Item("rxp_totincpag") = dImporto
                    .Item("rxp_progrreg") = 0
                    .Item("rxp_concasban") = nConcasban
                    ' The bank description is cut to 30 characters.
                    If strDesconcb.Length > 30 Then
                        .Item("rxp_desconcb") = strDesconcb.Substring(0, 30)
                    Else
                        .Item("rxp_desconcb") = strDesconcb
                    End If

                    ' When dt has no rows, the first row of PRFATT is used instead, which covers
                    ' operations without withholding.
                    If strTipoAnagr <> "S" And bRet Then
                        If dt.Rows.Count > 0 Then
                            dtrr = dt.Select
                        Else
                            'op senza ritenute acconto
                            dtrr = dsShared.Tables("PRFATT").Select
                        End If
                        .Item("rxp_datregr") = NTSCDate(dtrr(0)("rx_datreg"))
                        .Item("rxp_numregr") = NTSCInt(dtrr(0)("rx_numreg"))
                        .Item("rxp_rigaregr") = NTSCInt(dtrr(0)("rx_rigareg"))
                        .Item("rxp_conto") = NTSCInt(dtrr(0)("rx_conto"))
                        .Item("rxp_alfdoc") = NTSCStr(dtrr(0)("rx_alfdoc"))
                        .Item("rxp_numdoc") = NTSCInt(dtrr(0)("rx_numdoc"))
                        .Item("rxp_datdoc") = NTSCDate(dtrr(0)("rx_datdoc"))
                        ' Invoice amounts are scaled by dImporto / rx_netto, so a partial payment
                        ' carries a matching share. With netto 800, totdoc 1000 and dImporto 400,
                        ' rxp_impdoc is 500.
                        .Item("rxp_impdoc") = ArrDbl(NTSCDec(dtrr(0)("rx_totdoc")) * dImporto / NTSCDec(dtrr(0)("rx_netto")), oCldPrin.TrovaNdec(0))
                        .Item("rxp_compens") = ArrDbl(NTSCDec(dtrr(0)("rx_compens")) * dImporto / NTSCDec(dtrr(0)("rx_netto")), oCldPrin.TrovaNdec(0))
                        .Item("rxp_nonsogg") = ArrDbl(NTSCDec(dtrr(0)("rx_nonsogg")) * dImporto / NTSCDec(dtrr(0)("rx_netto")), oCldPrin.TrovaNdec(0))
                        .Item("rxp_iva") = ArrDbl(NTSCDec(dtrr(0)("rx_iva")) * dImporto / NTSCDec(dtrr(0)("rx_netto")), oCldPrin.TrovaNdec(0))
                        .Item("rxp_ritenut") = ArrDbl(NTSCDec(dtrr(0)("rx_ritenut")) * dImporto / NTSCDec(dtrr(0)("rx_netto")), oCldPrin.TrovaNdec(0))
                        .Item("rxp_perrite") = NTSCDec(dtrr(0)("rx_perrite"))
                        .Item("rxp_percomp") = NTSCDec(dtrr(0)("rx_percomp"))
                        .Item("rxp_7annoc") = NTSCInt(dtrr(0)("rx_7annoc"))
                        .Item("xxx_codrtac") = NTSCInt(dtrr(0)("rx_codrtac"))
                        ' The withholding code description is looked up in TABRTAC only for a
                        ' non-zero code.
                        If NTSCInt(dtrr(0)("rx_codrtac")) <> 0 Then
                            Call oCldPrin.ValCodiceDb(NTSCStr(dtrr(0)("rx_codrtac")), strDittaCorrente, "TABRTAC", "N", "", dttTabrtac)
                            .Item("xx_codrtac") = NTSCStr(dttTabrtac.Rows(0)("tb_desrtac"))
                            dttTabrtac.Clear()
                        End If
                        ' The xx_ fields hold the full, unscaled invoice values beside the
                        ' proportional rxp_ values.
                        .Item("xx_netto") = NTSCDec(dtrr(0)("rx_netto"))
                        .Item("xx_totdoc") = NTSCDec(dtrr(0)("rx_totdoc"))
                        .Item("xx_compens") = NTSCDec(dtrr(0)("rx_compens"))
                        .Item("xx_nonsogg") = NTSCDec(dtrr(0)("rx_nonsogg"))
                        .Item("xx_iva") = NTSCDec(dtrr(0)("rx_iva"))
                        .Item("xx_ritenut") = NTSCDec(dtrr(0)("rx_ritenut"))
                        ' For movements 3 and 4 the whole amount counts as the third-party amount;
                        ' otherwise only the non-taxable share of the invoice does.
                        If strMovcron = "3" Or strMovcron = "4" Then
                            .Item("rxp_impcterzi") = dImporto
                        Else
                            .Item("rxp_impcterzi") = ArrDbl(NTSCDec(dtrr(0)("rx_nonsogg")) * dImporto / NTSCDec(dtrr(0)("rx_netto")), oCldPrin.TrovaNdec(0))
                        End If
                        If strMovcron = "1" Or strMovcron = "2" Or strMovcron = "3" Or strMovcron = "4" Or strMovcron = "6" Then

                            'se presente fattura movimento a banca prende tutto l'importo
                            .Item("rxp_impcasban") = dImporto
                        Else
                            .Item("rxp_impcasban") = 0
                        End If
                    Else
                        'record di solo incasso
                        .Item("rxp_datregr") = NTSCDate(IntSetDate("01/01/1900"))
                        .Item("rxp_numregr") = 0
                        ' -1 marks a record whose invoice selection failed, so the check above
                        ' discards and rebuilds it on the next call; accounts of type "S" get 0.
                        .Item("rxp_rigaregr") = NTSCInt(IIf(Not bRet And strTipoAnagr <> "S", -1, 0))
                        .Item("rxp_conto") = lConto
                        .Item("rxp_alfdoc") = " "
                        .Item("rxp_numdoc") = 0
                        .Item("rxp_datdoc") = NTSCDate(IntSetDate("01/01/1900"))
                        .Item("rxp_impdoc") = 0
                        .Item("rxp_compens") = 0
                        .Item("rxp_nonsogg") = 0
                        .Item("rxp_iva") = 0
                        .Item("rxp_ritenut") = 0
                        .Item("rxp_perrite") = 0
                        .Item("rxp_percomp") = 0
                        .Item("rxp_7annoc") = 0
                        .Item("xxx_codrtac") = 0
                        .Item("xx_codrtac") = ""
                        .Item("xx_netto") = 0
                        .Item("xx_totdoc") = 0
                        .Item("xx_compens") = 0
                        .Item("xx_nonsogg") = 0
                        .Item("xx_iva") = 0
                        .Item("xx_ritenut") = 0
                        ' Third-party and bank amounts follow the same movement rules as
                        ' invoice-linked rows, with zero in place of the invoice share.
                        If strMovcron = "3" Or strMovcron = "4" Then
                            .Item("rxp_impcterzi") = dImporto
                        Else
                            .Item("rxp_impcterzi") = 0
                        End If
                        If strMovcron = "1" Or strMovcron = "2" Or strMovcron = "3" Or strMovcron = "4" Or strMovcron = "6" Then
                            .Item("rxp_impcasban") = dImporto
                        Else
                            .Item("rxp_impcasban") = 0
                        End If
                    End If

                End With
                dt.Clear()


                ' AcceptChanges commits both the row deleted above, removing it from the table,
                ' and the new row, leaving PRINCPAG with no pending changes.
                dsShared.Tables("PRINCPAG").AcceptChanges()
            End If
            ' Raised whether the existing row was kept or a new one built, with
            ' "type|description|row".
            Dim ThrowRet1 As NTSEventArgs = New NTSEventArgs("VISPROFPG:", strTipork & "|" & strDesconto & "|" & nRiga.ToString)

            ThrowRemoteEvent(ThrowRet1)

        Catch Err As System.Exception
            ' When GestErrorCallThrow returns True the error is rethrown as NTSException;
            ' otherwise it is sent to the UI as a message event.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, , oApp.InfoError)))
        End Try
    End Sub

End Class
