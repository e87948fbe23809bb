' Builds prima nota rows in the shared PRINOT table and rewrites SCADEN due-date rows for the
' second phase of the due-date selection on CLECGPRIN. The methods read class state set earlier in
' the flow (strDatreg, lContoCF, lNumeroReg, the partita fields, dTotDoc, strSegnoContoCf). Each
' appends rows at the end of dsShared.Tables("PRINOT") and calls AcceptChanges after each one, so
' new rows end up Unchanged rather than Added. Closing acconti and the per-partita closing also
' edit SCADEN rows, while exchange differences only add accounting lines. On an exception a method
' either rethrows an NTSException or raises a remote event, and then returns the Boolean default
' False.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP

Partial Public Class CLECGPRIN
    Inherits CLE__BASN

#Region "Dichiarazione Variabili"

    'Variabili x classe

#End Region

    ' Inserimento fase 2 da fase 1 - Selezione scadenze casuali da stornare. Scrive PRINOT e SCADEN - 22/12/2006
    Public Overridable Function SelezScadFase2_ChiudiAcconti(ByRef dttScad As DataTable, ByRef dttGr As DataTable, ByVal nRigaTmp As Integer) As Boolean

        ' Closes the selected due dates against the document. dttGr holds the due dates to close
        ' and dttScad the ones left open. It adds one row on lContoCF for the total and one
        ' reversing row per selected due date. It then replaces the matching SCADEN rows with the
        ' contents of dttScad. nRigaTmp is not read here.
        Dim dAccValMax As Decimal = 0
        Dim dtrScadAcc As DataRow() = Nothing
        Dim i As Integer = 0
        Dim j As Integer = 0

        Try
            'Verifico che la somma degli importi delle scadenze da chiudere non sia maggiore dell'importo del documento.
            For i = 0 To dttGr.Rows.Count - 1
                ' NTSCDec turns each importo into a Decimal; for example, importi 100 and 50 give
                ' dAccValMax 150.
                dAccValMax += NTSCDec(dttGr.Rows(i).Item("importo"))
            Next
            ' Absolute values are compared, so signs are ignored. A total of 150 against a
            ' document total of 120 or -120 stops the run before PRINOT or SCADEN is touched.
            If Math.Abs(dAccValMax) > Math.Abs(dTotDoc) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129200527929179688, "La somma delle scadenze di acconti/note di accredito da stornare non può superare il totale documento. Elaborazione interrotta.")))
                Return False
            End If

            'Aggiungo la riga finale al contropartite
            Dim drRowTMP As DataRow = dsShared.Tables("PRINOT").Rows(dsShared.Tables("PRINOT").Rows.Count - 1)
            ' The last PRINOT row is dropped when it has no causale row, no account and no amount,
            ' so the closing row does not follow an empty line. The table needs at least one row
            ' here; with none the index fails and the Catch handler runs. And evaluates all three
            ' checks.
            If NTSCInt(drRowTMP.Item("pn_csriga")) = 0 And NTSCInt(drRowTMP.Item("pn_conto")) = 0 And NTSCInt(drRowTMP.Item("xx_importoda")) = 0 Then
                dsShared.Tables("PRINOT").Rows(dsShared.Tables("PRINOT").Rows.Count - 1).Delete()
                dsShared.Tables("PRINOT").AcceptChanges()
            End If

            drRowTMP = Nothing

            ' Closing row on lContoCF for the document partita, in base currency (currency and
            ' exchange rate 0).
            dsShared.Tables("PRINOT").Rows.Add(dsShared.Tables("PRINOT").NewRow)
            Dim dtrCurr As DataRow = dsShared.Tables("PRINOT").Rows(dsShared.Tables("PRINOT").Rows.Count - 1)

            dtrCurr.Item("pn_datreg") = strDatreg
            dtrCurr.Item("pn_conto") = lContoCF
            dtrCurr.Item("pn_codvalu") = 0
            dtrCurr.Item("pn_cambio") = 0
            dtrCurr.Item("pn_controp") = 0
            dtrCurr.Item("xx_descontrop") = ""
            dtrCurr.Item("pn_annpar") = nAnnpar
            dtrCurr.Item("pn_alfpar") = strAlfpar
            dtrCurr.Item("pn_numpar") = lNumpar

            'Calcolo il segno dell'importo in base al segno contocf
            If strSegnoContoCf = "D" Then
                ' With sign "D", a total of 150 is written as xx_importoda -150 and pn_avere -150
                ' on side "A".
                dtrCurr.Item("xx_importoda") = dAccValMax * -1
                dtrCurr.Item("xx_impvalda") = 0
                dtrCurr.Item("pn_darave") = "A"
                dtrCurr.Item("pn_dare") = 0
                dtrCurr.Item("pn_dareval") = 0
                dtrCurr.Item("pn_avere") = dAccValMax * -1
                dtrCurr.Item("pn_avereval") = 0
            Else
                ' Any other sign puts the positive total on dare: 150 gives pn_dare 150 and
                ' xx_importoda 150 on side "D".
                dtrCurr.Item("xx_importoda") = dAccValMax
                dtrCurr.Item("xx_impvalda") = 0
                dtrCurr.Item("pn_darave") = "D"
                dtrCurr.Item("pn_dare") = dAccValMax
                dtrCurr.Item("pn_dareval") = 0
                dtrCurr.Item("pn_avere") = 0
                dtrCurr.Item("pn_avereval") = 0
            End If

            dtrCurr = Nothing

            dsShared.Tables("PRINOT").AcceptChanges()

            Dim dtrRow As DataRow
            'Recupero i dettagli
            For Each dtrRow In dttGr.Rows

                ' One row per closed due date, on the same account but on that due date's own
                ' partita (year, letter, number) rather than the document's.
                dsShared.Tables("PRINOT").Rows.Add(dsShared.Tables("PRINOT").NewRow)

                Dim dtrCurr2 As DataRow = dsShared.Tables("PRINOT").Rows(dsShared.Tables("PRINOT").Rows.Count - 1)

                dtrCurr2.Item("pn_datreg") = strDatreg
                dtrCurr2.Item("pn_conto") = lContoCF
                dtrCurr2.Item("pn_codvalu") = 0
                dtrCurr2.Item("pn_cambio") = 0
                dtrCurr2.Item("pn_controp") = 0
                dtrCurr2.Item("xx_descontrop") = ""
                dtrCurr2.Item("pn_annpar") = NTSCInt(dtrRow.Item("sc_annpar"))
                dtrCurr2.Item("pn_alfpar") = NTSCStr(dtrRow.Item("sc_alfpar"))
                dtrCurr2.Item("pn_numpar") = NTSCInt(dtrRow.Item("sc_numpar"))

                'Calcolo il segno dell'importo in base al segno contocf
                If strSegnoContoCf = "D" Then
                    ' With sign "D", an importo of 100 becomes pn_dare -100; in the other branch
                    ' it becomes pn_avere 100. In both branches xx_importoda is stored as -100.
                    dtrCurr2.Item("xx_importoda") = NTSCDec(dtrRow.Item("importo")) * -1
                    dtrCurr2.Item("xx_impvalda") = 0
                    dtrCurr2.Item("pn_darave") = "D"
                    dtrCurr2.Item("pn_dare") = NTSCDec(dtrRow.Item("importo")) * -1
                    dtrCurr2.Item("pn_dareval") = 0
                    dtrCurr2.Item("pn_avere") = 0
                    dtrCurr2.Item("pn_avereval") = 0
                Else
                    dtrCurr2.Item("xx_importoda") = NTSCDec(dtrRow.Item("importo")) * -1
                    dtrCurr2.Item("xx_impvalda") = 0
                    dtrCurr2.Item("pn_darave") = "A"
                    dtrCurr2.Item("pn_dare") = 0
                    dtrCurr2.Item("pn_dareval") = 0
                    dtrCurr2.Item("pn_avere") = NTSCDec(dtrRow.Item("importo"))
                    dtrCurr2.Item("pn_avereval") = 0
                End If

                dtrCurr2 = Nothing

                dsShared.Tables("PRINOT").AcceptChanges()
            Next

            'Cancello le scadenze riferite al documento dalla SCADEN.
            Dim dtrRowTmp As DataRow
            For Each dtrRowTmp In dttGr.Rows
                ' The filter is built from the due date's account and partita, with CStrSQL
                ' quoting the alphanumeric part. Every rata of that partita matches, since no rata
                ' number is in the filter.
                dtrScadAcc = dsShared.Tables("SCADEN").Select("sc_conto = " & NTSCInt(dtrRowTmp("sc_conto")) & " AND sc_annpar = " & NTSCInt(dtrRowTmp("sc_annpar")) & " AND sc_alfpar = " & CStrSQL(dtrRowTmp("sc_alfpar")) & " AND sc_numpar = " & NTSCInt(dtrRowTmp("sc_numpar")))

                For j = 0 To dtrScadAcc.Length - 1
                    ' Delete only marks the rows; they leave the table at the AcceptChanges after
                    ' the reinsertion.
                    dtrScadAcc(j).Delete()
                Next
            Next

            'Reinserisco le scadenze non chiuse
            For i = 0 To dttScad.Rows.Count - 1
                ' ImportRow copies each open due date into SCADEN with its values, so dttScad rows
                ' must fit the SCADEN columns.
                dsShared.Tables("SCADEN").ImportRow(dttScad.Rows(i))
            Next
            ' Commits the deletions and the imported rows in one step, so SCADEN shows no pending
            ' changes afterwards.
            dsShared.Tables("SCADEN").AcceptChanges()

            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ' Inserimento fase 2 da fase 1 - Selezione scadenze casuali da stornare. Scrive PRINOT - 22/12/2006
    Public Overridable Function SelezScadFase2_RilevaDiffAttPassCambio(ByVal dTotDiffCambioAtt As Decimal, ByVal dTotDiffCambioPas As Decimal) As Boolean

        ' Posts exchange differences: for each nonzero total it looks up an account from the
        ' TABPECG settings and adds a PRINOT row, the active difference on avere and the passive
        ' one on dare.
        Dim dTotDiffCambio As Decimal = 0
        Dim myTable As New DataTable
        Dim lConto As Integer = 0
        Dim strDarave As String = ""

        Try
            Dim i As Integer

            ' Loads the TABPECG record of the current company into myTable. Rows(0) is read only
            ' when a difference is nonzero, so the record must exist in that case.
            oCldPrin.ValCodiceDb("1", strDittaCorrente, "TABPECG", "N", "", myTable, "", "", "")

            ' Pass 0 handles the active difference with tb_contrdcat/tb_condcat, and pass 1 the
            ' passive one with tb_contrdcpa/tb_condcpa.
            For i = 0 To 1

                If i = 0 Then
                    dTotDiffCambio = dTotDiffCambioAtt

                    If dTotDiffCambio <> 0 Then
                        lConto = oCldPrin.TrovaContoDaContrEConto(strDittaCorrente, NTSCInt(myTable.Rows(0).Item("tb_contrdcat")), NTSCInt(myTable.Rows(0).Item("tb_condcat")))
                        strDarave = "A"
                    End If

                Else
                    dTotDiffCambio = dTotDiffCambioPas

                    If dTotDiffCambio <> 0 Then
                        lConto = oCldPrin.TrovaContoDaContrEConto(strDittaCorrente, NTSCInt(myTable.Rows(0).Item("tb_contrdcpa")), NTSCInt(myTable.Rows(0).Item("tb_condcpa")))
                        strDarave = "D"
                    End If

                End If

                ' A pass with a zero total adds nothing, even if lConto still holds the previous
                ' pass's account. A zero account returned by the lookup also skips the row.
                If (lConto <> 0) And (dTotDiffCambio <> 0) Then
                    dsShared.Tables("PRINOT").Rows.Add(dsShared.Tables("PRINOT").NewRow)
                    Dim dtrCurr As DataRow = dsShared.Tables("PRINOT").Rows(dsShared.Tables("PRINOT").Rows.Count - 1)

                    dtrCurr.Item("pn_datreg") = strDatreg
                    dtrCurr.Item("pn_conto") = lConto
                    dtrCurr.Item("pn_controp") = 0
                    dtrCurr.Item("pn_codvalu") = 0
                    dtrCurr.Item("pn_cambio") = 0
                    dtrCurr.Item("xx_impvalda") = 0
                    dtrCurr.Item("pn_dareval") = 0
                    dtrCurr.Item("pn_avereval") = 0
                    ' The amount keeps its sign: an active difference of 12.50 gives pn_avere
                    ' 12.50, and a passive one of 12.50 gives pn_dare 12.50.
                    dtrCurr.Item("xx_importoda") = dTotDiffCambio
                    dtrCurr.Item("pn_darave") = strDarave
                    If strDarave = "D" Then
                        dtrCurr.Item("pn_dare") = dTotDiffCambio
                        dtrCurr.Item("pn_avere") = 0
                    Else
                        dtrCurr.Item("pn_dare") = 0
                        dtrCurr.Item("pn_avere") = dTotDiffCambio
                    End If
                    dtrCurr = Nothing
                    dsShared.Tables("PRINOT").AcceptChanges()
                End If
            Next
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        Finally
            ' Runs on success and failure alike, emptying the settings table after use.
            myTable.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Posts the closing rows for one partita. dtrGr identifies the partita, dttScad holds the due
    ''' dates, and nRigaTmp is the index of the PRINOT row whose account becomes the counterpart.
    ''' For each due date already settled by this registration, it adds a row on the sc_controp
    ''' account and marks the matching SCADEN row on that account as settled too.
    ''' </summary>
    Public Overridable Function SelezScadFase2_RibaChiudiCli(ByRef dttScad As DataTable, ByRef dtrGr As DataRow, ByRef nRigaTmp As Integer) As Boolean

        Dim dtrScadGr() As DataRow = Nothing
        Dim dtrRowTemp As DataRow() = Nothing
        Dim i As Integer = 0

        Dim dtrScad As DataRow

        Try
            ' Matches rows with the same account and partita that are settled ('S') on strDatreg
            ' by registration lNumeroReg, in the same currency and at the same rate. Numeric
            ' fields go into the filter as their ToString text, while the date and rate go through
            ' CDataSQL and CDblSQL.
            dtrScadGr = dttScad.Select("sc_conto = " & dtrGr("sc_conto").ToString & " AND sc_annpar = " & dtrGr("sc_annpar").ToString & " AND sc_alfpar = " & CStrSQL(dtrGr("sc_alfpar")) & " AND sc_numpar = " & dtrGr("sc_numpar").ToString & " AND sc_flsaldato = 'S' AND sc_dtsaldato = " & CDataSQL(strDatreg) & " AND sc_rgsaldato = " & lNumeroReg.ToString & " AND sc_codvalu = " & dtrGr("sc_codvalu").ToString & " AND sc_cambio = " & CDblSQL(NTSCDec(dtrGr("sc_cambio"))))

            For i = 0 To dtrScadGr.Length - 1

                dsShared.Tables("PRINOT").Rows.Add(dsShared.Tables("PRINOT").NewRow)
                dtrScad = dsShared.Tables("PRINOT").Rows(dsShared.Tables("PRINOT").Rows.Count - 1)

                dtrScad.Item("pn_datreg") = strDatreg
                ' The row is posted on the due date's sc_controp account. Its counterpart and
                ' description come from the PRINOT row at nRigaTmp, which must exist.
                dtrScad.Item("pn_conto") = NTSCInt(dtrScadGr(i).Item("sc_controp"))
                dtrScad.Item("pn_annpar") = NTSCInt(dtrScadGr(i).Item("sc_annpar"))
                dtrScad.Item("pn_alfpar") = NTSCStr(dtrScadGr(i).Item("sc_alfpar"))
                dtrScad.Item("pn_numpar") = NTSCInt(dtrScadGr(i).Item("sc_numpar"))
                dtrScad.Item("pn_controp") = dsShared.Tables("PRINOT").Rows(nRigaTmp).Item("pn_conto")
                dtrScad.Item("xx_descontrop") = dsShared.Tables("PRINOT").Rows(nRigaTmp).Item("xx_conto")
                dtrScad.Item("pn_darave") = "A"
                dtrScad.Item("pn_dare") = 0
                dtrScad.Item("pn_dareval") = 0
                dtrScad.Item("pn_codvalu") = NTSCInt(dtrScadGr(i).Item("sc_codvalu"))
                dtrScad.Item("pn_cambio") = NTSCDec(dtrScadGr(i).Item("sc_cambio"))
                dtrScad.Item("xx_impvalda") = NTSCDec(dtrScadGr(i).Item("sc_impval"))
                dtrScad.Item("xx_importoda") = NTSCDec(dtrScadGr(i).Item("sc_importo"))
                ' Both amounts go to avere negated: sc_importo 200 with sc_impval 0 gives
                ' xx_importoda 200, pn_avere -200 and pn_avereval 0.
                dtrScad.Item("pn_avereval") = NTSCDec(dtrScadGr(i).Item("sc_impval")) * -1
                dtrScad.Item("pn_avere") = NTSCDec(dtrScadGr(i).Item("sc_importo")) * -1

                dtrScad = Nothing
                dsShared.Tables("PRINOT").AcceptChanges()

                'Aggiorno il saldaconto della riga portafoglio.
                dtrRowTemp = dsShared.Tables("SCADEN").Select("sc_conto = " & dtrScadGr(i).Item("sc_controp").ToString() & " AND sc_annpar = " & dtrScadGr(i).Item("sc_annpar").ToString() & " AND sc_alfpar = " & CStrSQL(dtrScadGr(i).Item("sc_alfpar")) & " AND sc_numpar = " & dtrScadGr(i).Item("sc_numpar").ToString() & " AND sc_numrata = " & dtrScadGr(i).Item("sc_numrata").ToString())
                ' The lookup uses the sc_controp account with the same partita and rata number.
                ' Only the first match is updated, and when there is none the PRINOT row is still
                ' kept.
                If dtrRowTemp.Length > 0 Then
                    ' No AcceptChanges follows these SCADEN edits here, so the rows stay Modified.
                    dtrRowTemp(0)("sc_flsaldato") = "S"
                    dtrRowTemp(0)("sc_dtsaldato") = strDatreg
                    dtrRowTemp(0)("sc_rgsaldato") = lNumeroReg
                End If
            Next


            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Detaches a prima nota row from its causale di settore row. When pn_csriga is nonzero, it
    ''' resets that link and the dependent fields, including pn_controp, to fixed defaults. When
    ''' pn_csriga is already 0 the row is left unchanged; the result is True in both cases.
    ''' </summary>
    Public Overridable Function TogliRiferimentiCaucset(ByRef dtrPn As DataRow) As Boolean

        Try

            'Tolgo riferimento ad eventuale riga di causale di settore associata alla riga di primanota e azzero i relativi campi.
            If NTSCInt(dtrPn("pn_csriga")) <> 0 Then
                dtrPn("pn_csriga") = 0
                dtrPn("xx_cksegno") = "0"
                dtrPn("pn_tipmovc") = 0
                dtrPn("xx_mastrod") = 0
                dtrPn("xx_tcd") = " "
                dtrPn("xx_propobb") = "P"
                dtrPn("xx_autdescau") = "0"
                dtrPn("pn_controp") = 0
                dtrPn("pn_csriga") = 0
                dtrPn("xx_desriga") = " "
                dtrPn("xx_helpriga") = " "
                dtrPn("xx_daraved") = " "
                dtrPn("pn_movincp") = "0"
                dtrPn("pn_movcron") = "0"
                dtrPn("xx_tipoop") = "0"
                dtrPn("xx_autimp") = 0
                dtrPn("xx_incrtot1") = 0
                dtrPn("xx_incrtot2") = 0
                dtrPn("xx_order") = 0
                dtrPn("xx_autimpss") = "N"
                dtrPn("pn_tipmovr") = 0
                dtrPn("xx_impnonm") = "N"
                dtrPn("xx_autconto") = 0
                dtrPn("xx_codcacad") = "0"
                dtrPn("xx_codcacaa") = 0

            End If


            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

End Class
