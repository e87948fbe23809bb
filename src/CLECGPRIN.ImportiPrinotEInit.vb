' Column-change handlers for PRINOT rows keep base-currency amounts (pn_dare, pn_avere,
' xx_importoda) in step with foreign-currency amounts (pn_dareval, pn_avereval, xx_impvalda)
' through the exchange rate pn_cambio. They also keep the side flag pn_darave, "D" or "A", in step
' with these amounts. Conversions go through oCldPrin.ConvImpValuta using the shared fields
' strDittaCorrente, strDatreg and the row's pn_codvalu, so Init must have assigned oCldPrin before
' any handler runs. Handlers write other columns of the same row, so one edit can fan out to
' several. Each handler either rethrows errors as NTSException or raises them as a remote event.
Imports SytaVan.CLN__STD
Imports SytaVan.CLN_SQLSTRING
Imports SytaVan.NTSCore
Imports System.Data.SqlClient

Partial Public Class CLECGPRIN
    Inherits CLE__BASN



    ''' <summary>
    ''' A nonzero credit moves the row to the credit side: both debit amounts are zeroed and
    ''' pn_darave becomes "A". For example, entering 100 when pn_dare is 50 leaves pn_dare 0,
    ''' pn_dareval 0 and pn_darave "A". A zero value changes nothing.
    ''' </summary>
    Public Overridable Sub AfterColUpdate_PRINOT_pn_avere(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            If NTSCDec(e.ProposedValue) <> 0 Then
                If NTSCDec(e.Row.Item("pn_dareval")) <> 0 Then e.Row.Item("pn_dareval") = 0
                If NTSCDec(e.Row.Item("pn_dare")) <> 0 Then e.Row.Item("pn_dare") = 0
                If e.Row.Item("pn_darave").ToString <> "A" Then e.Row.Item("pn_darave") = "A"
            End If
        Catch ex As Exception
            ' GestErrorCallThrow chooses between rethrowing the formatted error to the caller and
            ' reporting it as a remote event with an empty name, which lets execution continue.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
            End If
        End Try
    End Sub
    ''' <summary>
    ''' A zero proposed amount or a zero rate leaves pn_dare untouched, so a stale base amount can
    ''' remain beside the new foreign amount.
    ''' </summary>
    Public Overridable Sub AfterColUpdate_PRINOT_pn_dareval(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            If NTSCDec(e.ProposedValue) <> 0 Then
                'Converto Dare in valuta base se il cambio e' diverso da 0
                If NTSCDec(e.Row.Item("pn_cambio")) <> 0 Then
                    e.Row.Item("pn_dare") = oCldPrin.ConvImpValuta(strDittaCorrente, False, NTSCDec(e.ProposedValue), NTSCInt(e.Row.Item("pn_codvalu")), NTSCDate(strDatreg), NTSCDec(e.Row.Item("pn_cambio")))
                End If
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Mirror of the debit handler for the credit side. pn_avere is overwritten only when both the
    ''' proposed amount and pn_cambio are nonzero.
    ''' </summary>
    Public Overridable Sub AfterColUpdate_PRINOT_pn_avereval(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            If NTSCDec(e.ProposedValue) <> 0 Then
                'Converto Avere in valuta base se il cambio e' diverso da 0
                If NTSCDec(e.Row.Item("pn_cambio")) <> 0 Then
                    e.Row.Item("pn_avere") = oCldPrin.ConvImpValuta(strDittaCorrente, False, NTSCDec(e.ProposedValue), NTSCInt(e.Row.Item("pn_codvalu")), NTSCDate(strDatreg), NTSCDec(e.Row.Item("pn_cambio")))
                End If
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Switching side copies the xx_ totals into that side's columns. Each copy happens only when
    ''' the total is nonzero and differs from the current value. The opposite side's columns are not
    ''' cleared here. Any flag other than "A", including empty, counts as debit.
    ''' </summary>
    Public Overridable Sub AfterColUpdate_PRINOT_pn_darave(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            If e.ProposedValue.ToString = "A" Then
                If NTSCDec(e.Row.Item("pn_avereval")) <> NTSCDec(e.Row.Item("xx_impvalda")) And NTSCDec(e.Row.Item("xx_impvalda")) <> 0 Then
                    e.Row.Item("pn_avereval") = e.Row.Item("xx_impvalda")
                End If
                If NTSCDec(e.Row.Item("pn_avere")) <> NTSCDec(e.Row.Item("xx_importoda")) And NTSCDec(e.Row.Item("xx_importoda")) <> 0 Then
                    e.Row.Item("pn_avere") = e.Row.Item("xx_importoda")
                End If
            Else
                If NTSCDec(e.Row.Item("pn_dareval")) <> NTSCDec(e.Row.Item("xx_impvalda")) And NTSCDec(e.Row.Item("xx_impvalda")) <> 0 Then
                    e.Row.Item("pn_dareval") = e.Row.Item("xx_impvalda")
                End If
                If NTSCDec(e.Row.Item("pn_dare")) <> NTSCDec(e.Row.Item("xx_importoda")) And NTSCDec(e.Row.Item("xx_importoda")) <> 0 Then
                    e.Row.Item("pn_dare") = e.Row.Item("xx_importoda")
                End If
            End If

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Routes the base total to pn_dare only when the flag is exactly "D", otherwise to pn_avere.
    ''' Unlike the side switch, a zero value is copied too.
    ''' </summary>
    Public Overridable Sub AfterColUpdate_PRINOT_xx_importoda(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            If e.Row.Item("pn_darave").ToString = "D" Then
                If NTSCDec(e.Row.Item("pn_dare")) <> NTSCDec(e.ProposedValue) Then
                    e.Row.Item("pn_dare") = e.ProposedValue
                End If
            Else
                If NTSCDec(e.Row.Item("pn_avere")) <> NTSCDec(e.ProposedValue) Then
                    e.Row.Item("pn_avere") = e.ProposedValue
                End If
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
            End If
        End Try
    End Sub
    ''' <summary>
    ''' The conversion runs first, so xx_importoda is refreshed before the foreign amount is routed.
    ''' With a zero rate the base total keeps its old value.
    ''' </summary>
    Public Overridable Sub AfterColUpdate_PRINOT_xx_impvalda(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            'Converto importo originale x prima nota
            If NTSCDec(e.Row.Item("pn_cambio")) <> 0 Then
                e.Row.Item("xx_importoda") = oCldPrin.ConvImpValuta(strDittaCorrente, False, NTSCDec(e.ProposedValue), NTSCInt(e.Row.Item("pn_codvalu")), NTSCDate(strDatreg), NTSCDec(e.Row.Item("pn_cambio")))
            End If

            ' The foreign total goes to pn_dareval for "D", otherwise to pn_avereval. The write is
            ' skipped when the value is unchanged, which avoids a redundant column change.
            If e.Row.Item("pn_darave").ToString = "D" Then
                If NTSCDec(e.Row.Item("pn_dareval")) <> NTSCDec(e.ProposedValue) Then
                    e.Row.Item("pn_dareval") = e.ProposedValue
                End If
            Else
                If NTSCDec(e.Row.Item("pn_avereval")) <> NTSCDec(e.ProposedValue) Then
                    e.Row.Item("pn_avereval") = e.ProposedValue
                End If
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Recomputes both base amounts from the foreign amounts at the proposed rate, then may offer
    ''' to store the rate.
    ''' </summary>
    Public Overridable Sub AfterColUpdate_PRINOT_pn_cambio(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim dTmp As Decimal = 0
        Dim evntArgs As NTSEventArgs
        Try
            'Valorizzo DARE/AVERE Valuta di BASE in funzione del VALORE in VALUTA
            If NTSCDec(e.Row.Item("pn_dareval")) <> 0 Then
                ' Uses e.ProposedValue rather than the row's pn_cambio so the conversion reflects
                ' the rate being entered.
                dTmp = oCldPrin.ConvImpValuta(strDittaCorrente, False, NTSCDec(e.Row.Item("pn_dareval")), NTSCInt(e.Row.Item("pn_codvalu")), NTSCDate(strDatreg), NTSCDec(e.ProposedValue))

                If NTSCDec(e.Row.Item("pn_dare")) <> dTmp Then
                    e.Row.Item("pn_dare") = dTmp
                End If
                ' When both foreign amounts are nonzero, both blocks run and the credit block runs
                ' last, so pn_darave ends as "A".
                If e.Row.Item("pn_darave").ToString <> "D" Then e.Row.Item("pn_darave") = "D"
            End If

            'Valorizzo AVERE Valuta di BASE in funzione dell'Importo in VALUTA
            If NTSCDec(e.Row.Item("pn_avereval")) <> 0 Then
                ' dTmp is reused, and here it holds the credit conversion.
                dTmp = oCldPrin.ConvImpValuta(strDittaCorrente, False, NTSCDec(e.Row.Item("pn_avereval")), NTSCInt(e.Row.Item("pn_codvalu")), NTSCDate(strDatreg), NTSCDec(e.ProposedValue))

                If NTSCDec(e.Row.Item("pn_avere")) <> dTmp Then
                    e.Row.Item("pn_avere") = dTmp
                End If
                If e.Row.Item("pn_darave").ToString <> "A" Then e.Row.Item("pn_darave") = "A"
            End If

            ' The prompt appears only for a nonzero rate that differs from dCambio or for a
            ' currency other than nValuta. It is suppressed while bInInsertScadenze is set.
            If NTSCDec(e.ProposedValue) <> 0 Then
                If NTSCDec(e.ProposedValue) <> dCambio Or NTSCInt(e.Row.Item("pn_codvalu")) <> nValuta Then
                    If Not bInInsertScadenze Then
                        ' The text passes through oApp.Tr for translation. The currency code is
                        ' embedded between the | markers.
                        evntArgs = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 129090612874990234, "Inserire il cambio indicato nella tabella dei CAMBI per la valuta '|" & NTSCInt(e.Row.Item("pn_codvalu")).ToString & "|'"))
                        ThrowRemoteEvent(evntArgs)
                        ' Only the answer "YES" writes the rate. The rate is stored under the
                        ' document date when strDatdoc is non-empty, and otherwise under the
                        ' registration date.
                        If evntArgs.RetValue = "YES" Then
                            oCldPrin.AggiornaCambio(NTSCInt(e.Row.Item("pn_codvalu")), IIf(strDatdoc <> "", strDatdoc, strDatreg).ToString, NTSCDec(e.ProposedValue), True)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
            End If
        End Try
    End Sub


    ''' <summary>
    ''' When xx_accperi is "D", the end date follows the start date, so both hold the same value.
    ''' For any other xx_accperi value, pn_datfin is left as entered.
    ''' </summary>
    Public Overridable Sub AfterColUpdate_PRINOT_pn_datini(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            If NTSCStr(e.Row.Item("xx_accperi")) = "D" Then
                e.Row.Item("pn_datfin") = e.ProposedValue
            End If

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Read-only accessors over the _P backing fields. They expose the values without allowing
    ''' callers to change them.
    ''' </summary>
    Public ReadOnly Property Moduli() As Integer
        Get
            Return Moduli_P
        End Get
    End Property
    Public ReadOnly Property ModuliExt() As Integer
        Get
            Return ModuliExt_P
        End Get
    End Property
    Public ReadOnly Property ModuliSup() As Integer
        Get
            Return ModuliSup_P
        End Get
    End Property
    Public ReadOnly Property ModuliSupExt() As Integer
        Get
            Return ModuliSupExt_P
        End Get
    End Property
    Public ReadOnly Property ModuliPtn() As Integer
        Get
            Return ModuliPtn_P
        End Get
    End Property
    Public ReadOnly Property ModuliPtnExt() As Integer
        Get
            Return ModuliPtnExt_P
        End Get
    End Property
    ''' <summary>
    ''' Fixed value returned directly, with no backing field.
    ''' </summary>
    Public ReadOnly Property MAXARRAYITEM() As Integer
        Get
            Return 199
        End Get
    End Property


    ''' <summary>
    ''' strNomeDal is replaced only when it still holds "BD__BASE", so a name set earlier is kept.
    ''' The replacement happens before MyBase.Init, which runs with that state.
    ''' </summary>
    Public Overrides Function Init(ByRef App As CLE__APP, ByRef oScriptEngine As INT__SCRIPT, ByRef oCleLbmenu As Object, ByVal strTabella As String, ByVal bRemoting As Boolean, ByVal strRemoteServer As String, ByVal strRemotePort As String) As Boolean
        SetDbVersionNeeded(21, 9)
        If strNomeDal = "BD__BASE" Then strNomeDal = "BDCGPRIN"
        MyBase.Init(App, oScriptEngine, oCleLbmenu, strTabella, bRemoting, strRemoteServer, strRemotePort)
        ' CType throws if ocldBase is not a CLDCGPRIN. oCldPrin is usable only after this line, so
        ' every conversion in the handlers depends on Init completing.
        oCldPrin = CType(ocldBase, CLDCGPRIN)
        oCldPrin.Init(oApp)
        Return True
    End Function

End Class
