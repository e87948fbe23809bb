' Validates, fills in and recalculates the columns of the professional-fee (PROFESS) row and of
' the RITENUT withholding table as the user edits them, and checks the row before the form is
' closed. Generic ColumnChanging/ColumnChanged handlers use reflection to dispatch to methods
' named after the table and the lowercase column, so adding a column rule only needs a public
' method with the matching name. The Before handler leaves a "COLUMN;" marker in strPrevCelValue
' when a value is unchanged, and the After handler removes that marker and skips its work.
' bProfessIsFattura selects which column set (rx_ or rxp_/xx_) is validated and computed, and
' SetDataTableRITENUT must run before RITENUT edits so that its defaults and handlers are in
' place.
Imports System.Data.OleDb
Imports SytaVan.CLN__STD
Imports System.Reflection

Partial Public Class CLECGPRIN
    Inherits CLE__BASN

#Region "Colonne del temp"
    ''' <summary>
    ''' Runs while the cash/bank account column is changing, so assigning e.ProposedValue here
    ''' replaces the value about to be stored. An unknown code is reset to 0 before it reaches the
    ''' row.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_PROFESS_rxp_concasban(ByVal sender As Object, _
      ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim dttTemp As New DataTable
        Try

            ' A zero account clears the description. In invoice mode zero is accepted with no
            ' lookup. Otherwise zero falls through to the ANAGRA lookup below like any other code.
            If e.ProposedValue.ToString = "0" Then
                e.Row("rxp_desconcb") = ""
                If bProfessIsFattura = True Then
                    Exit Sub
                End If
            End If

            oCldPrin.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "ANAGRA", _
                          "N", "", dttTemp, "", "", "")
            ' Existence is judged by the rows loaded into dttTemp, not by the return value of
            ' ValCodiceDb.
            If dttTemp.Rows.Count = 0 Then

                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128128120058776188, "Conto cassa/banca '|" & _
                                e.ProposedValue.ToString & "|' inesistente.")))
                e.ProposedValue = 0       'Valore originale
                e.Row("rxp_desconcb") = ""
            Else
                e.Row("rxp_desconcb") = dttTemp.Rows(0)("an_descr1").ToString
            End If
            dttTemp.Clear()
        Catch ex As Exception
            ' GestErrorCallThrow decides whether the error is rethrown wrapped in NTSException.
            ' Otherwise the error text is raised as a remote event and the handler returns
            ' normally, leaving the row as it is.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Sub

    'HA01.0012 forzo il messaggio salvo realmente qualche sua modifica
    Public Overridable Sub AfterColUpdate_PROFESS(ByVal sender As Object, _
     ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim objCellMetInfo As MethodInfo, strCellMetName As String
        Try

            ' The marker for this column was left by a Before handler when the value did not
            ' actually change. Only that one "NAME;" token is removed (for rx_iva, "RX_IVA;", 7
            ' characters), and the row is not flagged as modified.
            If strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper + ";") > -1 Then
                strPrevCelValue = strPrevCelValue.Remove(Me.strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper + ";"), e.Column.ColumnName.ToUpper.Length + 1)
                Exit Sub
            Else
                ' Flags the document as modified and raises GRIAGG with "table§column" so the UI
                ' can react to the edit.
                bPrinHasChanges = True

                'per rendere visibile il pulsante D_Proseg in (irgra.vb -> FormatFace (SetButtonTollbar))
                ThrowRemoteEvent(New NTSEventArgs("GRIAGG", e.Column.Table.TableName + "§" + e.Column.ColumnName))

                ' With validation suspended, the row edit is not closed and no column-specific
                ' handler runs.
                If bNonValidare Then Exit Sub



                ' Closes any pending edit on the row before the column-specific handler
                ' recalculates dependent fields.
                e.Row.EndEdit()
                e.Row.EndEdit()
            End If
            ' Me.GetType is the runtime type, so a derived class can add handlers. GetMethod finds
            ' only public members and matches case, so the suffix must be the lowercase column
            ' name, as in AfterColUpdate_PROFESS_rx_iva.
            strCellMetName = "AfterColUpdate_PROFESS_" + e.Column.ColumnName.ToLower
            objCellMetInfo = Me.GetType.GetMethod(strCellMetName)
            If Not objCellMetInfo Is Nothing Then objCellMetInfo.Invoke(Me, New Object() {sender, e})

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Sub

    Public Overridable Sub AfterColUpdate_PROFESS_rx_compens(ByVal sender As Object, _
      ByVal e As System.Data.DataColumnChangeEventArgs)

        Try
            ' A new compensation changes the taxable base, the withholding and the net amount, so
            ' all of them are recomputed.
            frmPrftCalcolaImporti(e.Row)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Sub
    Public Overridable Sub AfterColUpdate_PROFESS_rx_iva(ByVal sender As Object, _
     ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            ' Compensation is what remains of the document total after VAT and the non-taxable
            ' part, rounded to the decimals from TrovaNdec(0). For example, a total of 1220, VAT
            ' of 220 and 0 non-taxable gives 1000.
            e.Row("rx_compens") = ArrDbl(NTSCDec(e.Row("rx_totdoc")) - _
                       NTSCDec(e.Row("rx_iva")) - _
                       NTSCDec(e.Row("rx_nonsogg")), oCldPrin.TrovaNdec(0))

            frmPrftCalcolaImporti(e.Row)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try

    End Sub

    ''' <summary>
    ''' Each step reads the value written by the previous one, so the order taxable base, then
    ''' withholding, then net must be kept. For example, compensation 1000 at 100% gives a base of
    ''' 1000. Withholding at 20% gives 200, and a total of 1220 less 200 gives a net of 1020.
    ''' </summary>
    Public Overridable Sub frmPrftCalcolaImporti(ByRef dttIn As DataRow)
        Try
            If bProfessIsFattura = True Then
                dttIn("xx_imponrit") = ArrDbl(NTSCDec(dttIn("rx_compens")) * NTSCDec(dttIn("rx_percomp")) / 100, oCldPrin.TrovaNdec(0))
                dttIn("rx_ritenut") = ArrDbl(NTSCDec(dttIn("xx_imponrit")) * NTSCDec(dttIn("rx_perrite")) / 100, oCldPrin.TrovaNdec(0))
                dttIn("rx_netto") = ArrDbl(NTSCDec(dttIn("rx_totdoc")) - NTSCDec(dttIn("rx_ritenut")), oCldPrin.TrovaNdec(0))
            Else
                ' Outside invoice mode the compensation, total and results live in the xx_
                ' columns, and the percentages come from the rxp_ columns.
                dttIn("xx_imponrit") = ArrDbl(NTSCDec(dttIn("xx_compens")) * NTSCDec(dttIn("rxp_percomp")) / 100, oCldPrin.TrovaNdec(0))
                dttIn("xx_ritenut") = ArrDbl(NTSCDec(dttIn("xx_imponrit")) * NTSCDec(dttIn("rxp_perrite")) / 100, oCldPrin.TrovaNdec(0))
                dttIn("xx_netto") = ArrDbl(NTSCDec(dttIn("xx_totdoc")) - NTSCDec(dttIn("xx_ritenut")), oCldPrin.TrovaNdec(0))
            End If

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try

    End Sub

    ''' <summary>
    ''' Returns False to keep the form open. bConferma True is the save path and ends with
    ''' AcceptChanges. False is the exit-without-saving path, which still enforces the mandatory
    ''' fields before asking for confirmation. If an exception is handled without rethrow, the
    ''' function returns the Boolean default, False.
    ''' </summary>
    Public Overridable Function frmPrftTestPreUnload(ByVal bConferma As Boolean, ByVal strTipork As String, _
                                                    ByRef dtrIn As DataRow) As Boolean
        Dim aevArgs As NTSEventArgs = Nothing

        Try

            If bConferma = True Then
                If bProfessIsFattura = False Then
                    'pagamento/incasso/storno = documenti emessi
                    If NTSCInt(dtrIn("rxp_concasban")) = 0 Then
                        'per doc.emessi (stor/inca/paga) conto cassa è obbligatorio
                        ThrowRemoteEvent(New NTSEventArgs("", _
                                           oApp.Tr(Me, 128759032381200000, "Per incassi/pagamenti/storni il conto cassa/banca è obbligatorio. Inserirlo prima di salvare!")))
                        Return False
                    End If
                Else
                    'fattura = documenti ricevuti 
                    If NTSCInt(dtrIn("rx_codrtac")) = 0 And (strTipork = "1" Or strTipork = "2") Then
                        'Il tipo assogettamento deve essere un valore diverso da 0 nei documenti emessi!
                        ThrowRemoteEvent(New NTSEventArgs("", _
                                           oApp.Tr(Me, 128127436726998740, "Il tipo assogettamento deve essere un valore diverso da 0 nei documenti emessi!")))
                        Return False
                    End If

                    ' The net to collect or pay, total minus withholding, must not be below zero.
                    If NTSCDec(dtrIn("rx_netto")) < 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("", _
                              oApp.Tr(Me, 128128228696830520, "Il totale da incassare/pagare non può essere negativo")))
                        Return False
                    End If

                    ' For strTipork 3 or 4, a non-zero withholding only asks for confirmation. Any
                    ' answer other than "NO" lets the save continue.
                    If (strTipork = "3" Or strTipork = "4") And NTSCDec(dtrIn("rx_ritenut")) <> 0 Then
                        'Attenzione: nei documenti ricevuti normalmente non deve essere rilevata la ritenuta: proseguo ugualmente?
                        aevArgs = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 128127433612727372, "Attenzione: nei documenti ricevuti normalmente non deve essere rilevata la ritenuta: proseguo ugualmente?"))
                        ThrowRemoteEvent(aevArgs)
                        If aevArgs.RetValue = "NO" Then Return False
                    End If
                End If

                ' Runs only after every check passes. It makes the current values the row's
                ' original values, so they no longer count as pending changes.
                dtrIn.AcceptChanges()

            Else
                ' The same mandatory-field checks as the save path run here, but the invoice check
                ' is on the withholding type only. The negative-net and withholding-warning checks
                ' are not repeated.
                If bProfessIsFattura = True Then
                    If (strTipork = "1" Or strTipork = "2") And NTSCInt(dtrIn("rx_codrtac")) = 0 Then
                        'Il tipo assogettamento deve essere un valore diverso da 0!
                        ThrowRemoteEvent(New NTSEventArgs("", _
                                                   oApp.Tr(Me, 128127432105270252, "Il tipo assogettamento deve essere un valore diverso da 0!")))
                        Return False
                    End If
                Else
                    'Per incassi/pagamenti/storni il conto cassa/banca è obbligatorio. Inserirlo prima di salvare!
                    If NTSCInt(dtrIn("rxp_concasban")) = 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("", _
                                           oApp.Tr(Me, 128127431734995137, "Per incassi/pagamenti/storni il conto cassa/banca è obbligatorio. Inserirlo prima di salvare!")))
                        Return False
                    End If
                End If

                'Confermi l'uscita senza salvataggio?
                aevArgs = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 128127434026664092, "Confermi l'uscita senza salvataggio?"))
                ThrowRemoteEvent(aevArgs)
                If aevArgs.RetValue = "NO" Then Return False
            End If

            ' Reached only when no check has rejected the row and no confirmation was refused.
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Function

    ''' <summary>
    ''' Delegates to oCldPrin, adding the current company, registration date and registration number
    ''' to the row number. If the error is handled without rethrow, the result is an empty string.
    ''' </summary>
    Public Overridable Function ProfessGetMgsboxIncassiAssociati(ByVal nRiga As Integer) As String

        Try
            Return oCldPrin.ProfessGetMgsboxIncassiAssociati(strDittaCorrente, strDatreg, lNumeroReg, nRiga)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            ProfessGetMgsboxIncassiAssociati = ""
        End Try
    End Function

    'Eventi BeforeColUpdate
    'RITENUT compensi
    Public Overridable Function SetDataTableRITENUT(ByVal strDitta As String, ByVal bIsFattura As Boolean, ByRef dttIn As DataTable) As Boolean

        Dim dtRITENUT As New DataTable, nVociEffett As Integer = 0

        ' Records the invoice/other mode, sets the column defaults, then attaches the change
        ' handlers. Calling it twice on the same table attaches the handlers twice, so each edit
        ' would be processed twice.
        Try

            'Specifico se sto gestendo ritenute acconto per documenti ricevuti (fatture acquisto) ovvero documenti emessi (altri pagamenti
            bRitenutIsFattura = bIsFattura

            'Setta i default delle colonne della table RITENUT del temporaneo
            SetDefaultValueRITENUT(dttIn)

            ' ColumnChanging fires before the value is stored (it validates and may replace it).
            ' ColumnChanged fires after the value is stored (it flags changes and recalculates).
            AddHandler dttIn.ColumnChanging, New System.Data.DataColumnChangeEventHandler(AddressOf BeforeColUpdate_RITENUT)
            AddHandler dttIn.ColumnChanged, New System.Data.DataColumnChangeEventHandler(AddressOf AfterColUpdate_RITENUT)

            ' If an exception is handled without rethrow, the function returns the Boolean
            ' default, False.
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))

        End Try
    End Function

    Public Overridable Sub SetDefaultValueRITENUT(ByRef dttIn As DataTable)

        Try

            ' New rows added to the table receive the current company code automatically.
            dttIn.Columns("codditt").DefaultValue = strDittaCorrente

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))

        End Try
    End Sub

    Public Overridable Sub BeforeColUpdate_RITENUT(ByVal sender As Object, _
                                                    ByVal e As System.Data.DataColumnChangeEventArgs)

        Dim strMessage As String = ""
        Dim objColMetInfo As MethodInfo, strColMetName As String

        Try
            ' With validation suspended, no marker is written, so the After handler will still
            ' flag the change.
            If bNonValidare = True Then Exit Sub

            ' Re-entering the same value, for example 20 over 20 in rt_percomp, sets the marker to
            ' "RT_PERCOMP;". The assignment replaces any earlier marker rather than appending to
            ' it.
            If ValoriUguali(e.ProposedValue.ToString, e.Row(e.Column.ColumnName).ToString) Then
                strPrevCelValue = e.Column.ColumnName.ToUpper + ";"
                Exit Sub
            End If

            ' A failed generic cell check is thrown so that the catch below reports it, and the
            ' column-specific handler is not reached.
            If Not CheckCellaShort(e, strMessage) Then Throw New NTSException(strMessage)

            strColMetName = "BeforeColUpdate_RITENUT_" + e.Column.ColumnName.ToLower
            objColMetInfo = Me.GetType.GetMethod(strColMetName)
            If Not objColMetInfo Is Nothing Then objColMetInfo.Invoke(Me, New Object() {sender, e})


        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))

        End Try

    End Sub
    ''' <summary>
    ''' A non-zero fee cause code must exist in TABCAUS for the year in rt_7annoc. When it exists,
    ''' its description and its tribute code are copied into the row.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_RITENUT_rt_codtpco(ByVal sender As Object, _
                                                    ByVal e As System.Data.DataColumnChangeEventArgs)

        Dim dttTab As New DataTable

        Try

            If NTSCInt(e.ProposedValue) <> 0 Then

                ' Unlike the cash/bank check, this one relies on the Boolean returned by
                ' ValCodiceDb.
                If oCldPrin.ValCodiceDb(e.ProposedValue.ToString, _
                                              strDittaCorrente, "TABCAUS", _
                                              "N", "", dttTab, e.Row("rt_7annoc").ToString, _
                                              "", "") = False Then

                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759032637772000, "Causale compenso |" & _
                                   e.ProposedValue.ToString & "| inesistente per l'anno indicato (|" & e.Row("rt_7annoc").ToString & "|).")))
                    e.ProposedValue = 0
                    e.Row("xx_codtpco") = ""
                    dttTab.Clear()
                Else
                    e.Row("xx_codtpco") = dttTab.Rows(0)("tb_descaus").ToString
                    ' When the handlers from SetDataTableRITENUT are attached, writing rt_7cdtri
                    ' raises its own ColumnChanging. That validates the tribute code through
                    ' BeforeColUpdate_RITENUT_rt_7cdtri and fills xx_7cdtri.
                    e.Row("rt_7cdtri") = dttTab.Rows(0)("tb_codtri").ToString
                    dttTab.Clear()
                End If
            Else
                e.Row("xx_codtpco") = ""
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))

        End Try
    End Sub

    ''' <summary>
    ''' A non-empty tribute code is validated against TABTRIB. An unknown code is replaced with an
    ''' empty string before it is stored, while an empty code just clears the description.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_RITENUT_rt_7cdtri(ByVal sender As Object, _
                                                            ByVal e As System.Data.DataColumnChangeEventArgs)

        Dim dttTemp As New DataTable

        Try

            If e.ProposedValue.ToString <> "" Then

                If oCldPrin.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "TABTRIB", _
                    "S", "", dttTemp, "", "", "") = False Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759032651032000, "Codice tributo |" & e.ProposedValue.ToString & "| inesistente")))
                    e.ProposedValue = ""
                    dttTemp.Clear()
                    Exit Sub
                Else
                    e.Row("xx_7cdtri") = dttTemp.Rows(0)("tb_destrib").ToString
                    dttTemp.Clear()
                End If
            Else
                e.Row("xx_7cdtri") = ""
            End If

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))

        End Try
    End Sub

    'AfterColUpdate
    'HA01.0012 forzo il messaggio salvo realmente qualche sua modifica
    Public Overridable Sub AfterColUpdate_RITENUT(ByVal sender As Object, _
     ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim objCellMetInfo As MethodInfo, strCellMetName As String
        Try

            ' Consumes the marker written by BeforeColUpdate_RITENUT for an unchanged value, so
            ' re-entering a value neither flags the document nor triggers recalculation.
            If strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper + ";") > -1 Then
                strPrevCelValue = strPrevCelValue.Remove(Me.strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper + ";"), e.Column.ColumnName.ToUpper.Length + 1)
                Exit Sub
            Else
                bPrinHasChanges = True

                'per rendere visibile il pulsante D_Proseg in (irgra.vb -> FormatFace (SetButtonTollbar))
                ThrowRemoteEvent(New NTSEventArgs("GRIAGG", e.Column.Table.TableName + "§" + e.Column.ColumnName))

                If bNonValidare Then Exit Sub

                e.Row.EndEdit()
                e.Row.EndEdit()
            End If
            ' Dispatches by lowercase column name, for example rt_perrite goes to
            ' AfterColUpdate_RITENUT_rt_perrite.
            strCellMetName = "AfterColUpdate_RITENUT_" + e.Column.ColumnName.ToLower
            objCellMetInfo = Me.GetType.GetMethod(strCellMetName)
            If Not objCellMetInfo Is Nothing Then objCellMetInfo.Invoke(Me, New Object() {sender, e})

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Sub

    Public Overridable Sub AfterColUpdate_RITENUT_rt_percomp(ByVal sender As Object, _
                                                            ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            ' Recomputes the row totals through RitenuteCalcolaTotali, passing 1, whereas the
            ' rt_perrite handler passes 7.
            RitenuteCalcolaTotali(e.Row, 1)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Sub
    Public Overridable Sub AfterColUpdate_RITENUT_rt_perrite(ByVal sender As Object, _
                                                            ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            ' Recomputes the row totals through RitenuteCalcolaTotali, passing 7, after the
            ' withholding percentage changes.
            RitenuteCalcolaTotali(e.Row, 7)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Sub

#End Region

End Class
