' Runs two save-time checks for a journal entry, both working on the shared dataset tables PRINOT,
' MOVIVA and MOVCESP and reporting problems through ThrowRemoteEvent. TestPreSalvaCespiti compares
' each asset-flagged journal row with the asset movements grouped by registration and row, then
' stamps document data onto this registration's asset movements. IncassoIvaDiff handles
' deferred-VAT collection. It recomputes the open balances of invoice rows, asks the UI to pick
' one, and then either links the chosen row to the current journal row or keeps it in class fields
' after checking the VAT codes. Both rely on class state, such as strDatreg, bRegistrazIva and
' dsShared, that is set before they are called.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports SytaVan.CLDUTIL
Imports SytaVan.CLE__UTIL
Imports SytaVan.CLN_STR

Partial Public Class CLECGPRIN
    Inherits CLE__BASN



    ''' <summary>
    ''' Returns True when the entry may be saved and False after raising a message, checking in
    ''' order the automatic VAT giro rule, the bCespiti switch, the causal type and then each asset
    ''' row.
    ''' </summary>
    Public Overridable Function TestPreSalvaCespiti(ByVal strState As String) As Boolean

        Dim nIndex As Integer = 0
        Dim strTipmov As String = ""
        Dim rowsPrinotCesp() As DataRow = Nothing
        Dim clsGROUPBY As CLEGROUPBY = Nothing
        Dim dttGroupBy As New DataTable
        Dim dttTabcamc As New DataTable
        Dim strCIVSEZ As String
        Dim strFISSEZ As String

        Try

            ' With state "D" no check runs, and the method reaches Return True directly.
            If strState = "D" Then

            Else

                strTipmov = dttTabcauc.Rows(0)("tb_tipmov").ToString

                ' Automatic giro of non-deductible VAT is refused when a VAT entry with giro
                ' enabled and bit 256 of lModuliAbilitatiDitt has any MOVIVA row with nonzero
                ' mi_indetr and any asset-flagged journal row.
                If bRegistrazIva And bGiroAutom And CBool(lModuliAbilitatiDitt And 256) Then
                    If dsShared.Tables("MOVIVA").Select("mi_indetr <> 0").Length > 0 Then
                        If dsShared.Tables("PRINOT").Select("pn_riga > 0 AND pn_tipmovc = 1").Length > 0 Then
                            Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128151625268494905, "Gestione cespiti: nelle registrazioni IVA che movimentano cespiti non è possibile utilizzare la funzione di giroconto IVA indetr. automatico.")))
                            Return False
                        End If
                    End If
                End If

                If bCespiti = False Then

                    Return True

                End If

                ' Causal types R and Z skip all asset checks and also the stamping of MOVCESP
                ' below, so those movements keep their existing document fields.
                If dttTabcauc.Rows(0)("tb_tipmov").ToString = "R" Or _
                    dttTabcauc.Rows(0)("tb_tipmov").ToString = "Z" Then
                    Return True
                End If

                ' Only real journal rows (pn_riga > 0) marked with pn_tipmovc = 1 are checked, and
                ' each one must have asset movements of its own.
                rowsPrinotCesp = dsShared.Tables("PRINOT").Select("pn_riga > 0 AND pn_tipmovc = 1")

                For nIndex = 0 To rowsPrinotCesp.Length - 1

                    clsGROUPBY = New CLEGROUPBY

                    ' Totals the fiscal and civil values and sale values of the MOVCESP rows
                    ' linked to this registration date, number and journal row. If several
                    ' movements carry different causals, the highest code is taken. A failed
                    ' grouping stops the check with False and no message of its own.
                    If clsGROUPBY.NTSGroupBy(dsShared.Tables("MOVCESP"), _
                                       dttGroupBy, _
                                       "SUM(me_valore) as VALORE, sum(me_civvalore) as CIVVALORE, " & _
                                       " sum(me_valvend) as VALVEND, sum(me_civvalvend) as CIVVALVEND, " & _
                                       " max(me_codcamc) as CAUSALE", _
                                       "me_datregpn = " & CDataSQL(strDatreg) & " AND" & _
                                       " me_numregpn = " & lNumeroReg & " AND" & _
                                       " me_rigaregpn = " & rowsPrinotCesp(nIndex)("pn_riga").ToString, _
                                       "") = False Then
                        Return False
                    End If

                    ' R and Z have already returned, so this branch covers every type except S and
                    ' the ElseIf covers S. Both raise the same text under different translation
                    ' ids when the row has no asset movements.
                    If (dttGroupBy.Rows.Count = 0) And _
                       (strTipmov <> "S") And _
                       (strTipmov <> "Z") And (strTipmov <> "R") Then

                        Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                                                            128151633296886898, _
                                                            "Gestione cespiti integrata: Per ogni riga di castelletto contropartite a cui è stato associato un sottoconto di tipo 'bene ammortizzabile', occorre compilare la finestra per la gestione del cespite. Posizionarsi sulla colonna contenente l'importo nella riga del cespite e selezionare 'Prof/Rit/cesp' (Vedi riga |" & _
                                                             rowsPrinotCesp(nIndex)("pn_riga").ToString & " |)")))
                        dttGroupBy.Clear()
                        Return False

                    ElseIf dttGroupBy.Rows.Count = 0 Then

                        Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                                                        128793360406330000, _
                                                        "Gestione cespiti integrata: Per ogni riga di castelletto contropartite a cui è stato associato un sottoconto di tipo 'bene ammortizzabile', occorre compilare la finestra per la gestione del cespite. Posizionarsi sulla colonna contenente l'importo nella riga del cespite e selezionare 'Prof/Rit/cesp' (Vedi riga |" & _
                                                         rowsPrinotCesp(nIndex)("pn_riga").ToString & " |)")))
                        dttGroupBy.Clear()
                        Return False

                    End If

                    ' Section labels are resolved only for the mismatch messages below;
                    ' strTipoamcont = "F" selects the fiscal totals and any other value selects
                    ' the civil ones.
                    strFISSEZ = oApp.Tr(Me, 129115875450980579, "FISCALE")
                    strCIVSEZ = oApp.Tr(Me, 129115875595516355, "CIVILISTICA")
                    ' Loads the asset causal found in the grouping so that its tb_tipomov decides
                    ' which comparison applies.
                    oCldPrin.ValCodiceDb(dttGroupBy.Rows(0)("CAUSALE").ToString, strDittaCorrente, "TABCAMC", "N", _
                                         "", dttTabcamc, "", "", "")

                    If dttTabcamc.Rows(0)("tb_tipomov").ToString = "A" Or _
                       dttTabcamc.Rows(0)("tb_tipomov").ToString = "I" Then

                        If ArrDbl(NTSCDec(rowsPrinotCesp(nIndex)("xx_importoda")) * _
                            NTSCInt(IIf(rowsPrinotCesp(nIndex)("pn_darave").ToString = "D", 1, -1)), _
                            oCldPrin.TrovaNdec(0)) <> ArrDbl(NTSCDec(IIf(strTipoamcont = "F", _
                                                            dttGroupBy.Rows(0)("VALORE"), _
                                                            dttGroupBy.Rows(0)("CIVVALORE"))), _
                                                            oCldPrin.TrovaNdec(0)) Then

                            Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                                                            128151645488675646, _
                                                            "Gestione cespiti integrata: per il sottoconto |" & _
                                                            rowsPrinotCesp(nIndex)("pn_conto").ToString & _
                                                             "| l'importo indicato in prima nota nella colonna DARE (|" & _
                                                             Format(rowsPrinotCesp(nIndex)("pn_dare"), oApp.FormatImporti) & _
                                                             "|) differisce dalla somma degli importi indicati nella gestione cespiti con sezione |" & _
                                                             IIf(strTipoamcont = "F", strFISSEZ, strCIVSEZ).ToString & _
                                                             "| (|" & _
                                                             Format(IIf(strTipoamcont = "F", dttGroupBy.Rows(0)("VALORE"), dttGroupBy.Rows(0)("CIVVALORE")), oApp.FormatImporti) & _
                                                             "|). Impossibile Salvare!")))
                            dttGroupBy.Clear()
                            Return False

                        End If

                    ElseIf dttTabcamc.Rows(0)("tb_tipomov").ToString = "P" Or _
                              dttTabcamc.Rows(0)("tb_tipomov").ToString = "T" Or _
                              dttTabcamc.Rows(0)("tb_tipomov").ToString = "D" Then

                        ' When strRilevplus is "F", sales (P, T, D) compare the signed amount,
                        ' positive on the AVERE side, with the summed sale value VALVEND or
                        ' CIVVALVEND.
                        If strRilevplus = "F" Then

                            If ArrDbl(NTSCDec(rowsPrinotCesp(nIndex)("xx_importoda")) * _
                        NTSCInt(IIf(rowsPrinotCesp(nIndex)("pn_darave").ToString = "A", 1, -1)), _
                        oCldPrin.TrovaNdec(0)) <> ArrDbl(NTSCDec(IIf(strTipoamcont = "F", _
                                                        dttGroupBy.Rows(0)("VALVEND"), _
                                                        dttGroupBy.Rows(0)("CIVVALVEND"))), _
                                                        oCldPrin.TrovaNdec(0)) Then

                                Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                                                                128151673624703020, _
                                                                "Gestione cespiti integrata: per il sottoconto |" & _
                                                                rowsPrinotCesp(nIndex)("pn_conto").ToString & _
                                                                 "| l'importo indicato in prima nota nella colonna AVERE (|" & _
                                                                 Format(rowsPrinotCesp(nIndex)("pn_avere"), oApp.FormatImporti) & _
                                                                 "|) differisce dalla somma degli importi indicati nella gestione cespiti con sezione |" & _
                                                                 IIf(strTipoamcont = "F", strFISSEZ, strCIVSEZ).ToString & _
                                                                 "| (|" & _
                                                                 Format(IIf(strTipoamcont = "F", dttGroupBy.Rows(0)("VALVEND"), dttGroupBy.Rows(0)("CIVVALVEND")), oApp.FormatImporti) & _
                                                                 "|). Impossibile Salvare!")))
                                dttGroupBy.Clear()
                                Return False

                            End If

                        Else


                            ' Otherwise pn_avere must equal the negated value total. For example,
                            ' pn_avere 500 passes only when VALORE (or CIVVALORE) sums to −500.
                            If ArrDbl(NTSCDec(rowsPrinotCesp(nIndex)("pn_avere")), oCldPrin.TrovaNdec(0)) <> _
                               ArrDbl(NTSCDec(IIf(strTipoamcont = "F", _
                                             NTSCDec(dttGroupBy.Rows(0)("VALORE")) * -1, _
                                             NTSCDec(dttGroupBy.Rows(0)("CIVVALORE")) * -1)), _
                                             oCldPrin.TrovaNdec(0)) Then

                                Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                                                                128151675026830630, _
                                                                "Gestione cespiti integrata: per il sottoconto |" & _
                                                                rowsPrinotCesp(nIndex)("pn_conto").ToString & _
                                                                "| l'importo indicato in prima nota nella colonna AVERE (|" & _
                                                                Format(rowsPrinotCesp(nIndex)("pn_avere"), oApp.FormatImporti) & _
                                                                "|) differisce dalla somma degli importi indicati nella gestione cespiti con sezione |" & _
                                                                IIf(strTipoamcont = "F", strFISSEZ, strCIVSEZ).ToString & _
                                                                "| (|" & _
                                                                Format(IIf(strTipoamcont = "F", _
                                                                           NTSCDec(dttGroupBy.Rows(0)("VALORE")) * -1, _
                                                                           NTSCDec(dttGroupBy.Rows(0)("CIVVALORE")) * -1), oApp.FormatImporti) & _
                                                                "|). Impossibile Salvare!")))
                                dttGroupBy.Clear()
                                Return False

                            End If

                        End If

                    End If

                    ' The grouping table is reused across rows, so it is emptied before the next
                    ' journal row is totalled into it.
                    dttGroupBy.Clear()

                Next

                ' After all rows pass, every MOVCESP row dated on this registration date receives
                ' the document number, series, year, date and pn_int of the entry.
                For nIndex = 0 To dsShared.Tables("MOVCESP").Rows.Count - 1

                    With dsShared.Tables("MOVCESP").Rows(nIndex)

                        If NTSCDate(.Item("me_datregpn")) = NTSCDate(strDatreg) Then

                            .Item("me_numdoc") = lNumdoc
                            .Item("me_alfdoc") = strAlfDoc
                            .Item("me_anndoc") = nEscompCorr
                            .Item("me_datdoc") = NTSCDate(strDatdoc)
                            .Item("me_pnint") = strPnint

                            ' Protocol number, protocol series and customer/supplier account are
                            ' copied only for VAT entries; other entries store 0, a single space
                            ' and 0.
                            .Item("me_numpro") = NTSCInt(IIf(bRegistrazIva, nNumpro1, 0))
                            .Item("me_alfprot") = NTSCStr(IIf(bRegistrazIva, strAlfpro1, " "))
                            .Item("me_conto") = NTSCInt(IIf(bRegistrazIva, lContoCF, 0))

                        End If

                    End With

                Next

            End If

            Return True

        Catch ex As Exception

            ' When the error is not rethrown, it is raised as a message and the function ends
            ' without an explicit Return, so the caller receives the default False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If

            Call ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Function

    ''' <summary>
    ''' Acts only when nIvaDiff is 2. For a non-header row, dtrT's collection link is reset first,
    ''' so a zero account or amount leaves the row unlinked. The chosen invoice row ends up on dtrT
    ''' for non-VAT entries and in strIvadifDatregr, lIvadifNumregr and lIvadifRigaregr for VAT
    ''' entries.
    ''' </summary>
    Public Overridable Sub IncassoIvaDiff(ByVal lConto As Integer, _
                                          ByVal strDesconto As String, _
                                          ByVal nRiga As Integer, _
                                          ByVal dImporto As Decimal, _
                                          ByVal strSegno As String, _
                                          ByVal bTestata As Boolean, _
                                          ByRef dtrT As DataRow)

        Dim i As Integer = 0
        Dim m As Integer = 0
        Dim dttAnagra As New DataTable
        Dim strCiava1 As String = ""
        Dim strTipAna As String = ""
        Dim bTrovato As Boolean = False
        Dim strMess As String = ""
        Dim strDatricdifr As String = ""
        Dim nNumricdifr As Integer = 0
        Dim nRigriciva As Integer = 0
        Dim evnt As NTSEventArgs = Nothing

        Try

            If Not nIvaDiff = 2 Then Exit Sub

            If Not bTestata Then
                dtrT("pn_ieddatregr") = DBNull.Value
                dtrT("pn_iednumregr") = 0
                dtrT("pn_iedrigaregr") = 0
            End If

            ' nCodIvaOk is cleared at positions 0 to 10 on each call, so codes from an earlier
            ' invoice never match later checks.
            For i = 0 To 10
                nCodIvaOk(i) = 0
            Next

            If lConto = 0 Then Exit Sub
            If dImporto = 0 Then Exit Sub

            If bRegistrazIva Then

                If strTregiva1 = "A" Then

                    strCiava1 = "4"

                Else

                    strCiava1 = "2"

                End If

            Else

                If NTSCDec(dtrT("pn_dare")) > 0 Then

                    strCiava1 = "3"

                Else

                    strCiava1 = "1"

                End If

            End If

            ' The account's an_tipo is read from ANAGRA, and type "S" accounts take no part in
            ' deferred-VAT selection.
            oCldPrin.ValCodiceDb(lConto.ToString, strDittaCorrente, _
                                 "ANAGRA", "N", "", dttAnagra, "", "", "")

            strTipAna = dttAnagra.Rows(0)("an_tipo").ToString

            dttAnagra.Clear()

            If strTipAna = "S" Then Exit Sub

            ' Any SALDI table left from a previous call is cleared and removed before
            ' GetSaldiIvaDiff is called again, and the following loop then reads
            ' dsShared.Tables("SALDI").
            For i = 0 To dsShared.Tables.Count - 1
                If dsShared.Tables(i).TableName = "SALDI" Then
                    dsShared.Tables(i).Clear()
                    dsShared.Tables.Remove("SALDI")
                    Exit For
                End If
            Next

            Call oCldPrin.GetSaldiIvaDiff(strDittaCorrente, lConto, _
                                          strDatricdifr, nNumricdifr, _
                                          strSegno, dsShared)

            Dim rowSALDI As DataRow

            ' Each open balance is reduced by the dare plus avere of every PRINOT row already
            ' linked to the same invoice row, so amounts in this unsaved entry count as collected.
            ' For example, residuo 1000 with one linked row of dare 300 becomes 700.
            For i = 0 To dsShared.Tables("SALDI").Rows.Count - 1

                rowSALDI = dsShared.Tables("SALDI").Rows(i)

                For m = 0 To dsShared.Tables("PRINOT").Rows.Count - 1

                    If NTSCDate(rowSALDI("rx_datreg")) = NTSCDate(dsShared.Tables("PRINOT").Rows(m)("pn_ieddatregr")) And _
                       NTSCInt(rowSALDI("rx_numreg")) = NTSCInt(dsShared.Tables("PRINOT").Rows(m)("pn_iednumregr")) And _
                       NTSCInt(rowSALDI("rx_rigareg")) = NTSCInt(dsShared.Tables("PRINOT").Rows(m)("pn_iedrigaregr")) Then

                        rowSALDI("rx_residuo") = NTSCDec(rowSALDI("rx_residuo")) - _
                                                 (NTSCDec(dsShared.Tables("PRINOT").Rows(m)("pn_dare")) + _
                                                   NTSCDec(dsShared.Tables("PRINOT").Rows(m)("pn_avere")))

                    End If

                Next

                rowSALDI = Nothing

            Next

            ' The UI answers VISSELIVA with the chosen row in RetValue, and an empty answer means
            ' nothing was selected, so a message is raised and nothing is linked.
            evnt = New NTSEventArgs("VISSELIVA:", "")
            ThrowRemoteEvent(evnt)

            If evnt.RetValue = "" Then

                Call ThrowRemoteEvent(New NTSEventArgs("", _
                        oApp.Tr(Me, 128098981727735048, _
                                "IVA ad esegibilità differita: " & _
                                "ATTENZIONE: la causale prevede la selezione di una fattura." & Chr(13) & Chr(10) & _
                                "Riaprire la schermata e selezionare un documento.")))
                Exit Sub

            End If

            ' RetValue is split on "|" into date, registration number and row. For example, an
            ' answer whose second and third parts are 15 and 2 gives nNumricdifr 15 and nRigriciva
            ' 2.
            strDatricdifr = evnt.RetValue.Split("|"c)(0)
            nNumricdifr = NTSCInt(evnt.RetValue.Split("|"c)(1))
            nRigriciva = NTSCInt(evnt.RetValue.Split("|"c)(2))

            ' Outside VAT entries the link is written onto the journal row itself, and no VAT code
            ' check follows.
            If Not bRegistrazIva Then

                dtrT("pn_ieddatregr") = NTSCDate(strDatricdifr)
                dtrT("pn_iednumregr") = nNumricdifr
                dtrT("pn_iedrigaregr") = nRigriciva

            Else

                ' The selection is kept before validation, and each failing check below resets the
                ' three fields to empty or zero before exiting.
                strIvadifDatregr = strDatricdifr
                lIvadifNumregr = nNumricdifr
                lIvadifRigaregr = nRigriciva

                dttAnagra.Clear()

                ' The VAT codes used on the selected invoice are loaded into nCodIvaOk in row
                ' order, and a zero entry there means an unused slot.
                oCldPrin.GetCodivaInFattura(strDittaCorrente, strDatricdifr, nNumricdifr, dttAnagra)

                For i = 0 To dttAnagra.Rows.Count - 1

                    nCodIvaOk(i) = NTSCInt(dttAnagra.Rows(i)("mi_codiva"))

                Next

                dttAnagra.Clear()

                Dim rowMOVIVA As DataRow

                For i = 0 To dsShared.Tables("MOVIVA").Rows.Count - 1

                    rowMOVIVA = dsShared.Tables("MOVIVA").Rows(i)

                    ' Any MOVIVA row with nonzero mi_indetr blocks the selection, and the rows are
                    ' checked in table order, so the first offending row ends the scan.
                    If NTSCDec(rowMOVIVA("mi_indetr")) <> 0 Then

                        Call ThrowRemoteEvent(New NTSEventArgs("", _
                                oApp.Tr(Me, 128105037827846168, _
                                        "IVA ad esegibilità differita: " & _
                                        "ATTENZIONE: prima di selezionare una fattura, " & _
                                        "rimuovere dal castelletto le righe di IVA non totalmente deducibili.")))

                        strIvadifDatregr = ""
                        lIvadifNumregr = 0
                        lIvadifRigaregr = 0

                        Exit Sub

                    End If

                    ' Rows with zero rate are treated as exempt and accepted. Any other row must
                    ' match a nonzero code from the invoice, otherwise the message lists the
                    ' allowed codes, each wrapped in "|", and the selection is undone.
                    If NTSCDec(rowMOVIVA("mi_aliqiva")) <> 0 Then

                        bTrovato = False

                        For m = 0 To 10
                            If nCodIvaOk(m) <> 0 And nCodIvaOk(m) = NTSCInt(rowMOVIVA("mi_codiva")) Then
                                bTrovato = True
                                Exit For
                            End If
                        Next

                        If Not bTrovato Then

                            strMess = oApp.Tr(Me, _
                                        129115888929789944, _
                                        "IVA ad esegibilità differita: " & _
                                        "ATTENZIONE: nel castelletto sono presenti codici IVA diversi da quelli " & _
                                        "utilizzati nella fattura richiatata. " & _
                                        "Possono essere selezionati solo codici IVA esenti e " & _
                                        "quelli presententi sul documento originale") & "("

                            For m = 0 To 10

                                If Not (nCodIvaOk(m) = 0) Then

                                    strMess = strMess & "|" & nCodIvaOk(m) & "| "

                                End If

                            Next

                            strMess = strMess & _
                                                ")" & vbNewLine & _
                                                oApp.Tr(Me, _
                                                        129115889066541944, _
                                                        "rimuovere i codici IVA non corretti e riselezionare la fattura!")

                            Call ThrowRemoteEvent(New NTSEventArgs("", strMess))

                            strIvadifDatregr = ""
                            lIvadifNumregr = 0
                            lIvadifRigaregr = 0

                            Exit Sub

                        End If

                    End If

                    rowMOVIVA = Nothing

                Next

            End If

        Catch ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If

            Call ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Sub

End Class
