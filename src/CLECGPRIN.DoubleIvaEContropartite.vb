' Works on the shared dataset dsShared (tables PRINOT, MOVIVA, SCADEN) for a journal entry, mostly
' through oCldPrin. It rescales counterpart rows by the non-deductible VAT share and copies
' selected VAT rows onto a second register. It pairs the counterpart accounts of a two-row entry,
' writes due dates for a ledger item, and parses a PVR code. Results are returned or, in
' ImportPVR, raised as remote events whose message is "KEY:value". Every method handles exceptions
' the same way: GestErrorCallThrow picks between throwing an NTSException and raising an error
' event, after which the method returns its type's default.
#If Not DBNet Then
Imports System.Data.Common
#End If
Imports System
Imports System.Data
Imports BDCGPRIN
Imports BE__BASN
Imports BE__FRWK
Imports SytaVan.CLN__STD

Imports BELBMENU
Imports BD__BASE
Imports SytaVan.CLE__APP


Partial Public Class CLECGPRIN
	Inherits CLE__BASN

#Region "Dichiarazione Variabili"
#End Region

	''' <summary>
	''' Raises a counterpart row's amount, in both currency and local currency, by the share
	''' dIvaNoDetr/dTotImponib. For example, a credit of 1000 with dIvaNoDetr 220 and dTotImponib
	''' 1000 becomes 1000 + 1000*220/1000 = 1220, rounded to TrovaNdec(0) decimals.
	''' </summary>
	Public Overridable Function AddIvaIndedControp(ByRef dtrIn As DataRow) As Boolean
		Dim dImpDaControp As Decimal = 0
		Dim dImpValutaDaControp As Decimal = 0

		Try

			' A row with both columns at zero is left untouched and counts as success.
			If NTSCDec(dtrIn("pn_dare")) = 0 And NTSCDec(dtrIn("pn_avere")) = 0 Then 'ha già calcolato , non deve essere corretto        
				Return True
			ElseIf dIvaDetr < 0 And NTSCDec(dtrIn("pn_avere")) <> 0 Then
				Return True
			ElseIf dIvaDetr > 0 And NTSCDec(dtrIn("pn_dare")) <> 0 Then
				Return True
			End If


			If dIvaNoDetr > 0 Then 'è controparte di conto iva
				dImpDaControp = ArrDbl(NTSCDec(dtrIn("pn_avere")) + ((NTSCDec(dtrIn("pn_avere")) * dIvaNoDetr) / dTotImponib), oCldPrin.TrovaNdec(0))
				dImpValutaDaControp = ArrDbl(NTSCDec(dtrIn("pn_avereval")) + ((NTSCDec(dtrIn("pn_avereval")) * dIvaNoDetr) / dTotImponib), oCldPrin.TrovaNdec(0))
				dtrIn("pn_avere") = dImpDaControp
				dtrIn("pn_avereval") = dImpValutaDaControp
			Else 'è controparte di iva
				' The two negations cancel, so the debit side uses the same ratio as the credit
				' side above.
				dImpDaControp = ArrDbl(NTSCDec(dtrIn("pn_dare")) + ((NTSCDec(dtrIn("pn_dare")) * (dIvaNoDetr * -1)) / (dTotImponib * -1)), oCldPrin.TrovaNdec(0))
				dImpValutaDaControp = ArrDbl(NTSCDec(dtrIn("pn_dareval")) + ((NTSCDec(dtrIn("pn_dareval")) * (dIvaNoDetr * -1)) / (dTotImponib * -1)), oCldPrin.TrovaNdec(0))
				dtrIn("pn_dare") = dImpDaControp
				dtrIn("pn_dareval") = dImpValutaDaControp
			End If

			' Both branches record the new amounts in the xx_ columns as well as in the row's own
			' columns.
			dtrIn("xx_importoda") = dImpDaControp
			dtrIn("xx_impvalda") = dImpValutaDaControp

			Return True

		Catch Exp As Exception
			' On an error event the function falls out to return False, the Boolean default.
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Exp, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Exp, Me, "", oApp.InfoError, "", False)))
			End If
			Exit Function
		End Try

	End Function

	''' <summary>
	''' Reads the current "Q" numbering for the series and year; a nonzero value goes to AggNuma,
	''' and the number AggNuma returns is given back. A zero read returns 0 with no update.
	''' </summary>
	Public Overridable Function GetNumPart(ByVal strAlfPar As String, ByVal strAnnpar As String) As Integer
		Dim nNumPar As Integer = 0
		Try
			nNumPar = oCldPrin.LegNuma(strDittaCorrente, "Q", strAlfPar, NTSCInt(strAnnpar), False)
			If nNumPar <> 0 Then
				nNumPar = oCldPrin.AggNuma(strDittaCorrente, "Q", strAlfPar, NTSCInt(strAnnpar), nNumPar, False, False, "", Nothing)
			End If
			Return nNumPar
		Catch Exp As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Exp, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Exp, Me, "", oApp.InfoError, "", False)))
			End If
			Exit Function
		End Try
	End Function
	''' <summary>
	''' Copies each selected MOVIVA row as a new row bound to the second VAT register (account,
	''' sign, register type, number, protocol).
	''' </summary>
	Public Overridable Function DoubleIva() As Boolean
		Dim dtrRigheIva() As DataRow = Nothing
		Dim dttOrig As New DataTable
		Dim nCont As Integer = 0
		Dim nConOld As Integer = 0

		Try
			' Committing first means the RejectChanges calls below undo only the rows this method
			' adds.
			dsShared.Tables("MOVIVA").AcceptChanges()
		If dsShared.Tables("MOVIVA").Rows.Count = 0 Then Return True
		If nRegiva2 <> 0 And bRegistrazIva Then
			' With bAutoDoubleIva every VAT row is copied; otherwise only rows with xx_revcharge
			' other than 'N' are copied, and only on a causal of type "E". Rows are taken in
			' descending mi_riga order.
			If bAutoDoubleIva Then
				dtrRigheIva = dsShared.Tables("MOVIVA").Select("", "mi_riga DESC")
			ElseIf NTSCStr(dttTabcauc.Rows(0)("tb_tipmov")) = "E" And dsShared.Tables("MOVIVA").Select("xx_revcharge <> 'N'").Length > 0 Then
				dtrRigheIva = dsShared.Tables("MOVIVA").Select("xx_revcharge <> 'N'", "mi_riga DESC")
			Else
				Return True
			End If

		Else
			Return True
		End If

		If dtrRigheIva.Length = 0 Then
			Return True
		Else
			' New rows are numbered after the current maximum. For example, a maximum of 3 with
			' two selected rows gives 4 for the highest original row and 5 for the next.
			nConOld = NTSCInt(dsShared.Tables("MOVIVA").Compute("MAX(mi_riga)", ""))
		End If

		' Clone gives an empty table with the same schema, used as a one-row scratch area so
		' fields can be changed before importing.
		dttOrig = dsShared.Tables("MOVIVA").Clone()
		For nCont = 0 To dtrRigheIva.Length - 1
				' A selected row already carrying the second register's sign aborts the whole
				' copy. Rows added in earlier iterations are rejected too, and a warning event is
				' raised before returning False.
				If dtrRigheIva(nCont)("mi_darave").ToString = strSegnoContiva2 Then
					dsShared.Tables("MOVIVA").RejectChanges()
					ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128000234650162512, "Con generazione automatica righe su reg. vendite per le registrazioni di fatture intracomunitarie / RSM / Reverse charge acquisti italia, " & vbCrLf & _
					"non bisogna inserire righe in griglia Iva relative alle vendite !!!")))
				Return False
			End If
			nConOld += 1
			dttOrig.Clear()
			dttOrig.ImportRow(dtrRigheIva(nCont))
			dttOrig.Rows(0)("mi_riga") = nConOld
			dttOrig.Rows(0)("mi_conto") = lCurContiva2
			dttOrig.Rows(0)("mi_darave") = strSegnoContiva2
			dttOrig.Rows(0)("mi_tregiva") = strTregiva2
			dttOrig.Rows(0)("mi_nregiva") = nRegiva2
			dttOrig.Rows(0)("mi_alfpro") = strAlfpro2
			dttOrig.Rows(0)("mi_numpro") = nNumpro2
			dsShared.Tables("MOVIVA").ImportRow(dttOrig.Rows(0))
			dttOrig.Clear()
		Next
		dsShared.Tables("MOVIVA").AcceptChanges()
			Return True

		Catch Exp As Exception
			dsShared.Tables("MOVIVA").RejectChanges()
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Exp, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Exp, Me, "", oApp.InfoError, "", False)))
			End If
			Exit Function
		End Try

	End Function

	Public Overridable Sub TestSetControp()
		Try
		' Only rows with a positive row number, a nonzero account and a nonzero amount count; any
		' count other than two leaves PRINOT unchanged.
		Dim dtrRighe() As DataRow = dsShared.Tables("PRINOT").Select("pn_riga > 0 AND pn_conto <> 0 and pn_importo <> 0")
		If dtrRighe.Length = 2 Then
			' Each of the two rows counted by the filter takes the other's account.
			dtrRighe(0)("pn_controp") = dtrRighe(1)("pn_conto")
			dtrRighe(1)("pn_controp") = dtrRighe(0)("pn_conto")
			' The commit covers the whole PRINOT table, not only the two edited rows.
			dsShared.Tables("PRINOT").AcceptChanges()
		End If

		Catch Exp As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Exp, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Exp, Me, "", oApp.InfoError, "", False)))
			End If
			Exit Sub
		End Try
	End Sub

	Public Overridable Function AggiungiScad(ByVal lConto As Integer, ByVal nAnnparP As Integer, ByVal strAlfparP As String, ByVal nNumparP As Integer) As Boolean
		Dim bEsitoOper As Boolean = False
		Dim dtrScad() As DataRow = Nothing
		Dim dttAnagar As New DataTable
		Dim nCont As Integer = 0
		Try
		'1: Scrittura Scadenze : Registrazioni Diverse e Iva
			Try
				' Causal types "Z" and "R" write no due dates and report success.
				If NTSCStr(dttTabcauc.Rows(0)("tb_tipmov")) = "Z" Or _
				   NTSCStr(dttTabcauc.Rows(0)("tb_tipmov")) = "R" Then
					Return True
				End If
				bEsitoOper = oCldPrin.AggiungiScad(strDittaCorrente, dsShared, lConto, nAnnparP, strAlfparP, nNumparP, strPnint)

				' Loads the account's ANAGRA record into dttAnagar so its an_scaden flag can be
				' read.
				oCldPrin.ValCodiceDb(lConto.ToString, strDittaCorrente, "ANAGRA", "N", "", dttAnagar, "", "", "")
				If NTSCStr(dttAnagar.Rows(0)("an_scaden")) = "S" Then
					' The filter matches due dates with no registration number and no settlement
					' row for the same ledger item and integration code. The user is warned, and
					' these rows are deleted from SCADEN.
					dtrScad = dsShared.Tables("SCADEN").Select("sc_numreg = 0 AND sc_rgsaldato = 0  AND sc_conto = " & _
						lConto.ToString & " AND sc_annpar = " & nAnnparP.ToString & " AND sc_alfpar = " & CStrSQL(strAlfparP) & _
						" AND sc_numpar = " & nNumparP.ToString & " AND sc_integr = " & CStrSQL(strPnint))
					If dtrScad.Length > 0 Then
						ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128363878845836000, _
							"La partita indicata ha una scadenza non generata da prima nota, ma creata direttamente in scadenziario. CAMBIARE I RIFERIMENTI PARTITA")))
						For nCont = 0 To dtrScad.Length - 1
							dtrScad(nCont).Delete()
						Next
					End If
				End If

				' Deletions above do not change the outcome; the result of oCldPrin.AggiungiScad
				' is returned.
				Return bEsitoOper

			Catch Exp As Exception
				If GestErrorCallThrow() Then
					Throw New NTSException(GestError(Exp, Me, "", oApp.InfoError, "", False))
				Else
					ThrowRemoteEvent(New NTSEventArgs("", GestError(Exp, Me, "", oApp.InfoError, "", False)))
				End If
				' Leaving the inner Try reaches End Function after the Finally, so the method
				' returns False.
				Exit Try
			End Try

		Finally
			' The Finally runs on every exit, including the early Return True.
			dttAnagar.Clear()
			dttAnagar.Dispose()

		End Try

	End Function

	''' <summary>
	''' Delegates to oCldPrin; on an error event the default Date is returned.
	''' </summary>
	Public Overridable Function GetLastDatReg(ByVal strDitta As String, ByVal nEscomp As Integer) As Date
		Try
			Return oCldPrin.GetLastDatReg(strDitta, nEscomp)
		Catch Exp As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Exp, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Exp, Me, "", oApp.InfoError, "", False)))
			End If
			Exit Function
		End Try
	End Function

	''' <summary>
	''' Delegates to oCldPrin with no extra data argument; on an error event 0 is returned.
	''' </summary>
	Public Overridable Function GetCodPercipiente(ByVal strDitta As String, ByVal lContoCF As Integer, ByVal bModAnagen As Boolean) As Integer
		Try
			Return oCldPrin.RitenuteGetCodPercipiente(strDitta, bModAnagen, lContoCF, Nothing)
		Catch Exp As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Exp, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Exp, Me, "", oApp.InfoError, "", False)))
			End If
			Exit Function
		End Try
	End Function

	''' <summary>
	''' Parses a PVR code and reports the supplier account, currency, exchange rate and amount to
	''' the listener as "KEY:value" events rather than as return values.
	''' </summary>
	Public Overridable Function ImportPVR(ByVal strPVR As String) As Boolean
		Dim strNNPVR As String = ""
		Dim strNRPVR As String = ""
		Dim strCUSTS As String = ""
		Dim nLenPVR As Integer = 0
		Dim nContoCF As Integer = 0
		Dim nCodValuN As Integer = 0
		Dim strDValu As String = ""
		Dim nNumdec As Integer = 0
		Try
			nLenPVR = strPVR.Trim.Length
			If nLenPVR > 0 Then
				If nLenPVR <> 6 And nLenPVR <> 10 And nLenPVR <> 23 And nLenPVR <> 32 And nLenPVR <> 39 And nLenPVR <> 41 And nLenPVR <> 42 And nLenPVR <> 43 And nLenPVR <> 53 Then
					ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128076451008120834, "Il codice inserito ha una lunghezza non corretta per le codifiche PVR ammesse")))
					Return False
				End If
				' strIdPVR is stored before the supplier lookup, so it is set even when no
				' supplier is found.
				strIdPVR = strPVR
				' The position of the participant number depends on the code length: 5 characters
				' for lengths 6, 23 and 41, and 9 characters for the other lengths.
				Select Case nLenPVR
					Case 6
						strNNPVR = Mid(strPVR, 1, 5)
					Case 10
						strNNPVR = Mid(strPVR, 1, 9)
					Case 23
						strNNPVR = Mid(strPVR, 18, 5)
					Case 32
						strNNPVR = Mid(strPVR, 23, 9)
					Case 39
						strNNPVR = Mid(strPVR, 30, 9)
					Case 41
						strNNPVR = Mid(strPVR, 36, 5)
					Case 42
						strNNPVR = Mid(strPVR, 33, 9)
					Case 43
						strNNPVR = Mid(strPVR, 34, 9)
					Case 53
						strNNPVR = Mid(strPVR, 44, 9)
				End Select

				strNNPVR = Trim(strNNPVR)
				' Drops the first two characters and the last one, then strips leading zeros. For
				' example, "010123456" gives "012345" and then "12345", which the message below
				' shows as "01-12345-6".
				strNRPVR = Mid(strNNPVR, 3, Len(strNNPVR) - 3)
				While strNRPVR.Substring(0, 1) = "0"
					strNRPVR = Mid(strNRPVR, 2)
				End While
				nContoCF = oCldPrin.GetCliFornPVR(strDittaCorrente, "F", strNNPVR, strNRPVR)

				If nContoCF = 0 Then
					ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128076453400623954, "Non è stato trovato nessun fornitore con codice nostro presso di loro uguale a: |" & strNNPVR & _
					"| o: |" & Mid(strNNPVR, 1, 2) & "-" & strNRPVR & "-" & Microsoft.VisualBasic.Right(strNNPVR, 1) & "|")))
					Return False
				Else
					ThrowRemoteEvent(New NTSEventArgs("CONTO__CF:" & nContoCF.ToString, ""))
				End If
				' Only lengths 41, 42 and 53 carry an amount; all other lengths use "0".
				Select Case nLenPVR
					Case 6
						strCUSTS = "0"
					Case 10
						strCUSTS = "0"
					Case 23
						strCUSTS = "0"
					Case 32
						strCUSTS = "0"
					Case 39
						strCUSTS = "0"
					Case 41
						strCUSTS = Mid(strPVR, 8, 9)
					Case 42
						strCUSTS = Mid(strPVR, 3, 10)
					Case 43
						strCUSTS = "0"
					Case 53
						strCUSTS = Mid(strPVR, 3, 10)
				End Select


				' Only lengths 42 and 53 carry a currency in their first two characters. "01"
				' under CHF or "21" under EUR means the local currency, reported with currency
				' code 0.
				If nLenPVR = 42 Or nLenPVR = 53 Then
					If (oApp.ValutaCorrente = "CHF" And Left(strPVR, 2) = "01") Or _
					   (oApp.ValutaCorrente = "EUR" And Left(strPVR, 2) = "21") Then
						ThrowRemoteEvent(New NTSEventArgs("CODVALU_N:0", ""))
						' The amount is read as an integer of minor units. For example,
						' "0000012550" with 2 decimals gives 125.5.
						ThrowRemoteEvent(New NTSEventArgs("TOTALEDOC:" & (Convert.ToDouble(NTSCDec(strCUSTS)) / (10 ^ oCldPrin.TrovaNdec(0))).ToString, ""))

					End If
					' A foreign currency is looked up by description. The document date is used
					' for the exchange rate only when the flag is set, the date is not blank and
					' either register is type "A"; otherwise the registration date is used.
					If oApp.ValutaCorrente = "CHF" And Left(strPVR, 2) <> "01" Then
						nCodValuN = oCldPrin.GetTabvaluFromDescr("EUR", strDValu, nNumdec)
						If nCodValuN = 0 Then
							ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128076496322012544, "Non trovato codice valuta 'EUR' nella tabella delle valute e PVR in euro!")))
							Return False
						Else
							ThrowRemoteEvent(New NTSEventArgs("CODVALU_N:" & nCodValuN.ToString, ""))
							If bUsaDtDocPerCambioSuRegA And _
								strDatdoc.Trim <> "" And (strTregiva1 = "A" Or strTregiva2 = "A") Then
								ThrowRemoteEvent(New NTSEventArgs("CAMBIO__N:" & oCldPrin.CercaCambioDiOggi(nCodValuN, strDatdoc).ToString, ""))
							Else
								ThrowRemoteEvent(New NTSEventArgs("CAMBIO__N:" & oCldPrin.CercaCambioDiOggi(nCodValuN, strDatreg).ToString, ""))
							End If
						' A strDValu of "D" divides the integer amount by 10^nNumdec; any other
						' value multiplies by it.
						If strDValu = "D" Then
								ThrowRemoteEvent(New NTSEventArgs("TOTALDOCV:" & (Convert.ToDouble(NTSCDec(strCUSTS)) / (10 ^ nNumdec)).ToString, ""))
							Else
								ThrowRemoteEvent(New NTSEventArgs("TOTALDOCV:" & (Convert.ToDouble(NTSCDec(strCUSTS)) * (10 ^ nNumdec)).ToString, ""))
							End If
						End If

					End If
					' Mirrors the branch above for a CHF code read under an EUR current currency.
					If oApp.ValutaCorrente = "EUR" And Left(strPVR, 2) <> "21" Then
						nCodValuN = oCldPrin.GetTabvaluFromDescr("CHF", strDValu, nNumdec)
						If nCodValuN = 0 Then
							ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128076504164450994, "Non trovato codice valuta 'CHF' nella tabella delle valute e PVR in CHF!")))
							Return False
						Else
							ThrowRemoteEvent(New NTSEventArgs("CODVALU_N:" & nCodValuN.ToString, ""))
							If bUsaDtDocPerCambioSuRegA And _
								strDatdoc.Trim <> "" And (strTregiva1 = "A" Or strTregiva2 = "A") Then
								ThrowRemoteEvent(New NTSEventArgs("CAMBIO__N:" & oCldPrin.CercaCambioDiOggi(nCodValuN, strDatdoc).ToString, ""))
							Else
								ThrowRemoteEvent(New NTSEventArgs("CAMBIO__N:" & oCldPrin.CercaCambioDiOggi(nCodValuN, strDatreg).ToString, ""))
							End If
						If strDValu = "D" Then
								ThrowRemoteEvent(New NTSEventArgs("TOTALDOCV:" & (Convert.ToDouble(NTSCDec(strCUSTS)) / (10 ^ nNumdec)).ToString, ""))
							Else
								ThrowRemoteEvent(New NTSEventArgs("TOTALDOCV:" & (Convert.ToDouble(NTSCDec(strCUSTS)) * (10 ^ nNumdec)).ToString, ""))
							End If
						End If
					End If
				Else
					' Lengths without a currency field are always reported in the local currency.
					ThrowRemoteEvent(New NTSEventArgs("CODVALU_N:0", ""))
					ThrowRemoteEvent(New NTSEventArgs("TOTALEDOC:" & (Convert.ToDouble(NTSCDec(strCUSTS)) / (10 ^ oCldPrin.TrovaNdec(0))).ToString, ""))

				End If

			End If
			' Blank input reaches here directly and returns True with no events raised.
			Return True

		Catch Exp As Exception
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(Exp, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(Exp, Me, "", oApp.InfoError, "", False)))
			End If
			Exit Function
		End Try
	End Function
End Class
