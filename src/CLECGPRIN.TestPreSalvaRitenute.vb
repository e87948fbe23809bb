' Checks the withholding-tax data in the shared dataset before a journal entry is saved, and
' returns True only when saving may go ahead. When it refuses, it first raises a remote event with
' the reason. For any state other than "D", it checks that the PAGCOMP, RITENUT and PRINOT rows
' agree with the document header fields (total, VAT, supplier, document and match references). For
' an entry that is already open, it also asks oCldPrin whether payments exist. For "D", it refuses
' when the invoice referenced by RITENUT has already been paid. Any exception goes through
' GestError and is either rethrown or raised as an event.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD

Partial Public Class CLECGPRIN
	Inherits CLE__BASN
	
    Public Overridable Function TestPreSalvaRitenute(ByVal strState As String) As Boolean

        Dim drArray() As DataRow = Nothing
        Dim drArray2() As DataRow = Nothing
        Dim dt As DataTable
        Dim i As Integer
        Dim lPercipiente As Integer = 0
        Dim bControlla As Boolean = False
        Dim nTipoOpe As Integer = 0
        Dim dTotPagComp As Decimal
        Dim dTotIvaAct As Decimal

        ' The default is False, so every early exit reports failure, including the Catch branch
        ' that only raises an event; only the explicit assignments return True.
        TestPreSalvaRitenute = False

        dt = New DataTable()
        i = 0
        lPercipiente = 0
        dTotPagComp = 0
        dTotIvaAct = 0

        Try
            ' When bRitenute is False nothing is checked and the save is allowed.
            If bRitenute = False Then
                TestPreSalvaRitenute = True
                Exit Function
            End If

            If strState <> "D" Then
                ' An empty PRINOT table means there are no journal rows to validate, so the save
                ' is allowed.
                If dsShared.Tables("PRINOT").Rows.Count = 0 Then
                    TestPreSalvaRitenute = True
                    Exit Function
                End If

                'Cerca in PAGCOMP gli eventuali errori (ad esempio: pagamenti senza fatture abbinate) 
                drArray = dsShared.Tables("PAGCOMP").Select("rtp_numrata = -1")
                ' A payment row with rtp_numrata -1 is not tied to any invoice instalment. Only
                ' the first such row is reported, using its account and its paid amount formatted
                ' with FormatImporti.
                If drArray.Length <> 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128151471892347031, "Gestione ritenute/percipienti: Il pagamento sul conto |" & drArray(0)("rtp_conto").ToString() & "| di importo |" & _
                        Format(drArray(0)("rtp_imppag"), oApp.FormatImporti) & "| non ha saldato nessuna fattura/nota di accredito. Impossibile salvare. Ridigitare l'importo sulla riga interessata e selezionare una fattura/nota di accredito")))
                    TestPreSalvaRitenute = False
                    Exit Function
                End If

                ' For a VAT registration the movement type comes from the CAUCSET row at
                ' nCsrigaCF. Types 1 and 3 need a RITENUT row for registration row 1, and type 5
                ' needs a PAGCOMP row. Any other type skips the check because bControlla stays
                ' False.
                If bRegistrazIva = True Then
                    bControlla = False
                    If NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF)("cs_tipmovr")) = 1 Or NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF)("cs_tipmovr")) = 3 Then
                        drArray = dsShared.Tables("RITENUT").Select("rt_rigareg = 1")
                        bControlla = True
                    ElseIf NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF)("cs_tipmovr")) = 5 Then
                        drArray = dsShared.Tables("PAGCOMP").Select("rtp_rigareg = 1")
                        bControlla = True
                    End If
                    If bControlla = True Then
                        If drArray.Length = 0 Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128151480502441244, "Gestione ritenute/percipienti: durante la registrazione del documento IVA non è stata compilata la sezione relativa alla ritenuta. Entrare ed uscire dalla griglia IVA e completare l'apposita finestra")))
                            TestPreSalvaRitenute = False
                            Exit Function
                        End If
                    End If
                Else
                    ' Without VAT, only the first row returned with pn_riga > 0 decides the type;
                    ' for type 1 a RITENUT row for registration row 1 must exist.
                    If dsShared.Tables("PRINOT").Select("pn_riga > 0").Length() > 0 Then
                        If NTSCInt(dsShared.Tables("PRINOT").Select("pn_riga > 0")(0)("pn_tipmovr")) = 1 Then
                            drArray = dsShared.Tables("RITENUT").Select("rt_rigareg = 1")
                            If drArray.Length = 0 Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759032875274000, "Gestione ritenute/percipienti: durante la registrazione del documento, nella riga del conto |" & dsShared.Tables("PRINOT").Select("pn_riga > 0")(0)("pn_conto").ToString() & "| non è stata compilata la sezione relativa alla ritenuta. Ridigitare l'importo sulla riga interessata e completare l'apposita finestra che apparirà.")))
                                TestPreSalvaRitenute = False
                                Exit Function
                            End If
                        End If
                    End If
                End If

                If bOpen = True Then
                    ' On an entry that is already open, any payment row that
                    ' RitenuteGetPagamDaFattura puts in dt for this date and number blocks the
                    ' save.
                    Call oCldPrin.RitenuteGetPagamDaFattura(strDittaCorrente, Me.strDatreg, lNumeroReg, dt)
                    If dt.Rows.Count > 0 Then
                        dt.Clear()
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128151476470385524, "Gestione ritenute/percipienti: Impossibile modificare/salvare il documento in quanto è già stato parzialmente incassato/saldato!")))
                        TestPreSalvaRitenute = False
                        Exit Function
                    End If
                    dt.Clear()
                End If

                ' This selects invoice-type movements, with the same conditions as the presence
                ' checks above: types 1 or 3 from CAUCSET under VAT, or type 1 from the first
                ' positive PRINOT row otherwise.
                If (bRegistrazIva = True And (NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF)("cs_tipmovr")) = 1 Or NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF)("cs_tipmovr")) = 3)) _
                    Or (dsShared.Tables("PRINOT").Select("pn_riga > 0").Length() > 0 AndAlso NTSCInt(dsShared.Tables("PRINOT").Select("pn_riga > 0")(0)("pn_tipmovr")) = 1) Then

                    'Preleva il ns.percipiente 
                    drArray = dsShared.Tables("RITENUT").Select("", "rt_datreg, rt_numreg, rt_rigareg")
                    If drArray.Length > 0 Then
                        ' Bit 512 of lModuliExAbilitatiDitt chooses the True form of the
                        ' percipient lookup. The account passed is lContoCF under VAT, otherwise
                        ' the pn_conto of the first positive PRINOT row.
                        If (lModuliExAbilitatiDitt And 512) <> 0 Then
                            lPercipiente = oCldPrin.RitenuteGetCodPercipiente(strDittaCorrente, True, NTSCInt(IIf(bRegistrazIva = True, lContoCF, dsShared.Tables("PRINOT").Select("pn_riga > 0")(0)("pn_conto"))), Nothing)
                        Else
                            lPercipiente = oCldPrin.RitenuteGetCodPercipiente(strDittaCorrente, False, NTSCInt(IIf(bRegistrazIva = True, lContoCF, dsShared.Tables("PRINOT").Select("pn_riga > 0")(0)("pn_conto"))), Nothing)
                        End If

                        If bRegistrazIva = True Then
                            ' A nonzero nRegiva2 makes the expected VAT 0. VAT is compared by
                            ' absolute value, so an rt_iva of -22 matches a dTotIva of 22.
                            dTotIvaAct = dTotIva
                            If nRegiva2 <> 0 Then
                                dTotIvaAct = 0
                            End If
                            ' Any difference from the header values (total, VAT, supplier,
                            ' document date and references, match references) means the
                            ' withholding window was filled before the header changed, so the user
                            ' must reopen it.
                            If NTSCDec(drArray(0)("rt_7totfat")) <> dTotDoc _
                                Or (Math.Abs(NTSCDec(drArray(0)("rt_iva"))) <> Math.Abs(dTotIvaAct)) _
                                Or NTSCInt(drArray(0)("rt_conto")) <> lPercipiente _
                                Or NTSCDate(drArray(0)("rt_datdoc")) <> NTSCDate(strDatdoc) _
                                Or drArray(0)("rt_alfdoc").ToString() <> strAlfDoc _
                                Or NTSCInt(drArray(0)("rt_numdoc")) <> lNumdoc _
                                Or drArray(0)("rt_alfpar").ToString() <> strAlfpar _
                                Or NTSCInt(drArray(0)("rt_numpar")) <> lNumpar Then

                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128151579093112928, "Gestione ritenute/percipienti: il codice fornitore, oppure il totale documento (o il castelletto IVA) o gli estremi del documento/partita sono stati modificati dopo aver compilato la finestra relativa alla ritenuta: entrare ed uscire dalla griglia IVA per far apparire la schermata e correggere i valori!")))
                                TestPreSalvaRitenute = False
                                Exit Function
                            End If
                        Else
                            ' Without VAT, the expected total is xx_importoda of PRINOT row 0 and
                            ' rt_iva must be zero. An empty strDatdoc compares rt_datdoc with
                            ' itself, so the date is then not checked. The match fields are not
                            ' compared on this path.
                            If NTSCDec(drArray(0)("rt_7totfat")) <> NTSCDec(dsShared.Tables("PRINOT").Rows(0)("xx_importoda")) _
                                Or (Math.Abs(NTSCDec(drArray(0)("rt_iva"))) <> 0) _
                                Or NTSCInt(drArray(0)("rt_conto")) <> lPercipiente _
                                Or NTSCDate(drArray(0)("rt_datdoc")) <> NTSCDate(IIf(strDatdoc <> "", strDatdoc, drArray(0)("rt_datdoc"))) _
                                Or drArray(0)("rt_alfdoc").ToString() <> strAlfDoc _
                                Or NTSCInt(drArray(0)("rt_numdoc")) <> lNumdoc Then

                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128151580371813824, "Gestione ritenute/percipienti: il codice fornitore, oppure il totale documento (o il castelletto IVA) o gli estremi del documento sono stati modificati dopo aver compilato la finestra relativa alla ritenuta: entrare e ridigitare l'importo sulla riga contropartite sul conto |" & dsShared.Tables("PRINOT").Select("pn_riga > 0")(0)("pn_conto").ToString() & "| per far apparire la schermata e correggere i valori!")))
                                TestPreSalvaRitenute = False
                                Exit Function
                            End If
                        End If

                        If dsShared.Tables("PAGCOMP").Rows.Count <> 0 Then
                            ' All PAGCOMP paid amounts are summed; for example, 600 and 400 give
                            ' 1000, which must equal rt_totdoc once both pass through ArrDbl with
                            ' the decimal count from TrovaNdec(0).
                            For i = 0 To dsShared.Tables("PAGCOMP").Rows.Count - 1
                                dTotPagComp = dTotPagComp + NTSCDec(dsShared.Tables("PAGCOMP").Rows(i)("rtp_imppag"))
                            Next i
                            If ArrDbl(dTotPagComp, oCldPrin.TrovaNdec(0)) <> ArrDbl(NTSCDec(drArray(0)("rt_totdoc")), oCldPrin.TrovaNdec(0)) Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128151588983787357, "Gestione ritenute/percipienti: Il netto da pagare è stato cambiato dopo aver inserito la riga relativa al pagamento! correggere l'importo pagato impostandolo uguale al netto da pagare. ")))
                                TestPreSalvaRitenute = False
                                Exit Function
                            End If
                        End If

                    End If
                End If

                ' Each positive PRINOT row of movement type 2 or 5 needs a PAGCOMP row with this
                ' entry's date (formatted by CDataSQL for the filter), its number and that row
                ' number.
                drArray = dsShared.Tables("PRINOT").Select("pn_riga > 0 AND (pn_tipmovr = 2 OR pn_tipmovr = 5)")
                For i = 0 To drArray.Length() - 1
                    drArray2 = dsShared.Tables("PAGCOMP").Select("rtp_datreg = " & CDataSQL(strDatreg) & " AND rtp_numreg = " & lNumeroReg.ToString() & " AND rtp_rigareg = " & drArray(i)("pn_riga").ToString())
                    If drArray2.Length() = 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759032803358000, "Gestione ritenute/percipienti: Impossibile salvare in quanto il conto |" & drArray(i)("pn_conto").ToString() & "| - |" & drArray(i)("xx_conto").ToString() & "| non ha saldato nessuna fattura mentre la causale lo prevede!" & vbCrLf & _
                        "Ridigitare l'importo sulla riga interessata e selezionare una fattura/nota di accredito")))
                        TestPreSalvaRitenute = False
                        Exit Function
                    End If
                    ' The comparison uses absolute values and pn_dare + pn_avere, so a row with
                    ' pn_avere 500 and pn_dare 0 matches an rtp_imppag of either 500 or -500.
                    If Math.Abs(NTSCDec(drArray2(0)("rtp_imppag"))) <> Math.Abs(NTSCDec(drArray(i)("pn_dare")) + NTSCDec(drArray(i)("pn_avere"))) Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128151593154881756, "Gestione ritenute/percipienti: Impossibile salvare in quanto per il conto |" & drArray(i)("pn_conto").ToString() & "| - |" & drArray(i)("xx_conto").ToString() & "| l'importo indicato in prima nota è diverso da quello indicato nella gestione delle ritenute")))
                        TestPreSalvaRitenute = False
                        Exit Function
                    End If
                Next i
            Else
                ' Without VAT, the operation type comes from the lowest-numbered positive PRINOT
                ' row. If there is no such row, reading drArray(0) throws, and the Catch block
                ' reports the error.
                If bRegistrazIva = False Then
                    drArray = dsShared.Tables("PRINOT").Select("pn_riga > 0", "pn_riga")
                    nTipoOpe = NTSCInt(drArray(0)("pn_tipmovr"))
                End If

                If (bRegistrazIva = True And NTSCInt(dsShared.Tables("CAUCSET").Rows(nCsrigaCF)("cs_tipmovr")) = 1) Or nTipoOpe = 1 Then
                    'pagamento parziale
                    If dsShared.Tables("RITENUT").Rows.Count > 0 Then
                        ' Only the rt_progr of the first RITENUT row is checked; if
                        ' RitenuteFatturaIsPagata reports the invoice as paid, the deletion the
                        ' message refers to is refused.
                        If oCldPrin.RitenuteFatturaIsPagata(strDittaCorrente, NTSCInt(dsShared.Tables("RITENUT").Rows(0)("rt_progr")), Me.strDatreg, lNumeroReg) Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128148140010136003, "Gestione ritenute/percipienti: non è possibile cancellare la registrazione in quanto la fattura è stata parzialmente o totalmente pagata.")))
                            TestPreSalvaRitenute = False
                            Exit Function
                        End If
                    End If
                End If
            End If

            TestPreSalvaRitenute = True

        Catch ex As Exception
            ' GestErrorCallThrow decides whether the error is rethrown as NTSException or raised
            ' as an event. In the event case the function returns False because of the initial
            ' default.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Function
End Class
