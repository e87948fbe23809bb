' Manages the asset-movement rows held in the MOVCESP table of dsCemo. It sets defaults, fills a
' new row from header values held elsewhere in the class, and validates or derives column values
' as they change. Each column change goes through BeforeColUpdate_CESPITI and then
' AfterColUpdate_CESPITI, which use reflection to call a per-column method named after the
' lower-case column, if that method exists. Two shared fields link these steps: bNonValidare
' silences validation while OnAddNewRowCESPITI fills a row, and strPrevCelValue tells the
' after-step that the before-step found the value unchanged. Errors follow one pattern:
' GestErrorCallThrow decides whether to rethrow them as NTSException or to raise them as a remote
' event.
Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports SytaVan.CLU__STR
Imports SytaVan.CLNdllINI.INI__STD
Imports System.Runtime.InteropServices
Imports SytaVan.CLE__STD
Imports System.Reflection

Partial Public Class CLECGPRIN
    Inherits CLE__BASN

    '-------------------------------------------------------------
    'DICHIARAZIONE VARIABILI
    '-------------------------------------------------------------

    '---------------------------------------------
    'EVENTI CESPITI
    ' 30012004
    '--------------------------------------------

    Public Overridable Sub SetDefaultValueCESPITI(ByRef dttIn As DataTable)
        ' Sets ".." as the default for codditt. BeforeColUpdate_CESPITI reads this value as the
        ' mark of a row that OnAddNewRowCESPITI has not yet filled.
        Try
            'Imposto la chiave ditta nel campo codditt
            dttIn.Columns("codditt").DefaultValue = ".."
        Catch Err As Exception
            ' Everywhere in this class, a true result rethrows the error text built by GestError
            ' to the caller; otherwise the same text goes out as a remote event and execution
            ' continues after the Try block.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Fills a new MOVCESP row from state set elsewhere in the class: company, registration date,
    ''' account, document and protocol numbers, and the registration line. It is called from
    ''' BeforeColUpdate_CESPITI when the first column of a row still marked ".." changes.
    ''' </summary>
    Public Overridable Sub OnAddNewRowCESPITI(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim i As Integer = 0
        Dim dImportoCivimob As Decimal = 0
        Dim dImportoCivfond As Decimal = 0
        Try
            '-------------------------------------------------------
            'BASTA MODIFICARE QUESTA PARTE SULLA LOGICA SPECIFICA DEL DOC.
            '-------------------------------------------------------
            bNonValidare = True
            ' bNonValidare is set just above, so each assignment here, which raises column events
            ' again, makes BeforeColUpdate_CESPITI and the dispatch in AfterColUpdate_CESPITI
            ' return early instead of recursing. Writing codditt also overwrites the ".." mark, so
            ' the row is filled only once.
            e.Row.Item("codditt") = strDittaCorrente
            e.Row.Item("me_pnint") = "N"
            e.Row.Item("me_codcamc") = nCemoCodcamc
            e.Row.Item("me_tipmovfc") = "E"
            e.Row.Item("me_datreg") = NTSCDate(strDatreg)
            e.Row.Item("me_riga") = 1
            e.Row.Item("me_conto") = lContoCF
            e.Row.Item("xx_conto") = strContoCF
            ' The first row of dttTabcauc must exist. If its tb_tipmov is "E", the document number
            ' and suffix come from lNumpar/strAlfpar; otherwise they come from lNumdoc/strAlfDoc.
            If NTSCStr(dttTabcauc.Rows(0)("tb_tipmov")) = "E" Then
                e.Row.Item("me_numdoc") = lNumpar
                e.Row.Item("me_alfdoc") = strAlfpar
            Else
                e.Row.Item("me_numdoc") = lNumdoc
                e.Row.Item("me_alfdoc") = strAlfDoc
            End If



            ' When strDatdoc is empty, the document date falls back to the registration date.
            e.Row.Item("me_datdoc") = IIf(strDatdoc = "", strDatreg, strDatdoc)
            e.Row.Item("me_anndoc") = nAnnpar
            e.Row.Item("me_numpro") = nNumpro1
            e.Row.Item("me_alfprot") = strAlfpro1
            e.Row.Item("me_datregpn") = NTSCDate(strDatreg)
            e.Row.Item("me_numregpn") = lNumeroReg
            e.Row.Item("me_rigaregpn") = nCemoRiga

            'mult 090302 inserisce in automatico la descrizione
            e.Row.Item("me_descr") = Left(strDescr, 40)
            '-------------------------------------------------------

            '30122003 introdotti per i valori più corretti
            e.Row.Item("me_datreg") = NTSCDate(strDatreg)

            ' For movement types "A" and "I", the new row receives what is left of dCemoImportocg
            ' after the values already in MOVCESP, computed separately for me_valore and
            ' me_civvalore. For example, a total of 1000 with existing rows of 300 and 200 gives
            ' 500. The result is negative if the existing rows exceed the total. Other types start
            ' at zero.
            If strCemoTipmov = "A" Or strCemoTipmov = "I" Then

                dImportoCivimob = 0
                dImportoCivfond = 0

                For i = 0 To dsCemo.Tables("MOVCESP").Rows.Count - 1
                    dImportoCivimob = dImportoCivimob + NTSCDec(dsCemo.Tables("MOVCESP").Rows(i)("me_valore"))
                    dImportoCivfond = dImportoCivfond + NTSCDec(dsCemo.Tables("MOVCESP").Rows(i)("me_civvalore"))
                Next
                e.Row.Item("me_valore") = dCemoImportocg - dImportoCivimob
                e.Row.Item("me_civvalore") = dCemoImportocg - dImportoCivfond
            Else
                e.Row.Item("me_valore") = 0
                e.Row.Item("me_civvalore") = 0
            End If

            ' Quantity is 1 for types "A" and "T" and 0 otherwise, so type "I" gets a residual
            ' value but no quantity.
            e.Row.Item("me_quant") = NTSCDec(IIf(strCemoTipmov = "A" Or strCemoTipmov = "T", 1, 0))
            e.Row.Item("me_ridinfmin") = "N"
            bNonValidare = False


        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' bNonValidare is also reset here, so an error part-way through the fill does not
            ' leave validation switched off for every later change.
            bNonValidare = False
        End Try
    End Sub

    ''' <summary>
    ''' Undoes the pending changes of the nRow-th row among those matching strFilter, using the
    ''' order Select returns. Any failure, such as a bad filter or an index out of range, is
    ''' swallowed, and the function then returns its default False.
    ''' </summary>
    Public Overridable Function RecordRipristinaCESPITI(ByVal nRow As Integer, ByVal strFilter As String) As Boolean

        Try

            dsCemo.Tables("MOVCESP").Select(strFilter)(nRow).RejectChanges()
            RecordRipristinaCESPITI = True
        Catch ex As Exception
            '
            'nothing to do
            '
        End Try

    End Function

    ''' <summary>
    ''' Facade dell'evento BeforeColUpdate.
    ''' Il nome della funzione lanciata è composto dall'evento +_+ il nome della tabella interessata + _ + il campo che ha lanciato l'evento fisico.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_CESPITI(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Dim strMsg As String = ""     'Stringa che conterrà l’eventuale messaggio d’errore da far vedere a video
        Try

            'Do Loop interruttore analitico forzare il ciclo del before col update intero
            If bNonValidare Then Exit Sub
            '
            If e.Column.ColumnName <> "codditt" Then
                ' A change to any column other than codditt on a row still marked ".." fills the
                ' whole row first. After that, the proposed change goes through the normal checks
                ' below.
                If NTSCStr(e.Row("codditt")) = ".." Then OnAddNewRowCESPITI(sender, e)
            End If


            '
            'Approfitto dell’evento per effettuare tutte le verifiche del caso, 
            'nel caso di campo modificato o già impostato non faccio nulla
            '
            If ValoriUguali(e.ProposedValue.ToString, e.Row.Item(e.Column.ColumnName).ToString) Then
                ' The check compares the string forms of the proposed and current values. The
                ' field is overwritten, not appended, with the single token "COLUMN;".
                ' AfterColUpdate_CESPITI finds that token, removes it and skips GRIAGG,
                ' bPrinHasChanges and the per-column handler.
                strPrevCelValue = e.Column.ColumnName.ToUpper & ";"
                Exit Sub
            End If

            ' CheckCellaShort fills strMsg when the cell is rejected. The exception raised here is
            ' handled by the same catch block as any other error.
            If Not CheckCellaShort(e, strMsg) Then Throw New NTSException(strMsg)

            '
            '------------------BEFORECOLUPDATE --------------------------------
            '
            '
            Dim sMethodName As String = "BeforeColUpdate_CESPITI" & "_" & e.Column.ColumnName.ToLower
            '
            'Verifico che la funzione sia verificata e se non lo è, esco
            '
            Dim oMetodo As MethodInfo = Me.GetType.GetMethod(sMethodName)
            ' The handler name is "BeforeColUpdate_CESPITI_" plus the lower-case column, for
            ' example BeforeColUpdate_CESPITI_me_codcesp. GetType returns the runtime type and
            ' GetMethod by name sees public methods only, so a derived class can add public
            ' handlers. A column with no matching method gets no further checks.
            If Not oMetodo Is Nothing Then
                oMetodo.Invoke(Me, New Object() {sender, e})
            End If
            '
            '------------------BEFORECOLUPDATE --------------------------------
            '
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Checks me_codcamc against TABCAMC through ValCodiceDb, which fills dttTemp with the matching
    ''' record. A zero code only clears the description. An unknown code raises a message and resets
    ''' both the pending value and the row to 0.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_CESPITI_me_codcamc(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim dttTemp As New DataTable

        Try
            If Not NTSCInt(e.ProposedValue) = 0 Then
                If Not oCldPrin.ValCodiceDb(e.ProposedValue.ToString(), strDittaCorrente, "TABCAMC", "N", "", dttTemp, "", "", "") Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759032328784000, "Causale movimentazione cespiti |" & e.ProposedValue.ToString & "| inesistente")))
                    e.ProposedValue = 0
                    e.Row.Item("me_codcamc") = 0
                    e.Row.Item("xx_codcamc") = ""
                    dttTemp.Clear()
                Else
                    ' On success, the description shown in xx_codcamc comes from tb_descamc of the
                    ' first row ValCodiceDb returned.
                    e.Row.Item("xx_codcamc") = dttTemp.Rows(0)("tb_descamc").ToString
                    dttTemp.Clear()
                End If
            Else
                e.Row.Item("xx_codcamc") = ""
            End If

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Checks me_codcesp against ANACESP and copies its description and its ae_alorig rate into the
    ''' row. It then gives the row the next line number for that asset and, for types "P" and "T",
    ''' warns about linked assets. A zero code only clears the description.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_CESPITI_me_codcesp(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim dttAnacesp As New DataTable
        Dim dr() As DataRow = Nothing
        Dim i As Integer = 0
        Dim nMaxRigaMovcesp As Integer = 0
        Try

            If NTSCInt(e.ProposedValue) = 0 Then
                e.Row.Item("xx_codcesp") = ""

                Exit Sub
            End If

            If Not oCldPrin.ValCodiceDb(e.ProposedValue.ToString(), strDittaCorrente, "ANACESP", "N", "", dttAnacesp, "", "", "") Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128455509221642000, "Codice cespite |" & e.ProposedValue.ToString & "| inesistente")))
                ' On an unknown code, the method exits before the numbering below, so me_riga
                ' keeps its previous value.
                e.ProposedValue = 0
                e.Row.Item("me_codcesp") = 0
                e.Row.Item("xx_codcesp") = ""
                dttAnacesp.Clear()
                Exit Sub
            Else
                e.Row.Item("xx_codcesp") = dttAnacesp.Rows(0)("ae_descr1").ToString
                e.Row.Item("me_aliqnorm") = NTSCDec(dttAnacesp.Rows(0)("ae_alorig"))
                dttAnacesp.Clear()
            End If

            ' The code is converted to an integer before it is concatenated into the filter, so
            ' the filter always holds a number. With the descending sort, the first match carries
            ' the highest me_riga.
            dr = dsCemo.Tables("MOVCESP").Select("me_codcesp = " & NTSCInt(e.ProposedValue).ToString, "me_riga DESC")
            If dr.Length > 0 Then
                nMaxRigaMovcesp = NTSCInt(dr(0).Item("me_riga"))
            End If

            dr = dsShared.Tables("MOVCESP").Select("me_codcesp = " & NTSCInt(e.ProposedValue).ToString, "me_riga DESC")
            If dr.Length > 0 Then
                i = NTSCInt(dr(0).Item("me_riga"))
            End If

            If i > nMaxRigaMovcesp Then nMaxRigaMovcesp = i

            'CLD008
            i = oCldPrin.GetMaxRigaMovcesp(strDittaCorrente, NTSCInt(e.ProposedValue))
            If i > nMaxRigaMovcesp Then nMaxRigaMovcesp = i
            ' The line number is one past the highest of three sources: local MOVCESP, the shared
            ' dataset's MOVCESP and the database via GetMaxRigaMovcesp. For example, 3, 5 and 4
            ' give me_riga 6. An asset found in none of them gets 1.
            e.Row.Item("me_riga") = nMaxRigaMovcesp + 1


            'ESISTE IL CESPITE PRINCIPALE??????????????

            If strCemoTipmov = "P" Or strCemoTipmov = "T" Then
                ' Both checks only raise MSG_INFO notices; the change is kept either way.
                If oCldPrin.MovcespHasCespitiCollegati(strDittaCorrente, NTSCInt(e.ProposedValue)) Then
                    ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 128457282081840000, "Attenzione! Esistono cespiti secondari collegati a questo cespite.")))
                End If


                'ESISTE IL CESPITE COLLEGATO...????????????

                If oCldPrin.MovcespIsCespiteCollegato(strDittaCorrente, NTSCInt(e.ProposedValue)) Then
                    ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 128457282562476000, "Attenzione! Questo cespite è collegato ad un cespite principale.")))
                End If
            End If


        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Data registrazione
    ''' non visibile su maschera 27/12/2004
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_CESPITI_me_datreg(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        ' The date is rejected when it is before tb_dtulcalamm, or on or before tb_dtulcontce or
        ' tb_dtulregce, all read from the first row of dttDitta. A date equal to tb_dtulcalamm
        ' therefore passes. A rejected date is not kept: it is replaced by a fixed fallback date.
        Try
            'Controllo se la data è congrua con le varie DTULC di ditta
            If NTSCDate(e.ProposedValue) < NTSCDate(dttDitta.Rows(0)("tb_dtulcalamm")) Or NTSCDate(e.ProposedValue) <= NTSCDate(dttDitta.Rows(0)("tb_dtulcontce")) _
                        Or NTSCDate(e.ProposedValue) <= NTSCDate(dttDitta.Rows(0)("tb_dtulregce")) Then

                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128455821982778000, "Data registrazione non ammessa : anteriore ad una delle ultime elaborazioni definitive  cespiti (vedi anagrafica ditta) ")))
                e.ProposedValue = IntSetDate("31/12/2099")
            End If


        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Facade dell'evento AfterColUpdate.
    ''' Il nome della funzione lanciata è composto dall'evento +_+ il nome della tabella interessata + _ + il campo che ha lanciato l'evento fisico.
    ''' Es:
    ''' AfterColUpdate_NOTACR_nc_not_iva(sendere, E)
    ''' </summary>
    Public Overridable Sub AfterColUpdate_CESPITI(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        ' Runs after the value is stored. bPrinHasChanges and the GRIAGG event, which carries
        ' "table§column", fire even while bNonValidare is set. Only EndEdit and the per-column
        ' dispatch are skipped in that case.
        Try

            'Se il campo era già stato processato nel BEFORE esco dalla procedura
            If strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";") > -1 Then
                ' Only the first occurrence of the token is removed, using the token's length
                ' including the ";" separator.
                strPrevCelValue = strPrevCelValue.Remove(strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";"), e.Column.ColumnName.ToUpper.Length + 1)
                Exit Sub
            End If

            'Setto questa var di ns a TRUE per abilitare la vf OK altrimento ossia se proveniente da altri programmi
            'es. GESCES la vf NO
            bPrinHasChanges = True

            '
            'E’ stata modificata la griglia quindi lancio l’evento
            '
            ThrowRemoteEvent(New NTSEventArgs("GRIAGG", e.Column.Table.TableName & "§" & e.Column.ColumnName))

            'Do Loop interruttore analitico forzare il ciclo del before col update intero
            If bNonValidare Then Exit Sub
            '
            'Applico le modifiche alla riga attiva
            '
            e.Row.EndEdit()
            e.Row.EndEdit()
            '
            '------------------AFTERCOLUPDATE --------------------------------
            '
            Dim sMethodName As String = "AfterColUpdate_CESPITI" & "_" & e.Column.ColumnName.ToLower
            '
            'Verifico che la funzione sia verificata e se non lo è, esco
            '
            Dim oMetodo As MethodInfo = Me.GetType.GetMethod(sMethodName)
            ' Dispatch mirrors the before-step with the prefix "AfterColUpdate_CESPITI_", for
            ' example me_valore calls AfterColUpdate_CESPITI_me_valore.
            If Not oMetodo Is Nothing Then
                oMetodo.Invoke(Me, New Object() {sender, e})
            End If
            '
            '------------------AFTERCOLUPDATE --------------------------------
            '
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    '--MEVALORE--
    Public Overridable Sub AfterColUpdate_CESPITI_me_valore(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            ' Copies me_valore into me_civvalore only on rows not yet saved and only for non-zero
            ' values. On saved rows, or when the value is zero, me_civvalore keeps its own value.
            If e.Row.RowState = DataRowState.Added And NTSCDec(e.ProposedValue) <> 0 Then
                e.Row.Item("me_civvalore") = NTSCDec(e.ProposedValue)
            End If

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub
    Public Overridable Sub AfterColUpdate_CESPITI_me_valvend(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            ' Same rule as me_valore: me_civvalvend follows me_valvend only on added rows and for
            ' non-zero values.
            If e.Row.RowState = DataRowState.Added And NTSCDec(e.ProposedValue) <> 0 Then
                e.Row.Item("me_civvalvend") = NTSCDec(e.ProposedValue)
            End If

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub
    Public Overridable Sub AfterColUpdate_CESPITI_me_foamm(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            ' Same rule for me_civfoamm: only on added rows and for non-zero values.
            If e.Row.RowState = DataRowState.Added And NTSCDec(e.ProposedValue) <> 0 Then
                e.Row.Item("me_civfoamm") = NTSCDec(e.ProposedValue)
            End If

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub
    Public Overridable Sub AfterColUpdate_CESPITI_me_foamant(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Try
            ' Unlike the three handlers above, this copy into me_civfoamant is unconditional, so
            ' it also happens on saved rows and for zero.
            e.Row.Item("me_civfoamant") = NTSCDec(e.ProposedValue)
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub
    Public Overridable Sub AfterColUpdate_CESPITI_me_foamac(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Try
            ' Unconditional copy into me_civfoamac, on any row state and for any value including
            ' zero.
            e.Row.Item("me_civfoamac") = NTSCDec(e.ProposedValue)
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub
    Public Overridable Sub AfterColUpdate_CESPITI_me_plusval(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Try
            ' Unconditional copy into me_civplusval, on any row state and for any value including
            ' zero.
            e.Row.Item("me_civplusval") = NTSCDec(e.ProposedValue)

        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub
    Public Overridable Sub AfterColUpdate_CESPITI_me_minusval(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Try
            ' Unconditional copy into me_civminusval, on any row state and for any value including
            ' zero.
            e.Row.Item("me_civminusval") = NTSCDec(e.ProposedValue)
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub



    '------------------------CESPITI

End Class
