' Computes the totals shown for a journal entry: it translates one-letter account-type codes into
' localized labels and sums the debit and credit amounts from the shared PRINOT and MOVIVA tables
' into caller-supplied ByRef totals. TotDarave reads class state (bRegistrazIva, strSegnoContoCf,
' dTotDoc, dTotdocval, nRegiva2, bAutoDoubleIva, dttTabcauc) that must already be set before it is
' called. Both routines report errors the same way: they either throw an NTSException or raise a
' remote event and return a fallback value.
Option Strict Off
Option Explicit On

Imports System
Imports SytaVan.CLN__STD

Partial Public Class CLECGPRIN
    Inherits CLE__BASN

    'TOTALI DAL DATASET

    Public Overridable Function TraduciTipoConto(strTipo As String) As String
        ' Each known code maps to a label through oApp.Tr, keyed by a numeric identifier with an
        ' Italian default text. Unknown codes fall through to a single space, which is also the
        ' value returned after a non-throwing error.
        Try
            Select Case strTipo
                Case "C"
                    TraduciTipoConto = oApp.Tr(Me, 130365881548815411, "Clienti")
                Case "F"
                    TraduciTipoConto = oApp.Tr(Me, 130365881635377357, "Fornitori")
                Case "S"
                    TraduciTipoConto = oApp.Tr(Me, 130365881727876765, "Sottoconti")
                Case "P"
                    TraduciTipoConto = oApp.Tr(Me, 130365881805688767, "Patrimoniali")
                Case "E"
                    TraduciTipoConto = oApp.Tr(Me, 130365881878344552, "Economici")
                Case "O"
                    TraduciTipoConto = oApp.Tr(Me, 130365881962094016, "D'ordine")
                Case "Z"
                    TraduciTipoConto = oApp.Tr(Me, 130365882048030966, "Riepilogo")
                Case "R"
                    TraduciTipoConto = oApp.Tr(Me, 130365882139436631, "Ricavi")
                Case "K"
                    TraduciTipoConto = oApp.Tr(Me, 130365882234123525, "Costi")
                Case "R"
                    TraduciTipoConto = oApp.Tr(Me, 130365882327872925, "Ricavi")
                Case "A"
                    TraduciTipoConto = oApp.Tr(Me, 130365882422091072, "Attività")
                Case "Q"
                    TraduciTipoConto = oApp.Tr(Me, 130365882512715492, "Passività")
                Case Else
                    TraduciTipoConto = " "
            End Select
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
                Return " "
            End If
        End Try
    End Function

    ''' <summary>
    ''' The three dForm* totals are always reset to zero here, but dDare, dAvere, dImponib and
    ''' dImposta keep whatever the caller passes in. Any PRINOT and VAT amounts are added to them.
    ''' The exception is a VAT registration, where one side is first overwritten with the document
    ''' total.
    ''' </summary>
    Public Overridable Sub TotDarave(ByRef dFormTotdareval As Decimal, ByRef dFormTotavereval As Decimal, ByRef dFormImpostaVal As Decimal, ByRef dDare As Decimal, ByRef dAvere As Decimal, ByRef dImponib As Decimal, ByRef dImposta As Decimal, bTestConto As Boolean)
        Dim i As Integer = Nothing
        Dim mydatarow() As DataRow = Nothing

        Try
            dFormTotdareval = System.Decimal.Zero
            dFormTotavereval = System.Decimal.Zero
            dFormImpostaVal = System.Decimal.Zero
            ' The customer or supplier account side is taken from strSegnoContoCf. "D" puts the
            ' document total on the debit side, and any other value puts it on the credit side.
            If bRegistrazIva Then
                If strSegnoContoCf = "D" Then
                    dDare = dTotDoc
                    dFormTotdareval = dTotdocval
                Else
                    dAvere = dTotDoc
                    dFormTotavereval = dTotdocval
                End If
            End If
            ' When bTestConto is True, rows with account 0 are excluded. Rows with pn_riga of 0 or
            ' less are always excluded.
            If bTestConto = True Then
                mydatarow = dsShared.Tables("PRINOT").Select("pn_riga > 0 AND pn_conto <> 0", Nothing, DataViewRowState.CurrentRows)
            Else
                mydatarow = dsShared.Tables("PRINOT").Select("pn_riga > 0", Nothing, DataViewRowState.CurrentRows)
            End If
            For i = 0 To mydatarow.Length - 1
                dDare = dDare + NTSCDec(mydatarow(i)("pn_dare"))
                dAvere = dAvere + NTSCDec(mydatarow(i)("pn_avere"))
                dFormTotdareval = dFormTotdareval + NTSCDec(mydatarow(i)("pn_dareval"))
                dFormTotavereval = dFormTotavereval + NTSCDec(mydatarow(i)("pn_avereval"))
            Next

            If bRegistrazIva Then
                ' calcola il totale iva
                mydatarow = dsShared.Tables("MOVIVA").Select(Nothing, Nothing, DataViewRowState.CurrentRows)
                For i = 0 To mydatarow.Length - 1
                    ' VAT rows are kept out of the debit and credit totals in two cases: when a
                    ' second VAT register with automatic doubling is active, or when the causal
                    ' movement type is "E" and the row is not marked "N" for reverse charge. These
                    ' skipped rows still count toward the tax and taxable totals below.
                    If nRegiva2 <> 0 And bAutoDoubleIva = True Then
                        ' se il codice iva è doppia non sommare nulla
                    Else
                        'saltare il reverse charge
                        If (NTSCStr(dttTabcauc.Rows(0)("tb_tipmov")) = "E") And (NTSCStr(mydatarow(i)("xx_revcharge")) <> "N") Then
                            'non faccio nulla
                        Else
                            dAvere = dAvere + NTSCDec(IIf(mydatarow(i)("mi_darave").ToString = "A", mydatarow(i)("mi_importo"), 0))
                            dDare = dDare + NTSCDec(IIf(mydatarow(i)("mi_darave").ToString = "D", mydatarow(i)("mi_importo"), 0))
                            dFormTotdareval = dFormTotdareval + NTSCDec(IIf(mydatarow(i)("mi_darave").ToString = "D", mydatarow(i)("mi_impval"), 0))
                            dFormTotavereval = dFormTotavereval + NTSCDec(IIf(mydatarow(i)("mi_darave").ToString = "A", mydatarow(i)("mi_impval"), 0))
                        End If
                    End If

                    ' Credit rows ("A") subtract and all other rows add. For example, a debit row
                    ' with mi_importo 22 followed by a credit row with 5 gives a net dImposta of
                    ' 17.
                    dImposta = dImposta + NTSCDec(mydatarow(i)("mi_importo")) * NTSCInt(IIf(mydatarow(i)("mi_darave").ToString = "A", -1, 1))
                    dImponib = dImponib + NTSCDec(mydatarow(i)("mi_imponib")) * NTSCInt(IIf(mydatarow(i)("mi_darave").ToString = "A", -1, 1))
                    dFormImpostaVal = dFormImpostaVal + NTSCDec(mydatarow(i)("mi_impval")) * NTSCInt(IIf(mydatarow(i)("mi_darave").ToString = "A", -1, 1))
                Next
            End If

        Catch ex As Exception
            ' When the error is not rethrown, the ByRef totals keep whatever partial values they
            ' had reached at the point of failure.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
                Exit Sub
            End If
        End Try
    End Sub


End Class
