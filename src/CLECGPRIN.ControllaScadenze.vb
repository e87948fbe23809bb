' Checks that the instalment rows in dsShared's SCADEN table agree with the journal rows in
' PRINOT, and repairs or reports mismatches; it returns True only when every check passes. It
' first deletes instalments whose partita (conto, annpar, alfpar, numpar) has no PRINOT row, then
' calls ControllaScadenze_GestisciAcconti. For a VAT registration with strScadenCF "S", it
' compares the header partita's balance with the sum of its open instalments. It then repeats the
' comparison for each PRINOT row flagged pn_scadenz "S". A mismatch is fixed in one of three ways:
' open instalments are marked settled, a single instalment is split, or a default instalment is
' added; otherwise a remote event reports the difference. Any exception rolls back uncommitted
' SCADEN changes.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports SytaVan.CLN__STD

Partial Public Class CLECGPRIN
	Inherits CLE__BASN


	Public Overridable Function ControllaScadenze() As Boolean
		Dim i As Integer = 0
		Dim x As Integer = 0
		Dim dImpAggiornato As Decimal
		Dim dImpCalcolato As Decimal
		Dim dImpPrinot As Decimal
		Dim bIsNewPart As Boolean = False
		Dim keytab() As System.Data.DataRow
		Dim nIndice As Integer = 0
		Dim dttAnag As New DataTable
		Dim dttScaden As New DataTable
		Dim drRate As DataRow = Nothing
		Dim drRateOrig As DataRow = Nothing
		Dim bsaldoanno_prec As Boolean = False
		Dim dImpScadenzaAnnoPrec As Decimal = 0

		Try
			' Every row must be Unchanged before the loop, so Delete below only marks a row as
			' Deleted instead of removing it; this keeps Rows.Count and the indices stable while
			' the loop runs.
			dsShared.Tables("SCADEN").AcceptChanges()
			'Cancellare le scadenze che non hanno più riscontro in Primanota
			For i = 0 To dsShared.Tables("SCADEN").Rows.Count() - 1
				With dsShared.Tables("SCADEN").Rows(i)
					' Looks for journal lines (pn_riga > 0) that carry the same partita key as the
					' current instalment; numeric keys go in unquoted and alfpar is quoted through
					' CStrSQL.
					keytab = dsShared.Tables("PRINOT").Select("pn_riga > 0 AND pn_conto = " & _
						.Item("sc_conto").ToString() & " AND pn_annpar = " & _
						.Item("sc_annpar").ToString() & " AND pn_alfpar = " & _
						CStrSQL(.Item("sc_alfpar").ToString()) & " AND pn_numpar = " & _
						.Item("sc_numpar").ToString())

					If keytab.Length = 0 Then
						' An instalment with no journal line is kept when it belongs to the header
						' partita of the registration being edited (lContoCF, nAnnpar, strAlfpar,
						' lNumpar); all other orphans are deleted.
						If NTSCInt(.Item("sc_conto")) = lContoCF And _
							NTSCInt(.Item("sc_annpar")) = nAnnpar And _
								.Item("sc_alfpar").ToString() = strAlfpar And _
								NTSCInt(.Item("sc_numpar")) = lNumpar Then
						Else
							.Delete()
						End If
					End If
				End With
			Next

			' Commits the deletions so the marked rows are removed before the later Select calls
			' and before RejectChanges could restore them.
			dsShared.Tables("SCADEN").AcceptChanges()

			' A False result from the advance-payment handling aborts the whole check.
			If Not ControllaScadenze_GestisciAcconti() Then Return False


			' The header partita's balance is its stored balance without the current registration,
			' plus the signed document total, plus the lines on screen. That figure must equal the
			' sum of its unsettled instalments.
			If strScadenCF = "S" And bRegistrazIva Then
				'Calcolo saldo partita
				dImpAggiornato = oCldPrin.CalcolaSaldoPrinotNoCurrentReg(strDittaCorrente, lContoCF, _
												  nAnnpar, strAlfpar, lNumpar, strDatreg, lNumeroReg, Me.strPnint)

				' Sign rule: with stored balance 0 and dTotDoc 100, a "D" account gives 100 and
				' any other sign gives -100.
				If strSegnoContoCf = "D" Then
					dImpAggiornato += dTotDoc
				Else
					dImpAggiornato -= dTotDoc
				End If

				'Sommo gli importi delle scadenze gia presenti a video
				keytab = dsShared.Tables("PRINOT").Select("pn_riga > 0 AND pn_conto  = " & lContoCF.ToString() & _
																	" and pn_annpar = " & nAnnpar.ToString() & _
																	" and pn_alfpar = " & CStrSQL(strAlfpar) & _
																	" and pn_numpar = " & lNumpar.ToString() & _
																	" and pn_integr = '" & Me.strPnint & "'")

				' Adds dare minus avere of each on-screen line of this partita with the same
				' pn_integr to the balance being checked.
				For i = 0 To keytab.Length - 1
					bsaldoanno_prec = True
					dImpScadenzaAnnoPrec = dImpScadenzaAnnoPrec + (NTSCDec(keytab(i).Item("pn_dare")) - NTSCDec(keytab(i).Item("pn_avere")))
					dImpAggiornato += NTSCDec(keytab(i).Item("pn_dare")) - NTSCDec(keytab(i).Item("pn_avere"))
				Next


				keytab = dsShared.Tables("SCADEN").Select("sc_conto  = " & lContoCF.ToString() & _
																	" and sc_annpar = " & nAnnpar.ToString() & _
																	" and sc_alfpar = " & CStrSQL(strAlfpar) & _
																	" and sc_numpar = " & lNumpar.ToString() & _
																	" and sc_integr = '" & Me.strPnint & "'")

				' Only instalments not flagged sc_flsaldato "S" count towards the open total.
				For i = 0 To keytab.Length - 1
					If NTSCStr(keytab(i).Item("sc_flsaldato")) <> "S" Then
						dImpCalcolato += NTSCDec(keytab(i).Item("sc_importo"))
					Else
						If NTSCDate(keytab(i).Item("sc_datreg")) = NTSCDate(keytab(i).Item("sc_dtsaldato")) And _
						   NTSCInt(keytab(i).Item("sc_numreg")) = NTSCInt(keytab(i).Item("sc_rgsaldato")) Then
							dImpScadenzaAnnoPrec = 0
						End If
					End If
				Next

				If dImpCalcolato <> dImpAggiornato Then
					' A new document whose header partita has no instalments at all raises the
					' "CALC_SCAD:" event instead of the mismatch message; either way the check
					' fails.
					If bNew And dImpCalcolato = 0 And keytab.Length = 0 Then
						Me.ThrowRemoteEvent(New NTSEventArgs("CALC_SCAD:", ""))
					Else
						Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127999210061034304, _
							"Saldo partita (|" & dImpAggiornato.ToString() & "|) e somma scadenze aperte (|" & dImpCalcolato.ToString() & _
							"|) diverse su conto di testata: |" & lContoCF.ToString() & "| partita |" & lNumpar.ToString() & "/" & strAlfpar & "|")))
					End If

					Return False
				End If

			End If

			If dsShared.Tables("PRINOT").Rows.Count > 0 Then

				'Prendo la prima riga di primanota della partita già caricata
				'per determinare scadenziario (salda, etc..)

				For nIndice = 0 To dsShared.Tables("PRINOT").Rows.Count() - 1
					' Skips lines with pn_riga <= 0, the same lines the pn_riga > 0 filters leave
					' out elsewhere.
					If NTSCInt(dsShared.Tables("PRINOT").Rows(nIndice)("pn_riga")) <= 0 Then Continue For

					Dim drTestaPartita As DataRow = dsShared.Tables("PRINOT").Rows(nIndice)

					With drTestaPartita
						' Needs at least one row in dttTabcauc; causals with tb_tipmov "Z" or "R"
						' skip the per-partita check entirely.
						If .Item("pn_scadenz").ToString() = "S" And _
								Not (dttTabcauc.Rows(0)("tb_tipmov").ToString() = "Z" Or dttTabcauc.Rows(0)("tb_tipmov").ToString() = "R") Then
							'Calcolo saldo partita
							dImpPrinot = 0

							' The signed document total is counted only when this line belongs to
							' the header partita of a VAT registration; for other partite
							' dImpPrinot starts from 0.
							If bRegistrazIva Then

								If NTSCInt(drTestaPartita("pn_conto")) = lContoCF And _
									NTSCInt(drTestaPartita("pn_annpar")) = nAnnpar And _
										drTestaPartita("pn_alfpar").ToString() = strAlfpar And _
										NTSCInt(drTestaPartita("pn_numpar")) = lNumpar Then

									If strSegnoContoCf = "D" Then
										dImpPrinot = dTotDoc
									Else
										dImpPrinot = dTotDoc * -1
									End If
								End If
							End If

							dImpAggiornato = 0
							' Same stored balance as the header check, but keyed on this line's
							' own partita.
							dImpAggiornato = oCldPrin.CalcolaSaldoPrinotNoCurrentReg(strDittaCorrente, NTSCInt(drTestaPartita("pn_conto")), _
								NTSCInt(drTestaPartita("pn_annpar")), drTestaPartita("pn_alfpar").ToString(), _
								NTSCInt(drTestaPartita("pn_numpar")), strDatreg, lNumeroReg, Me.strPnint)

							'Sommo gli importi delle scadenze gia presenti a video
							keytab = dsShared.Tables("PRINOT").Select("pn_riga > 0 AND pn_conto  = " & drTestaPartita("pn_conto").ToString() & _
																			   " and pn_annpar = " & drTestaPartita("pn_annpar").ToString() & _
																			   " and pn_alfpar = " & CStrSQL(drTestaPartita("pn_alfpar").ToString()) & _
																			   " and pn_numpar = " & drTestaPartita("pn_numpar").ToString() & _
																			   " and pn_integr = '" & Me.strPnint & "'")
							For i = 0 To keytab.Length - 1
								dImpPrinot = dImpPrinot + (NTSCDec(keytab(i).Item("pn_dare")) - NTSCDec(keytab(i).Item("pn_avere")))
							Next

							dImpAggiornato += dImpPrinot
							dImpCalcolato = 0

							' Open total for this line's partita; settled instalments are excluded
							' by the filter itself.
							keytab = dsShared.Tables("SCADEN").Select("sc_conto  = " & drTestaPartita("pn_conto").ToString() & _
																		" and sc_annpar = " & drTestaPartita("pn_annpar").ToString() & _
																		" and sc_alfpar = " & CStrSQL(drTestaPartita("pn_alfpar").ToString()) & _
																		" and sc_numpar = " & drTestaPartita("pn_numpar").ToString() & _
																		" and sc_integr = " & CStrSQL(Me.strPnint) & _
																		" and sc_flsaldato <> 'S'")
							' With no open instalments, bIsNewPart tells whether the partita has
							' instalments that are all settled (False) or none at all (True). Only
							' True allows a default instalment to be created further down.
							If keytab.Length = 0 Then
								'Se la chiave non esiste allora esiste primanota che non è più tale nell'archivio
								keytab = dsShared.Tables("SCADEN").Select("sc_conto  = " & drTestaPartita("pn_conto").ToString() & _
																		" and sc_annpar = " & drTestaPartita("pn_annpar").ToString() & _
																		" and sc_alfpar = " & CStrSQL(drTestaPartita("pn_alfpar").ToString()) & _
																		" and sc_integr = " & CStrSQL(Me.strPnint) & _
																		" and sc_numpar = " & drTestaPartita("pn_numpar").ToString())
								If keytab.Length > 0 Then
									'Riga di primanota NON precedentemente caricata
									bIsNewPart = False
								Else
									'E' una riga di PRINOT che già non appartiene più alla partita
									'quindi non dovra concorrere al piano di incassi-pagamenti
									bIsNewPart = True
								End If
								dImpCalcolato = 0
							Else
								bIsNewPart = False
								For i = 0 To keytab.Length - 1
									dImpCalcolato += NTSCDec(keytab(i).Item("sc_importo"))
								Next
							End If

							If dImpCalcolato <> dImpAggiornato Then
								' Here i holds the number of instalments already settled by this
								' journal line's own registration (date and number); any such
								' instalment blocks automatic reconciliation.
								i = dsShared.Tables("SCADEN").Select("sc_conto  = " & drTestaPartita("pn_conto").ToString() & _
																		" and sc_annpar = " & drTestaPartita("pn_annpar").ToString() & _
																		" and sc_alfpar = " & CStrSQL(drTestaPartita("pn_alfpar").ToString()) & _
																		" and sc_numpar = " & drTestaPartita("pn_numpar").ToString() & _
																		" and sc_integr = " & CStrSQL(Me.strPnint) & _
																		" and sc_dtsaldato = " & CDataSQL(drTestaPartita("pn_datreg").ToString()) & _
																		" and sc_rgsaldato = " & drTestaPartita("pn_numreg").ToString() & _
																		" and sc_flsaldato = 'S'").Length

								'Calcolo le rate congelate in primanota
								x = dsShared.Tables("SCADEN").Select("sc_conto  = " & drTestaPartita("pn_conto").ToString() & _
																			" and sc_annpar = " & drTestaPartita("pn_annpar").ToString() & _
																			" and sc_alfpar = " & CStrSQL(drTestaPartita("pn_alfpar").ToString()) & _
																			" and sc_numpar = " & drTestaPartita("pn_numpar").ToString() & _
																			" and sc_integr = " & CStrSQL(Me.strPnint) & _
																			" and sc_flsaldato = 'N' and sc_codincdiff <> 0").Length

								'L'ultimo calcolo a video non è andato a buon fine, allora esiste o sbilanciamento dovuto
								'alla composizione del piano di rate oppure non è stata ancora calcolata la Primanota
								'del documento che si va ad inserire
								'SE la primanota del doc. è già riportabile e coincide con la diff. del piano rate
								'allora chiudiamo le rate cpn la data della prima nota
								If bAutoCollegaScadenze And _
									  i = 0 And x = 0 And _
										  Not bIsNewPart And _
										  dImpCalcolato = (dImpPrinot * -1) Then
									' Reached when the open instalments exactly offset the
									' on-screen amount, e.g. dImpCalcolato 100 and dImpPrinot
									' -100. Those instalments are then closed with this
									' registration's date and number.
									Dim keytab1() As DataRow
									' Instalments created by the current registration (same
									' sc_datreg and sc_numreg) and those with sc_codincdiff are
									' excluded, so they stay open.
									keytab1 = dsShared.Tables("SCADEN").Select("sc_conto  = " & drTestaPartita("pn_conto").ToString() & _
																		" and sc_annpar = " & drTestaPartita("pn_annpar").ToString() & _
																		" and sc_alfpar = " & CStrSQL(drTestaPartita("pn_alfpar").ToString()) & _
																		" and sc_numpar = " & drTestaPartita("pn_numpar").ToString() & _
																		" and sc_integr = '" & Me.strPnint & "' and sc_flsaldato <> 'S' and sc_codincdiff = 0" & _
																		" and not(sc_datreg = " & CDataSQL(strDatreg) & " and sc_numreg = " & lNumeroReg.ToString() & ")")

									For i = 0 To keytab1.Length - 1
										keytab1(i)("sc_flsaldato") = "S"
										keytab1(i)("sc_dtsaldato") = NTSCDate(strDatreg)
										keytab1(i)("sc_rgsaldato") = lNumeroReg
									Next

									If keytab1.Length = 0 Then
										' When nothing qualifies for closing, control moves to the
										' creation-or-error path under ScadenzeNonTrovate.
										GoTo ScadenzeNonTrovate
									End If
								ElseIf bAutoCollegaScadenze And _
								  i = 0 And x = 0 And _
									  Not bIsNewPart _
								  And Math.Abs(dImpCalcolato) > Math.Abs(dImpPrinot) And bSaldaESpezzaAutScadenzaUnica Then
									' Reached when the open amount exceeds the paid amount and
									' bSaldaESpezzaAutScadenzaUnica is set. It works only on
									' instalments without currency amounts, and needs exactly one
									' of them.
									Dim keytab1() As DataRow
									keytab1 = dsShared.Tables("SCADEN").Select("sc_conto  = " & drTestaPartita("pn_conto").ToString() & _
																		" and sc_annpar = " & drTestaPartita("pn_annpar").ToString() & _
																		" and sc_alfpar = " & CStrSQL(drTestaPartita("pn_alfpar").ToString()) & _
																		" and sc_numpar = " & drTestaPartita("pn_numpar").ToString() & _
																		" and sc_integr = '" & Me.strPnint & "' and sc_flsaldato <> 'S' and sc_codincdiff = 0" & _
																		" and not(sc_datreg = " & CDataSQL(strDatreg) & " and sc_numreg = " & lNumeroReg.ToString() & ")" & _
																		" AND sc_codvalu = 0 AND sc_impval = 0 AND sc_impvalda = 0")

									If keytab1.Length = 1 Then

										' ATTENZIONE! Considerare sempre rate aperte senza sollecito!!!

										' Crea una copia della rata senza sollecito
										dttScaden.Clear()
										' Clone gives an empty table with SCADEN's schema, so the
										' imported copy can be edited without touching the
										' original row.
										dttScaden.Dispose()

										dttScaden = dsShared.Tables("SCADEN").Clone

										dttScaden.ImportRow(keytab1(0))
										' Worked split: with dImpCalcolato 300 and dImpPrinot
										' -100, the copy gets sc_importo 100 and sc_importoda
										' -100. For a "D" instalment, sc_importoda is then turned
										' positive to 100.
										dttScaden.Rows(0)("sc_importo") = dImpPrinot * -1
										dttScaden.Rows(0)("sc_importoda") = dImpPrinot
										If NTSCStr(dttScaden.Rows(0)("sc_darave")) = "D" And NTSCDec(dttScaden.Rows(0)("sc_importoda")) < 0 Then
											dttScaden.Rows(0)("sc_importoda") = NTSCDec(dttScaden.Rows(0)("sc_importoda")) * -1
										End If

										' Sorting by sc_numrata descending puts the highest
										' instalment number first. The filter is looser than
										' keytab1's, so at least one row exists; with instalments
										' 1 to 3 the copy becomes number 4.
										drRateOrig = dsShared.Tables("SCADEN").Select("sc_conto  = " & drTestaPartita("pn_conto").ToString() & _
																	" and sc_annpar = " & drTestaPartita("pn_annpar").ToString() & _
																	" and sc_alfpar = " & CStrSQL(drTestaPartita("pn_alfpar").ToString()) & _
																	" and sc_numpar = " & drTestaPartita("pn_numpar").ToString() & _
																	" and sc_integr = '" & Me.strPnint & "'", "sc_numrata DESC")(0)


										dttScaden.Rows(0)("sc_numrata") = NTSCInt(drRateOrig("sc_numrata")) + 1


										' The new copy carries the paid part and is settled
										' immediately by this registration.
										dttScaden.Rows(0)("sc_flsaldato") = "S"
										dttScaden.Rows(0)("sc_dtsaldato") = NTSCDate(strDatreg)
										dttScaden.Rows(0)("sc_rgsaldato") = lNumeroReg

										' The xx_spezzascad column is written only when the SCADEN
										' schema contains it.
										If dttScaden.Columns.Contains("xx_spezzascad") Then
											dttScaden.Rows(0)("xx_spezzascad") = "S"
										End If

										dsShared.Tables("SCADEN").ImportRow(dttScaden.Rows(0))

										dttScaden.Clear()
										dttScaden.Dispose()

										' Ricalcola la rata da saldare
										keytab1(0)("sc_importo") = dImpCalcolato - (dImpPrinot * -1)
										' The original keeps the remainder: 300 - 100 gives
										' sc_importo 200 and sc_importoda -200, which becomes 200
										' for a "D" instalment.
										keytab1(0)("sc_importoda") = (dImpCalcolato - (dImpPrinot * -1)) * -1
										If NTSCStr(keytab1(0)("sc_darave")) = "D" And NTSCDec(keytab1(0)("sc_importoda")) < 0 Then
											keytab1(0)("sc_importoda") = NTSCDec(keytab1(0)("sc_importoda")) * -1
										End If

										' Commits the split so both rows count as unchanged data
										' for later Selects and for any RejectChanges.
										dsShared.Tables("SCADEN").AcceptChanges()
									Else
										GoTo ScadenzeNonTrovate
									End If
								Else

