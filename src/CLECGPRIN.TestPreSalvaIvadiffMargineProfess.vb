' Pre-save checks for a journal registration, run against the tables in dsShared plus header
' fields and flags already on the object. They cover deferred VAT, margin VAT on used goods, and
' professional invoices. Each function stops at the first failed rule: it raises one message
' through ThrowRemoteEvent and returns False, and it returns True when nothing fails.
' TestPreSalvaMargine and TestPreSalvaProfess also copy header values into detail rows and call
' AcceptChanges on them. TestPreSalvaProfess sets bNoGiroContiSospesi as a side result.
Imports System.Data
Imports SytaVan.CLN__STD

Partial Public Class CLECGPRIN
    Inherits CLE__BASN

#Region "TestPreSalva"

    ''' <summary>
    ''' Checks only run when nIvaDiff is above 0. Mode 1 and mode 2 apply only while registering a
    ''' VAT document. The payment checks apply only when no VAT document is being registered.
    ''' </summary>
    Public Overridable Function TestPreSalvaIvadiff() As Boolean
        Dim dRow() As DataRow
        Dim nCont As Integer = 0
        Dim dRowIncPag As DataRow
        Try
            If nIvaDiff > 0 Then
                If bRegistrazIva And nIvaDiff = 1 Then
                    ' In mode 1, the invoice holder's account lContoCF must not appear on any real
                    ' journal row (pn_riga > 0).
                    dRow = dsShared.Tables("PRINOT").Select("pn_riga > 0 AND pn_conto = " & lContoCF.ToString)
                    If dRow.Length > 0 Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128105697458456224, "IVA ad esegibilità differita: In fase di registrazione fatture non è possibile utilizzare il conto intestatario della fattura nel castelletto contropartite!")))
                        Return False
                    End If
                End If

                If bRegistrazIva And nIvaDiff = 2 Then
                    ' In mode 2, lIvadifNumregr must point at the invoice being reversed; a value
                    ' of 0 means no invoice was chosen.
                    If lIvadifNumregr = 0 Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128105697938190226, "IVA ad esegibilità differita: durante la registrazione del documento IVA non è stata selezionata la fattura che deve essere stornata. Entrare ed uscire dal totale documento e selezionare una fattura")))
                        Return False
                    End If
                End If

                If Not bRegistrazIva Then
                    ' Non-'S' rows with pn_iednumregr = 0 settle no invoice. The loop returns
                    ' inside its first pass, so only the first such row is reported.
                    dRow = dsShared.Tables("PRINOT").Select("pn_riga > 0 AND xx_tipo <> 'S' and pn_iednumregr = 0")
                    For nCont = 0 To dRow.Length - 1
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128105700065356657, "IVA ad esegibilità differita: Impossibile salvare in quanto il conto |" & vbCrLf & dRow(nCont)("pn_conto").ToString & "| - |" & dRow(nCont)("xx_conto").ToString & vbCrLf & "| non ha saldato nessuna fattura mentre la causale lo prevede!" & vbCrLf & "Ridigitare l'importo sulla riga interessata e selezionare una fattura/nota di accredito" & vbCrLf & "o posizionarsi sulla colonna dare/avere dove è indicato l'importo e premere il comando 'PROF/RIT/CESP'")))
                        Return False
                    Next
                    For Each dRowIncPag In dsShared.Tables("PRINOT").Select("pn_riga > 0 AND xx_tipo <> 'S' and pn_iednumregr > 0")
                        ' Each row that settles an invoice is compared by date. Registering on an
                        ' earlier date than the settled invoice's pn_ieddatregr fails.
                        If NTSCDate(strDatreg) < NTSCDate(dRowIncPag("pn_ieddatregr")) Then
                            Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130468890594967091, "IVA ad esegibilità differita: la data di registrazione di Incasso/pagamento del cliente/fornitore |" & dRowIncPag("pn_conto").ToString & "| non può essere minore della data di registrazione della fattura")))
                            Return False
                        End If
                    Next
                End If
            End If

            Return True

        Catch ex As Exception
            ' When GestErrorCallThrow is false, the error is raised as an event instead, and the
            ' function ends without a Return, so its Boolean result is False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", Me.oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", Me.oApp.InfoError, "", False)))
            End If
        End Try

    End Function

    Public Overridable Function TestPreSalvaMargine() As Boolean
        Dim dRigheMargineIva() As DataRow
        Dim nCont As Integer = 0
        Dim nRigaUsato As Integer = 0
        Dim oCldGroupBy As CLEGROUPBY = Nothing
        Dim dtReturn As New DataTable
        Dim dImponibile As Decimal = 0
        Dim dTotale As Decimal = 0
        Try

            ' A strMargine of "N" turns margin VAT off, so there is nothing to check.
            If strMargine = "N" Then Return True

            oCldGroupBy = New CLEGROUPBY

            ' Every VAT row's taxable amount must equal the total of the used-goods rows linked to
            ' it through mu_rigaregr = mi_riga.
            For nCont = 0 To dsShared.Tables("MOVIVA").Rows.Count - 1

                dImponibile = NTSCDec(dsShared.Tables("MOVIVA").Rows(nCont)("mi_imponib"))


                ' The grouping writes the sum into dtReturn, and a failed grouping aborts with
                ' False. A VAT row with no linked used-goods rows gives a total of 0, so a
                ' non-zero taxable amount then fails.
                If Not oCldGroupBy.NTSGroupBy(dsShared.Tables("MOVUSAT"), dtReturn, "sum(mu_importo) as TOTALE", "mu_rigaregr = " & dsShared.Tables("MOVIVA").Rows(nCont).Item("mi_riga").ToString, "") Then Return False

                If dtReturn.Rows.Count > 0 Then
                    dTotale = NTSCDec(dtReturn.Rows(0)("TOTALE"))
                Else
                    dTotale = 0
                End If

                ' dtReturn is reused on every pass, so it is emptied before the next grouping
                ' writes to it.
                dtReturn.Clear()
                ' Both amounts go through ArrDbl with the decimals from TrovaNdec(0) before the
                ' comparison.
                If ArrDbl(dTotale, oCldPrin.TrovaNdec(0)) <> ArrDbl(dImponibile, oCldPrin.TrovaNdec(0)) Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128110177329912824, "Gestione del MARGINE IVA: per il codice IVA '|" & dsShared.Tables("MOVIVA").Rows(nCont)("mi_codiva").ToString & "|', l'imponibile (|" & dImponibile.ToString & "|) è diverso dalla somma dei movimenti nella finestra di gestione dei beni usati (|" & dTotale.ToString & "|). Ridigitare l'importo dell'imponibile e salvare la riga IVA per riaprire la finestra dei beni usati.")))
                    Return False
                End If
            Next

            ' Runs only once every amount has matched. Each linked used-goods row gets the
            ' document date, the VAT competence date and its VAT row's code.
            For nCont = 0 To dsShared.Tables("MOVIVA").Rows.Count - 1
                dRigheMargineIva = dsShared.Tables("MOVUSAT").Select("mu_rigaregr = " & dsShared.Tables("MOVIVA").Rows(nCont).Item("mi_riga").ToString)
                For nRigaUsato = 0 To dRigheMargineIva.Length - 1
                    dRigheMargineIva(nRigaUsato)("mu_datdoc") = NTSCDate(strDatdoc)
                    dRigheMargineIva(nRigaUsato)("mu_datreg") = NTSCDate(strDtcomiva)
                    dRigheMargineIva(nRigaUsato)("mu_codiva") = dsShared.Tables("MOVIVA").Rows(nCont)("mi_codiva")
                Next
            Next

            ' AcceptChanges marks the stamped MOVUSAT rows as unchanged, so these edits no longer
            ' show as pending modifications in the row state.
            dsShared.Tables("MOVUSAT").AcceptChanges()


            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", Me.oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", Me.oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' strState "D" runs the deletion check. Any other state validates the cash/bank split between
    ''' the journal and the professionals data before saving. Nothing is checked unless
    ''' bProfessionista is set.
    ''' </summary>
    Public Overridable Function TestPreSalvaProfess(ByVal strState As String) As Boolean
        Dim nCont As Integer = 0
        Dim dImpProf As Decimal = 0
        Dim dImpCon As Decimal = 0
        Dim dRowsP() As DataRow = Nothing
        Dim dRowsC() As DataRow = Nothing
        Dim strConti As String = ""
        Dim dtRet As New DataTable
        Try

            If Not bProfessionista Then Return True

            If strState <> "D" Then
                ' An rxp_rigaregr of -1 marks a receipt or payment that settled no invoice. Only
                ' the first such row is reported.
                dRowsP = dsShared.Tables("PRINCPAG").Select("rxp_rigaregr = -1")

                If dRowsP.Length > 0 Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128133437814512606, "Gestione professionisti: L'incasso/pagamento sul conto |" & dRowsP(0)("rxp_conto").ToString & "| di importo |" & Format(dRowsP(0)("rxp_totincpag"), oApp.FormatImporti) & "| non ha saldato nessuna fattura/nota di accredito. Impossibile salvare. Ridigitare l'importo sulla riga interessata e selezionare una fattura/nota di accredito")))
                    Return False
                End If
                dImpProf = 0
                dImpCon = 0
                If dsShared.Tables("PRINCPAG").Rows.Count = 0 Then
                    dImpProf = -999999999999999
                Else
                    For nCont = 0 To dsShared.Tables("PRINCPAG").Rows.Count - 1
                        With dsShared.Tables("PRINCPAG").Rows(nCont)
                            ' Rows with rxp_tipork "3" count negative. For example, rows of 100
                            ' and of 30 with type "3" give dImpProf = 70.
                            If .Item("rxp_tipork").ToString = "3" Then
                                dImpProf += NTSCDec(.Item("rxp_impcasban")) * -1
                            Else
                                dImpProf += NTSCDec(.Item("rxp_impcasban"))
                            End If
                        End With
                    Next
                End If

                If dImpProf <> -999999999999999 Then
                    strConti = oCldPrin.ProfessGetAnagra_totcron16(strDittaCorrente)
                    ' When no accounts are returned, dImpCon stays 0, so any non-zero dImpProf
                    ' fails at the next check.
                    If strConti.Length > 0 Then

                        ' dImpCon is debit minus credit over the cash/bank accounts returned for
                        ' the company, leaving out movement type '6'.
                        dRowsC = dsShared.Tables("PRINOT").Select("pn_riga > 0 AND pn_conto IN (" & strConti & ") AND pn_movcron <> '6'")
                        For nCont = 0 To dRowsC.Length - 1
                            dImpCon += NTSCDec(dRowsC(nCont)("pn_dare")) + NTSCDec(dRowsC(nCont)("pn_avere")) * -1
                        Next
                    End If
                Else
                    dImpCon = dImpProf
                End If

                ' A professionals amount with no matching cash/bank movement in the journal is
                ' rejected.
                If dImpProf <> 0 And dImpCon = 0 Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128133448392054182, "Gestione professionisti: In prima nota non sono stati trovati conti cassa/banca mentre nella gestione professionisti è stato indicato un valore, per gli stessi, diverso da 0!")))
                    Return False
                End If

                ' The totals are first compared by size only. For example, 70 against -80 fails
                ' here.
                If Math.Abs(dImpProf) <> Math.Abs(dImpCon) Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128133449023791686, "Gestione professionisti: Il totale cassa/banca indicato in prima nota è diverso dallo stesso totale indicato nella gestione professionisti!")))
                    Return False
                End If

                ' Equal sizes but opposite signs, such as 70 against -70, pass the size check and
                ' fail here. The cash side and the professionals side must therefore share the
                ' same sign.
                If dImpProf <> dImpCon Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128133449306386430, "Gestione professionisti: Il totale cassa/banca indicato in prima nota è stato attribuito ad una riga di gestione professionisti operante nella stessa colonna DARE/AVERE del conto cassa/banca! L'importo cassa/banca, se indicato in DARE, DEVE essere attribuito totalmente ad un conto con importo in AVERE, o viceversa.")))
                    Return False
                End If

                If bRegistrazIva Then
                    ' The cs_movcron of the CF row in CAUCSET decides where row 1 must exist. A
                    ' value of 8 looks in PRINCPAG, and any other value looks in PRFATT.
                    If NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF)("cs_movcron")) <> 8 Then
                        dRowsC = dsShared.Tables("PRFATT").Select("rx_rigareg = 1")
                    Else
                        dRowsC = dsShared.Tables("PRINCPAG").Select("rxp_rigareg = 1")
                    End If
                    If dRowsC.Length = 0 Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128133451732264694, "Gestione professionisti: Durante la registrazione del documento IVA non è stata compilata la sezione relativa ai professionisti. Entrare ed uscire dalla griglia IVA e completare l'apposita finestra ")))
                        Return False
                    End If
                End If

                ' When an existing VAT registration is being changed, any receipts already
                ' recorded against it through ProfessGetRegIncassiDaFattura block the save.
                If bOpen And bRegistrazIva Then
                    dtRet.Clear()

                    Call oCldPrin.ProfessGetRegIncassiDaFattura(strDittaCorrente, strDatreg, lNumeroReg, dtRet)
                    If dtRet.Rows.Count > 0 Then
                        dtRet.Clear()
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128133458190546566, "Gestione professionisti: Impossibile modificare/salvare il documento in quanto è già stato parzialmente incassato/saldato. Potrebbero crearsi delle incongruenze sui conti di costo/ricavo sospesi!")))
                        Return False
                    Else
                        dtRet.Clear()
                    End If
                End If

                ' For cs_movcron 7 or 8, only the first PRFATT row in date, number and row order
                ' is used. Its rx_netto replaces dImpProf and is reused by the single-payment test
                ' below.
                If bRegistrazIva And (NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF)("cs_movcron")) = 8 Or NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF)("cs_movcron")) = 7) Then
                    dRowsC = dsShared.Tables("PRFATT").Select("", "rx_datreg, rx_numreg, rx_rigareg")
                    If dRowsC.Length > 0 Then

                        dImpProf = NTSCDec(dRowsC(0)("rx_netto"))

                        ' The stored total must equal dTotDoc less dTotRitenuta770, dTotEnasarco
                        ' and dTotContrpercip. The stored VAT must match dTotIva in size. A
                        ' mismatch means the header changed after the professionals window was
                        ' filled in.
                        If NTSCDec(dRowsC(0)("rx_totdoc")) <> dTotDoc - dTotRitenuta770 - dTotEnasarco - dTotContrpercip Or Math.Abs(NTSCDec(dRowsC(0)("rx_iva"))) <> Math.Abs(CDbl(dTotIva)) Then
                            Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128133464798327150, "Il totale documento (o il castelletto IVA) è stato modificato dopo aver compilato la finestra relativa alla fattura professionisti: entrare ed uscire dalla griglia IVA per far apparire la schermata e correggere i valori TOTALE DOCUMENTO e TOTALE IVA")))
                            Return False
                        End If

                        ' The header's account, document date, series and number are copied onto
                        ' the professional invoice row. AcceptChanges then clears its modified
                        ' state.
                        dRowsC(0)("rx_conto") = lContoCF
                        dRowsC(0)("rx_datdoc") = NTSCDate(strDatdoc)
                        dRowsC(0)("rx_alfdoc") = strAlfDoc
                        dRowsC(0)("rx_numdoc") = lNumdoc
                        dsShared.Tables("PRFATT").AcceptChanges()
                    End If
                End If

                ' Every journal row with pn_movcron from 1 to 6 needs a PRINCPAG row keyed to this
                ' registration's date, number and journal row.
                dRowsC = dsShared.Tables("PRINOT").Select("pn_riga > 0 AND pn_movcron > 0 AND pn_movcron < 7")
                For nCont = 0 To dRowsC.Length - 1
                    dRowsP = dsShared.Tables("PRINCPAG").Select("rxp_datreg = " & CDataSQL(strDatreg) & " AND rxp_numreg = " & lNumeroReg.ToString & " AND rxp_rigareg = " & dRowsC(nCont)("pn_riga").ToString)
                    If dRowsP.Length = 0 Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128133468367394102, "Gestione professionisti: Impossibile salvare in quanto il conto |" & dRowsC(nCont)("pn_conto").ToString & "| - |'" & dRowsC(nCont)("xx_conto").ToString.Trim & "'| non ha saldato nessuna fattura mentre la causale lo prevede!" & vbCrLf & "Ridigitare l'importo sulla riga interessata e selezionare una fattura/nota di accredito")))
                        Return False
                    End If
                Next

                ' The flag is reset on each call. It becomes True only for one PRINCPAG row that
                ' settles an invoice in this same registration for the full dImpProf, or for a CF
                ' account of type "S".
                bNoGiroContiSospesi = False

                dRowsP = dsShared.Tables("PRINCPAG").Select("", "rxp_datreg, rxp_numreg, rxp_rigareg")
                If dRowsP.Length > 0 Then
                    If dRowsP.Length = 1 And Math.Abs(NTSCDec(dRowsP(0)("rxp_totincpag"))) = Math.Abs(dImpProf) And NTSCDate(dRowsP(0)("rxp_datreg")) = NTSCDate(dRowsP(0)("rxp_datregr")) And NTSCInt(dRowsP(0)("rxp_numreg")) = NTSCInt(dRowsP(0)("rxp_numregr")) Then
                        bNoGiroContiSospesi = True
                    End If
                End If

                If strTipoContoCf = "S" Then
                    bNoGiroContiSospesi = True
                End If
            Else
                ' On deletion with cs_movcron other than 8, the invoice's receipt history decides
                ' whether the registration can be removed.
                If bRegistrazIva And NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF)("cs_movcron")) <> 8 Then
                    Call oCldPrin.ProfessGetRegIncassiDaFattura(strDittaCorrente, strDatreg, lNumeroReg, dtRet)
                    If dtRet.Rows.Count > 0 Then
                        ' When net and net received are equal, deletion is allowed only if there
                        ' is exactly one receipt row and it belongs to the registration it
                        ' settles. Any other history, or unequal amounts, refuses the deletion.
                        If NTSCDec(dtRet.Rows(0)("rx_netto")) = NTSCDec(dtRet.Rows(0)("rx_nettoinc")) Then
                            With dtRet.Rows(dtRet.Rows.Count - 1)
                                If dtRet.Rows.Count > 1 Or NTSCDate(.Item("rxp_datreg")) <> NTSCDate(.Item("rxp_datregr")) Or NTSCInt(.Item("rxp_numreg")) <> NTSCInt(.Item("rxp_numregr")) Then
                                    dtRet.Clear()
                                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128133489020674604, "Gestione professionisti: non è possibile cancellare la registrazione in quanto la fattura è stata parzialmente o totalmente incassata/pagata.")))
                                    Return False
                                End If
                            End With
                        Else
                            dtRet.Clear()
                            Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128133486759303622, "Gestione professionisti: non è possibile cancellare la registrazione in quanto la fattura è stata parzialmente o totalmente incassata/pagata.")))
                            Return False
                        End If
                        dtRet.Clear()
                    End If
                End If
            End If

            ' Also reached when bProfessionista is set but no rule failed.
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", Me.oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", Me.oApp.InfoError, "", False)))
            End If
        End Try

    End Function

#End Region

End Class
