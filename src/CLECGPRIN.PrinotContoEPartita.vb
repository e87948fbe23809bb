' The code validates proposed changes to columns of a journal-entry row before they are stored,
' for the account, the series, the item number, the counter-account and the account description.
' Each handler reads e.ProposedValue and either accepts it, possibly adjusting it, or rejects it.
' To reject, it raises a message through ThrowRemoteEvent and writes the row's current value back
' into e.ProposedValue, so the column keeps its old content. When the account is accepted, the
' handler reads the account master record through oCldPrin and copies its flags and descriptions
' into the row. It also removes linked rows for that entry line from several tables in dsShared.
' Exceptions either go back to the caller as NTSException or are reported as a remote message, as
' GestErrorCallThrow decides.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLDB__BASE
Imports SytaVan.CLE__BASE
Imports SytaVan.CLE__DOCU
Imports SytaVan.CLBE__GLBDCOLM
Imports SytaVan.CLBE__GLBDCOLMEnumeration

Partial Public Class CLECGPRIN
    Inherits CLE__BASN

    '-------------------------------------------------------------'
    '       EVENTO DI CAMBIO DEL CONTO PRIMA NOTA                 '
    '    il datarowread viene passato obbligatoriamente           '
    '      e viene cambiato sempre il RecordCorrente             '
    '-------------------------------------------------------------'
    Public Overridable Sub BeforeColUpdate_PRINOT_pn_conto(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Const PROCEDURE_NAME As String = ".BeforeColUpdate_pn_conto"

        Dim dttAna As DataTable = New DataTable
        Dim nConto As Int32 = 0
        Dim strErrore As String = ""
        Dim ev As NTSEventArgs = Nothing

        Dim nI As Integer = 0
        ' Reused by each cleanup block to hold the linked rows selected for deletion.
        Dim aCess() As DataRow = Nothing
        ' The option is read once per call and defaults to "0" (off); it only matters in the
        ' competence-date step at the end of the accepted-account path.
        Dim bPropDataDocPerContiComp As Boolean = CBool(oCldPrin.GetSettingBus("BSCGPRIN", "OPZIONI", ".", "PropDataDocPerContiComp", "0", " ", "0"))

        Try
            ' A proposed account of zero is taken as clearing the account, so the dependent
            ' columns go back to their empty defaults instead of being validated.
            If NTSCInt(e.ProposedValue) = 0 Then
                'Azzera'
                bNonValidare = True
                ' Nothing is reset when the row has no account yet, so clearing an already empty
                ' row does not overwrite its columns.
                If NTSCInt(e.Row.Item("pn_conto")) <> 0 Then
                    e.Row.Item("xx_conto") = " "
                    e.Row.Item("pn_partite") = "N"
                    e.Row.Item("pn_scadenz") = "N"
                    e.Row.Item("xx_flci") = " "
                    e.Row.Item("xx_accperi") = "N"
                    e.Row.Item("xx_cksegno") = "0"
                    e.Row.Item("pn_darave") = "D"
                    e.Row.Item("pn_contodef") = "0"
                    'Imposto che non sia isconto ne Iva e registro professionista'
                    e.Row.Item("xx_tipo") = ""
                    e.Row.Item("xx_tpsogiva") = ""
                End If
                bNonValidare = False
            Else
                nConto = NTSCInt(e.ProposedValue)
                ' The account is validated against the current company, the row's xx_mastrod,
                ' xx_propobb and xx_tcd, and nValuta; on failure the message left in strErrore is
                ' shown and the old account is kept.
                If Not oCldPrin.ValContoCG(strDittaCorrente, nConto.ToString, NTSCInt(e.Row.Item("xx_mastrod")), e.Row.Item("xx_propobb").ToString, e.Row.Item("xx_tcd").ToString, nValuta, strErrore) Then
                    ThrowRemoteEvent(New NTSEventArgs("", strErrore))
                    e.ProposedValue = e.Row.Item("pn_conto")
                Else
                    '----------------------------------------------
                    'Se è un contosemplificato DEVO BLOCCARE TUTTO'
                    '----------------------------------------------
                    Call oCldPrin.ValCodiceDb(nConto.ToString, strDittaCorrente, "ANAGRA", "N", "", dttAna, "", "", "")

                    ' An account flagged with an_contrsemp "1" is refused only when the company's
                    ' tb_aztipcont is "S"; with any other company type it passes this check.
                    If dttAna.Rows(0).Item("an_contrsemp").ToString = "1" Then
                        If dttTabesco.Rows(0).Item("tb_aztipcont").ToString = "S" Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127994201989741250, "Il sottoconto selezionato non può essere utilizzato con contabilità semplificate!")))
                            e.ProposedValue = e.Row.Item("pn_conto")
                            Exit Sub
                        End If
                    End If


                    ' The account is valid only from an_datini to an_datfin, and the check is
                    ' skipped when an_datfin is 01/01/1900. For example, with the range 01/01/2020
                    ' to 31/12/2020 and a registration date of 15/03/2021, the date falls after
                    ' the end and the account is refused.
                    If (NTSCDate(strDatreg) < NTSCDate(dttAna.Rows(0).Item("an_datini")) Or NTSCDate(strDatreg) > NTSCDate(dttAna.Rows(0).Item("an_datfin"))) _
                    And NTSCDate(dttAna.Rows(0).Item("an_datfin")) <> NTSCDate(IntSetDate("01/01/1900")) Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127994202991303750, "Il conto selezionato può essere utilizzato solo nelle registrazioni comprese tra il |" & NTSCDate(dttAna.Rows(0).Item("an_datini")).ToShortDateString & "| ed il |" & NTSCDate(dttAna.Rows(0).Item("an_datfin")).ToShortDateString & "|")))
                        e.ProposedValue = e.Row.Item("pn_conto")
                        Exit Sub
                    End If
                    ' An account with no currency code (0) is accepted for any registration
                    ' currency; otherwise a mismatch only asks for confirmation, and only a "NO"
                    ' answer keeps the old account.
                    If NTSCInt(dttAna.Rows(0).Item("an_valuta")) <> 0 Then
                        If NTSCInt(e.Row.Item("pn_codvalu")) <> NTSCInt(dttAna.Rows(0).Item("an_valuta")) Then
                            ev = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 127994205557553750, "conto |" & e.ProposedValue.ToString & "| con codice valuta |" & dttAna.Rows(0).Item("an_valuta").ToString & "| diverso da cod. valuta registrazione : confermi ugualmente ?"))
                            ThrowRemoteEvent(ev)
                            If ev.RetValue = "NO" Then
                                e.ProposedValue = e.Row.Item("pn_conto")
                                Exit Sub
                            End If
                        End If
                    End If

                    '----------------------------------'
                    ' Controllo fermo registrazione    '
                    '----------------------------------'
                    With dttAna.Rows(0)
                        ' The blocked-account check applies only to new registrations (bNew), to
                        ' accounts whose an_tipo is not "S" and whose an_blocco is "B". Without
                        ' the SegnalaCreazDocumCliFornBloccati option, such an account is accepted
                        ' without a message. The message says "Cliente" when an_tipo is "C",
                        ' otherwise "Fornitore".
                        If bNew And Not (NTSCStr(.Item("an_tipo")) = "S") And NTSCStr(.Item("an_blocco")) = "B" Then
                            If CBool(oCldPrin.GetSettingBus("BSCGPRIN", "OPZIONI", ".", "SegnalaCreazDocumCliFornBloccati", "0", " ", "0")) Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130818690437724249, "Il |" & IIf(NTSCStr(.Item("an_tipo")) = "C", "Cliente", "Fornitore").ToString & "| selezionatorisulta con 'Blocco Fisso'." & vbCrLf & "Procedere con lo sblocco, in Anagrafica Clienti/Fornitori, o selezionarne un altro.")))
                                e.ProposedValue = e.Row.Item("pn_conto")
                                Exit Sub
                            End If
                        End If
                    End With


                    '----------------------------'
                    'Cancello i collegamenti al CI'
                    '----------------------------'
                    If bCa2 Then
                        ' The account cannot change while PRIANA2 holds rows for this entry line
                        ' and the company's tb_dtulaca is on or after the pa2_datreg read from
                        ' PRIANA2. For example, with tb_dtulaca 31/03 and pa2_datreg 15/03 the
                        ' change is refused; with pa2_datreg 10/04 it is allowed.
                        If dsShared.Tables("PRIANA2").Select("pa2_riga = " & e.Row.Item("pn_riga").ToString).Length > 0 Then
                            If NTSCDate(dttDitta.Rows(0).Item("tb_dtulaca")) >= NTSCDate(dsShared.Tables("PRIANA2").Rows(0).Item("pa2_datreg")) Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130385756131391653, "Conto non modificabile: il conto da sostituire contiene dei collegamenti alla Contabilità analitica 'Duplice contabile' e la data di registrazione non è successiva alla data ultimo aggiornamento contabilità analitica indicata in anagrafica ditta (|" & NTSCDate(dttDitta.Rows(0).Item("tb_dtulaca")).ToShortDateString & "|)")))
                                e.ProposedValue = e.Row.Item("pn_conto")
                                Exit Sub
                            End If
                        End If
                    End If

                    '------------------'
                    ' Prof. e Rit.Acc. '
                    '------------------'
                    If bProfessionista Then
                        'svuoto il DataTable PRINCPAG
                        aCess = dsShared.Tables("PRINCPAG").Select("rxp_datreg = " & CDataSQL(strDatreg) & " AND rxp_numreg = " & lNumeroReg.ToString & " AND rxp_rigareg = " & e.Row.Item("pn_riga").ToString)
                        ' Rows are matched on registration date, registration number and this
                        ' row's pn_riga, so only the links of the line being changed are removed.
                        ' AcceptChanges then takes the deleted rows out of the table rather than
                        ' leaving them marked Deleted.
                        For nI = 0 To aCess.Length - 1
                            aCess(nI).Delete()
                        Next
                        ' Faccio l'accept perchè la colonna rxp_importo é ricalcolata e quindi mi verrebbe fatta la domanda se fare o noil delete.
                        dsShared.Tables("PRINCPAG").AcceptChanges()
                    End If
                    '----------'
                    ' Rit.Acc. '
                    '----------'
                    If bRitenute Then
                        'svuoto il DataTable PAGCOMP
                        aCess = dsShared.Tables("PAGCOMP").Select("rtp_datreg = " & CDataSQL(strDatreg) & " AND rtp_numreg = " & lNumeroReg.ToString & " AND rtp_rigareg = " & e.Row.Item("pn_riga").ToString)
                        ' The same cleanup as for PRINCPAG, here matched on the rtp_ date, number
                        ' and line columns of PAGCOMP.
                        For nI = 0 To aCess.Length - 1
                            aCess(nI).Delete()
                        Next
                        ' Faccio l'accept perchè la colonna rxp_importo é ricalcolata e quindi mi verrebbe fatta la domanda se fare o noil delete.
                        dsShared.Tables("PAGCOMP").AcceptChanges()
                    End If
                    '------------'
                    ' Cespiti    '
                    '------------'
                    If bCespiti Then
                        'svuoto il DataTable MOVCESP
                        aCess = dsShared.Tables("MOVCESP").Select("me_datregpn = " & CDataSQL(strDatreg) & " AND me_numregpn = " & lNumeroReg.ToString & " AND me_rigaregpn = " & e.Row.Item("pn_riga").ToString)
                        ' The same cleanup for MOVCESP, matched on the me_ columns that point back
                        ' to the journal entry's date, number and line.
                        For nI = 0 To aCess.Length - 1
                            aCess(nI).Delete()
                        Next
                        ' Faccio l'accept perchè la colonna rxp_importo é ricalcolata e quindi mi verrebbe fatta la domanda se fare o noil delete.
                        dsShared.Tables("MOVCESP").AcceptChanges()
                    End If
                    '--------------'
                    ' Contabilità ' 
                    ' Industriale '
                    '--------------'
                    If bCa2 Then
                        'Prima inizializzo la TAB PRIANA2 ripulendo i contenuti della riga CI'
                        aCess = dsShared.Tables("PRIANA2").Select("pa2_riga = " & e.Row.Item("pn_riga").ToString)
                        ' Unlike the blocks above, PRIANA2 rows are matched by line number alone,
                        ' with no date or registration number in the filter.
                        For nI = 0 To aCess.Length - 1
                            aCess(nI).Delete()
                        Next nI
                        dsShared.Tables("PRIANA2").AcceptChanges()
                    Else
                        '-------------------------------------------------------'
                        ' Gli unici due datatable che devono essere cancellati '
                        ' dopo il cambio del conto prima nota sono:            '
                        ' - PRIANA CONTABILITA ANALITICA                       '
                        ' - MOVINV MOVIMENTI                                   '
                        '-------------------------------------------------------'

                        If bModCI Then
                            ' PRIANA rows are cleared only when bCa2 is off and bModCI is on; with
                            ' both flags off the links in PRIANA are kept.
                            aCess = dsShared.Tables("PRIANA").Select("pa_riga = " & e.Row.Item("pn_riga").ToString)
                            For nI = 0 To aCess.Length - 1
                                aCess(nI).Delete()
                            Next
                            ' Faccio l'accept perchè la colonna rxp_importo é ricalcolata e quindi mi verrebbe fatta la domanda se fare o noil delete.
                            dsShared.Tables("PRIANA").AcceptChanges()
                        End If

                    End If

                    ' The CALCSALDO remote event carries the new account code and is raised after
                    ' the cleanup and before the row's columns are filled from the account.
                    ThrowRemoteEvent(New NTSEventArgs("CALCSALDO:" & e.ProposedValue.ToString, ""))

                    ' pn_tipmovc is 1 when an_tipacq is "S" or "X", and 0 for any other value.
                    e.Row.Item("pn_tipmovc") = IIf(dttAna.Rows(0).Item("an_tipacq").ToString = "S" Or dttAna.Rows(0).Item("an_tipacq").ToString = "X", 1, 0)
                    e.Row.Item("xx_conto") = dttAna.Rows(0).Item("an_descr1")
                    e.Row.Item("pn_partite") = dttAna.Rows(0).Item("an_partite")
                    e.Row.Item("pn_scadenz") = dttAna.Rows(0).Item("an_scaden")
                    e.Row.Item("xx_flci") = dttAna.Rows(0).Item("an_flci")
                    ' With bGestRatei on, an_accperi is copied unchanged. Otherwise the values "D"
                    ' and "S" become "N" and other values pass through, so an account with "D"
                    ' yields "N" in xx_accperi.
                    e.Row.Item("xx_accperi") = IIf(bGestRatei, dttAna.Rows(0).Item("an_accperi"), IIf(dttAna.Rows(0).Item("an_accperi").ToString = "D" Or dttAna.Rows(0).Item("an_accperi").ToString = "S", "N", dttAna.Rows(0).Item("an_accperi").ToString))
                    e.Row.Item("xx_cksegno") = dttAna.Rows(0).Item("an_cksegno")
                    e.Row.Item("xx_tipo") = dttAna.Rows(0).Item("an_tipo").ToString
                    e.Row.Item("xx_tpsogiva") = dttAna.Rows(0).Item("an_tpsogiva").ToString
                    ' an_cksegno "1" forces debit ("D") and "2" forces credit ("A"). "0" sets
                    ' debit only while xx_importoda is zero; any other value leaves pn_darave as
                    ' it was.
                    Select Case dttAna.Rows(0).Item("an_cksegno").ToString
                        Case "0"
                            If NTSCDec(e.Row.Item("xx_importoda")) = 0 Then
                                e.Row.Item("pn_darave") = "D"
                            End If
                        Case "1"
                            e.Row.Item("pn_darave") = "D"
                        Case "2"
                            e.Row.Item("pn_darave") = "A"
                    End Select

                    'Aggiorno la data valuta se è stata valorizzata mediante il bind'
                    If NTSCDate(e.Row.Item("pn_dtvaluta")) = NTSCDate(strDatreg) Then
                        ' The value date is recalculated only while it still equals the
                        ' registration date, so a value date the user changed is kept. The
                        ' calculation uses the new account and the causal code from dttTabcauc.
                        e.Row.Item("pn_dtvaluta") = CType(oCleComm, CLELBMENU).CalcolaDataValuta(strDittaCorrente, 0, NTSCInt(e.ProposedValue), NTSCInt(dttTabcauc.Rows(0).Item("tb_codcauc")), strDatreg, False)
                    End If
                    'Aggiorno le scadenze'
                    If NTSCInt(e.Row.Item("pn_numpar")) <> 0 And e.Row.Item("pn_scadenz").ToString = "S" Then
                        ' pn_scadenz was just copied from the new account's an_scaden, so due
                        ' dates are added only when the new account manages them and the row
                        ' already has an item number.
                        Call AggiungiScad(NTSCInt(e.ProposedValue), NTSCInt(e.Row.Item("pn_annpar")), NTSCStr(e.Row.Item("pn_alfpar")), NTSCInt(e.Row.Item("pn_numpar")))
                    End If
                    ' For a professional account with an_sosppr "S", pn_contodef receives the
                    ' account returned by RitornaContoRicaviSospesi. In every other case
                    ' pn_contodef goes back to 0 and xx_sosppr to "N".
                    If bProfessionista And dttAna.Rows(0).Item("an_sosppr").ToString = "S" Then
                        e.Row.Item("xx_sosppr") = "S"
                        e.Row.Item("pn_contodef") = RitornaContoRicaviSospesi(NTSCInt(e.ProposedValue))
                    Else
                        e.Row.Item("xx_sosppr") = "N"
                        e.Row.Item("pn_contodef") = 0
                    End If
                    'Se l'utente ha come opzione l'attributo permanente per data di competenza, imposto la data registrazione per la compentenza.
                    e.Row.Item("pn_datini") = strDatreg
                    ' The competence period starts and ends on the registration date, unless the
                    ' next step replaces both ends with the document date.
                    e.Row.Item("pn_datfin") = strDatreg
                    ' The document date is used only when the option is on and strDatdoc is a
                    ' valid date. The account's own an_accperi, upper-cased, must also be "D" or
                    ' "S", which is not the adjusted xx_accperi value; with "D" and a document
                    ' date of 10/02, both competence dates become 10/02.
                    If bPropDataDocPerContiComp And dttAna.Rows.Count > 0 And IsDate(strDatdoc) Then
                        Select Case NTSCStr(dttAna.Rows(0).Item("an_accperi")).ToUpper
                            Case "D", "S"
                                e.Row.Item("pn_datini") = strDatdoc
                                e.Row.Item("pn_datfin") = strDatdoc
                        End Select
                    End If
                End If

            End If

        Catch ex As Exception
            ' The same error routing is used by every handler here: rethrow when
            ' GestErrorCallThrow is true, otherwise report the error as a remote message and let
            ' the event complete.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Sub

    '----------------------------------------------'
    '  EVENTO DI CAMBIO SERIE PRIMA NOTA           '
    '  il datarowread viene passato obbligatoriamente  '
    '  e viene cambiato sempre il RecordCorrente   '
    '----------------------------------------------'
    Public Overridable Sub BeforeColUpdate_PRINOT_pn_alfpar(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Const PROCEDURE_NAME As String = ".BeforeColUpdate_pn_alfpar"

        Dim strSerie As String = ""

        Try
            ' The value returned by TestSerieMaxLen replaces the proposed series only when the two
            ' differ.
            strSerie = TestSerieMaxLen(NTSCStr(e.ProposedValue), False)
            If strSerie <> NTSCStr(e.ProposedValue) Then
                e.ProposedValue = strSerie
            End If
            ' An empty series is stored as a single blank, so the column never receives an empty
            ' string from this handler.
            If e.ProposedValue.ToString = "" Then
                e.ProposedValue = " "
            End If

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try
    End Sub

    Public Overridable Sub BeforeColUpdate_PRINOT_pn_numpar(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Const PROCEDURE_NAME As String = ".BeforeColUpdate_pn_numpar"

        Try

            ' The item number is checked only on rows whose account manages items (pn_partite "S")
            ' and whose causal tb_tipmov is neither "Z" nor "R"; all other rows accept any value.
            If NTSCStr(e.Row.Item("pn_partite")) = "S" Then
                If dttTabcauc.Rows(0).Item("tb_tipmov").ToString <> "Z" And dttTabcauc.Rows(0).Item("tb_tipmov").ToString <> "R" Then
                    ' A negative number is refused and the current number is restored. For
                    ' example, with pn_numpar 12 and a proposed -5, the column keeps 12.
                    If NTSCInt(e.ProposedValue) < 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129040465651508636, "Il numero partita deve essere un numero positivo")))
                        e.ProposedValue = NTSCInt(e.Row.Item("pn_numpar"))
                        Exit Sub
                    End If
                    ' Zero is not refused: at most a warning is shown, and it is suppressed by the
                    ' DisabilitaTestNumparZero option. Either way the zero is stored.
                    If NTSCInt(e.ProposedValue) = 0 Then
                        'Se è a true posso disabilitare il messaggio di errore al cambio della serie = differente dal salvataggio.
                        If Not CBool(oCldPrin.GetSettingBus("BSCGPRIN", "OPZIONI", ".", "DisabilitaTestNumparZero", "0", " ", "0")) Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128382134890644775, "Il numero partita dovrebbe essere maggiore di 0 ...")))
                            Exit Sub
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try
    End Sub

    '---------------------------------------------------------'
    '   EVENTO DI CAMBIO DEL CONTO PRIMA NOTA PER IL PARTITARIO'
    '    il datarowread viene passato obbligatoriamente           '
    '      e viene cambiato sempre il RecordCorrente             '
    '---------------------------------------------------------'
    Public Overridable Sub BeforeColUpdate_PRINOT_pn_controp(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Const PROCEDURE_NAME As String = ".BeforeColUpdate_pn_controp"

        Dim strErrore As String = ""
        Dim strDescontrop As String = ""

        Try
            If NTSCInt(e.ProposedValue) = 0 Then
                '-----------------------------------------------------------------'
                ' Azzero il codice del conto partitario e la sua descrizione      '
                '-----------------------------------------------------------------'
                e.Row.Item("xx_descontrop") = ""
            Else
                ' The counter-account is validated with mastro 0, the "P" value in place of the
                ' row's xx_propobb, and currency 0, so its checks differ from those applied to
                ' pn_conto.
                If Not oCldPrin.ValContoCG(strDittaCorrente, e.ProposedValue.ToString(), 0, "P", "", 0, strErrore) Then
                    ThrowRemoteEvent(New NTSEventArgs("", strErrore))
                    e.ProposedValue = e.Row.Item("pn_controp")
                Else
                    'if è solo di tipo partitario ricerco nella tabella dei partitari
                    oCldPrin.ValCodiceDb(e.ProposedValue.ToString(), strDittaCorrente, "ANAGRA", "N", strDescontrop, Nothing, "", "", "")
                    '-------------------------------------------------------------'
                    ' Memorizzo la descrizione del conto partitario corrispondente'
                    '-------------------------------------------------------------'
                    e.Row.Item("xx_descontrop") = strDescontrop
                End If
            End If


        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Applies to the description column the same rule that pn_alfpar applies to the series: an
    ''' empty value becomes a single blank.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_PRINOT_xx_conto(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Const PROCEDURE_NAME As String = ".BeforeColUpdate_xx_conto"

        Try
            '-----------------------------------------------------------------'
            ' Se la descrizione del piano dei conti è stringa vuota forzo un  '
            ' blank, altrimenti non riesco piu ad uscire dalla $$ di piano dei'
            ' conti.                                                         '
            '-----------------------------------------------------------------'
            If e.ProposedValue.ToString = "" Then
                e.ProposedValue = " "
            End If

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try
    End Sub
End Class