ScadenzeNonTrovate:
									' A default instalment is built only when the partita has no
									' instalments at all, has a positive number, and a default
									' payment code nCodpagRDDefault is configured; otherwise the
									' mismatch is reported.
									If bIsNewPart And NTSCInt(drTestaPartita("pn_numpar")) > 0 And nCodpagRDDefault > 0 Then

										' Loads the account's master record into dttAnag; its
										' first row supplies the agent code further down, so the
										' lookup must return a row.
										oCldPrin.ValCodiceDb(drTestaPartita("pn_conto").ToString(), _
											strDittaCorrente, _
											"ANAGRA", "N", "", dttAnag, "", "", "")

										dsShared.Tables("SCADEN").Rows.Add(dsShared.Tables("SCADEN").NewRow)

										' A newly added row is the last one in the collection, so
										' the last index retrieves it.
										drRate = dsShared.Tables("SCADEN").Rows(dsShared.Tables("SCADEN").Rows.Count - 1)

										drRate("codditt") = strDittaCorrente
										drRate("sc_conto") = drTestaPartita("pn_conto")
										drRate("sc_annpar") = drTestaPartita("pn_annpar")
										drRate("sc_alfpar") = drTestaPartita("pn_alfpar")
										drRate("sc_numpar") = drTestaPartita("pn_numpar")
										drRate("sc_numrata") = 1
										drRate("sc_datsca") = NTSCDate(strDatreg)
										drRate("sc_causale") = dttTabcauc.Rows(0)("tb_codcauc")
										drRate("sc_descr") = DBNull.Value
										drRate("sc_darave") = drTestaPartita("pn_darave")
										' The amount is signed by pn_darave: with xx_importoda 50,
										' an "A" line gives sc_importo -50 while sc_importoda
										' stays 50. The currency amounts follow the same rule.
										drRate("sc_importo") = IIf(drTestaPartita("pn_darave").ToString() = "A", NTSCDec(drTestaPartita("xx_importoda")) * -1, NTSCDec(drTestaPartita("xx_importoda")))
										drRate("sc_importoda") = NTSCDec(drTestaPartita("xx_importoda"))
										' Falls back to the registration date when no document
										' date is set.
										drRate("sc_datdoc") = IIf(strDatdoc.Trim() <> "", NTSCDate(strDatdoc), NTSCDate(strDatreg))
										drRate("sc_alfdoc") = strAlfDoc
										drRate("sc_numdoc") = lNumdoc
										drRate("sc_insolu") = "N"
										drRate("sc_codpaga") = nCodpagRDDefault
										drRate("sc_tippaga") = 3
										drRate("sc_codbanc") = 0
										drRate("sc_sollec") = 0
										drRate("sc_codvalu") = drTestaPartita("pn_codvalu")
										drRate("sc_impval") = IIf(drTestaPartita("pn_darave").ToString() = "A", NTSCDec(drTestaPartita("xx_impvalda")) * -1, NTSCDec(drTestaPartita("xx_impvalda")))
										drRate("sc_impvalda") = NTSCDec(drTestaPartita("xx_impvalda"))

										drRate("sc_codcage") = dttAnag.Rows(0)("an_agente")
										drRate("sc_abi") = 0
										drRate("sc_cab") = 0
										drRate("sc_numcc") = " "
										drRate("sc_controp") = 0
										drRate("sc_cambio") = drTestaPartita("pn_cambio")
										drRate("sc_impfat") = dTotDoc
										drRate("sc_salcon") = " "
										drRate("sc_banc1") = " "
										drRate("sc_banc2") = " "
										drRate("sc_flsta") = "N"
										drRate("sc_fldis") = "N"
										drRate("sc_flsaldato") = "N"
										drRate("sc_dtdist") = DBNull.Value
										drRate("sc_opdist") = DBNull.Value
										drRate("sc_dtsaldato") = DBNull.Value
										drRate("sc_coddest") = 0
										drRate("sc_bolli") = 0
										drRate("sc_speins") = 0
										drRate("sc_anneff") = 0
										drRate("sc_numeff") = 0
										drRate("sc_anndist") = 0
										drRate("sc_numdist") = 0
										drRate("sc_datreg") = NTSCDate(strDatreg)
										drRate("sc_numreg") = lNumeroReg
										drRate("sc_rgsaldato") = 0
										drRate("sc_integr") = strPnint
										drRate("sc_numprot") = 0
										drRate("sc_alfpro") = " "
										drRate("sc_commeca") = 0
										drRate("sc_subcommeca") = " "
										drRate("sc_cauval") = DBNull.Value
										' dttAnag is emptied and reused for the payment-code
										' lookup, whose first row supplies sc_codstpg.
										dttAnag.Clear()
										' Leggo il codice del tipo di pagamento (R.D.)
										oCldPrin.ValCodiceDb(drRate("sc_codpaga").ToString(), _
															 strDittaCorrente, _
															 "TABPAGA", "N", "", dttAnag, "", "", "")
										drRate("sc_codstpg") = dttAnag.Rows(0)("tb_codstpg")

										drRate("sc_dtprevip") = NTSCDate(strDatreg)
										drRate("sc_tipcvs") = " "
										' Commits the generated instalment so the next iteration's
										' Selects see it as existing.
										dsShared.Tables("SCADEN").AcceptChanges()

									Else
										' Reports both figures, formatted with oApp.FormatImporti,
										' together with the account and partita, then fails the
										' check.
										Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128000059997154512, _
											"CONTO |" & drTestaPartita("pn_conto").ToString() & _
											"|: Saldo partita (|" & dImpAggiornato.ToString(oApp.FormatImporti) & _
											"|) e somma scadenze aperte (|" & dImpCalcolato.ToString(oApp.FormatImporti) & _
											"|) diverse sulla partita |" & drTestaPartita("pn_numpar").ToString() & "/" & _
											drTestaPartita("pn_alfpar").ToString() & " " & drTestaPartita("pn_annpar").ToString() & "|)")))

										Return False
									End If

								End If

							End If

						End If
					End With

				Next

			End If

			' Reached only when no check failed, including the case where PRINOT is empty.
			Return True

		Catch exc As Exception
			' Undoes only SCADEN changes made since the last AcceptChanges; deletions, closings
			' and splits already committed remain.
			dsShared.Tables("SCADEN").RejectChanges()
			' Depending on GestErrorCallThrow, the error is either rethrown as an NTSException or
			' sent as a remote event. In the second case the function returns the default False.
			If GestErrorCallThrow() Then Throw New NTSException(GestError(exc, Me, "", oApp.InfoError, "", False))
			Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(exc, Me, "", oApp.InfoError, "", False)))
		Finally
			' dttScaden is released here on every path, including when it was never replaced by a
			' clone.
			dttScaden.Clear()
			dttScaden.Dispose()
		End Try


	End Function


End Class
