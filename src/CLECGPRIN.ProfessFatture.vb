' Builds or updates the professional-invoice row in the shared PRFATT table for the current VAT
' registration, then spreads its figures over the matching payment rows in PRINCPAG.
' ProfessFatture reads state held on the partial class: dsShared, the CF account, the document
' totals, the withholding totals and the registration keys. From these it derives the professional
' record type and sums VAT and not-subject amounts from MOVIVA. Causals with cs_movcron 8 go to
' ProfessIncpag instead. After writing the row it raises a VISPROFFT: remote event and keeps the
' negated reply in dTotRitenutaProf.
Option Strict Off
Option Explicit On

Imports System
Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports SytaVan.CLN__STD.CLN_OB_STD
Imports SytaVan.CLE__APP

Partial Public Class CLECGPRIN
    Inherits CLE__BASN

    ''' <summary>
    ''' dtrIva is used only when the work is handed to ProfessIncpag; the PRFATT path never reads
    ''' it.
    ''' </summary>
    Public Overridable Sub ProfessFatture(ByRef dtrIva As System.Data.DataRow)
        Dim nImponibile, nIva, nNonsogg As Decimal
        Dim aRighe() As System.Data.DataRow
        Dim dttRTAC As DataTable
        Dim RetEvent As NTSEventArgs = Nothing
        Dim strTipoR As String = ""
        Dim l As Integer = 0
        nImponibile = 0
        nIva = 0
        nNonsogg = 0
        aRighe = Nothing
        dttRTAC = New DataTable

        Try
            'se non è segnato nelle ditta come professionista salto tutto
            If Not bRegistrazIva Then Exit Sub
            If Not bProfessionista Then Exit Sub
            If dsShared.Tables("MOVIVA").Rows.Count = 0 Then Exit Sub

            If dsShared.Tables("MOVIVA").Rows.Count = 0 And dTotDoc = 0 Then Exit Sub


            ' Only document VAT types 1, 2 and 4 are accepted; any other type shows the message
            ' and stops before PRFATT is touched.
            If Not strTipoDocIva = "1" And Not strTipoDocIva = "2" And Not strTipoDocIva = "4" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128112741400002587, "La causale selezionata non possiede un tipo documento IVA che permette la gestione delle fatture professionisti. " & _
                                          "Correggere la causale impostando tale campo con 'Fattura/storno +', 'Nota accredito/storno -' o 'Corrispettivo'")))
                Exit Sub
            End If

            'Tipo movimento 8, incasso per competenza, l'IVA ci sta nel movimento ma il conto non va sulle fatture professionisti ma in mity6.recordm

            If (NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_movcron")) = 8 And dsShared.Tables("MOVIVA").Rows.Count > 0) Then
                ' For cs_movcron 8 the whole job is delegated, with the full dTotDoc and the CF
                ' sign, and no PRFATT row is built here.
                ProfessIncpag(lContoCF, strContoCF, dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_movcron").ToString, 1, dTotDoc, strSegnoContoCf, False, dtrIva)
                Exit Sub
            End If


            'calcola il tot doc
            If lContoCF > 0 Then
                'effettuo le impostazioni relative alla gestione delle 'fatture professionisti'.
                If strTregiva1 = "A" Or Trim(strTregiva2) <> "" Then
                    ' A register code "A" in strTregiva1, or any text in strTregiva2, gives type 3
                    ' or 4; otherwise the type is 1 or 2. Type 4 documents count as "1" on the
                    ' second branch but as "4" on the first.
                    If strTipoDocIva = "1" Then
                        strTipoR = "3"
                    Else
                        strTipoR = "4"
                    End If
                Else
                    If strTipoDocIva = "1" Or strTipoDocIva = "4" Then
                        strTipoR = "1"
                    Else
                        strTipoR = "2"
                    End If
                End If

                'cerco il totale della fattura 
                nImponibile = dTotDoc - dTotRitenuta770 - dTotEnasarco - dTotContrpercip

                ' nIva sums mi_importo over every MOVIVA row, and nNonsogg sums mi_imponib only
                ' for rows whose rate is 0.
                For l = 0 To dsShared.Tables("MOVIVA").Rows.Count - 1
                    nIva += NTSCDec(dsShared.Tables("MOVIVA").Rows(l).Item("mi_importo"))
                    If NTSCInt(dsShared.Tables("MOVIVA").Rows(l).Item("mi_aliqiva")) = 0 Then
                        nNonsogg += NTSCDec(dsShared.Tables("MOVIVA").Rows(l).Item("mi_imponib"))
                    End If
                Next
                'le prestazioni occasionali sono comunque sempre fatture professionisti .
                aRighe = dsShared.Tables("PRFATT").Select("rx_datreg = " & CDataSQL(strDatreg) & " AND rx_numreg = " & lNumeroReg.ToString & " AND rx_rigareg = 1")

                ' PRFATT is keyed here by registration date, number and row 1, so each
                ' registration keeps at most one row from this method, reused on later calls.
                If aRighe.Length = 0 Then
                    dsShared.Tables("PRFATT").Rows.Add(dsShared.Tables("PRFATT").NewRow())
                    With dsShared.Tables("PRFATT").Rows(dsShared.Tables("PRFATT").Rows.Count - 1)
                        .Item("codditt") = strDittaCorrente
                        .Item("rx_datreg") = NTSCDate(strDatreg)
                        .Item("rx_numreg") = lNumeroReg
                        .Item("rx_rigareg") = 1
                        .Item("rx_tipork") = strTipoR
                        .Item("rx_datdoc") = NTSCDate(strDatdoc)
                        .Item("rx_alfdoc") = strAlfDoc
                        .Item("rx_numdoc") = lNumdoc

                        .Item("rx_conto") = lContoCF
                        .Item("rx_totdoc") = nImponibile
                        .Item("rx_iva") = nIva
                        .Item("rx_7annoc") = NTSCDate(strDatreg).Year


                        .Item("rx_flchiu") = "N"
                        .Item("rx_flsta") = "N"


                        .Item("rx_nettoinc") = 0
                        .Item("rx_nonsogg") = nNonsogg
                        .Item("rx_codrtac") = 0
                        .Item("rx_percomp") = 0
                        .Item("rx_perrite") = 0

                        'Leggo la natura giuridica del conto cf per capire se e un soggetto senza p.iva
                        If strTipoR = "1" Or strTipoR = "2" Then
                            ' Types 1 and 2 take the assessment code from the company row; types 3
                            ' and 4 read it from the account's ANAGRA record.
                            .Item("rx_codrtac") = NTSCInt(dttDitta.Rows(0).Item("tb_azcodrtac"))
                        Else
                            ' dttRTAC is filled here with the account record and then refilled by
                            ' the TABRTAC lookup below.
                            Call oCldPrin.ValCodiceDb(lContoCF.ToString, strDittaCorrente, "ANAGRA", "N", "", dttRTAC, "", "", "")
                            .Item("rx_codrtac") = NTSCInt(dttRTAC.Rows(0).Item("an_codrtac"))
                        End If

                        ' With code 0 the percentages stay 0, so the withholding computed below is
                        ' 0.
                        If NTSCInt(.Item("rx_codrtac")) <> 0 Then
                            Call oCldPrin.ValCodiceDb(NTSCStr(.Item("rx_codrtac")), strDittaCorrente, "TABRTAC", "N", "", dttRTAC, "", "", "")
                            If dttRTAC.Rows.Count = 0 Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128128111451936102, "Tipo assogettamento '|" & NTSCStr(.Item("rx_codrtac")) & "|' inesistente.")))
                            Else
                                .Item("xx_codrtac") = NTSCStr(dttRTAC.Rows(0).Item("tb_desrtac"))
                                .Item("rx_percomp") = NTSCDec(dttRTAC.Rows(0).Item("tb_percomp"))
                                .Item("rx_perrite") = NTSCDec(dttRTAC.Rows(0).Item("tb_perrite"))
                            End If
                        End If


                        ' nImponibile already had the three withholding totals taken off, so
                        ' adding them back gives dTotDoc minus VAT and not-subject amounts.
                        ' Example: dTotDoc 1220, dTotRitenuta770 200, VAT 220, nothing
                        ' not-subject, gives nImponibile 1020 and compens 1000.
                        .Item("rx_compens") = ArrDbl(nImponibile - nIva - nNonsogg + dTotRitenuta770 + dTotEnasarco + dTotContrpercip, oCldPrin.TrovaNdec(0))

                        ' Example: compens 1000 with percomp 100 gives a taxable base of 1000, and
                        ' perrite 20 then gives a withholding of 200; each step is rounded with
                        ' TrovaNdec(0).
                        .Item("xx_imponrit") = ArrDbl(NTSCDec(.Item("rx_compens")) * NTSCDec(.Item("rx_percomp")) / 100, oCldPrin.TrovaNdec(0))
                        .Item("rx_ritenut") = ArrDbl(NTSCDec(.Item("xx_imponrit")) * NTSCDec(.Item("rx_perrite")) / 100, oCldPrin.TrovaNdec(0))

                        ' Continuing the example: totdoc 1020 minus withholding 200 gives netto
                        ' 820.
                        .Item("rx_netto") = ArrDbl(NTSCDec(.Item("rx_totdoc")) - NTSCDec(.Item("rx_ritenut")), oCldPrin.TrovaNdec(0))
                    End With

                Else
                    ' An existing row only gets new document data, account and totals. Its
                    ' assessment code, percentages, compens, withholding and netto keep the values
                    ' computed when it was created.
                    aRighe(0).Item("rx_datdoc") = NTSCDate(strDatdoc)
                    aRighe(0).Item("rx_alfdoc") = strAlfDoc
                    aRighe(0).Item("rx_numdoc") = lNumdoc
                    aRighe(0).Item("rx_conto") = lContoCF
                    aRighe(0).Item("rx_totdoc") = nImponibile
                    aRighe(0).Item("rx_iva") = nIva
                End If

                ' AcceptChanges leaves the added or edited PRFATT rows in the Unchanged state.
                dsShared.Tables("PRFATT").AcceptChanges()
                ' The listener gets the type, taxable, VAT and not-subject amounts as one
                ' pipe-separated string, and its RetValue is read right after the event returns.
                RetEvent = New NTSEventArgs("VISPROFFT:", strTipoR & "|" & nImponibile.ToString & "|" & nIva.ToString & "|" & nNonsogg.ToString)
                ThrowRemoteEvent(RetEvent)

                dTotRitenutaProf = NTSCDec(RetEvent.RetValue) * -1
                ' The row is selected again because aRighe is empty when the row was just added
                ' above.
                If dsShared.Tables("PRINCPAG").Rows.Count > 0 Then
                    aRighe = dsShared.Tables("PRFATT").Select("rx_datreg = " & CDataSQL(strDatreg) & " AND rx_numreg = " & lNumeroReg.ToString & " AND rx_rigareg = 1")

                    'cerco i pagamenti relativi alla partita indicata
                    For l = 0 To dsShared.Tables("PRINCPAG").Rows.Count - 1
                        With dsShared.Tables("PRINCPAG").Rows(l)
                            If NTSCDate((.Item("rxp_datregr"))) = NTSCDate(strDatreg) And _
                                NTSCInt(.Item("rxp_numregr")) = lNumeroReg And _
                                NTSCInt(.Item("rxp_rigaregr")) = 1 Then
                                ' Each payment amount scales the PRFATT figure by dTotDoc /
                                ' rx_netto. Example: netto 820 with dTotDoc 410 halves totdoc 1020
                                ' to 510. When dTotDoc equals netto the figures are copied
                                ' unchanged.
                                .Item("rxp_impdoc") = ArrDbl(NTSCDec(aRighe(0).Item("rx_totdoc")) * dTotDoc / NTSCDec(aRighe(0).Item("rx_netto")), oCldPrin.TrovaNdec(0))
                                .Item("rxp_compens") = ArrDbl(NTSCDec(aRighe(0).Item("rx_compens")) * dTotDoc / NTSCDec(aRighe(0).Item("rx_netto")), oCldPrin.TrovaNdec(0))
                                .Item("rxp_nonsogg") = ArrDbl(NTSCDec(aRighe(0).Item("rx_nonsogg")) * dTotDoc / NTSCDec(aRighe(0).Item("rx_netto")), oCldPrin.TrovaNdec(0))
                                .Item("rxp_iva") = ArrDbl(NTSCDec(aRighe(0).Item("rx_iva")) * dTotDoc / NTSCDec(aRighe(0).Item("rx_netto")), oCldPrin.TrovaNdec(0))
                                .Item("rxp_ritenut") = ArrDbl(NTSCDec(aRighe(0).Item("rx_ritenut")) * dTotDoc / NTSCDec(aRighe(0).Item("rx_netto")), oCldPrin.TrovaNdec(0))
                                .Item("rxp_perrite") = NTSCDec(aRighe(0).Item("rx_perrite"))
                                .Item("rxp_percomp") = NTSCDec(aRighe(0).Item("rx_percomp"))
                                .Item("rxp_7annoc") = NTSCInt(aRighe(0).Item("rx_7annoc"))
                                .Item("xxx_codrtac") = NTSCInt(aRighe(0).Item("rx_codrtac"))
                                ' The xx_ columns copy the unscaled PRFATT values next to the
                                ' scaled rxp_ ones.
                                .Item("xx_codrtac") = NTSCStr(aRighe(0).Item("xx_codrtac"))
                                .Item("xx_netto") = NTSCDec(aRighe(0).Item("rx_netto"))
                                .Item("xx_totdoc") = NTSCDec(aRighe(0).Item("rx_totdoc"))
                                .Item("xx_compens") = NTSCDec(aRighe(0).Item("rx_compens"))
                                .Item("xx_nonsogg") = NTSCDec(aRighe(0).Item("rx_nonsogg"))
                                .Item("xx_iva") = NTSCDec(aRighe(0).Item("rx_iva"))
                                .Item("xx_ritenut") = NTSCDec(aRighe(0).Item("rx_ritenut"))
                                ' rxp_impcterzi uses the same scaled not-subject amount as
                                ' rxp_nonsogg.
                                .Item("rxp_impcterzi") = ArrDbl(NTSCDec(aRighe(0).Item("rx_nonsogg")) * dTotDoc / NTSCDec(aRighe(0).Item("rx_netto")), oCldPrin.TrovaNdec(0))
                            End If
                        End With
                    Next
                End If
            End If


        Catch ex As Exception
            ' GestErrorCallThrow decides whether the formatted error is rethrown as NTSException
            ' or only reported through a remote event, in which case the method returns normally.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Sub

End Class
