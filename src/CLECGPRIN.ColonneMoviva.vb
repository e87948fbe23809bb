Option Strict Off
Option Explicit On

Imports BDCGPRIN

Partial Public Class CLECGPRIN
    Inherits CLE__BASN
    'Dichiarazione classe master LEGGI IVA PR
    'Dichiarazione variabile master LEGGI IVA PR


    'Variabili per IVA per esigibilita' differita


    'Variabile Margine

    'Variabili Valuta

#Region " Before Col Update "

    ''' <summary>
    ''' 	Procedura di controllo prima dell'update delle righe di dettaglio Iva.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' </remarks>
    Public Overridable Sub BeforeColUpdate_MOVIVA(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Dim strErrore As String = ""
        Dim mi As System.Reflection.MethodInfo

        Try

            ' With bNonValidare set, even the new-row initialisation and the unchanged-value
            ' marker are skipped.
            If bNonValidare Then
                Exit Sub
            End If

            If e.Column.ColumnName <> "mi_riga" Then
                ' A row whose mi_riga is still "0" is initialised as new before any other column
                ' is checked. A change to mi_riga itself skips this.
                If e.Row("mi_riga").ToString = "0" Then OnAddNewRowMOVIVA(sender, e)
            End If

            'SE IL NUOVO VALORE COINCIDE CON IL VECCHIO NON FACCIO NULLA
            If CLN__STD.ValoriUguali(e.ProposedValue.ToString, e.Row(e.Column.ColumnName).ToString) Then
                ' Marks this column so AfterColUpdate_MOVIVA exits early. The assignment replaces
                ' any earlier marker instead of adding to it, so only one column can be pending at
                ' a time.
                strPrevCelValue = e.Column.ColumnName.ToUpper() & ";"
                Exit Sub
            End If

            ' The exception thrown here is caught below, so whether the change is blocked depends
            ' on GestErrorCallThrow.
            If Not CLN__STD.CheckCellaShort(e, strErrore) Then Throw New NTSException(strErrore)

            ' The handler name is built from the lower-case column name, e.g.
            ' "BeforeColUpdate_MOVIVA_mi_conto". GetType gives the runtime type, so a public
            ' method on a derived class is found too. A non-public method is never invoked.
            mi = Me.GetType.GetMethod("BeforeColUpdate_MOVIVA_" & e.Column.ColumnName.ToLower)
            If Not mi Is Nothing Then
                'Invoco la routine associata
                mi.Invoke(Me, New Object() {sender, e})
            End If

        Catch ex As Exception

            ' When GestErrorCallThrow is true, the error is rethrown and the column change does
            ' not take place. Otherwise the error is only sent as a remote event, and the proposed
            ' value stays as it is.
            If CLN__STD.GestErrorCallThrow() Then throw new NTSException(CLN__STD.GestError(ex,Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Sub

    '-------------------------------------------------
    'COD. CONTO
    '-------------------------------------------------
    ''' <summary>
    ''' 	Procedura di gestione prima dell'update del conto nelle righe di dettaglio Iva.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' </remarks>
    Public Overridable Sub BeforeColUpdate_MOVIVA_mi_conto(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim blnValCod As Boolean
        Dim tblConto As DataTable = New DataTable

        Try

            ' A zero account is replaced by the first VAT account of the causale.
            If CLN__STD.NTSCInt(e.ProposedValue) = 0 Then
                'E' obbligatorio inserire il cod. conto
                e.ProposedValue = lCurContiva1
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759030441382000, "Il Sottoconto IVA è obbligatorio e deve essere un valore diverso da 0. Verrà impostato con valore '|" & lCurContiva1 & "|'")))

            ElseIf CLN__STD.NTSCInt(e.ProposedValue) <> lCurContiva1 And CLN__STD.NTSCInt(e.ProposedValue) <> lCurContiva2 Then

                'definisco il nuovo sottoconto
                If lCurContiva2 <> 0 Then
                    ' Only the causale's two VAT accounts are allowed. Any other account becomes
                    ' the second one if it is set, otherwise the first.
                    e.ProposedValue = lCurContiva2
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                    128759030455734000, _
                    "Il Sottoconto IVA è diverso dai due possibili sottoconti IVA indicati nella causale contabile. Verrà impostato con valore '|" & lCurContiva2 & "|'")))
                Else
                    e.ProposedValue = lCurContiva1
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                    128759030470398000, _
                    "Il Sottoconto IVA è diverso dai due possibili sottoconti IVA indicati nella causale contabile. Verrà impostato con valore '|" & lCurContiva1 & "|'")))
                End If
            Else
                'Controllo che il sottoconto non sia utilizzabile in un periodo particolare
                blnValCod = oCldPrin.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "ANAGRAS", "N", "", tblConto, "", "", "")
                If Not blnValCod Then
                    'non passa il controllo di azzerare la cella
                    e.ProposedValue = lCurContiva1
                    'scrive un messaggio dell'errore
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                    128759030538484000, _
                    "Sottoconto IVA inesistente. Verrà impostato con valore '|" & lCurContiva1 & "|' (preso dalla causale contabile)")))
                Else
                    ' The whole validity-range check, start date included, is skipped when
                    ' an_datfin is 01/01/1900.
                    If (CLN__STD.NTSCDate(strDatreg) < CLN__STD.NTSCDate(tblConto.Rows(0)("an_datini")) Or CLN__STD.NTSCDate(strDatreg) > CLN__STD.NTSCDate(tblConto.Rows(0)("an_datfin"))) And CLN__STD.NTSCDate(tblConto.Rows(0)("an_datfin")) <> CLN__STD.NTSCDate(CLN__STD.IntSetDate("01/01/1900")) Then
                        e.ProposedValue = lCurContiva1
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                        127990067322187500, _
                        "Il conto selezionato può essere utilizzato solo nelle registrazioni comprese tra il |" & (CLN__STD.NTSCDate(tblConto.Rows(0)("an_datini"))).ToShortDateString & "| ed il |" & CLN__STD.NTSCDate(tblConto.Rows(0)("an_datfin")) & "|")))

                    Else
                        ' The description is copied only when the account passes both the lookup
                        ' and the date-range check.
                        e.Row("xx_descr1") = tblConto.Rows(0)("an_descr1")
                    End If
                End If
            End If

        Catch ex As Exception

            If CLN__STD.GestErrorCallThrow() Then throw new NTSException(CLN__STD.GestError(ex,Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Sub

    '-------------------------------------------------
    'COD. IVA
    '-------------------------------------------------
    ''' <summary>
    ''' 	Procedura di gestione prima dell'update del codice Iva nelle righe di dettaglio Iva.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' </remarks>
    Public Overridable Sub BeforeColUpdate_MOVIVA_mi_codiva(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim blnValCod As Boolean = False
        Dim strDescr As String = ""
        Dim tblIva As DataTable = New DataTable
        Dim i As Integer = 0

        Try

            ' A zero code clears the rate, description, reverse-charge flag and indeductible share
            ' without a table lookup. mi_tipacq and mi_rivend keep their values.
            If CLN__STD.NTSCInt(e.ProposedValue) = 0 Then
                e.Row("xx_desciva") = ""
                e.Row("mi_aliqiva") = 0
                e.Row("xx_revcharge") = "N"
                e.Row("mi_indetr") = 0
                Exit Sub
            End If

            blnValCod = oCldPrin.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "CIVA", "N", strDescr, tblIva, "", "", "")
            If Not blnValCod Then

                'imposto subito il valore precedente ed esco
                e.ProposedValue = e.Row(e.Column.ColumnName)
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                127989227666562500, _
                "Codice IVA non corretto")))

            Else
                If CLN__STD.NTSCDec(tblIva.Rows(0)("tb_inded")) <> 0 And nIvaDiff > 0 Then
                    'SE LA CAUSALE HA UN IVADIFF
                    'SE L'IVA E' DI ESENZIONE NON PUO' AVERE UNA % DI ESENZIONE
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                    127990081739062500, _
                    "Con causale che gestisce l'IVA ad esegibilità differita non è possibile utilizzare codici IVA con % di esenzione diversa da 0")))
                    ' Resetting the proposed code to 0 keeps the row's other derived fields
                    ' unchanged. The zero branch above is not run for this change.
                    e.ProposedValue = 0

                ElseIf nIvaDiff = 2 And (CLN__STD.NTSCDec(tblIva.Rows(0)("tb_inded")) = 0) And (CLN__STD.NTSCDec(tblIva.Rows(0)("tb_aliq")) > 0) And lIvadifNumregr <> 0 Then
                    ' With nIvaDiff = 2 and a recalled document, a taxable code (rate above 0, no
                    ' indeductible share) must be one of the codes in nCodIvaOk. Codes with rate 0
                    ' are not checked here.
                    blnValCod = False
                    i = 0
                    ' Indexes 0 to 10 are read, so nCodIvaOk must hold at least 11 elements. A
                    ' zero entry counts as an empty slot.
                    Do While i <= 10
                        If nCodIvaOk(i) <> 0 And nCodIvaOk(i) = CLN__STD.NTSCInt(e.ProposedValue) Then
                            blnValCod = True
                            Exit Do
                        End If
                        i = i + 1
                    Loop
                    If Not blnValCod Then
                        strDescr = oApp.Tr(Me, 127990088225781250, "IVA ad esegibilità differita: ATTENZIONE: non è possibile utilizzare il codice IVA selezionato in quanto non è presente nella fattura richiamata. Possono essere selezionati solo codici IVA esenti e quelli presententi sul documento originale ")

                        ' The allowed codes are appended in parentheses, e.g. codes 22 and 10 give
                        ' "(22 10 )".
                        strDescr = strDescr & "("
                        i = 0
                        Do While i <= 10
                            If nCodIvaOk(i) <> 0 Then
                                strDescr = strDescr & nCodIvaOk(i) & " "
                            End If
                            i = i + 1
                        Loop
                        strDescr = strDescr & ")"
                        ThrowRemoteEvent(New NTSEventArgs("", strDescr))
                        e.ProposedValue = 0
                    Else
                        e.Row("xx_desciva") = strDescr
                        e.Row("mi_aliqiva") = tblIva.Rows(0)("tb_aliq")
                        e.Row("xx_revcharge") = tblIva.Rows(0)("tb_revcharge")
                        e.Row("mi_indetr") = CalcolaIvaIndetr(CLN__STD.NTSCDec(tblIva.Rows(0)("tb_inded")))
                        e.Row("mi_tipacq") = tblIva.Rows(0)("tb_tipacq")
                        ' A code whose purchase type is a single blank is stored as "N".
                        If e.Row("mi_tipacq").ToString = " " Then e.Row("mi_tipacq") = "N"
                        ' mi_flcee is copied only for M, S, A, B, C, D or E. Any other value
                        ' leaves the previous mi_flcee in the row.
                        If CLN__STD.NTSCStr(tblIva.Rows(0)("tb_rilanacq")).ToString.ToUpper = "M" Or CLN__STD.NTSCStr(tblIva.Rows(0)("tb_rilanacq")).ToString.ToUpper = "S" Or CLN__STD.NTSCStr(tblIva.Rows(0)("tb_rilanacq")).ToString.ToUpper = "A" Or CLN__STD.NTSCStr(tblIva.Rows(0)("tb_rilanacq")).ToString.ToUpper = "B" Or CLN__STD.NTSCStr(tblIva.Rows(0)("tb_rilanacq")).ToString.ToUpper = "C" Or CLN__STD.NTSCStr(tblIva.Rows(0)("tb_rilanacq")).ToString.ToUpper = "D" Or CLN__STD.NTSCStr(tblIva.Rows(0)("tb_rilanacq")).ToString.ToUpper = "E" Then e.Row("mi_flcee") = tblIva.Rows(0)("tb_rilanacq")
                    End If
                Else
                    e.Row("xx_desciva") = strDescr
                    e.Row("mi_aliqiva") = tblIva.Rows(0)("tb_aliq")
                    e.Row("xx_revcharge") = tblIva.Rows(0)("tb_revcharge")
                    e.Row("mi_indetr") = CalcolaIvaIndetr(CLN__STD.NTSCDec(tblIva.Rows(0)("tb_inded")))
                    e.Row("mi_tipacq") = tblIva.Rows(0)("tb_tipacq")
                    If e.Row("mi_tipacq").ToString = " " Then e.Row("mi_tipacq") = "N"
                    If CLN__STD.NTSCStr(tblIva.Rows(0)("tb_rilanacq")).ToString.ToUpper = "M" Or CLN__STD.NTSCStr(tblIva.Rows(0)("tb_rilanacq")).ToString.ToUpper = "S" Or CLN__STD.NTSCStr(tblIva.Rows(0)("tb_rilanacq")).ToString.ToUpper = "A" Or CLN__STD.NTSCStr(tblIva.Rows(0)("tb_rilanacq")).ToString.ToUpper = "B" Or CLN__STD.NTSCStr(tblIva.Rows(0)("tb_rilanacq")).ToString.ToUpper = "C" Or CLN__STD.NTSCStr(tblIva.Rows(0)("tb_rilanacq")).ToString.ToUpper = "D" Or CLN__STD.NTSCStr(tblIva.Rows(0)("tb_rilanacq")).ToString.ToUpper = "E" Then e.Row("mi_flcee") = tblIva.Rows(0)("tb_rilanacq")
                End If
                ' This runs for every code found in the table, including the ones reset to 0
                ' above. It uses the row's current mi_tipacq, and it applies the same "R" rule as
                ' AfterColUpdate_MOVIVA_mi_tipacq.
                If e.Row("mi_tipacq").ToString = "R" Then
                    ' Writing only when the value differs avoids raising another column change for
                    ' nothing.
                    If e.Row("mi_rivend").ToString <> "S" Then e.Row("mi_rivend") = "S"
                Else
                    If e.Row("mi_rivend").ToString <> "N" Then e.Row("mi_rivend") = "N"
                End If
            End If

        Catch ex As Exception

            If CLN__STD.GestErrorCallThrow() Then throw new NTSException(CLN__STD.GestError(ex,Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Sub

#End Region

#Region " After Col Update "

    ''' <summary>
    ''' 	Procedura generale di gestione dopo l'update delle righe di dettaglio Iva.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' </remarks>
    Public Overridable Sub AfterColUpdate_MOVIVA(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim mi As System.Reflection.MethodInfo
        Dim strMethodName As String

        Try

            'SE IL NUOVO VALORE COINCIDE CON IL VECCHIO NON FACCIO NULLA
            If strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";") > -1 Then
                ' Consumes the marker that BeforeColUpdate_MOVIVA leaves when the value did not
                ' change, so the column's After handler is skipped for that edit.
                strPrevCelValue = strPrevCelValue.Remove(strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";"), e.Column.ColumnName.ToUpper.Length + 1)
                Exit Sub
            End If

            ' The changes flag and the GRIAGG trace are raised even when bNonValidare is set. Only
            ' the per-column handlers are skipped.
            bPrinHasChanges = True

            'Trace del refresh iva
            ThrowRemoteEvent(New NTSEventArgs("GRIAGG", e.Column.Table.TableName & "§" & e.Column.ColumnName))

            If bNonValidare Then
                Exit Sub
            End If

            e.Row.EndEdit()
            'forzo la riscrittura della riga iva
            e.Row.EndEdit()

            'creo il nome della nome routine da invocare
            strMethodName = "AfterColUpdate_MOVIVA_" & e.Column.ColumnName.ToLower
            mi = Me.GetType.GetMethod(strMethodName)
            If Not mi Is Nothing Then
                'Invoco la routine associata
                mi.Invoke(Me, New Object() {sender, e})
            End If

        Catch ex As Exception

            If CLN__STD.GestErrorCallThrow() Then throw new NTSException(CLN__STD.GestError(ex,Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Sub

    '-------------------------------------------------
    'COD. IVA
    '-------------------------------------------------
    ''' <summary>
    ''' 	Procedura di gestione dopo dell'update del codice Iva nelle righe di dettaglio Iva.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' </remarks>
    Public Overridable Sub AfterColUpdate_MOVIVA_mi_codiva(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim dImpo As Decimal = 0
        Dim dImpoVal As Decimal = 0
        Dim dImponibVal As Decimal = 0
        Dim dIva As Decimal = 0


        Try

            'Se e' definito il codice Iva e se non e' stato digitato l'importo calcolo l'iva
            'SE IL TALBACK SCATTA MOLTE VOLTE FAREI DEL CASINO SULL'IMPORTO PRIMA CHECK SULL'IMPORTO SE NON
            'E' VALORIZZATO POTREBBE GIA' AVERE IL VALORE NON VALORIZZATO
            If CLN__STD.NTSCDec(e.Row("mi_imponib")) = 0 Then
                ' With no taxable amount yet, CalcolaImponibile fills both amounts. Its dIva
                ' is written to mi_importo further down.
                CalcolaImponibile(CLN__STD.NTSCInt(e.ProposedValue), dIva, dImpo, dImpoVal)
                e.Row("mi_imponib") = dImpo
                e.Row("mi_imponibval") = dImpoVal

            ElseIf strMargine = "N" Then
                ' With nRegiva2 set, the taxable amount is kept and only the tax is recalculated
                ' for the new code.
                If nRegiva2 <> 0 Then
                    e.Row("mi_importo") = oCldPrin.CalcolaIva(CLN__STD.NTSCDec(e.Row("mi_imponib")), CLN__STD.NTSCInt(e.Row("mi_codiva")), oCldPrin.TrovaNdec(0))
                Else
                    'IL CG NON SA IL CONCETTO DI REG RILEV, E' ASSOLUTAMENTE MUTO A RIGUARDO
                    dImpo = CLN__STD.NTSCDec(e.Row("mi_imponib")) + CLN__STD.NTSCDec(e.Row("mi_importo"))
                    dImpoVal = CLN__STD.NTSCDec(e.Row("mi_imponibval")) + CLN__STD.NTSCDec(e.Row("mi_impval"))
                    ' The foreign-currency split is done only when a currency is set and there is
                    ' a foreign amount to split.
                    If nValuta <> 0 And dImpoVal <> 0 Then
                        oCldPrin.Scorporo(dImpoVal, CLN__STD.NTSCInt(e.ProposedValue), dImponibVal, dIva, oApp.NDecImporti)
                        e.Row("mi_imponibval") = dImponibVal
                    End If
                    ' dImpoVal is reused here as the output for the local-currency taxable amount.
                    ' dIva from this call replaces the value from the foreign-currency split
                    ' above.
                    oCldPrin.Scorporo(dImpo, CLN__STD.NTSCInt(e.ProposedValue), dImpoVal, dIva, oApp.NDecImporti)
                    e.Row("mi_imponib") = dImpoVal
                End If
            End If
            ' The tax is taken from the split only in local currency and outside the margin
            ' scheme. With a foreign currency set, mi_importo is left as it was.
            If nValuta = 0 And dIva <> 0 And strMargine = "N" Then
                e.Row("mi_importo") = dIva
            End If

        Catch ex As Exception

            If CLN__STD.GestErrorCallThrow() Then throw new NTSException(CLN__STD.GestError(ex,Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Sub

    '-------------------------------------------------
    'IMP.VALUTA
    '-------------------------------------------------
    ''' <summary>
    ''' 	Procedura di gestione dopo dell'update dell'importo in valuta Iva.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' </remarks>
    Public Overridable Sub AfterColUpdate_MOVIVA_mi_impval(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Try

            ' With no currency or a zero exchange rate, mi_importo is not touched.
            If nValuta > 0 And dCambio <> 0 Then e.Row("mi_importo") = oCldPrin.ConvImpValuta(strDittaCorrente, False, CLN__STD.NTSCDec(e.Row("mi_impval")), nValuta, CLN__STD.NTSCDate(strDatreg), dCambio, False)

        Catch ex As Exception

            If CLN__STD.GestErrorCallThrow() Then throw new NTSException(CLN__STD.GestError(ex,Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Sub

    '-------------------------------------------------
    'TIPO ACQ.
    '-------------------------------------------------
    ''' <summary>
    ''' 	Procedura di gestione dopo dell'update della tipologia di operazione di Acquisto.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' </remarks>
    Public Overridable Sub AfterColUpdate_MOVIVA_mi_tipacq(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Try

            If e.ProposedValue.ToString = "R" Then
                If e.Row("mi_rivend").ToString <> "S" Then e.Row("mi_rivend") = "S"
            Else
                If e.Row("mi_rivend").ToString <> "N" Then e.Row("mi_rivend") = "N"
            End If

        Catch ex As Exception

            If CLN__STD.GestErrorCallThrow() Then throw new NTSException(CLN__STD.GestError(ex,Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Sub

    '-------------------------------------------------
    'IMPONIBILE
    '-------------------------------------------------
    ''' <summary>
    ''' 	Procedura di gestione dopo dell'update dell'Imponibile.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' </remarks>
    Public Overridable Sub AfterColUpdate_MOVIVA_mi_imponib(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Try
            'SE IL TALBACK SCATTA MOLTE VOLTE FAREI DEL CASINO SULL'IMPORTO PRIMA CHECK SULL'IMPORTO SE NON
            'E' VALORIZZATO POTREBBE GIA' AVERE IL VALORE NON VALORIZZATO
            If strMargine = "N" Then
                ' Outside the margin scheme the tax follows the taxable amount and the code. Under
                ' the margin scheme the tax is always 0.
                e.Row("mi_importo") = oCldPrin.CalcolaIva(CLN__STD.NTSCDec(e.Row("mi_imponib")), CLN__STD.NTSCInt(e.Row("mi_codiva")), oCldPrin.TrovaNdec(0))
            Else
                e.Row("mi_importo") = 0
            End If

        Catch ex As Exception

            If CLN__STD.GestErrorCallThrow() Then throw new NTSException(CLN__STD.GestError(ex,Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Sub

#End Region

End Class
