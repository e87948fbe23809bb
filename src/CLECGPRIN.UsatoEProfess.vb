' Handles two grids of an accounting program: used-goods movement rows (MOVUSAT) and professional
' withholding rows (PROFESS). Column change events go first to a generic handler, which then uses
' reflection to call a method named after the table and column, if one exists. The before-update
' handler records an unchanged column in strPrevCelValue, and the after-update handler reads that
' marker to skip its work. bNonValidare turns validation off, and bPrinHasChanges marks the
' document as modified. Movement rows get defaults when created and are checked before saving and
' before the form closes; withholding amounts are recalculated as their inputs change.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports System.Math
Imports SytaVan.CLDCGPRIN

Partial Public Class CLECGPRIN
    Inherits CLE__BASN

    ' Variabili di supporto al programma

    Public Overridable Sub AfterColUpdate_MOVUSAT(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            ' strPrevCelValue holds markers of the form "COLUMNNAME;" in upper case, for example
            ' "MU_IMPORTO;". When the marker is found it is removed so it affects only one event,
            ' and nothing further runs for that cell.
            If strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper + ";") > -1 Then
                strPrevCelValue = strPrevCelValue.Remove(strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper + ";"), e.Column.ColumnName.ToUpper.Length + 1)
                Exit Sub
            End If
            ' The change is flagged and announced as "table§column" before the bNonValidare test,
            ' so it is recorded even when validation is off.
            bPrinHasChanges = True
            ThrowRemoteEvent(New NTSEventArgs("GRIAGG", e.Column.Table.TableName + "§" + e.Column.ColumnName))
            If bNonValidare Then Exit Sub
            e.Row.EndEdit()

            e.Row.EndEdit()
            Dim mi As System.Reflection.MethodInfo
            Dim strRoutineName As String
            ' For column mu_importo the target is "AfterColUpdate_MOVUSAT_mu_importo". GetMethod
            ' with no binding flags finds only public methods, so a column handler must be Public
            ' or it is silently ignored.
            strRoutineName = "AfterColUpdate_MOVUSAT" + "_" + e.Column.ColumnName.ToLower
            mi = Me.GetType.GetMethod(strRoutineName)
            If Not mi Is Nothing Then
                mi.Invoke(Me, New Object() {sender, e})
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Sub

    ''' <summary>
    ''' Fills a new movement row with defaults taken from the registration data held in the class
    ''' fields.
    ''' </summary>
    Public Overridable Sub OnAddNewRowMOVUSAT(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim nuova As Integer = 0
        Dim riga As Integer = 0
        Dim dImporto As Decimal = 0
        Try
            ' The value returned by LegNuma for series "MU" is passed to AggNuma, and AggNuma's
            ' result becomes the row's mu_progr.
            nuova = oCldPrin.LegNuma(strDittaCorrente, "MU", " ", 0, True)
            nuova = oCldPrin.AggNuma(strDittaCorrente, "MU", " ", 0, nuova, True, True, "", Nothing)
            e.Row("mu_progr") = nuova
            e.Row("codditt") = strDittaCorrente
            e.Row("mu_datreg") = strDatreg
            e.Row("mu_codiva") = nUsatCodiva
            e.Row("mu_datregr") = strDatreg
            e.Row("mu_numregr") = lNumeroReg
            e.Row("mu_rigaregr") = nUsatRiga
            e.Row("mu_descr") = strUsatDescr
            e.Row("mu_quant") = 1
            e.Row("xx_ceduto") = "N"
            e.Row("mu_segno") = 1
            ' The amount proposed is what is still unassigned. For example, dUsatImporto 1000 with
            ' existing rows of 300 and 200 gives 500; with no rows, the new row gets the full
            ' 1000.
            If e.Row.Table.Rows.Count = 0 Then
                dImporto = dUsatImporto
            Else
                For riga = 0 To e.Row.Table.Rows.Count - 1
                    dImporto = dImporto + NTSCDec(e.Row.Table.Rows(riga)("mu_importo"))
                Next
                dImporto = dUsatImporto - dImporto
            End If
            e.Row("mu_importo") = dImporto
            ' FE and NE become sales ("V"), and NE also gets sign -1. FR becomes "A" and NR
            ' becomes "D". Any other code leaves mu_tipmov unset and the sign at 1.
            Select Case strUsatTipmov
                Case "FE"
                    e.Row("mu_tipmov") = "V"
                Case "NE"
                    e.Row("mu_tipmov") = "V"
                    e.Row("mu_segno") = -1
                Case "FR"
                    e.Row("mu_tipmov") = "A"
                Case "NR"
                    e.Row("mu_tipmov") = "D"
            End Select
        Catch ex As Exception
            bNonValidare = False
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Sub

    ''' <summary>
    ''' Checks only added or modified rows. The first row with mu_codusat 0 stops the check and
    ''' returns False without committing anything.
    ''' </summary>
    Public Overridable Function TestPreSalvaRigaUsat(ByRef dttUsat As DataTable) As Boolean
        Dim rwUsat As DataRow() = Nothing
        Dim idx As Integer = 0
        Try
            rwUsat = dttUsat.Select(Nothing, Nothing, DataViewRowState.Added Or DataViewRowState.ModifiedCurrent)
            For idx = 0 To rwUsat.Length - 1
                If NTSCInt(rwUsat(idx)("mu_codusat")) = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128110876966976225, "Il codice Bene usato deve essere diverso da 0")))
                    Return False
                End If
            Next
            ' Commits every pending change, including deletions, so grvUsatRipristina can no
            ' longer revert these rows. If an exception is reported rather than thrown, the
            ' function falls through and returns False.
            dttUsat.AcceptChanges()
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Function

    ''' <summary>
    ''' Reverts the nRow-th row among those matching strFilter. An out-of-range index or a bad
    ''' filter is swallowed, and the function returns False.
    ''' </summary>
    Public Overridable Function grvUsatRipristina(ByRef dttUsat As DataTable, ByVal nRow As Integer, ByVal strFilter As String) As Boolean
        Try
            dttUsat.Select(strFilter)(nRow).RejectChanges()
            Return True
        Catch ex As Exception
        End Try
    End Function

    Public Overridable Sub grvUsatCancellaRiga(ByRef dttUsat As DataTable)
        Try
            ' Accepting changes right after a delete removes the deleted row from the table for
            ' good.
            dttUsat.AcceptChanges()
            bPrinHasChanges = True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Sub

    ''' <summary>
    ''' Decides whether the used-goods form may close, by comparing its rows with the taxable amount
    ''' passed in.
    ''' </summary>
    Public Overridable Function frmUsatTestPreUnload(ByVal dTotimponib As Decimal, ByRef dttUsat As DataTable) As Boolean
        Dim i As Integer = 0
        Dim dTotImporto As Decimal = 0
        Dim evMsg As NTSEventArgs = Nothing
        Try
            ' With no rows, the user is asked for confirmation only if the expected amount is
            ' non-zero.
            If dttUsat.Rows.Count = 0 Then
                If dTotimponib <> 0 Then
                    evMsg = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 128110779171744538, "La somma degli importi dei movimenti è diverso dall'imponibile passato dal programma di prima nota. Non sarà possibile salvare la registrazione. Confermi ugualmente?"))
                    ThrowRemoteEvent(evMsg)
                    If evMsg.RetValue = "NO" Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    Return True
                End If
            Else
                ' Each row must have a non-zero goods code and a positive amount, and the first
                ' row that fails stops the check. The sum uses raw mu_importo values and ignores
                ' mu_segno.
                For i = 0 To dttUsat.Rows.Count - 1
                    dTotImporto = dTotImporto + NTSCDec(dttUsat.Rows(i)("mu_importo"))
                    If NTSCDec(dttUsat.Rows(i)("mu_codusat")) = 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128110776987057038, "Non sono ammesse righe con codice bene usato uguale a 0!")))
                        Return False
                    End If
                    If NTSCDec(dttUsat.Rows(i)("mu_importo")) <= 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128110777238150788, "Non sono ammesse righe con importo minore o uguale a 0!")))
                        Return False
                    End If
                Next
                ' For example, rows of 400 and 600 against 1000 pass without a prompt. Against
                ' 1200, the user is asked, and answering "NO" keeps the form open.
                If dTotImporto <> dTotimponib Then
                    evMsg = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 128110778779713288, "La somma degli importi dei movimenti è diverso dall'imponibile passato dal programma di prima nota. Non sarà possibile salvare la registrazione. Confermi ugualmente?"))
                    ThrowRemoteEvent(evMsg)
                    If evMsg.RetValue = "NO" Then
                        Return False
                    End If
                End If
                Return True
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Function

    ''' <summary>
    ''' Prepares a PROFESS table for editing and remembers whether the document is an invoice.
    ''' </summary>
    Public Overridable Function SetDataTablePROFESS(ByVal strDitta As String, ByVal bIsFattura As Boolean, ByRef dttProf As DataTable) As Boolean
        Dim dttCausCont As New DataTable
        Dim idx As Integer = 0
        Try
            bProfessIsFattura = bIsFattura
            SetDefaultValuePROFESS(dttProf)
            ' Amounts are recalculated before the handlers are attached, so these writes do not
            ' trigger column validation.
            For idx = 0 To dttProf.Rows.Count - 1
                frmPrftCalcolaImporti(dttProf.Rows(idx))
            Next

            AddHandler dttProf.ColumnChanging, AddressOf BeforeColUpdate_PROFESS
            AddHandler dttProf.ColumnChanged, AddressOf AfterColUpdate_PROFESS

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Function


    Public Overridable Sub SetDefaultValuePROFESS(ByRef dttIn As DataTable)

        Try

            ' New PROFESS rows default to the current company code.
            dttIn.Columns("codditt").DefaultValue = strDittaCorrente

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Sub

    ''' <summary>
    ''' Generic validation before a PROFESS cell changes, dispatching afterwards to column-specific
    ''' methods such as BeforeColUpdate_PROFESS_rx_ritenut.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_PROFESS(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim strMessaggio As String = ""

        Try
            If bNonValidare Then Exit Sub
            ' An unchanged value replaces strPrevCelValue with that column's marker, so the
            ' matching after-update handler skips the cell.
            If ValoriUguali(e.ProposedValue.ToString, e.Row(e.Column.ColumnName).ToString) Then
                strPrevCelValue = e.Column.ColumnName.ToUpper + ";"
                Exit Sub
            End If
            ' A failed cell check is raised as NTSException, which the Catch below then passes to
            ' GestError.
            If Not CheckCellaShort(e, strMessaggio) Then
                Throw New NTSException(strMessaggio)
            End If

            Dim mi As System.Reflection.MethodInfo
            Dim strRoutineName As String
            strRoutineName = "BeforeColUpdate_PROFESS" + "_" + e.Column.ColumnName.ToLower
            mi = Me.GetType.GetMethod(strRoutineName)
            If Not mi Is Nothing Then
                mi.Invoke(Me, New Object() {sender, e})
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Sub

    Public Overridable Sub BeforeColUpdate_PROFESS_rx_7annoc(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            ' A year outside 1900–2099 is reported and replaced with the current year; for
            ' example, 1850 becomes the current year.
            If NTSCInt(e.ProposedValue) < 1900 Or NTSCInt(e.ProposedValue) > 2099 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128141188043586328, "L'anno deve essere compreso tra 1900 e 2099!")))
                e.ProposedValue = DateTime.Now.Year
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Sub

    Public Overridable Sub BeforeColUpdate_PROFESS_rx_ritenut(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Try
            ' A withholding larger than the document total is reported and replaced with
            ' xx_imponrit × rx_perrite / 100, rounded to the decimals given by TrovaNdec(0). For
            ' example, 1000 × 20 / 100 = 200.
            If NTSCDec(e.ProposedValue) > NTSCDec(e.Row("rx_totdoc")) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128127446447729291, "L'importo della ritenuta non può essere superiore al Totale documento!")))
                e.ProposedValue = ArrDbl(NTSCDec(e.Row("xx_imponrit")) * NTSCDec(e.Row("rx_perrite")) / 100, oCldPrin.TrovaNdec(0))
            End If
            ' The net amount is recomputed from the proposed value. With a total of 1220 and a
            ' withholding of 200, it becomes 1020.
            e.Row("rx_netto") = ArrDbl(NTSCDec(e.Row("rx_totdoc")) - NTSCDec(e.ProposedValue), oCldPrin.TrovaNdec(0))

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Sub

    Public Overridable Sub BeforeColUpdate_PROFESS_rx_nonsogg(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Try

            ' Advanced expenses cannot exceed the document total minus VAT; any excess is reset to
            ' 0.
            If NTSCDec(e.ProposedValue) > NTSCDec(e.Row("rx_totdoc")) - NTSCDec(e.Row("rx_iva")) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128127449896116843, "L'importo delle spese anticipate non può essere superiore al Totale documento - l'IVA!")))
                e.ProposedValue = 0
            End If
            ' The fee is what remains after VAT and expenses. For example, 1220 − 220 − 100 = 900.
            e.Row("rx_compens") = ArrDbl(NTSCDec(e.Row("rx_totdoc")) - NTSCDec(e.Row("rx_iva")) - NTSCDec(e.ProposedValue), oCldPrin.TrovaNdec(0))
            frmPrftCalcolaImporti(e.Row)

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Sub

    Public Overridable Sub BeforeColUpdate_PROFESS_rx_codrtac(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

        Dim dttTabrtac As New DataTable
        Try
            ' Code "0" means no withholding type: description and both percentages are cleared,
            ' and the amounts are worked out again.
            If e.ProposedValue.ToString = "0" Then
                e.Row("xx_codrtac") = ""
                e.Row("rx_percomp") = 0
                e.Row("rx_perrite") = 0
                frmPrftCalcolaImporti(e.Row)
                Exit Sub
            Else
                ' Looks up the proposed code in TABRTAC for the current company and fills
                ' dttTabrtac with any match.
                oCldPrin.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "TABRTAC", "N", String.Empty, dttTabrtac, "", "", "")
                ' An unknown code is reported and reset to 0, and its description and both
                ' percentages are cleared, the same as for code "0".
                If dttTabrtac.Rows.Count = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759032748446000, "Tipo assogettamento '|" + e.ProposedValue.ToString + "|' inesistente.")))
                    e.ProposedValue = 0
                    e.Row("xx_codrtac") = ""
                    e.Row("rx_percomp") = 0
                    e.Row("rx_perrite") = 0
                Else
                    ' A valid code copies its description and its fee and withholding percentages
                    ' onto the row.
                    e.Row("xx_codrtac") = NTSCStr(dttTabrtac.Rows(0)("tb_desrtac"))
                    e.Row("rx_percomp") = NTSCDec(dttTabrtac.Rows(0)("tb_percomp"))
                    e.Row("rx_perrite") = NTSCDec(dttTabrtac.Rows(0)("tb_perrite"))
                End If
            End If
            dttTabrtac.Clear()
            ' Amounts are recalculated after both a failed and a successful lookup, so they always
            ' reflect the current percentages.
            frmPrftCalcolaImporti(e.Row)

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Sub

    Public Overridable Sub BeforeColUpdate_PROFESS_rxp_desconcb(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            ' An empty description is stored as a single space instead.
            If e.ProposedValue.ToString = "" Then
                e.ProposedValue = " "
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Sub

    Public Overridable Sub BeforeColUpdate_PROFESS_rxp_impcterzi(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try

            ' The third-party amount cannot exceed the amount collected. When it does, it is
            ' reported and replaced with xx_imponrit.
            If NTSCDec(e.Row("rxp_totincpag")) < NTSCDec((e.ProposedValue)) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128127443080670812, "L'importo da riportare nella colonna c/o terzi non può essere superiore all'importo incassato!")))
                e.ProposedValue = NTSCDec(e.Row("xx_imponrit"))
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Sub


End Class
