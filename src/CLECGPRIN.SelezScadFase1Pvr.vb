' Reads a fixed-width collection file one line at a time and settles the matching open due items.
' Each line is classified by its leading characters into one of four record layouts, and its
' account, year, series, match number, installment and collected amount are read from fixed
' columns. The matching open item is loaded through oCldPrin.Apri_Carica_Scaden. When the
' collected amount does not exceed the residual due, the item is copied into ds and marked
' settled, and a partial collection adds a second row holding the remainder. The SelezScadFase2
' overloads form a chain: the shorter one supplies a default flag, and the longer one offers the
' call to a custom class before delegating further.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports System.Reflection

Partial Public Class CLECGPRIN
	Inherits CLE__BASN
	'------------------------------------
	' OPERAZIONI DI SELEZIONE SCADENZE
	'------------------------------------
    Public Overridable Function SelezScadFase1_PVR(ByVal strFile As String, ByRef ds As DataSet, ByRef strErr As String) As Boolean
        ' Declared outside the Try so the Catch block can close the reader if reading or parsing
        ' fails partway.
        Dim oSR As System.IO.StreamReader = Nothing
        Dim strCurrLine As String = ""
        ' Layout code: 0 unrecognised, 1 for prefix 01 or 21, 2 for 98 or 99, 3 for 002 or 112, 4
        ' for 012. It is reset for every line at the top of the loop.
        Dim lTipoTracciato As Integer = 0
        Dim strSeriePar As String = ""
        Dim lConto As Integer = 0
        Dim iAnnoPar As Integer = 0
        Dim lNumPar As Integer = 0
        Dim dImportoIncassato As Decimal = 0
        Dim dImportoDaIncassoPagamento As Decimal = 0
        Dim dImportoValutaIncassato As Decimal = 0
        Dim dImportoValutaDaIncassoPagamento As Decimal = 0
        Dim nNumRata As Integer = 0
        Dim bCambioAumentato As Boolean = False
        Dim strValutaAtt As String = ""
        Dim strWhere As String = ""
        Dim dsScaden As New DataSet

        Try
            oSR = New System.IO.StreamReader(strFile)
            While Not oSR.EndOfStream
                strCurrLine = oSR.ReadLine()
                lTipoTracciato = 0
                ' The three-character prefixes are tested first because "012" also starts with
                ' "01" and would otherwise be taken as layout 1. A line shorter than three
                ' characters makes Substring throw, which jumps to the Catch block and ends the
                ' whole import.
                If strCurrLine.Substring(0, 3) = "002" Or strCurrLine.Substring(0, 3) = "112" Then
                    lTipoTracciato = 3
                ElseIf strCurrLine.Substring(0, 3) = "012" Then
                    lTipoTracciato = 4
                Else
                    If strCurrLine.Substring(0, 2) = "01" Or strCurrLine.Substring(0, 2) = "21" Then
                        lTipoTracciato = 1
                    End If
                    If strCurrLine.Substring(0, 2) = "98" Or strCurrLine.Substring(0, 2) = "99" Then
                        lTipoTracciato = 2
                    End If
                End If
                ' An unrecognised record only raises a message, and the loop moves on to the next
                ' line.
                If lTipoTracciato = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs( _
                        "", oApp.Tr(Me, 128097127332971010, "Tracciato file non riconosciuto. Il record verrà scartato")))
                Else
                    ' The series sits at a different column in each layout, and "00" is turned
                    ' into a single space, so the filter then compares sc_alfpar with ' '.
                    If lTipoTracciato = 1 Then
                        If strCurrLine.Substring(34, 2) = "00" Then
                            strSeriePar = " "
                        Else
                            strSeriePar = strCurrLine.Substring(34, 2)
                        End If
                    ElseIf lTipoTracciato = 2 Then
                        If strCurrLine.Substring(35, 2) = "00" Then
                            strSeriePar = " "
                        Else
                            strSeriePar = strCurrLine.Substring(35, 2)
                        End If
                    ElseIf lTipoTracciato = 4 Then
                        If strCurrLine.Substring(32, 2) = "00" Then
                            strSeriePar = " "
                        Else
                            strSeriePar = strCurrLine.Substring(32, 2)
                        End If
                    ElseIf lTipoTracciato = 3 And (strCurrLine.Substring(3, 3) = "002" Or strCurrLine.Substring(3, 3) = "112") Then
                        If strCurrLine.Substring(32, 2) = "00" Then
                            strSeriePar = " "
                        Else
                            strSeriePar = strCurrLine.Substring(32, 2)
                        End If
                    End If
                    ' And binds tighter than Or, so this reads as (layout 1 and sixth char "1") or
                    ' (layout 2 and sixth char "1") or layout 4 or (layout 3 with the 002/112
                    ' subcode). Lines failing it are skipped without any message.
                    If lTipoTracciato = 1 And strCurrLine.Substring(5, 1) = "1" Or _
                                lTipoTracciato = 2 And strCurrLine.Substring(5, 1) = "1" Or _
                                lTipoTracciato = 4 Or (lTipoTracciato = 3 And (strCurrLine.Substring(3, 3) = "002" Or strCurrLine.Substring(3, 3) = "112")) Then
                        Select Case lTipoTracciato
                            Case 1
                                ' Offsets are zero-based. The year holds two digits plus 2000, so
                                ' "24" gives 2024, and the amount is in hundredths, so
                                ' "000000012345" gives 123.45.
                                lConto = NTSCInt(strCurrLine.Substring(23, 9))
                                iAnnoPar = NTSCInt(strCurrLine.Substring(32, 2)) + 2000
                                lNumPar = NTSCInt(strCurrLine.Substring(36, 5))
                                nNumRata = NTSCInt(strCurrLine.Substring(41, 2))
                                dImportoIncassato = NTSCDec(strCurrLine.Substring(47, 12)) / 100
                                ' Only layouts 1 and 2 carry a currency code. Layouts 3 and 4 use
                                ' the current currency, so their amounts are never converted.
                                strValutaAtt = strCurrLine.Substring(44, 3)
                            Case 2
                                lConto = NTSCInt(strCurrLine.Substring(24, 9))
                                iAnnoPar = NTSCInt(strCurrLine.Substring(33, 2)) + 2000
                                lNumPar = NTSCInt(strCurrLine.Substring(37, 5))
                                nNumRata = NTSCInt(strCurrLine.Substring(42, 2))
                                dImportoIncassato = NTSCDec(strCurrLine.Substring(48, 12)) / 100
                                strValutaAtt = strCurrLine.Substring(45, 3)
                            Case 4
                                '022216403202020 001999999 0000000195000000000000 00     2 012
                                '13456789012345 678901234 56789012345678901234567 89 01234 5678
                                lConto = NTSCInt(strCurrLine.Substring(21, 9))
                                iAnnoPar = NTSCInt(strCurrLine.Substring(30, 2)) + 2000
                                lNumPar = NTSCInt(strCurrLine.Substring(34, 5))
                                nNumRata = NTSCInt(strCurrLine.Substring(39, 2))
                                dImportoIncassato = NTSCDec(strCurrLine.Substring(42, 10)) / 100
                                strValutaAtt = oApp.ValutaCorrente
                            Case 3
                                '022116403202020  9999999990000000195000000000999 9999999990000000195000000000012 002 112
                                '1234567890123456789012345678901234567890123456789012345678901234567890123456789012345678
                                lConto = NTSCInt(strCurrLine.Substring(21, 9))
                                iAnnoPar = NTSCInt(strCurrLine.Substring(30, 2)) + 2000
                                lNumPar = NTSCInt(strCurrLine.Substring(34, 5))
                                nNumRata = NTSCInt(strCurrLine.Substring(39, 2))
                                dImportoIncassato = NTSCDec(strCurrLine.Substring(45, 10)) / 100
                                strValutaAtt = oApp.ValutaCorrente
                        End Select
                        ' Conditions are joined by "§" and keep only open items (sc_flsaldato 'N',
                        ' sc_codincdiff 0). Single quotes in the series are doubled so the literal
                        ' stays valid.
                        strWhere = "sc_conto = " + lConto.ToString + "§" + "sc_annpar = " + iAnnoPar.ToString + "§" + "sc_alfpar = '" + strSeriePar.Replace("'", "''") + "'" + "§" + "sc_numpar = " + lNumPar.ToString + "§" + "sc_numrata = " + nNumRata.ToString + "§" + "sc_codincdiff = 0§sc_flsaldato = 'N'"
                        ' dsScaden is reused for every record, so its tables are dropped before
                        ' each load.
                        dsScaden.Tables.Clear()
                        ' A load failure closes the file and ends the whole import with False. Rows
                        ' already added to ds for earlier records stay there.
                        If Not oCldPrin.Apri_Carica_Scaden(dsScaden, strDittaCorrente, "", 0, True, 0, strPnint, strWhere) Then
                            oSR.Close()
                            SelezScadFase1_PVR = False
                            Exit Function
                        End If
                        ' When several open items match, only the first returned row is checked
                        ' and copied.
                        If dsScaden.Tables(0).Rows.Count = 0 Then
                            ThrowRemoteEvent(New NTSEventArgs( _
                                "", oApp.Tr(Me, 128097148150241575, "Nessuna scadenza aperta con le seguenti caratteristiche: " + vbCrLf + _
                                "Conto = |" + lConto.ToString + "| - " + _
                                "Anno = |" + iAnnoPar.ToString + "| - " + _
                                "Serie = '|" + strSeriePar + "|' - " + _
                                "Numero partita = |" + lNumPar.ToString + "| - " + _
                                "Numero rata = |" + nNumRata.ToString + "" + vbCrLf + "|. Il record verrà scartato.")))
                        Else
                            ' Controllo di verifica importi scadenza e importi Riba
                            dImportoDaIncassoPagamento = NTSCDec(dsScaden.Tables(0).Rows(0)("sc_importoda"))
                            dImportoValutaDaIncassoPagamento = NTSCDec(dsScaden.Tables(0).Rows(0)("sc_impvalda"))
                            ' In the current currency the currency-side amount is zero. Otherwise
                            ' the file amount is treated as a currency amount and converted with
                            ' the item's sc_cambio, rounded to TrovaNdec(0) decimals: 100.00 at a
                            ' rate of 1.1 gives 110.00.
                            If strValutaAtt = oApp.ValutaCorrente Then
                                dImportoValutaIncassato = 0
                                bCambioAumentato = False
                            Else
                                dImportoValutaIncassato = dImportoIncassato
                                dImportoIncassato = ArrDbl(dImportoValutaIncassato * NTSCDec(dsScaden.Tables(0).Rows(0)("sc_cambio")), oCldPrin.TrovaNdec(0))
                            End If
                            ' Both amounts must fit within the residual due. In the current
                            ' currency the second test compares zero with sc_impvalda.
                            If dImportoIncassato <= dImportoDaIncassoPagamento And dImportoValutaIncassato <= dImportoValutaDaIncassoPagamento Then
                                ' Aggiorna la scadenza
                                If ds.Tables.Count = 0 Then
                                    ds.Tables.Add(dsScaden.Tables(0).Clone)
                                End If
                                ds.Tables(0).ImportRow(dsScaden.Tables(0).Rows(0))
                                ' The last row is always the one just imported, so these
                                ' assignments mark it settled with the registration date and
                                ' number held by the instance.
                                ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1)("sc_flsaldato") = "S"
                                ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1)("sc_dtsaldato") = NTSCDate(strDatreg)
                                ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1)("sc_rgsaldato") = lNumeroReg
                                ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1)("sc_importo") = dImportoIncassato
                                ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1)("sc_impval") = dImportoValutaIncassato
                                ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1)("sc_importoda") = dImportoIncassato
                                ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1)("sc_impvalda") = dImportoValutaIncassato
                                ' On a partial collection a second copy of the original row
                                ' carries the rest. For example, a due of 500.00 with 300.00
                                ' collected gives a settled row of 300.00 and a row of 200.00
                                ' whose installment goes from 1 to 11. That row keeps the loaded
                                ' sc_flsaldato 'N'.
                                If dImportoIncassato <> dImportoDaIncassoPagamento Or dImportoValutaIncassato <> dImportoValutaDaIncassoPagamento Then
                                    dImportoIncassato = dImportoDaIncassoPagamento - dImportoIncassato
                                    dImportoValutaIncassato = dImportoValutaDaIncassoPagamento - dImportoValutaIncassato
                                    ds.Tables(0).ImportRow(dsScaden.Tables(0).Rows(0))
                                    ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1)("sc_numrata") = NTSCInt(ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1)("sc_numrata")) + 10
                                    ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1)("sc_importo") = dImportoIncassato
                                    ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1)("sc_impval") = dImportoValutaIncassato
                                    ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1)("sc_importoda") = dImportoIncassato
                                    ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1)("sc_impvalda") = dImportoValutaIncassato
                                End If
                                dsScaden.Tables(0).Clear()
                                dsScaden.Tables.Clear()
                            Else
                                ThrowRemoteEvent(New NTSEventArgs( _
                                    "", oApp.Tr(Me, 128097150494224236, "La scadenza con le seguenti caratteristiche: " + vbCrLf + _
                                    "Conto = |" + lConto.ToString + "| - " + _
                                    "Anno = |" + iAnnoPar.ToString + "| " + _
                                    "Serie = '|" + strSeriePar + "|' - " + _
                                    "Numero partita = |" + CStr(lNumPar) + "| - " + _
                                    "Numero rata = |" + nNumRata.ToString + vbCrLf + _
                                    "| possiede un importo inferiore a quello incassato. " + vbCrLf + _
                                    "Il record verrà scartato.")))
                            End If
                        End If
                    End If
                End If
            End While
            ' True is returned even when individual records were rejected with a message.
            oSR.Close()
            Return True
        Catch ex As Exception
            ' The file is closed first, then the error is either rethrown as NTSException or
            ' raised as an event. In the event path the function ends without a Return, so it
            ' yields False.
            If oSR IsNot Nothing Then
                oSR.Close()
            End If
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, _
                     "", oApp.InfoError, ""))
            Else
                ThrowRemoteEvent(New NTSEventArgs( _
                     "", GestError(ex, Me, _
                     "", oApp.InfoError, "")))
            End If
        End Try
    End Function
	''' <summary>
	''' Keeps the older signature working by passing False for bZoomAcconti and for the final flag
	''' of the longest overload.
	''' </summary>
	Public Overridable Function SelezScadFase2(ByRef dtrCurr As DataRow, ByVal bRiferimFattureInCG As Boolean, ByVal lAbbAtt As Integer, ByVal lAbbPas As Integer, ByVal nRigaAbbuono As Integer, ByRef dsTmp As DataSet, ByRef strTipoCF As String, ByRef strErr As String, ByVal lContoCassa As Integer, ByVal lContoRitenuta As Integer, ByVal bCassaFinale As Boolean, ByVal bAbbuoniFinale As Boolean, ByVal lContoSpese As Integer, ByVal dImportoSpese As Decimal) As Boolean
        Try
            Return SelezScadFase2(dtrCurr, bRiferimFattureInCG, lAbbAtt, lAbbPas, nRigaAbbuono, dsTmp, strTipoCF, strErr, lContoCassa, lContoRitenuta, bCassaFinale, bAbbuoniFinale, lContoSpese, dImportoSpese, False, False)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, _
                     "", oApp.InfoError, ""))
            Else
                ThrowRemoteEvent(New NTSEventArgs( _
                     "", GestError(ex, Me, _
                     "", oApp.InfoError, "")))
            End If
        End Try
    End Function

    Public Overridable Function SelezScadFase2(ByRef dtrCurr As DataRow, ByVal bRiferimFattureInCG As Boolean, ByVal lAbbAtt As Integer, ByVal lAbbPas As Integer, ByVal nRigaAbbuono As Integer, ByRef dsTmp As DataSet, ByRef strTipoCF As String, ByRef strErr As String, ByVal lContoCassa As Integer, ByVal lContoRitenuta As Integer, ByVal bCassaFinale As Boolean, ByVal bAbbuoniFinale As Boolean, ByVal lContoSpese As Integer, ByVal dImportoSpese As Decimal, ByVal bZoomAcconti As Boolean) As Boolean
        ' Arguments are packed in signature order so a custom implementation can change them.
        ' Positions 0, 5, 6 and 7 match the ByRef parameters that are copied back afterwards.
        Dim Args As New ArrayList(New Object() {dtrCurr, bRiferimFattureInCG, lAbbAtt, lAbbPas, nRigaAbbuono, dsTmp, strTipoCF, strErr, lContoCassa, lContoRitenuta, bCassaFinale, bAbbuoniFinale, lContoSpese, dImportoSpese, bZoomAcconti})
        Dim oRet As Object = Nothing
        Try
            ' When a custom class handles the call, its result is returned directly and the
            ' standard path is skipped.
            If CheckInvokeCustomFunction(CustomClass, Me, MethodInfo.GetCurrentMethod, Args, oRet) Then
                dtrCurr = Args(0)
                dsTmp = Args(5)
                strTipoCF = NTSCStr(Args(6))
                strErr = NTSCStr(Args(7))
                Return oRet
            End If
            ' Without a custom handler the work goes to the longer overload, with False as the
            ' extra final argument.
            Return SelezScadFase2(dtrCurr, bRiferimFattureInCG, lAbbAtt, lAbbPas, nRigaAbbuono, dsTmp, strTipoCF, strErr, lContoCassa, lContoRitenuta, bCassaFinale, bAbbuoniFinale, lContoSpese, dImportoSpese, bZoomAcconti, False)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, _
                     "", oApp.InfoError, ""))
            Else
                ThrowRemoteEvent(New NTSEventArgs( _
                     "", GestError(ex, Me, _
                     "", oApp.InfoError, "")))
            End If
        End Try
    End Function
End Class
