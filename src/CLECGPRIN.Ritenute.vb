' Recalculates the amounts on a row of the ritenut table whenever one of its fields changes, and
' validates and looks up such rows. Each AfterColUpdate_RITENUT handler passes
' RitenuteCalcolaTotali a step number for the field it watches. Only the amounts that come after
' that step are recomputed, so a value the user typed further down the chain is kept. Errors
' everywhere follow one pattern: GestErrorCallThrow decides whether the wrapped error is thrown or
' sent to the caller as a remote event.
Imports System.Data.SqlClient
Imports SytaVan.CLN__STD

Partial Public Class CLECGPRIN
    Inherits CLE__BASN

    ''' <summary>
    ''' Step 8 keeps rt_7quopro, xx_nettoimp and rt_ritenut as they are, then recomputes the two
    ''' rt_pr withholding amounts and rt_totdoc.
    ''' </summary>
    Public Overridable Sub AfterColUpdate_RITENUT_rt_prpercomp(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            RitenuteCalcolaTotali(e.Row, 8)

        Catch ex As Exception
            ' When GestErrorCallThrow is false, the error only becomes an event, and execution
            ' carries on after the Try block.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The rate change is handled here rather than in RitenuteCalcolaTotali. This writes a rounded
    ''' rt_nonsoggiva, and the call with step 4 then keeps it.
    ''' </summary>
    Public Overridable Sub AfterColUpdate_RITENUT_rt_7alicom(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            With e.Row
                ' The amount is treated as inclusive of the rate, so the result is its share of
                ' the gross. For example, 1040 with a rate of 4 gives 1040*4/104 = 40. A rate of
                ' -100 divides by zero and ends in the Catch block.
                .Item("rt_nonsoggiva") = ArrDbl(((NTSCDec(.Item("rt_7totfat")) - NTSCDec(.Item("rt_iva")) - NTSCDec(.Item("rt_nonsogg"))) * NTSCDec(.Item("rt_7alicom"))) / (100 + NTSCDec(.Item("rt_7alicom"))), oCldPrin.TrovaNdec(0))
            End With
            RitenuteCalcolaTotali(e.Row, 4)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Step 9 leaves rt_ritenut untouched and recomputes both rt_pr withholding amounts and the
    ''' total.
    ''' </summary>
    Public Overridable Sub AfterColUpdate_RITENUT_rt_prperritedit(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            RitenuteCalcolaTotali(e.Row, 9)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    Public Overridable Sub AfterColUpdate_RITENUT_rt_prperriteper(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            RitenuteCalcolaTotali(e.Row, 10)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Steps 1 and 2 also recompute rt_nonsoggiva, because both rt_iva and rt_nonsogg are
    ''' subtracted in its formula.
    ''' </summary>
    Public Overridable Sub AfterColUpdate_RITENUT_rt_iva(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            RitenuteCalcolaTotali(e.Row, 1)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    Public Overridable Sub AfterColUpdate_RITENUT_rt_nonsogg(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            RitenuteCalcolaTotali(e.Row, 2)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    Public Overridable Sub AfterColUpdate_RITENUT_rt_nonsoggiva(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            RitenuteCalcolaTotali(e.Row, 4)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    Public Overridable Sub AfterColUpdate_RITENUT_rt_compens(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            RitenuteCalcolaTotali(e.Row, 5)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    Public Overridable Sub AfterColUpdate_RITENUT_rt_7quopro(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            RitenuteCalcolaTotali(e.Row, 6)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' A rt_ritenut entered by hand is kept, because step 8 skips its recomputation.
    ''' </summary>
    Public Overridable Sub AfterColUpdate_RITENUT_rt_ritenut(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            RitenuteCalcolaTotali(e.Row, 8)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' rt_altriprev only affects rt_totdoc, yet step 9 also recomputes both rt_pr amounts from the
    ''' current rt_compens.
    ''' </summary>
    Public Overridable Sub AfterColUpdate_RITENUT_rt_altriprev(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            RitenuteCalcolaTotali(e.Row, 9)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Step 10 keeps the rt_prritenutdit that was typed, but still recomputes rt_prritenutper.
    ''' </summary>
    Public Overridable Sub AfterColUpdate_RITENUT_rt_prritenutdit(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            RitenuteCalcolaTotali(e.Row, 10)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Step 11 skips every intermediate calculation, so only rt_totdoc is refreshed.
    ''' </summary>
    Public Overridable Sub AfterColUpdate_RITENUT_rt_prritenutper(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            RitenuteCalcolaTotali(e.Row, 11)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    Public Overridable Sub AfterColUpdate_RITENUT_rtp_datpag(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            ' Both due dates get the same value: the date FineMese returns for the payment date,
            ' plus 16 days.
            e.Row.Item("rtp_datscad") = NTSCDate(FineMese(e.Row.Item("rtp_datpag").ToString)).AddDays(16)
            e.Row.Item("rtp_prdatscad") = NTSCDate(FineMese(e.Row.Item("rtp_datpag").ToString)).AddDays(16)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns False, and leaves the row's changes pending, when a required field is missing. A
    ''' handled error also ends in False, which is the function's default return value.
    ''' </summary>
    Public Overridable Function frmPeftTestPreUnload(ByRef dtrIn As System.Data.DataRow) As Boolean
        Dim aMsg As NTSEventArgs = Nothing

        Try
            ' The two mandatory checks apply only when bRitenutIsFattura is set. Otherwise the row
            ' is accepted without checks.
            If bRitenutIsFattura Then
                If NTSCInt(dtrIn("rt_codtpco")) = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128160950197820318, "La causale è un campo obbligatorio. Impostarla prima di salvare")))
                    Return False
                End If
                If dtrIn("rt_7cdtri").ToString.Trim = "" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128160949505745284, "Il Codice tributo è un campo obbligatorio. Impostarlo prima di salvare")))
                    Return False
                End If
            Else

            End If
            ' AcceptChanges commits the row's current values and marks it Unchanged, so these
            ' edits no longer count as pending changes.
            dtrIn.AcceptChanges()
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    Public Overridable Function RitenuteGetMgsboxPagamentiAssociati(ByVal lProgr As Integer) As String
        Try
            ' Delegates to oCldPrin for the current company. On a handled error the caller gets an
            ' empty string.
            Return oCldPrin.RitenuteGetMgsboxPagamentiAssociati(strDittaCorrente, lProgr)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
                Return ""
            End If
        End Try
    End Function

    ''' <summary>
    ''' The shared dataset is tried first, so a row that is loaded or being edited is returned with
    ''' its current values. Only when no row matches is oCldPrin asked.
    ''' </summary>
    Public Overridable Function RitenuteLegRitenutaRkAll(ByVal nRtProgr As Integer, ByRef dttOut As DataTable) As Boolean
        Dim drArr() As DataRow = Nothing

        Try
            ' rt_progr is an Integer, so the filter is a plain numeric comparison with no quoting.
            ' If several rows matched, only the first would be used.
            drArr = dsShared.Tables("ritenut").Select("rt_progr = " & nRtProgr.ToString)
            If drArr.Length > 0 Then
                ' Clone copies only the table's structure. ImportRow then adds a copy of the
                ' matched row, so changing dttOut does not touch dsShared.
                dttOut = dsShared.Tables("ritenut").Clone
                dttOut.ImportRow(drArr(0))
                Return True
            End If
            Return oCldPrin.RitenuteLegRitenutaRkAll(strDittaCorrente, nRtProgr, dttOut)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' The steps form a chain: 1–4 are entry amounts, 5 is the fee, 6 is the rt_7quopro value and
    ''' 8–11 are withholdings. Here is a run with step 1, ignoring rounding: rt_7totfat 1000, no VAT
    ''' or rate, rt_percomp 25 and rt_perrite 20. rt_7quopro is 750 and rt_compens is 1000, so
    ''' xx_nettoimp is 250 and rt_ritenut is 50. With rt_prpercomp 40 and rt_prperriteper 10,
    ''' rt_prritenutper is 40, so rt_totdoc is 910.
    ''' </summary>
    Public Overridable Function RitenuteCalcolaTotali(ByRef dtrRitenut As DataRow, ByVal nFieldLostFocus As Integer) As Boolean
        Dim dRedditoCalc As Decimal = 0
        Dim aMsg As NTSEventArgs = Nothing

        Try
            With dtrRitenut
                If nFieldLostFocus <= 4 Then
                    If nFieldLostFocus <> 4 Then
                        ' At step 4 rt_nonsoggiva is taken as stored. For the other early steps it
                        ' is recomputed here without rounding, unlike in the rate handler.
                        .Item("rt_nonsoggiva") = ((NTSCDec(.Item("rt_7totfat")) - NTSCDec(.Item("rt_iva")) - NTSCDec(.Item("rt_nonsogg"))) * NTSCDec(.Item("rt_7alicom"))) / (100 + NTSCDec(.Item("rt_7alicom")))
                    End If
                    ' rt_percomp is the percentage removed from the base. The remainder is written
                    ' to rt_7quopro.
                    dRedditoCalc = ((NTSCDec(.Item("rt_7totfat")) - NTSCDec(.Item("rt_iva")) - NTSCDec(.Item("rt_nonsogg")) - NTSCDec(.Item("rt_nonsoggiva"))) * (100 - NTSCDec(.Item("rt_percomp")))) / 100

                    ' Rounding a value to two decimals leaves a difference of at most 0.005. It
                    ' reaches 0.005 only when the value sits exactly halfway and Math.Round's
                    ' default to-even rule rounds it down. For example, 10.005 rounds to 10.00, so
                    ' the else branch passes 9.995 to ArrDbl.
                    If Math.Abs(dRedditoCalc) - Math.Round(Math.Abs(dRedditoCalc), 2) < 0.005 Then
                        .Item("rt_7quopro") = ArrDbl(dRedditoCalc, oCldPrin.TrovaNdec(0))
                    Else
                        .Item("rt_7quopro") = ArrDbl(NTSCDec(dRedditoCalc - 0.01), oCldPrin.TrovaNdec(0))
                    End If
                    dRedditoCalc = 0

                    ' rt_compens is the same base as above, before rt_percomp is applied.
                    .Item("rt_compens") = ArrDbl(NTSCDec(.Item("rt_7totfat")) - NTSCDec(.Item("rt_iva")) - NTSCDec(.Item("rt_nonsogg")) - NTSCDec(.Item("rt_nonsoggiva")), oCldPrin.TrovaNdec(0))
                End If

                ' A negative fee triggers a yes/no question. The message names a 770 return.
                If NTSCDec(.Item("rt_compens")) < 0 Then
                    aMsg = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 128160304722566108, "Attenzione il compenso è negativo. Fatture con compensi negativi e note di accredito relative a compensi non andrebbero registrate con questa procedura (non vanno nel 770). Vuoi comunque proseguire?"))
                    ThrowRemoteEvent(aMsg)
                    ' Answering NO sets the fee to zero and returns at once, so xx_nettoimp, the
                    ' withholdings and rt_totdoc are not recomputed.
                    If aMsg.RetValue = "NO" Then
                        .Item("rt_compens") = 0
                        Return True
                    End If
                End If

                ' xx_nettoimp is stored without rounding. At step 6 it uses the rt_7quopro that
                ' was just typed.
                If nFieldLostFocus < 7 Then
                    .Item("xx_nettoimp") = NTSCDec(.Item("rt_compens")) - NTSCDec(.Item("rt_7quopro"))
                End If

                If nFieldLostFocus < 8 Then
                    .Item("rt_ritenut") = ArrDbl(NTSCDec(.Item("xx_nettoimp")) * NTSCDec(.Item("rt_perrite")) / 100, oCldPrin.TrovaNdec(0))
                End If

                ' The rt_pr base is rt_prpercomp percent of rt_compens. It is rounded before each
                ' withholding rate is applied, and computed again for the second amount.
                If nFieldLostFocus < 10 Then
                    dRedditoCalc = ArrDbl(NTSCDec(.Item("rt_prpercomp")) * NTSCDec(.Item("rt_compens")) / 100, oCldPrin.TrovaNdec(0))
                    .Item("rt_prritenutdit") = ArrDbl(dRedditoCalc * NTSCDec(.Item("rt_prperritedit")) / 100, oCldPrin.TrovaNdec(0))
                End If

                If nFieldLostFocus < 11 Then
                    dRedditoCalc = ArrDbl(NTSCDec(.Item("rt_prpercomp")) * NTSCDec(.Item("rt_compens")) / 100, oCldPrin.TrovaNdec(0))
                    .Item("rt_prritenutper") = ArrDbl(dRedditoCalc * NTSCDec(.Item("rt_prperriteper")) / 100, oCldPrin.TrovaNdec(0))
                End If

                ' rt_totdoc is always recomputed. It subtracts rt_ritenut, rt_prritenutper and
                ' rt_altriprev, but not rt_prritenutdit.
                .Item("rt_totdoc") = ArrDbl(NTSCDec(.Item("rt_compens")) + NTSCDec(.Item("rt_nonsogg")) - NTSCDec(.Item("rt_altriprev")) + NTSCDec(.Item("rt_iva")) - NTSCDec(.Item("rt_ritenut")) - NTSCDec(.Item("rt_prritenutper")) + NTSCDec(.Item("rt_nonsoggiva")), oCldPrin.TrovaNdec(0))
            End With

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
    ''' Applies the default values before the change handlers are attached.
    ''' </summary>
    Public Overridable Function SetDataTableCESPITI(ByVal strDitta As String, ByRef dttIn As DataTable) As Boolean

        Try

            SetDefaultValueCESPITI(dttIn)
            ' Removing the handlers before adding them keeps each one attached once, even if this
            ' is called again for the same table. RemoveHandler on a handler that is not attached
            ' does nothing.
            RemoveHandler dttIn.ColumnChanging, AddressOf BeforeColUpdate_CESPITI
            RemoveHandler dttIn.ColumnChanged, AddressOf AfterColUpdate_CESPITI
            AddHandler dttIn.ColumnChanging, AddressOf BeforeColUpdate_CESPITI
            AddHandler dttIn.ColumnChanged, AddressOf AfterColUpdate_CESPITI
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
End Class
