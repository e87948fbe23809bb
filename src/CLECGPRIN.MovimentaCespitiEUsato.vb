' Links one general-ledger registration row to its fixed-asset movements, and sets up validation
' for the used-goods movement table. MovimentaCespiti copies that row's MOVCESP rows from dsShared
' into dsCemo and raises the VISCESPIN: event. It then merges the rows back and rewrites the
' ledger row's side and amount from their summed value. SetDataTableUsat attaches
' BeforeColUpdate_MOVUSAT to the table. That handler runs the common checks and uses reflection to
' reach one method per column, such as those for mu_codusat, mu_tipmov and xx_ceduto. Those column
' methods report a rejection through ThrowRemoteEvent and overwrite e.ProposedValue instead of
' throwing.
Option Strict Off
Option Explicit On

Imports System.Reflection
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__STD
Imports SytaVan.CLI__STD
Imports SytaVan.CLA__STD
Imports SytaVan.CLE__CLN
Imports SytaVan.CLI__CLN
Imports SytaVan.CLA__CLN
Imports SytaVan.Utility

Partial Public Class CLECGPRIN
    Inherits CLE__BASN

	


    ''' <summary>
    ''' nRiga picks the MOVCESP rows whose me_rigaregpn matches it. The arguments are stored in the
    ''' shared Cemo fields so that code handling the VISCESPIN: event can read them. The Finally
    ''' block clears dtrCemo again.
    ''' </summary>
    Public Overridable Sub MovimentaCespiti(ByVal nRiga As Integer, ByVal dImporto As Decimal, ByVal strDescr As String, ByVal lControp As Integer, ByRef dtrT As DataRow)
        Dim evnt As NTSEventArgs = Nothing
        Dim dttMovcesp As New DataTable
        Dim i As Integer = 0
        Dim dMovcesp_Valorecig As Decimal = 0
        Dim dttTabcamc As New DataTable

        ' Returns at once while bInMovimentaCespiti is True, which happens only while a call is
        ' rewriting dtrT further down.
        If bInMovimentaCespiti Then Exit Sub

        Try
            dtrCemo = dtrT
            dCemoImportocg = dImporto
            lCemoControp = lControp
            nCemoRiga = nRiga

            ' Causals of movement type R or Z move no assets. Because Exit Sub sits inside Try,
            ' Finally still runs and resets dtrCemo and the guard.
            If dttTabcauc.Rows(0).Item("tb_tipmov").ToString = "R" Or dttTabcauc.Rows(0).Item("tb_tipmov").ToString = "Z" Then
                Exit Sub
            End If

            'Qes.5909: non fare MOVIMENTAZIONE CESPITI in modo integrativo
            If Me.strPnint = "S" Then

                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129993640249350252, "Con la gestione cespiti integrata non è possibile eseguire registrazioni in modalità 'Integrativa' che movimentano cespiti")))
                Exit Sub
            End If

            ' Type S raises a yes/no question, and an answer of NO leaves both MOVCESP tables and
            ' dtrT unchanged.
            If dttTabcauc.Rows(0).Item("tb_tipmov").ToString = "S" Then

                evnt = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 128152358612202118, "Con la gestione cespiti integrata, nel movimento di apertura conti andrebbero caricate anche le informazioni nell'archivio cespiti (cosa da non fare se l'archivio cespiti verrà importato da altra procedura): accedere all'archivio cespiti? "))
                ThrowRemoteEvent(evnt)
                If evnt.RetValue = "NO" Then Exit Sub

            End If


            ' On the first call the working table is a schema-only clone of the shared MOVCESP, so
            ' ImportRow in both directions finds the same columns.
            If dsCemo.Tables.Count = 0 Then
                dttMovcesp = dsShared.Tables("MOVCESP").Clone
                dttMovcesp.TableName = "MOVCESP"
                dsCemo.Tables.Add(dttMovcesp)
            End If

            'azzero la tabella
            dsCemo.Tables("MOVCESP").Clear()
            'svuoto il DataSet
            dsCemo.AcceptChanges()
            'COPIO NELLA TABELLA DELLA MOVIMENT.CEPSITI LE RIGHE DEL CESPITE DALLA PN IMPORTATE
            For i = 0 To dsShared.Tables("MOVCESP").Rows.Count - 1
                ' Only rows of the current registration row are copied. For example, if the shared
                ' rows have me_rigaregpn 1, 3 and 3 and nRiga is 3, the last two rows are copied.
                If NTSCInt(dsShared.Tables("MOVCESP").Rows(i)("me_rigaregpn")) = nRiga Then
                    dsCemo.Tables("MOVCESP").ImportRow(dsShared.Tables("MOVCESP").Rows(i))
                End If
            Next

            strCemoTipmov = ""
            nCemoCodcamc = 0

            ' When no rows exist, nCemoCodcamc stays 0 and strCemoTipmov stays empty. An empty
            ' type later falls into the sale branches.
            If dsCemo.Tables("MOVCESP").Rows.Count > 0 Then

                'DETERMINO SE ACQUISTO O VENDITA
                nCemoCodcamc = NTSCInt(dsCemo.Tables("MOVCESP").Rows(0)("me_codcamc"))

                'PROBLEMA TABELLE: LEGGEVO IL RECORD SULL'ARCHIVIO AZIENDA CORRENTE.
                oCldPrin.ValCodiceDb(nCemoCodcamc.ToString, strDittaCorrente, "TABCAMC", "N", "", dttTabcamc, "", "", "")
                If dttTabcamc.Rows.Count > 0 Then
                    strCemoTipmov = dttTabcamc.Rows(0).Item("tb_tipomov").ToString
                End If
                dttTabcamc.Clear()

            End If

            'apro maschera
            evnt = New NTSEventArgs("VISCESPIN:", "")
            ' Everything after this reads dsCemo as it stands when ThrowRemoteEvent returns, so
            ' rows changed during the event are the ones summed and merged back.
            ThrowRemoteEvent(evnt)

            ' The category is read again from the first row, because rows and me_codcamc can
            ' differ after the event.
            If dsCemo.Tables("MOVCESP").Rows.Count > 0 Then

                'DETERMINO SE ACQUISTO O VENDITA
                'PROBLEMA TABELLE: LEGGEVO IL RECORD SULL'ARCHIVIO AZIENDA CORRENTE.
                oCldPrin.ValCodiceDb(dsCemo.Tables("MOVCESP").Rows(0).Item("me_codcamc").ToString, strDittaCorrente, "TABCAMC", "N", "", dttTabcamc, "", "", "")
				
                If dttTabcamc.Rows.Count > 0 Then
                    strCemoTipmov = dttTabcamc.Rows(0).Item("tb_tipomov").ToString
                End If
                dttTabcamc.Clear()

            End If

            ' For a purchase or increment (A or I), the total adds me_valore when strTipoamcont is
            ' F and me_civvalore otherwise. For example, rows of 1000 and 500 give 1500. Any other
            ' type adds the sale values when strRilevplus is F, and otherwise adds the negated
            ' values, so 1000 becomes -1000.
            dMovcesp_Valorecig = 0
            For i = 0 To dsCemo.Tables("MOVCESP").Rows.Count - 1

                If strCemoTipmov = "A" Or strCemoTipmov = "I" Then
                    dMovcesp_Valorecig += NTSCDec(IIf(strTipoamcont = "F", dsCemo.Tables("MOVCESP").Rows(i)("me_valore"), dsCemo.Tables("MOVCESP").Rows(i)("me_civvalore")))
                ElseIf strRilevplus = "F" Then
                    dMovcesp_Valorecig += NTSCDec(IIf(strTipoamcont = "F", dsCemo.Tables("MOVCESP").Rows(i)("me_valvend"), dsCemo.Tables("MOVCESP").Rows(i)("me_civvalvend")))
                Else
                    dMovcesp_Valorecig += NTSCDec(IIf(strTipoamcont = "F", NTSCDec(dsCemo.Tables("MOVCESP").Rows(i)("me_valore")) * -1, NTSCDec(dsCemo.Tables("MOVCESP").Rows(i)("me_civvalore")) * -1))
                End If
            Next

            'cancello da completo
            For i = 0 To dsShared.Tables("MOVCESP").Rows.Count - 1
                ' Marks the shared rows of this registration row for deletion before the working
                ' copies are imported back in their place.
                If NTSCInt(dsShared.Tables("MOVCESP").Rows(i)("me_rigaregpn")) = nRiga Then
                    dsShared.Tables("MOVCESP").Rows(i).Delete()
                End If
            Next

            'ComRegGen: inserisco le modifiche nella tabella completa
            For i = 0 To dsCemo.Tables("MOVCESP").Rows.Count - 1
                ' Imported rows keep the values and row state they had in the working table.
                dsShared.Tables("MOVCESP").ImportRow(dsCemo.Tables("MOVCESP").Rows(i))
            Next

            'azzero la tabella
            dsCemo.Tables("MOVCESP").Clear()
            'svuoto il DataSet
            dsCemo.AcceptChanges()

            ' Commits the shared table, so the deleted rows are removed and the imported rows
            ' become Unchanged.
            dsShared.Tables("MOVCESP").AcceptChanges()

            ' A total of zero leaves dtrT as it was, including its side and currency fields.
            If dMovcesp_Valorecig <> 0 Then

                'setto bInMovimentaCespiti a true per bloccare l'Enter event su dg_registro
                bInMovimentaCespiti = True

                ' A purchase puts a positive total on the D (debit) side and a negative one on A
                ' (credit) as an absolute value, and a sale does the reverse. For example, a sale
                ' totalling 800 gives pn_darave A and pn_avere 800. A sale totalling -800 gives
                ' pn_darave D and pn_dare 800.
                If strCemoTipmov = "A" Or strCemoTipmov = "I" Then  'ACQUISTO
                    If (dMovcesp_Valorecig > 0) Then
                        ' Whenever the amount changes, pn_dareval, pn_avereval and xx_impvalda are
                        ' zeroed, so no currency amount stays paired with a different
                        ' xx_importoda.
                        If NTSCDec(dtrT("xx_importoda")) <> dMovcesp_Valorecig Then
                            dtrT("pn_dareval") = 0
                            dtrT("pn_avereval") = 0
                            dtrT("xx_impvalda") = 0
                        End If
                        dtrT("pn_darave") = "D"
                        dtrT("xx_importoda") = dMovcesp_Valorecig
                        dtrT("pn_dare") = dMovcesp_Valorecig
                        dtrT("pn_avere") = 0
                        dtrT("pn_avere") = 0
                    Else
                        If NTSCDec(dtrT("xx_importoda")) <> dMovcesp_Valorecig * -1 Then
                            dtrT("pn_dareval") = 0
                            dtrT("pn_avereval") = 0
                            dtrT("xx_impvalda") = 0
                        End If
                        dtrT("pn_darave") = "A"
                        dtrT("xx_importoda") = dMovcesp_Valorecig * -1
                        dtrT("pn_avere") = dMovcesp_Valorecig * -1
                        dtrT("pn_dare") = 0
                    End If
                Else
                    If dMovcesp_Valorecig > 0 Then
                        If NTSCDec(dtrT("xx_importoda")) <> dMovcesp_Valorecig Then
                            dtrT("pn_dareval") = 0
                            dtrT("pn_avereval") = 0
                            dtrT("xx_impvalda") = 0
                        End If
                        dtrT("pn_darave") = "A"
                        dtrT("xx_importoda") = dMovcesp_Valorecig
                        dtrT("pn_avere") = dMovcesp_Valorecig
                        dtrT("pn_dare") = 0
                    Else
                        If NTSCDec(dtrT("xx_importoda")) <> dMovcesp_Valorecig * -1 Then
                            dtrT("pn_dareval") = 0
                            dtrT("pn_avereval") = 0
                            dtrT("xx_impvalda") = 0
                        End If
                        dtrT("pn_darave") = "D"
                        dtrT("xx_importoda") = dMovcesp_Valorecig * -1
                        dtrT("pn_dare") = dMovcesp_Valorecig * -1
                        dtrT("pn_avere") = 0
                    End If
                End If
                'setto bInMovimentaCespiti a falso per permettere l'Enter event su dg_registro
                bInMovimentaCespiti = False
            End If

        Catch ex As Exception
            ' GestErrorCallThrow decides whether the error is rethrown as NTSException or only
            ' reported to the client through ThrowRemoteEvent.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' Runs on every exit path, including the early Exit Sub branches, so the guard never
            ' stays set.
            bInMovimentaCespiti = False
            dtrCemo = Nothing
        End Try

    End Sub


    ''' <summary>
    ''' Returns True once the defaults are set and the handlers attached. If an error is reported
    ''' without being rethrown, the function ends without Return and so yields False. Each call adds
    ''' another pair of handlers to dttUsat.
    ''' </summary>
    Public Overridable Function SetDataTableUsat(ByVal strDitta As String, ByRef dttUsat As DataTable) As Boolean
        Dim dteAnno As New DataTable
        Dim nRiga As Integer = 0

        Try
            Call SetDefaultValueUsat(dttUsat)

            AddHandler dttUsat.ColumnChanging, AddressOf BeforeColUpdate_MOVUSAT
            AddHandler dttUsat.ColumnChanged, AddressOf AfterColUpdate_MOVUSAT


            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Function


    ''' <summary>
    ''' New rows then take the current company in codditt without the caller setting it.
    ''' </summary>
    Public Overridable Sub SetDefaultValueUsat(ByRef dttIn As DataTable)

        Try
            dttIn.Columns("codditt").DefaultValue = strDittaCorrente

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Runs on ColumnChanging for every column of the used-goods table, before the value is stored.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_MOVUSAT(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim strIn As String = ""
        Dim mtdCustom As MethodInfo
        Dim strMetodo As String

        Try

            ' With bNonValidare set, no check runs and no column method is called.
            If CBool(bNonValidare) Then Exit Sub 'NON VALIDARE

            ' A change to any column other than mu_progr, on a row whose mu_progr is still "0", is
            ' treated as the first edit of a new row, so OnAddNewRowMOVUSAT runs before the
            ' checks.
            If e.Column.ColumnName <> "mu_progr" Then
                If e.Row("mu_progr").ToString = "0" Then
                    Call OnAddNewRowMOVUSAT(sender, e)
                End If
            End If

            ' Values are compared as strings. An unchanged value only records the upper-case
            ' column name in strPrevCelValue and skips both CheckCellaShort and the column method.
            If ValoriUguali(e.ProposedValue.ToString, e.Row.Item(e.Column.ColumnName).ToString) Then
                strPrevCelValue = e.Column.ColumnName.ToUpper & ";"
                Exit Sub
            End If

            'Mettere il controllo di congruenza sulle singole colonne nella procedura ExitCol
            If Not CheckCellaShort(e, strIn) Then Throw New NTSException(strIn)

            ' For example, column mu_codusat resolves to BeforeColUpdate_MOVUSAT_mu_codusat.
            ' GetMethod with only a name finds public methods and matches case exactly, so column
            ' methods must be Public and use the lower-case column name.
            strMetodo = "BeforeColUpdate_MOVUSAT" & "_" & e.Column.ColumnName.ToLower

            mtdCustom = Me.GetType.GetMethod(strMetodo)

            If Not mtdCustom Is Nothing Then
                ' An exception thrown inside the invoked method arrives wrapped by reflection and
                ' is handled by the Catch below.
                mtdCustom.Invoke(Me, New Object() {sender, e})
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
    ''' Validates a used-goods code. A rejected code is turned back into 0, and xx_codusat receives
    ''' the description when the code is accepted.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_MOVUSAT_mu_codusat(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim dtrFiltro() As DataRow
        Dim dttTemp As New DataTable
        Dim dttMovUsat As New DataTable


        Try
            ' Zero means no code, so only the description is cleared.
            If NTSCInt(e.ProposedValue) = 0 Then
                e.Row.Item("xx_codusat") = ""
                Exit Sub
            End If
            oCldPrin.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "TABUSAT", "N", "", dttTemp, "", "", "")
            If dttTemp.Rows.Count = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128110892366388154, "Codice bene usato non presente in tabella")))
                e.ProposedValue = 0
                Exit Sub
            End If

            ' Goods already marked as sold (tb_ceduto S) cannot be chosen again.
            If dttTemp.Rows(0).Item("tb_ceduto").ToString = "S" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128110892773647721, "Il codice bene usato risulta essere stato ceduto")))
                e.ProposedValue = 0
                Exit Sub
            End If


            'Controllo la coerenza dei margini solo se l'utente vuole inserire un bene di margine NON totale
            'Nota: Bene di margine T puo' essere dichiarato solo da chi nn ha margine in azienda e nn vuole
            '      farsi questo problema.
            If strMargine <> "T" Then
                ' When strMargine is not T, the goods type must equal it. For example, strMargine
                ' A with tb_tipo F is rejected.
                If dttTemp.Rows(0).Item("tb_tipo").ToString <> strMargine And strMargine <> "T" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128110893202104112, "Il tipo del bene selezionato (|" & dttTemp.Rows(0).Item("tb_tipo").ToString & "|) non appartiene alla stessa tipologia di quello richiesto (|" & strMargine & "|)")))

                    e.ProposedValue = 0
                    Exit Sub

                End If

            End If
            e.Row.Item("xx_codusat") = dttTemp.Rows(0).Item("tb_desusat").ToString


            ' sono in vendita e non è la riga corrente
            If dttTemp.Rows(0).Item("tb_tipo").ToString = "A" Then

                ' Looks for another row in the same table (different mu_progr) that already sells
                ' this code. For code 15 on row 3, the filter is "mu_codusat = 15 AND mu_tipmov =
                ' 'V' AND mu_progr <> 3".
                dtrFiltro = e.Row.Table.Select("mu_codusat = " & e.ProposedValue.ToString & " AND mu_tipmov = 'V' AND mu_progr <> " & e.Row("mu_progr").ToString)
                If dtrFiltro.Length > 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128110897647536705, "Il bene selezionato è già stato venduto all'interno di questa registrazione!")))
                    e.ProposedValue = 0
                    Exit Sub
                End If

                ' When another registration has sold the goods, its stored movements are loaded.
                ' If they hold no A movement, only a warning is given, and only when this
                ' registration is dated after the first V row's mu_datregr. If they hold an A
                ' movement, the code is rejected as already sold.
                If oCldPrin.IsUsatCedutoInAltraReg(strDittaCorrente, strDatreg, lNumeroReg, nUsatRiga, NTSCInt(e.ProposedValue)) Then

                    ' If the movements cannot be read, the code is kept without the date check.
                    If Not oCldPrin.GetMovusat(strDittaCorrente, NTSCInt(e.ProposedValue), dttMovUsat) Then
                        Exit Sub
                    End If

                    If dttMovUsat.Select("mu_tipmov = 'A'").Length = 0 Then
                        dtrFiltro = dttMovUsat.Select("mu_tipmov = 'V'")
                        If dtrFiltro.Length > 0 Then
                            If NTSCDate(strDatreg) > NTSCDate(dtrFiltro(0).Item("mu_datregr")) Then
                                ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 130921363822691162, "ATTENZIONE: Il bene usato |" & NTSCStr(e.ProposedValue) & "| è stato venduto in data |" & NTSCDate(dtrFiltro(0).Item("mu_datregr")) & "|; se la registrazione del suo acquisto non è antecedente a questa data o non è contenuta nella liquidazione IVA della vendita, la liquidazione della vendita non sarà corretta!")))
                            End If
                        End If
                    Else
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128110902383342805, "Il bene selezionato è già stato venduto!")))
                        e.Row.Item("xx_codusat") = ""
                        e.ProposedValue = 0
                    End If
                End If
            End If

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' scaricamto memoria
            dttMovUsat.Clear()
            ' The lookup tables are emptied on every exit, including the early returns.
            dttTemp.Clear()
        End Try

    End Sub

    ''' <summary>
    ''' Constrains the movement type by margin and by document type in strUsatTipmov. Any other
    ''' document type accepts any value. Assigning other row columns here raises ColumnChanging for
    ''' them, which runs BeforeColUpdate_MOVUSAT again for those columns.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_MOVUSAT_mu_tipmov(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Try
            'lo faccio qui, non posso saperlo subito in caso di AddNew
            e.Row.Item("mu_segno") = 1
            ' With margin F every movement is forced to V, before the document-type checks run.
            If strMargine = "F" And Not e.ProposedValue.ToString = "V" Then
                e.ProposedValue = "V"
            End If

            Select Case strUsatTipmov

                Case "FE"
                    If Not e.ProposedValue.ToString = "V" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759032449528000, "Con documenti emessi è possibile inserire solo movimenti di tipo 'VENDITA'")))
                        e.ProposedValue = "V"
                    End If

                Case "NE"
                    If Not e.ProposedValue.ToString = "V" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759032474956000, "Con documenti emessi è possibile inserire solo movimenti di tipo 'VENDITA'")))
                        e.ProposedValue = "V"
                    End If
                    ' NE rows carry sign -1, and every other accepted change resets the sign to 1
                    ' above.
                    e.Row.Item("mu_segno") = -1
                    e.Row.Item("xx_ceduto") = "N"

                ' FR accepts only A or I, and falls back to A.
                Case "FR"
                    If Not e.ProposedValue.ToString = "A" And Not e.ProposedValue.ToString = "I" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128110889879362983, "Con Fatture ricevute è possibile inserire solo movimenti di tipo 'ACQUISTO' o 'INCREMENTO'")))
                        e.ProposedValue = "A"
                    End If
                    e.Row.Item("xx_ceduto") = "N"

                Case "NR"
                    If Not e.ProposedValue.ToString = "D" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128110890171906572, "Con Note di accred. ricevute è possibile inserire solo movimenti di tipo 'DECREMENTO'")))
                        e.ProposedValue = "D"
                    End If
                    e.Row.Item("xx_ceduto") = "N"

            End Select

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Reads mu_tipmov from the row, so mu_tipmov must already hold V before S is accepted here.
    ''' Setting xx_ceduto to N from the mu_tipmov method passes this check.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_MOVUSAT_xx_ceduto(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            If e.ProposedValue.ToString = "S" And Not e.Row.Item("mu_tipmov").ToString = "V" Then
                'MSG: Il flag 'CEDUTO' può essere selezionato solo su righe di tipo 'VENDITA'
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128110887453477644, "Il flag 'CEDUTO' può essere selezionato solo su righe di tipo 'VENDITA'")))
                e.ProposedValue = "N"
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
