' Validates an accounting registration, with its IVA grid, counterpart lines, analytic rows and
' scadenze, before it is saved or deleted, and prepares the shared rows for the write. With state
' "D" only the deletion checks run. Otherwise the IVA grid is checked and totalled and the PRINOT
' lines are normalised and stamped. Then come, in order, balance, permissions, mandatory fields,
' sequence, protocol numbers, scadenze, the TestPreSalva helpers and the declaration-of-intent
' plafond. Everything is read from and written to the dsShared tables and class fields, so the
' method changes them even when it returns False; messages and questions reach the user through
' ThrowRemoteEvent, and the first blocking failure returns False.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD


Partial Public Class CLECGPRIN
	Inherits CLE__BASN



	''' <summary>
	''' Returns True only after every check below passes. Each failure path raises a message and
	''' returns False at once, so the order of the checks decides which message the user sees first.
	''' </summary>
	Public Overridable Function TestPresalva(ByVal strState As String) As Boolean

		Dim nRigheValide As Integer = 0
		Dim i As Integer = 0
		Dim nTotDocGenerato As Decimal = 0
		Dim strMess As String = ""
		' Scratch table reused for many unrelated lookups: ValCodiceDb results, cloned scadenze
		' and server reads. Each use overwrites or clears the previous content, so nothing in it
		' carries over from one block to the next.
		Dim dttDoc As New DataTable
		' Reused for several unrelated row filters: valid PRINOT lines, matching SCADEN rows, and
		' MOVIVA rows by purchase type or by indetraibile.
		Dim rowsScadFilter() As DataRow = Nothing
		Dim dTotDare As Decimal = 0
		Dim dTotAvere As Decimal = 0
		Dim dTotDareVal As Decimal = 0
		Dim dTotAvereVal As Decimal = 0
		Dim dTotImp As Decimal = 0
		Dim dTotIva As Decimal = 0
		' Questions are raised through ThrowRemoteEvent and RetValue is read straight after the
		' call, so the receiver must answer before the call returns. "NO" (or "CANCEL" for
		' MSG_CANCOK) stops the save.
		Dim MsgConfirm As NTSEventArgs = Nothing
		Dim nNumProt As Integer = 0
		Dim strValuta As String = ""
		Dim bCaucDiffIVA As Boolean = False
		Dim strTipoAnagr As String = ""
		Dim bErr As Boolean = False
		Dim dsDoc As DataSet = Nothing
		Dim dImpMaxPlaf As Decimal = 0
		Dim nTotDocCG As Decimal = 0
		Dim nTotImpControlla As Decimal = 0
		Dim nTotDocControlla As Decimal = 0
		Dim nApplicaDiff As Decimal = 1
		Dim nTotDocMG As Decimal = 0
		Dim dImpPlaf As Decimal = 0
		Dim bRegTrovata As Boolean = False
		Dim nPercImportoUtilizzato As Decimal = 0
		Dim MsgConfirmDic As NTSEventArgs = Nothing
		Dim bTargetCodiva As Boolean = False
		Dim nRiga As Integer = 0
		' Set when the PRINOT lines carry different currency codes; it suppresses the currency
		' balance warning further down.
		Dim bFlErrCoMovin As Boolean = False
		Dim strTipork As String


		Try

			' Controlli da fare prima della cancellazione
			If strState = "D" Then

				' On the deletion path ("D") only the checks up to the end of this block run, none
				' of the grid or balance tests, and the function returns True once they all pass.
				' The first failing check wins, so the deferred-IVA message takes precedence over
				' the generic lock messages.
				If bRegistrazIva And nIvaDiff > 0 And bBloccaIva Then
					ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128000929044802784, "La registrazione non è cancellabile in quanto la fattura gestisce l'IVA ad esegibilità differita ed è stata incassata/pagata.  Prima di cancellare la fattura occorre cancellare gli incassi/pagamenti.")))
					TestPresalva = False
					Exit Function
				End If

				If bRegNonModifCanc Then
					ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128000929082957648, "ATTENZIONE: la registrazione non può essere cancellata. Se è stata generata in automatico, la cancellazione può essere eseguita solo dal programma che l'ha creata!")))
					TestPresalva = False
					Exit Function
				End If

				If bRegistrazIva And bBloccaIva Then
					ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128000929110296960, "ATTENZIONE: la registrazione non può essere cancellata. Risulta essere stampata sui registri IVA e non è stata digitata la password corretta in fase di apertura registrazione!")))
					TestPresalva = False
					Exit Function
				End If

				' With access configuration on, deletion needs the CANC right on the current
				' causal. For an existing registration whose nCodCaucOpen is nonzero and differs
				' from tb_codcauc, it also needs the right on nCodCaucOpen. Both checks read the
				' first row of dttTabcauc, which must exist.
				If oApp.oGvar.bGestAccconf Then
					If nCodCaucOpen <> 0 And Not nCodCaucOpen = NTSCInt(dttTabcauc.Rows(0)("tb_codcauc")) And Not bNew Then
						If Not DirectCast(oCleComm, CLELBMENU).AccconfCheck(dttAccconf, "CANC", strDittaCorrente, "1", "", 0, 0, 0, nCodCaucOpen) Then
							ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129543487919130860, "Utente non abilitato alla cancellazione di registrazioni con causale di apertura |'" & nCodCaucOpen.ToString & "'|")))
							TestPresalva = False
							Exit Function
						End If
					End If
					If Not DirectCast(oCleComm, CLELBMENU).AccconfCheck(dttAccconf, "CANC", strDittaCorrente, "1", "", 0, 0, 0, NTSCInt(dttTabcauc.Rows(0)("tb_codcauc"))) Then
						ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129542693300927735, "Utente non abilitato alla cancellazione di registrazioni con causale |'" & NTSCInt(dttTabcauc.Rows(0)("tb_codcauc")).ToString & "'|")))
						TestPresalva = False
						Exit Function
					End If
				End If

				' The same three helper checks run again on the save path below; here they receive
				' "D" as the state.
				If Not TestPreSalvaProfess(strState) Then
					TestPresalva = False
					Exit Function
				End If

				If Not TestPreSalvaRitenute(strState) Then
					TestPresalva = False
					Exit Function
				End If

				If Not TestPreSalvaCespiti(strState) Then
					TestPresalva = False
					Exit Function
				End If

				TestPresalva = True
				Exit Function
			End If

			' A blank description or series is stored as a single space rather than an empty
			' string. The PRINOT, PRIANA and PRIANA2 fields written below therefore get a
			' one-character value, and the series length test later sees at least one character.
			If strDescr = "" Then strDescr = " "
			If strAlfDoc = "" Then strAlfDoc = " "

			' Test Completamento delle righe dell'IVA

			If bRegistrazIva Then
				' IVA registrations need a customer/supplier account and at least one MOVIVA row
				' before any row-level check runs.
				If lContoCF = 0 Then
					ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127997739111387071, "Nelle registrazioni IVA il codice conto CF è obbligatorio. Impostarlo prima di salvare!")))
					TestPresalva = False
					Exit Function
				End If
				If dsShared.Tables("MOVIVA").Rows.Count = 0 Then
					ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127997741067393627, "Nelle registrazioni IVA deve essere inserita almeno una riga nella griglia IVA. Inserirla prima di salvare!")))
					TestPresalva = False
					Exit Function
				End If
				' The document number is checked only when either option is active and both the
				' account and the number are set. When ControllaNumdoc fails, strMess is shown and
				' the save carries on; this is not a blocking error.
				If (bControllaNumdoc Or nVerDocIva <> 0) And lContoCF <> 0 And lNumdoc <> 0 Then
					If Not oCldPrin.ControllaNumdoc(strDittaCorrente, strDatreg, lNumeroReg, bControllaNumdoc, lContoCF, lNumdoc, strAlfDoc, strDatdoc, strAlfpro2, nNumpro2, nVerDocIva, strMess) Then
						ThrowRemoteEvent(New NTSEventArgs("", strMess))
					End If
				End If

				' bCaucDiffIVA makes the account-mismatch question below appear at most once per
				' save. After the first mismatch, whatever the answer, later rows skip the test.
				bCaucDiffIVA = False
				' Sums the taxable base and the tax with sign +1 for D rows and -1 for any other
				' value, and validates each row; the first incomplete row aborts. Example: two A
				' rows with base 100 and 50 and tax 22 and 11 give dTotImp = -150 and dTotIva =
				' -33.
				For i = 0 To dsShared.Tables("MOVIVA").Rows.Count - 1
					dTotImp += NTSCDec(dsShared.Tables("MOVIVA").Rows(i)("mi_imponib")) * NTSCInt(IIf(dsShared.Tables("MOVIVA").Rows(i)("mi_darave").ToString = "D", 1, -1))
					dTotIva += NTSCDec(dsShared.Tables("MOVIVA").Rows(i)("mi_importo")) * NTSCInt(IIf(dsShared.Tables("MOVIVA").Rows(i)("mi_darave").ToString = "D", 1, -1))

					If NTSCInt(dsShared.Tables("MOVIVA").Rows(i)("mi_CODIVA")) = 0 Then
						ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129040466184171704, "Nella griglia IVA sono presenti righe senza codice IVA. Completarle prima di salvare")))
						TestPresalva = False
						Exit Function
					End If

					If NTSCInt(dsShared.Tables("MOVIVA").Rows(i)("mi_COnto")) = 0 Then
						ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127990635944375000, "Nella griglia IVA sono presenti righe senza sottoconto IVA. Completarle prima di salvare")))
						TestPresalva = False
						Exit Function
					End If

					' The three flags count as unset only when they are exactly one space; an
					' empty string or DBNull gives "" and passes.
					If dsShared.Tables("MOVIVA").Rows(i)("mi_flcee").ToString = " " Then
						ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127990635900312500, "Nella griglia IVA sono presenti righe con 'Natura operazione' non inpostata. Completarle prima di salvare")))
						TestPresalva = False
						Exit Function
					End If
					If dsShared.Tables("MOVIVA").Rows(i)("mi_flrsm1").ToString = " " Then
						ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127990635878750000, "Nella griglia IVA sono presenti righe con 'RSM Cessioni' non inpostata. Completarle prima di salvare")))
						TestPresalva = False
						Exit Function
					End If
					If dsShared.Tables("MOVIVA").Rows(i)("mi_flrsm2").ToString = " " Then
						ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127990635856093750, "Nella griglia IVA sono presenti righe con 'RSM Acquisti' non inpostata. Completarle prima di salvare")))
						TestPresalva = False
						Exit Function
					End If


					' Test della sezione DARE/AVERE
					If dttTabcauc.Rows(0).Item("tb_tipmov").ToString = "E" And Not bCaucDiffIVA Then
						' For E causals, a row on the tb_segnoiva side must use lCurContiva1, and
						' a row on the tb_segnoiva2 side must use lCurContiva2. A zero causal
						' account disables that half of the test, and the side comparison ignores
						' case.
						If NTSCStr(dsShared.Tables("MOVIVA").Rows(i)("mi_darave")).ToUpper = NTSCStr(dttTabcauc.Rows(0).Item("tb_segnoiva")).ToUpper Then
							If NTSCInt(dsShared.Tables("MOVIVA").Rows(i)("mi_conto")) <> lCurContiva1 And lCurContiva1 <> 0 Then
								bCaucDiffIVA = True
								MsgConfirm = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 128831301414304000, "Nella griglia del castelletto IVA sono presenti righe con conto IVA diverso da quello indicato nella causale contabile a parità di sezione DARE/AVERE. Confermi ugualmente?"))
								ThrowRemoteEvent(MsgConfirm)
								If MsgConfirm.RetValue = "NO" Then
									TestPresalva = False
									Exit Function
								End If
							End If
						End If
						If NTSCStr(dsShared.Tables("MOVIVA").Rows(i)("mi_darave")).ToUpper = NTSCStr(dttTabcauc.Rows(0).Item("tb_segnoiva2")).ToUpper Then
							If NTSCInt(dsShared.Tables("MOVIVA").Rows(i)("mi_conto")) <> lCurContiva2 And lCurContiva2 <> 0 Then
								bCaucDiffIVA = True
								MsgConfirm = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 128831302054684000, "Nella griglia del castelletto IVA sono presenti righe con conto IVA diverso da quello indicato nella causale contabile a parità di sezione DARE/AVERE. Confermi ugualmente?"))
								ThrowRemoteEvent(MsgConfirm)
								If MsgConfirm.RetValue = "NO" Then
									TestPresalva = False
									Exit Function
								End If
							End If
						End If
					End If

					' mi_datreg3 is taken from the IVA competence date when strGestdtciva is "R",
					' and from the registration date otherwise.
					dsShared.Tables("MOVIVA").Rows(i)("mi_datreg3") = IIf(strGestdtciva = "R", NTSCDate(strDtcomiva), NTSCDate(strDatreg))

					' A row whose register type equals strTregiva1 gets protocol 1; every other
					' row, blank register types included, gets protocol 2.
					If NTSCStr(dsShared.Tables("MOVIVA").Rows(i)("mi_tregiva")) = strTregiva1 Then
						dsShared.Tables("MOVIVA").Rows(i)("mi_alfpro") = strAlfpro1
						dsShared.Tables("MOVIVA").Rows(i)("mi_numpro") = nNumpro1
					Else
						dsShared.Tables("MOVIVA").Rows(i)("mi_alfpro") = strAlfpro2
						dsShared.Tables("MOVIVA").Rows(i)("mi_numpro") = nNumpro2
					End If

				Next i

				' Test di concordanza tra Tot Doc e Totale Castelletto IVA
				If strSegnoContoCf = "D" Then
					' Turns the document total into the same D-positive sign as the grid sums.
					' Example: customer account on D with total 122, and grid rows on A with 100
					' and 22. Then dTotImp + dTotIva = -122 and nTotDocGenerato = -122, so they
					' agree.
					nTotDocGenerato = dTotDoc * (-1)
				Else
					nTotDocGenerato = dTotDoc
				End If

				' With a single register the total must equal base plus tax. With a second
				' register (nRegiva2 <> 0) it is compared with the base only.
				If nRegiva2 = 0 Then
					If Not dTotImp + dTotIva = nTotDocGenerato Then
						' The BloccaTotdocDiversoCastIva setting turns the yes/no warning into a
						' password prompt. The typed value is compared, ignoring case, with the
						' PwdTotdocDiversoCastIva setting, and any mismatch stops the save.
						If CBool(oCldPrin.GetSettingBus("Bscgprin", "Opzioni", ".", "BloccaTotdocDiversoCastIva", "0", " ", "0")) Then
							MsgConfirm = New NTSEventArgs("INPUTPWD", oApp.Tr(Me, 129115003132705079, "Tot.documento (|" & nTotDocGenerato.ToString(oApp.FormatImporti) & "|) diverso dalla somma imponibile/imposta (|" & (dTotImp + dTotIva).ToString(oApp.FormatImporti) & "|). Inserire la password per proseguire"))
							ThrowRemoteEvent(MsgConfirm)
							If UCase(MsgConfirm.RetValue) <> UCase(oCldPrin.GetSettingBus("Bscgprin", "Opzioni", ".", "PwdTotdocDiversoCastIva", "nts", " ", "nts")) Then
								TestPresalva = False
								Exit Function
							End If
						Else
							MsgConfirm = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 127997743623735597, "Tot.documento (|" & nTotDocGenerato.ToString(oApp.FormatImporti) & "|) diverso dalla somma imponibile/imposta (|" & (dTotImp + dTotIva).ToString(oApp.FormatImporti) & "|). Confermi ugualmente?"))
							ThrowRemoteEvent(MsgConfirm)
							If MsgConfirm.RetValue = "NO" Then
								TestPresalva = False
								Exit Function
							End If
						End If
					End If
				Else
					If Not dTotImp = nTotDocGenerato Then
						' For E causals the warning below is given only when every MOVIVA row has
						' xx_revcharge other than 'N'. With at least one 'N' row nothing is
						' checked here; other causal types are always checked.
						If NTSCStr(dttTabcauc.Rows(0).Item("tb_tipmov")) = "E" And Not dsShared.Tables("MOVIVA").Select("xx_revcharge <> 'N'").Length = dsShared.Tables("MOVIVA").Rows.Count Then
							'se è un acquisto con reverse charge non fare questo controllo
						Else
							If CBool(oCldPrin.GetSettingBus("Bscgprin", "Opzioni", ".", "BloccaTotdocDiversoCastIva", "0", " ", "0")) Then
								MsgConfirm = New NTSEventArgs("INPUTPWD", oApp.Tr(Me, 129115004080849610, "Tot.documento (|" & nTotDocGenerato.ToString(oApp.FormatImporti) & "|) diverso dalla somma imponibile (|" & dTotImp.ToString(oApp.FormatImporti) & "|). Inserire la password per proseguire"))
								ThrowRemoteEvent(MsgConfirm)
								If UCase(MsgConfirm.RetValue) <> UCase(oCldPrin.GetSettingBus("Bscgprin", "Opzioni", ".", "PwdTotdocDiversoCastIva", "nts", " ", "nts")) Then
									TestPresalva = False
									Exit Function
								End If
							Else
								MsgConfirm = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 129089090733193359, "Tot.documento (|" & nTotDocGenerato.ToString(oApp.FormatImporti) & "|) diverso dalla somma imponibile (|" & dTotImp.ToString(oApp.FormatImporti) & "|). Confermi ugualmente?"))
								ThrowRemoteEvent(MsgConfirm)
								If MsgConfirm.RetValue = "NO" Then
									TestPresalva = False
									Exit Function
								End If
							End If
						End If
					End If
				End If

				'   tb_tipmov=E (acquisti): può esserci il reverse charge
				If NTSCStr(dttTabcauc.Rows(0).Item("tb_tipmov")) = "E" Then

					'se nella griglia/registrazione corrente non ci sono righe con reverse charge
					If dsShared.Tables("MOVIVA").Select("xx_revcharge <> 'N'").Length = 0 Then

						'e se non ci sono righe IVA con la sezione del conto cliente/fornitore
						If dsShared.Tables("MOVIVA").Select("mi_darave = " & CStrSQL(strSegnoContoCf)).Length = 0 Then

							' Only for E causals where no MOVIVA row is flagged for reverse charge
							' and no row lies on the customer/supplier side strSegnoContoCf.
							' MSG_NOYES is used, and only "NO" stops the save.
							MsgConfirm = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 130967405147962754, "Attenzione: Si sta registrando un documento IVA con causale di tipo 'Reverse charge', " & vbCrLf &
								"ma non è stato indicato nel castelletto IVA nessun codice IVA con 'Rev. charge italia' diverso da 'NO'" & vbCrLf &
								"e non è stata inserita manualmente nessuna riga IVA collegata al reg. IVA vendite." & vbCrLf &
								"Non verranno inseriti riferimenti al documento sul registro IVA Vendite." & vbCrLf &
								"Confermi ugualmente?"))
							ThrowRemoteEvent(MsgConfirm)
							If MsgConfirm.RetValue = "NO" Then
								TestPresalva = False
								Exit Function
							End If

						End If
					End If
				End If
			End If

			' Normalises every PRINOT row before the totals, placeholder rows included. It writes
			' the signed pn_importo and pn_impval, the document fields, the competence dates and
			' the user, and resets the fields this screen always clears.
			For i = 0 To dsShared.Tables("PRINOT").Rows.Count - 1

				With dsShared.Tables("PRINOT").Rows(i)

					' The D side wins when either the base or the currency dare is nonzero;
					' otherwise avere is negated. Example: avere 50.00 gives pn_importo -50.00,
					' and dare 80.00 gives +80.00.
					If NTSCDec(.Item("pn_dare")) <> 0 Or NTSCDec(.Item("pn_dareval")) <> 0 Then

						.Item("pn_importo") = .Item("pn_dare")
						.Item("pn_impval") = .Item("pn_dareval")

					Else

						.Item("pn_importo") = NTSCDec(.Item("pn_avere")) * (-1)
						.Item("pn_impval") = NTSCDec(.Item("pn_avereval")) * (-1)

					End If

					' A blank document date is stored as DBNull rather than converted.
					If strDatdoc.Trim = "" Then
						.Item("pn_datdoc") = System.DBNull.Value
					Else
						.Item("pn_datdoc") = NTSCDate(strDatdoc)
					End If
					.Item("pn_alfdoc") = strAlfDoc
					.Item("pn_numdoc") = lNumdoc
					.Item("pn_escomp") = nEscompCorr
					.Item("pn_tregiva") = " "
					.Item("pn_nregiva") = 0
					.Item("pn_codiva") = 0
					.Item("pn_aliqiva") = 0
					.Item("pn_contocf") = 0
					.Item("pn_indetr") = 0

					' Only IVA registrations copy protocol 1 onto the lines; otherwise the
					' existing pn_numpro and pn_alfpro stay as they are.
					If bRegistrazIva Then
						.Item("pn_numpro") = nNumpro1
						.Item("pn_alfpro") = strAlfpro1
					End If

					.Item("pn_tipacq") = " "
					.Item("pn_codccos") = 0

					.Item("pn_ultdesc") = " "
					.Item("pn_dtcomiva") = NTSCDate(strDtcomiva)
					' pn_ultagg keeps only the date part of the current time.
					.Item("pn_ultagg") = NTSCDate(Date.Now.ToShortDateString)
					.Item("pn_opnome") = oApp.User.Nome
					.Item("pn_dtcomplaf") = NTSCDate(strDtcomplaf)
					.Item("pn_rigaiva") = 0

					' Testo il numero partita per le causali non Z e non R
					If dttTabcauc.Rows(0).Item("tb_tipmov").ToString <> "Z" And dttTabcauc.Rows(0).Item("tb_tipmov").ToString <> "R" Then

						' Causals of type Z and R skip this test. A line with partite 'S', an
						' xx_tipo other than 'S' and a pn_numpar below 1 asks for confirmation,
						' unless the DisabilitaTestNumparZero setting is on.
						If .Item("pn_partite").ToString = "S" And .Item("xx_tipo").ToString <> "S" And NTSCInt(.Item("pn_numpar")) < 1 Then
							' 28/11/2000 numpar errato dovrebbe essere >=1
							If Not CBool(oCldPrin.GetSettingBus("BSCGPRIN", "OPZIONI", ".", "DisabilitaTestNumparZero", "0", " ", "0")) Then
								MsgConfirm = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 129040466348080052, "Il numero partita dovrebbe essere maggiore di 0 sulla riga intestata al conto |" & .Item("pn_conto").ToString & "|: proseguo ugualmente?"))
								ThrowRemoteEvent(MsgConfirm)
								If MsgConfirm.RetValue = "NO" Then
									TestPresalva = False
									Exit Function
								End If
							End If
						End If

					End If

					' A currency code with a zero exchange rate is a hard error.
					If NTSCInt(.Item("pn_codvalu")) <> 0 And NTSCDec(.Item("pn_cambio")) = 0 Then
						ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128382134922468775, "Sono presenti righe nel castelletto contropartite con codice valuta impostata e cambio uguale a 0")))
						TestPresalva = False
						Exit Function
					End If

					' Lines flagged xx_accperi 'S' need pn_datini strictly before pn_datfin; equal
					' dates also fail.
					If .Item("xx_accperi").ToString = "S" And NTSCDate(.Item("pn_datini")) >= NTSCDate(.Item("pn_datfin")) Then
						ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127997768212595789, "Sul conto |" & .Item("pn_conto").ToString & "| la data di fine validità deve essere maggiore di quella di inizio!")))
						TestPresalva = False
						Exit Function
					End If

					If bCa2 Then
						' PRIANA2 rows are linked to their PRINOT line through pa2_riga = pn_riga.
						' They receive the header data, the line's period dates and origin 'C'.
						Dim rows() As DataRow = dsShared.Tables("PRIANA2").Select("pa2_riga = " & .Item("pn_riga").ToString)
						For nNumAgg As Integer = 0 To rows.Length - 1
							With rows(nNumAgg)
								.Item("pa2_datdoc") = IIf(strDatdoc = "", System.DBNull.Value, strDatdoc)
								.Item("pa2_numdoc") = lNumdoc
								.Item("pa2_alfdoc") = strAlfDoc
								.Item("pa2_datreg") = strDatreg
								.Item("pa2_numreg") = lNumeroReg
								.Item("pa2_integr") = strPnint
								.Item("pa2_origine") = "C"
								.Item("pa2_datini") = dsShared.Tables("PRINOT").Rows(i).Item("pn_datini")
								.Item("pa2_datfin") = dsShared.Tables("PRINOT").Rows(i).Item("pn_datfin")
								.Item("pa2_ultagg") = Date.Now
								.Item("pa2_opnome") = oApp.User.Nome
							End With
						Next nNumAgg
					End If

				End With

			Next i

			' When bCa2 is set, PRIANA is left untouched because the PRIANA2 rows were stamped in
			' the loop above. Otherwise PRIANA rows get the header fields only when bit value 128
			' is set in lModuliAbilitatiDitt.
			If bCa2 Then
			ElseIf (lModuliAbilitatiDitt And 128) <> 0 Then

				For i = 0 To dsShared.Tables("PRIANA").Rows.Count - 1
					With dsShared.Tables("PRIANA").Rows(i)
						.Item("pa_escomp") = nEscompCorr
						.Item("pa_datdoc") = IIf(strDatdoc = "", System.DBNull.Value, strDatdoc)
						.Item("pa_numdoc") = lNumdoc
						.Item("pa_alfdoc") = strAlfDoc
						.Item("pa_datreg") = strDatreg
						.Item("pa_numreg") = lNumeroReg
						.Item("pa_integr") = strPnint
					End With
				Next i

			End If

			' Marks every edit made so far as accepted, so these writes no longer leave the rows
			' in a Modified state.
			dsShared.AcceptChanges()

			' calcola il totale dare, totale avere e controlla la quadratura
			' della registrazione
			TotDarave(dTotDareVal, dTotAvereVal, 0, dTotDare, dTotAvere, 0, 0, True)

			' A valid line has pn_riga > 0, a nonzero account and a nonzero xx_importoda or
			' xx_impvalda. nRigheValide drives the empty-registration check, the currency check
			' and the two-line scadenze copy below.
			rowsScadFilter = dsShared.Tables("PRINOT").Select("pn_riga > 0 AND (xx_importoda <> 0 OR xx_impvalda <> 0) AND pn_conto <> 0")
			nRigheValide = rowsScadFilter.Length

			' Modifica del 28/06/2000 per le causali IVA senza giroconto automatico
			If nRigheValide = 0 Then
				' The only case allowed with no valid line is an IVA registration that has grid
				' rows, on a causal without obligatory sequence.
				If bRegistrazIva And dsShared.Tables("MOVIVA").Rows.Count > 0 And bSeqObbl = False Then
					' la casuale senza giroconto automatico non necessita di alcuna riga quando e solo quando
					'    serve per incassare/pagare l'IVA ad esegibilità differita
				Else
					ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127997747844663600, "Completare Almeno una riga! Vengono salvate SOLO le righe con conto diverso da 0 e importo DARE o AVERE diverso 0!")))
					TestPresalva = False
					Exit Function
				End If
			End If

			bFlErrCoMovin = False
			' With more than one valid line, every pn_riga > 0 line is compared with the first on
			' pn_codvalu. One difference sets bFlErrCoMovin and ends the scan. Example: codes 0,
			' 0, 3 set it at the third line.
			If nRigheValide > 1 Then
				For i = 0 To dsShared.Tables("PRINOT").Select("pn_riga > 0").Length - 1
					If NTSCInt(dsShared.Tables("PRINOT").Select("pn_riga > 0")(0).Item("pn_codvalu")) <> NTSCInt(dsShared.Tables("PRINOT").Select("pn_riga > 0")(i).Item("pn_codvalu")) Then
						bFlErrCoMovin = True
						Exit For
					End If
				Next
			End If

			' Inserting needs the INS right on the current causal. Changing needs MOD on it and,
			' when nCodCaucOpen is nonzero and different, MOD on nCodCaucOpen too.
			If bNew Then
				If oApp.oGvar.bGestAccconf Then
					If Not DirectCast(oCleComm, CLELBMENU).AccconfCheck(dttAccconf, "INS", strDittaCorrente, "1", "", 0, 0, 0, NTSCInt(dttTabcauc.Rows(0)("tb_codcauc"))) Then
						ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129542697095917969, "Utente non abilitato all'inserimento di registrazioni con causale |'" & NTSCInt(dttTabcauc.Rows(0)("tb_codcauc")).ToString & "'|")))
						TestPresalva = False
						Exit Function
					End If
				End If

			Else

				If oApp.oGvar.bGestAccconf Then
					If nCodCaucOpen <> 0 And Not nCodCaucOpen = NTSCInt(dttTabcauc.Rows(0)("tb_codcauc")) Then
						If Not DirectCast(oCleComm, CLELBMENU).AccconfCheck(dttAccconf, "MOD", strDittaCorrente, "1", "", 0, 0, 0, nCodCaucOpen) Then
							ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129543488404638672, "Utente non abilitato alla modifica di registrazioni con causale di apertura |'" & nCodCaucOpen.ToString & "'|")))
							TestPresalva = False
							Exit Function
						End If
					End If
					If Not DirectCast(oCleComm, CLELBMENU).AccconfCheck(dttAccconf, "MOD", strDittaCorrente, "1", "", 0, 0, 0, NTSCInt(dttTabcauc.Rows(0)("tb_codcauc"))) Then
						ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129542697111103516, "Utente non abilitato alla modifica di registrazioni con causale |'" & NTSCInt(dttTabcauc.Rows(0)("tb_codcauc")).ToString & "'|")))
						TestPresalva = False
						Exit Function
					End If
				End If
			End If


			'======================================================================
			' Controlla le quadrature della registrazione:
			'   Totale DARE quadra con il Totale AVERE
			' dTotDare e dTotAvere espressi in moneta di conto
			' dTotDareVal e dTotAvereVal espressi in valuta
			'======================================================================
			If Not dTotAvere = dTotDare Then
				' The totals come from the TotDarave call above. An imbalance in base currency
				' always stops the save.
				ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127997822990679681, "Manca quadratura Dare/Avere")))
				TestPresalva = False
				Exit Function
			End If
			' A currency imbalance is only a warning. It is raised only when nValuta is nonzero
			' and all lines share one currency code.
			If Not dTotAvereVal = dTotDareVal And Not nValuta = 0 And Not bFlErrCoMovin Then
				' si avvisa l'utente che la valuta non quadra
				MsgConfirm = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 127997822962865935, "Manca quadratura Dare/Avere in valuta !! Confermi ugualmente ?"))
				ThrowRemoteEvent(MsgConfirm)
				If MsgConfirm.RetValue = "NO" Then
					TestPresalva = False
					Exit Function
				End If
			End If


			' Zero totals everywhere are rejected only for causals with obligatory sequence.
			If dTotDare = 0 And dTotAvere = 0 And dTotDoc = 0 And dTotImponib = 0 And bSeqObbl Then
				' se abbiamo importi al 0 esce un messaggio di errore (solo se la causale è a sequenza obbligata)
				ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127997824342458988, "Nessun Importo da registrare")))
				TestPresalva = False
				Exit Function
			End If

			' Test Serie
			If (strAlfDoc.Length < 1) OrElse (strAlfDoc.Length > SerieMaxLen) Then
				' The series must be between 1 and SerieMaxLen characters long.
				ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127997825025458335, "Serie documento non indicata o non valida!")))
				TestPresalva = False
				Exit Function
			End If

			' Test registri IVA
			If Not (strTregiva1.Trim = "") And nRegiva1 = 0 Then
				' Register 1 with a type needs a register number. Protocol 1 is required whenever
				' strObbnpro is 'S'. Register 2 with a type needs both a register number and a
				' protocol number.
				ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127997825588296049, "Se la descrizione del registro IVA 1 è compilata, occorre indicare un numero di registro!")))
				TestPresalva = False
				Exit Function
			End If
			If strObbnpro = "S" And nNumpro1 = 0 Then
				ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127997825908622899, "Per il registro IVA 1 è necessario indicare un numero di protocollo!")))
				TestPresalva = False
				Exit Function
			End If
			If Not (strTregiva2.Trim = "") And (nRegiva2 = 0 Or nNumpro2 = 0) Then
				ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127997826493961621, "Se la descrizione del registro IVA 2 è compilata, occorre indicare un numero di registro ed un numero di protocollo!")))
				TestPresalva = False
				Exit Function
			End If

			' Applies to a new two-line registration with scadenze computed on ABPD. If the first
			' valid line carries scadenze, and the second is the TABPECG tb_conabpd account with
			' scadenze on the same partita (number, year and series), the second account must have
			' scadenze too.
			If bNew And bCalcolaScadSuABPD And strPnint = "S" And nRigheValide = 2 And dsShared.Tables("PRINOT").Select("pn_riga > 0").Length > 0 Then
				If dsShared.Tables("PRINOT").Select("pn_riga > 0")(0)("pn_scadenz").ToString = "S" Then
					' Loads the TABPECG record into dttDoc; only its first row is read.
					oCldPrin.ValCodiceDb("1", strDittaCorrente, "TABPECG", "N", "", dttDoc, "", "", "")

					' nRigheValide = 2 counts only rows with pn_riga > 0, so at least two
					' such rows exist and index 1 is valid.
					Dim row As DataRow = dsShared.Tables("PRINOT").Select("pn_riga > 0")(1)
					'deve essere sull'abbuono passivo movimentato scaditore
					If NTSCInt(row("pn_conto")) = NTSCInt(dttDoc.Rows(0)("tb_conabpd")) _
						And row("pn_scadenz").ToString = "S" _
						And NTSCInt(dsShared.Tables("PRINOT").Select("pn_riga > 0")(0)("pn_numpar")) = NTSCInt(row("pn_numpar")) _
						And NTSCInt(dsShared.Tables("PRINOT").Select("pn_riga > 0")(0)("pn_annpar")) = NTSCInt(row("pn_annpar")) _
						And dsShared.Tables("PRINOT").Select("pn_riga > 0")(0)("pn_alfpar").ToString = row("pn_alfpar").ToString Then
						' When SCADEN has no rows for the second account on that partita, each
						' rata of the first account is copied to it. The copy has D/A swapped,
						' amounts negated and sc_controp set to the first account. Example: a rata
						' A 100.00 becomes D -100.00 on the second account.
						rowsScadFilter = dsShared.Tables("SCADEN").Select("sc_conto = " & row("pn_conto").ToString & " AND sc_annpar = " & row("pn_annpar").ToString & " AND sc_alfpar = " & CStrSQL(row("pn_alfpar").ToString) & " AND sc_numpar = " & row("pn_numpar").ToString)
						If rowsScadFilter.Length = 0 Then
							rowsScadFilter = dsShared.Tables("SCADEN").Select("sc_conto = " & dsShared.Tables("PRINOT").Select("pn_riga > 0")(0)("pn_conto").ToString & " AND sc_annpar = " & row("pn_annpar").ToString & " AND sc_alfpar = " & CStrSQL(row("pn_alfpar").ToString) & " AND sc_numpar = " & row("pn_numpar").ToString)
							For i = 0 To rowsScadFilter.Length - 1
								dttDoc.Clear()
								' dttDoc is replaced by an empty clone of SCADEN for each rata.
								' ImportRow then works on a table with the same schema, and
								' Rows(0) is always the current copy.
								dttDoc = dsShared.Tables("SCADEN").Clone()
								dttDoc.ImportRow(rowsScadFilter(i))
								dttDoc.Rows(0).Item("sc_conto") = row("pn_conto")
								dttDoc.Rows(0).Item("sc_darave") = IIf(rowsScadFilter(i)("sc_darave").ToString = "A", "D", "A").ToString
								dttDoc.Rows(0).Item("sc_importo") = NTSCDec(rowsScadFilter(i)("sc_importo")) * (-1)
								dttDoc.Rows(0).Item("sc_impval") = NTSCDec(rowsScadFilter(i)("sc_impval")) * (-1)
								dttDoc.Rows(0).Item("sc_controp") = dsShared.Tables("PRINOT").Select("pn_riga > 0")(0).Item("pn_conto")

								dsShared.Tables("SCADEN").ImportRow(dttDoc.Rows(0))
								dttDoc.Clear()
							Next i
							' Accepts the imported copies together with the rest of SCADEN.
							dsShared.Tables("SCADEN").AcceptChanges()
						End If
					End If
				End If
			End If


			' In simplified accounting, protocol series 'Z' and 'W' are refused in both registers.
			' This applies when either register is a sales register ('V') and dTiporelProtNum or
			' dTiporelProtNum2 equals 1.
			If (strTregiva1 = "V" Or strTregiva2 = "V") And (dTiporelProtNum = 1 Or dTiporelProtNum2 = 1) And bRegistrazIva And bSemplif Then

				If (strAlfpro1 = "Z" Or strAlfpro1 = "W" Or strAlfpro2 = "Z" Or strAlfpro2 = "W") Then
					ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127997805254030758, "ATTENZIONE: Le serie protocollo 'Z' e 'W', nelle contabilità semplificate, sono riservate. Non possono essere utilizzate!")))
					TestPresalva = False
					Exit Function

				End If

			End If

			'Test registrazioni non modificabili
			If bRegNonModifCanc Then
				' The same lock flag that blocks deletion also blocks every save.
				ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127997808748616795, "ATTENZIONE: la registrazione non può essere salvata. " & vbCrLf & "Se è stata generata in automatico, la variazione può essere eseguita solo dal programma che l'ha creata!")))
				TestPresalva = False
				Exit Function
			End If

			'controllo campi obbligatori
			If strObbndoc = "S" And lNumdoc = 0 Then
				' The document number and date become mandatory only when strObbndoc and
				' strObbddoc are 'S'.
				ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127997809455527987, "Il numero del documento è obbligatorio. Impostarlo prima di salvare")))
				TestPresalva = False
				Exit Function
			End If
			If strObbddoc = "S" And strDatdoc = "" Then
				ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127997809783357271, "La data del documento è obbligatoria. Impostarla prima di salvare")))
				TestPresalva = False
				Exit Function
			End If

			' Controllo progressivo sulle causali a sequenza obbligata
			i = 0
			' For obligatory-sequence causals, i counts the leading CAUCSET rows with nonzero
			' cs_riga, up to MAXARRAYITEM. i - 1 is then the last proposed line, and the last
			' PRINOT row must carry that cs_riga in pn_csriga. Example: cs_riga 1, 2, 3, 0 gives i
			' = 3, so the last line must have pn_csriga 3.
			If bSeqObbl Then
				Do While NTSCInt(dsShared.Tables("CAUCSET").Rows(i).Item("cs_riga")) <> 0 And i < MAXARRAYITEM
					i += 1
				Loop
				If i < MAXARRAYITEM And i > 0 Then
					' In an IVA registration, a causal that proposes a single line needs nothing
					' more.
					If i = 1 And bRegistrazIva Then
					Else
						i = i - 1
						If dsShared.Tables("PRINOT").Rows.Count = 0 And i > 0 Then
							ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127997813034764926, "Con la causale a sequenza obbligata occorre inserire nel castelletto contropartite tutte le righe proposte dalla causale!")))
							TestPresalva = False
							Exit Function
						ElseIf NTSCInt(dsShared.Tables("PRINOT").Rows(dsShared.Tables("PRINOT").Rows.Count - 1).Item("pn_csriga")) <> NTSCInt(dsShared.Tables("CAUCSET").Rows(i).Item("cs_riga")) Then
							ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127997813010388834, "Con la causale a sequenza obbligata occorre inserire nel castelletto contropartite tutte le righe proposte dalla causale!")))
							TestPresalva = False
							Exit Function
						End If
					End If
				End If
			End If

			' Purchase registers with bVentilcorr reject any MOVIVA row whose mi_tipacq is 'N'.
			If bRegistrazIva And (strTregiva1 = "A" Or strTregiva2 = "A") And bVentilcorr Then
				rowsScadFilter = dsShared.Tables("MOVIVA").Select("mi_TIPACQ = 'N'")
				If rowsScadFilter.Length <> 0 Then
					ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127997815110326657, "Con attività di tipo 'ventilazione dei corrispettivi' nelle registrazioni di acquisto non è possibile impostare, nella colonna 'Tipo acquisto' della griglia IVA, il valore 'Non definito'")))
					TestPresalva = False
					Exit Function
				End If
			End If

			' When the indetraibile giroconto is not automatic and bProponiIvaInded is off, any
			' row with mi_indetr set asks the user to confirm the manual entry.
			If Not bGiroAutom And bRegistrazIva Then
				rowsScadFilter = dsShared.Tables("MOVIVA").Select("mi_indetr <> 0")
				If rowsScadFilter.Length <> 0 And Not bProponiIvaInded Then
					MsgConfirm = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 127997835903914418, "E' stato impostato che il giroconto IVA indetraibile non deve essere fatto in automatico sulla prima contropartita: " & vbCrLf & vbCrLf & "E' stato effettuato manualmente tale giroconto?"))
					ThrowRemoteEvent(MsgConfirm)
					If MsgConfirm.RetValue = "NO" Then
						TestPresalva = False
						Exit Function
					End If
				End If

			End If

			' Applies to new purchase IVA registrations with a supplier (F) on register 1 and
			' without bModDII. If the supplier's an_scaddic is in the same year as the
			' registration and not before it, the first grid row whose IVA code has tb_tipiva <= 1
			' triggers one confirmation and ends the scan.
			If bNew And bRegistrazIva And strTipoContoCf = "F" And strTregiva1 = "A" And lContoCF <> 0 And Not bModDII Then
				' Test data scadenza dichiarazione di intento solo se in acquisto e con registro iva primo
				oCldPrin.ValCodiceDb(lContoCF.ToString, strDittaCorrente, "ANAGRA", "N", "", dttDoc, "", "", "")
				If NTSCStr(dttDoc.Rows(0).Item("an_scaddic")).Trim <> "" Then
					If NTSCDate(dttDoc.Rows(0).Item("an_scaddic")).Year = NTSCDate(strDatreg).Year And NTSCDate(strDatreg) <= NTSCDate(dttDoc.Rows(0).Item("an_scaddic")) Then
						' strMess keeps the expiry date for the message, because dttDoc is
						' overwritten by each IVA code lookup.
						strMess = dttDoc.Rows(0).Item("an_scaddic").ToString

						For i = 0 To dsShared.Tables("MOVIVA").Rows.Count - 1
							oCldPrin.ValCodiceDb(dsShared.Tables("MOVIVA").Rows(i).Item("mi_codiva").ToString, strDittaCorrente, "TABCIVA", "N", "", dttDoc, "", "", "")
							If NTSCInt(dttDoc.Rows(0).Item("tb_tipiva")) <= 1 Then
								MsgConfirm = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 127997841082350157, "ATTENZIONE: il fornitore ha una dichiarazione di intento che scade il |" & NTSCDate(strMess).ToShortDateString & vbCrLf & "|. Nel documento non sono presenti righe IVA con codici di esenzione: Proseguo?"))
								ThrowRemoteEvent(MsgConfirm)
								If MsgConfirm.RetValue = "NO" Then
									TestPresalva = False
									Exit Function
								End If
								Exit For
							End If
						Next

					End If
				End If
			End If

			' On new registrations with mandatory protocol, each register that has a type, no
			' forced protocol and a relation type other than 1 asks RitornaNumPro for the number.
			' If the number differs, the class field is updated and the UI is told through a
			' NUMPRO1_N or NUMPRO2_N event carrying the new value. The save then stops, so the
			' user saves again with that number.
			If strObbnpro = "S" And bNew Then
				If bForzaProt1 = False And strTregiva1.Trim <> "" And Not dTiporelProtNum = 1 Then
					If bForzaProt1 = False Then
						nNumProt = RitornaNumPro(strTregiva1, strAlfpro1, nRegiva1, 1)
					Else
						nNumProt = nNumpro1
					End If
					If nNumpro1 <> nNumProt Then
						ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128048566157655395, "Attenzione: il numero di protocollo utilizzato nel primo registro IVA (|" & nNumpro1.ToString & "|) è già stato utilizzato in un'altra registrazione: verrà ricalcolato")))
						nNumpro1 = nNumProt
						ThrowRemoteEvent(New NTSEventArgs("NUMPRO1_N" & ":" & nNumProt.ToString, ""))
						TestPresalva = False
						Exit Function
					End If

				End If

				If bForzaProt2 = False And strTregiva2.Trim <> "" And Not dTiporelProtNum2 = 1 Then

					If bForzaProt2 = False Then
						nNumProt = RitornaNumPro(strTregiva2, strAlfpro2, nRegiva2, 2)
					Else
						nNumProt = nNumpro2
					End If
					If nNumpro2 <> nNumProt Then
						ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128048566672495850, "Attenzione: il numero di protocollo utilizzato nel secondo registro IVA (|" & nNumpro2.ToString & "|) è già stato utilizzato in un'altra registrazione: verrà ricalcolato")))
						nNumpro2 = nNumProt
						ThrowRemoteEvent(New NTSEventArgs("NUMPRO2_N" & ":" & nNumProt.ToString, ""))
						TestPresalva = False
						Exit Function
					End If
				End If

			Else
				' Reached when protocol is not mandatory or the registration is not new; only the
				' first case resets anything. Any protocol number or series still set becomes 0 or
				' a space, and each change is sent to the UI as a NAME:value event.
				If Not strObbnpro = "S" Then
					If Not nNumpro1 = 0 Then
						nNumpro1 = 0
						ThrowRemoteEvent(New NTSEventArgs("NUMPRO1_N" & ":" & nNumpro1.ToString, ""))
					End If
					If Not strAlfpro1 = " " Then
						strAlfpro1 = " "
						ThrowRemoteEvent(New NTSEventArgs("ALFPROT_1" & ":" & strAlfpro1, ""))
					End If
					If Not nNumpro2 = 0 Then
						nNumpro2 = 0
						ThrowRemoteEvent(New NTSEventArgs("NUMPRO2_N" & ":" & nNumpro2.ToString, ""))
					End If
					If Not strAlfpro2 = " " Then
						strAlfpro2 = " "
						ThrowRemoteEvent(New NTSEventArgs("ALFPROT_2" & ":" & strAlfpro2, ""))
					End If
				End If

			End If


			' Scadenze of this registration (same sc_datreg and sc_numreg) take protocol 1, which
			' may have just been recalculated above.
			If strObbnpro = "S" Then
				For i = 0 To dsShared.Tables("SCADEN").Rows.Count - 1
					If NTSCDate(dsShared.Tables("SCADEN").Rows(i).Item("sc_datreg")) = NTSCDate(strDatreg) And NTSCInt(dsShared.Tables("SCADEN").Rows(i).Item("sc_numreg")) = lNumeroReg Then
						dsShared.Tables("SCADEN").Rows(i).Item("sc_numprot") = nNumpro1
						dsShared.Tables("SCADEN").Rows(i).Item("sc_alfpro") = strAlfpro1
					End If
				Next
			End If

			' Causali di acconto: stesso cliente/fornitore una sola volta sulla partita di acconto
			If NTSCStr(dttTabcauc.Rows(0).Item("tb_flacconto")) = "S" Then
				' On acconto causals, the placeholder partita 1900 / '.' / 999999999 may appear on
				' at most one pn_riga > 0 line per account. Example: two lines of the same account
				' both on that partita stop the save.
				For Each rowAcconto As DataRow In dsShared.Tables("PRINOT").Select("pn_riga > 0 AND pn_annpar = 1900 AND pn_alfpar = '.' AND pn_numpar = 999999999")
					If dsShared.Tables("PRINOT").Select("pn_riga > 0 AND pn_conto = " & rowAcconto.Item("pn_conto").ToString & " AND pn_annpar = 1900 AND pn_alfpar = '.' AND pn_numpar = 999999999").Length > 1 Then
						ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130040340457700545, "Nelle registrazioni con causale 'Acconto' non è possibile indicare più volte lo stesso cliente/fornitore con partita numero |999999999| serie |'.'| anno |1900|")))
						TestPresalva = False
						Exit Function
					End If
				Next
			End If

			'------------------------------------------------------------------------
			' Test Scadenze
			If Not ControllaScadenze() Then
				TestPresalva = False
				Exit Function
			End If

			' Runs after ControllaScadenze. The analytic checks follow the same split as the
			' stamping above: PRIANA2 when bCa2 is set, otherwise PRIANA only when bModCI is set.
			If bCa2 Then

				If Not ControllaPriana2() Then
					TestPresalva = False
					Exit Function
				End If

			ElseIf bModCI Then

				If Not ControllaPriana() Then
					TestPresalva = False
					Exit Function
				End If

			End If

			If bNew Then
				' CheckExpireDate blocks the save when it returns True, the opposite of the other
				' helper checks.
				If CheckExpireDate() Then
					TestPresalva = False
					Exit Function
				End If
			End If

			' The helper checks run in a fixed order, and the first False ends the save.
			' TestPreSalvaProfess, TestPreSalvaRitenute and TestPreSalvaCespiti are the ones that
			' also run on deletion.
			If Not TestPreSalvaStudi() Then
				TestPresalva = False
				Exit Function
			End If

			If Not TestPreSalvaProfess(strState) Then
				TestPresalva = False
				Exit Function
			End If

			If Not TestPreSalvaRitenute(strState) Then
				TestPresalva = False
				Exit Function
			End If

			If Not TestPreSalvaIvadiff() Then
				TestPresalva = False
				Exit Function
			End If

			If Not TestPreSalvaMargine() Then
				TestPresalva = False
				Exit Function
			End If

			If Not TestPreSalvaCespiti(strState) Then
				TestPresalva = False
				Exit Function
			End If

			' 13/03/2009 inserito test controllo ultima stampa definitiva registri IVA
			If bRegistrazIva And bCheckDatregIVA And bNew Then
				' For new IVA registrations with bCheckDatregIVA set, a registration date on or
				' before the date from CheckDatregIVA asks for confirmation. That date is looked
				' up for both registers and the year of strDatreg.
				If NTSCDate(oCldPrin.CheckDatregIVA(strDittaCorrente, strTregiva1, strTregiva2, NTSCDate(strDatreg).Year, nRegiva1, nRegiva2)) >= NTSCDate(strDatreg) Then

					MsgConfirm = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 128484051599958000, "La data di registrazione è minore o uguale all'ultima data di stampa definitiva registri IVA. Proseguire?"))
					ThrowRemoteEvent(MsgConfirm)
					If MsgConfirm.RetValue = "NO" Then
						TestPresalva = False
						Exit Function
					End If

				End If
			End If

			'***************************************************************************************

			If NTSCStr(dttTabcauc.Rows(0).Item("tb_tipmov")) = "Q" Then	'Scritture di storno iva ad esegibilità differita
				' For Q causals with nIvaDiff = -1, every scadenza marked as settled by this
				' registration must belong to an invoice registered on or before strDatreg.
				' Settled by this registration means sc_dtsaldato and sc_rgsaldato equal its date
				' and number.
				If nIvaDiff = -1 Then
					For Each row As DataRow In dsShared.Tables("SCADEN").Select("sc_flsaldato = 'S' AND sc_dtsaldato = " & CDataSQL(NTSCDate(strDatreg)) & " AND sc_rgsaldato = " & CStr(lNumeroReg))
						If NTSCDate(strDatreg) < NTSCDate(row.Item("sc_datreg")) Then
							ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130469441287871052, "IVA ad esegibilità differita: la data di registrazione di Incasso/pagamento del cliente/fornitore |" & row.Item("sc_conto").ToString & "| non può essere minore della data di registrazione della fattura")))
							TestPresalva = False
							Exit Function
						End If
					Next
				End If
			End If

			' Se la registrazione IVA non è nuova occorre controllare incassi/pagamenti e scadenze saldate
			If bRegistrazIva And Not bNew Then
				' For existing C registrations whose IVA grid changed, GetMovivaIedPag fills
				' dttDoc, and any returned row means a warning. A False return from that read
				' stops the save without a message here.
				If NTSCStr(dttTabcauc.Rows(0).Item("tb_tipmov")) = "C" Then
					If CastellettoIvaCambiato() Then
						dttDoc.Clear()
						If Not oCldPrin.GetMovivaIedPag(strDittaCorrente, strDatreg, lNumeroReg, strPnint, dttDoc) Then
							TestPresalva = False
							Exit Function
						End If
						If dttDoc.Rows.Count > 0 Then
							MsgConfirm = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 130469443717800873, "Iva di cassa: Attenzione, la registrazione risulta essere già incassata/pagata" & vbCrLf &
								"(anche solo parzialmente), oppure è trascorso più di un anno dalla sua registrazione." & vbCrLf & vbCrLf &
								"Salvandola con modifica al castelletto IVA occorrerà rilanciare tutte" & vbCrLf &
								"le liquidazioni IVA dalla data del primo incasso/pagamento" & vbCrLf &
								"o dalla prima liquidazione oltre un anno dalla data registrazione. Proseguire?"))
							ThrowRemoteEvent(MsgConfirm)
							If MsgConfirm.RetValue = "NO" Then
								TestPresalva = False
								Exit Function
							End If
						End If
					End If
				End If

				dttDoc.Clear()
				' Reads the saved scadenze of this registration. A rata matching one of the three
				' filter branches triggers one OK/Cancel warning if it is no longer in SCADEN, and
				' the first such rata ends the scan. The branches are: settled by another
				' registration on or after strDatreg; the open D rata with sc_fldis 'S',
				' sc_numdist 0 and sc_tippaga 1 or 2; or a nonzero sc_codincdiff.
				If Not oCldPrin.GetScadenOpen(strDittaCorrente, strDatreg, lNumeroReg, strPnint, dttDoc) Then
					TestPresalva = False
					Exit Function
				End If
				For Each row As DataRow In dttDoc.Select("((sc_flsaldato = 'S' AND sc_dtsaldato >= " & CDataSQL(strDatreg) & " AND NOT (sc_rgsaldato = sc_numreg AND sc_dtsaldato = sc_datreg))" & _
																" OR (sc_flsaldato = 'N' AND sc_fldis = 'S' AND sc_numdist = 0 AND sc_darave = 'D' AND sc_tippaga >= 1 AND sc_tippaga <= 2)" & _
																" OR sc_codincdiff <> 0)")
					If dsShared.Tables("SCADEN").Select("sc_conto = " & row.Item("sc_conto").ToString & " AND sc_annpar = " & row.Item("sc_annpar").ToString & " AND sc_alfpar = " & CStrSQL(row.Item("sc_alfpar")) & " AND sc_annpar = " & row.Item("sc_annpar").ToString & " AND sc_numpar = " & row.Item("sc_numpar").ToString & " AND sc_numrata = " & row.Item("sc_numrata").ToString).Length = 0 Then
						MsgConfirmDic = New NTSEventArgs("MSG_CANCOK", oApp.Tr(Me, 130415195744413329, "ATTENZIONE: nella registrazione erano presenti delle scadenze saldate." & vbCrLf & _
										"Modificando la registrazione queste scadenze verranno riaperte (come se fossero degli Acconti)" & vbCrLf & _
										"Proseguire?"))
						ThrowRemoteEvent(MsgConfirmDic)
						If MsgConfirmDic.RetValue = "CANCEL" Then
							TestPresalva = False
							Exit Function
						End If

						Exit For
					End If
				Next
				dttDoc.Clear()

			End If

			If bModDII Then
				' Controllo che esista la dichiarazione di intento

				If nAnnDic <> 0 Or lNumDic <> 0 Then
					' A declaration of intent is attached when either its year or its number is
					' nonzero. Its existence is checked using the an_tipo of lContoCF.
					oCldPrin.ValCodiceDb(lContoCF.ToString, strDittaCorrente, "ANAGRA", "N", "", dttDoc, "", "", "")
					strTipoAnagr = NTSCStr(dttDoc.Rows(0).Item("an_tipo"))
					dttDoc.Clear()
					If Not oCldPrin.TestDichint(strDittaCorrente, strTipoAnagr, nAnnDic, lNumDic) Then
						ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129636574972998147, "ATTENZIONE" & vbCrLf & "Dichiarazione di intento inesistente." & vbCrLf & "Impossibile salvare il documento.")))
						TestPresalva = False
						Exit Function
					End If

					' Controllo per la classe IVA 3 (Acq. Art. 8 2° comma).
					bTargetCodiva = False
					' Looks for a grid row whose IVA code has tb_tipiva 3; without one, the user
					' must confirm.
					For nRiga = 0 To dsShared.Tables("MOVIVA").Rows.Count - 1
						oCldPrin.ValCodiceDb(dsShared.Tables("MOVIVA").Rows(nRiga).Item("mi_codiva").ToString, strDittaCorrente, "TABCIVA", "N", "", dttDoc, "", "", "")
						If NTSCInt(dttDoc.Rows(0).Item("tb_tipiva")) = 3 Then
							bTargetCodiva = True
							Exit For
						End If
					Next nRiga

					If Not bTargetCodiva Then
						MsgConfirmDic = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 130433199329532514, "ATTENZIONE" & vbCrLf & "La registrazione NON risulta in ESENZIONE per 'Acq. Art. 8 2° comma' (nessun codice IVA di tale tipo), nonostante abbia agganciata una Dichiarazione di intento." & vbCrLf & "Confermare comunque l'inserimento della registrazione?"))
						ThrowRemoteEvent(MsgConfirmDic)
						If MsgConfirmDic.RetValue = "NO" Then
							TestPresalva = False
							Exit Function
						End If
					End If

					' Controllo plafond dichiarazione di intento.
					If Not oCldPrin.LeggiDatiPlafondDich(strDittaCorrente, strTipoAnagr, nAnnDic, lNumDic, oCldPrin.CollegaMGDI(strDittaCorrente), bErr, dsDoc) Then
						TestPresalva = False
						Exit Function
					End If

					' When LeggiDatiPlafondDich sets bErr, the whole plafond test is skipped.
					' Otherwise dsDoc must hold a DICHINT row.
					If Not bErr Then
						dImpMaxPlaf = NTSCDec(dsDoc.Tables("DICHINT").Rows(0).Item("di_impmaxplaf"))
						nTotDocCG = 0 : nTotImpControlla = 0 : nTotDocControlla = 0 : bRegTrovata = False

						' Importi di C.G.
						If dsDoc.Tables.Contains("PRINOT") Then
							' Registrations already linked to the declaration add their
							' pn_imponib, negated for customers (an_tipo 'C'). The line matching
							' this registration's date and number counts 0 and sets bRegTrovata,
							' so its stored amount is replaced by the current grid.
							For Each dRowPri As DataRow In dsDoc.Tables("PRINOT").Rows
								If NTSCDate(dsShared.Tables("PRINOT").Rows(0).Item("pn_datreg")) = NTSCDate(dRowPri.Item("pn_datreg")) And NTSCInt(dsShared.Tables("PRINOT").Rows(0).Item("pn_numreg")) = NTSCInt(dRowPri.Item("pn_numreg")) Then
									bRegTrovata = True
									dImpPlaf = 0
								Else
									dImpPlaf = NTSCDec(dRowPri.Item("pn_imponib"))
								End If
								If strTipoAnagr = "C" Then
									nApplicaDiff = -1
								Else
									nApplicaDiff = 1
								End If
								nTotDocCG = nTotDocCG + (dImpPlaf * nApplicaDiff)
							Next dRowPri
						End If

						If bRegTrovata Then
							' Only rows with tb_tipiva 3 count. For customers, D rows subtract and
							' others add; for other anagrafica types, D rows add and others
							' subtract. Example for a supplier: a D row of 1000 adds 1000, and an
							' A row of 200 subtracts 200.
							For Each dRowIva As DataRow In dsShared.Tables("MOVIVA").Rows
								oCldPrin.ValCodiceDb(dRowIva.Item("mi_codiva").ToString, strDittaCorrente, "TABCIVA", "N", "", dttDoc, "", "", "")
								If NTSCInt(dttDoc.Rows(0).Item("tb_tipiva")) = 3 Then
									dImpPlaf = NTSCDec(dRowIva.Item("mi_imponib"))
								Else
									dImpPlaf = 0
								End If
								If strTipoAnagr = "C" Then
									If NTSCStr(dRowIva.Item("mi_darave")) = "D" Then
										nApplicaDiff = -1
									Else
										nApplicaDiff = 1
									End If
								Else
									If NTSCStr(dRowIva.Item("mi_darave")) = "D" Then
										nApplicaDiff = 1
									Else
										nApplicaDiff = -1
									End If
								End If
								nTotDocCG = nTotDocCG + (dImpPlaf * nApplicaDiff)
							Next dRowIva
						End If

						' Importi da MAGAZZINO
						If oCldPrin.CollegaMGDI(strDittaCorrente) Then
							' Each linked TESTMAG total is weighted by a sign taken from
							' tm_tipork, as listed in the table. Z, U, W and any code not listed
							' get 0. The sign is then flipped for non-customer anagrafiche.
							If dsDoc.Tables.Contains("TESTMAG") Then
								For Each dRowMtm As DataRow In dsDoc.Tables("TESTMAG").Rows
									nTotDocMG = NTSCDec(dRowMtm.Item("tm_totdoc"))
									strTipork = NTSCStr(dRowMtm.Item("tm_tipork"))
									nApplicaDiff = 0

									Select Case strTipork
										Case "A"
											nApplicaDiff = 1
										Case "B"
											nApplicaDiff = 1
										Case "C"
											nApplicaDiff = 1
										Case "D"
											nApplicaDiff = 1
										Case "N"
											nApplicaDiff = -1
										Case "£"
											nApplicaDiff = -1
										Case "E"
											nApplicaDiff = 1
										Case "Z"
											Exit Select
										Case "T"
											nApplicaDiff = -1
										Case "U"
											Exit Select
										Case "M"
											nApplicaDiff = -1
										Case "L"
											nApplicaDiff = -1
										Case "K"
											nApplicaDiff = -1
										Case "J"
											nApplicaDiff = 1
										Case "("
											nApplicaDiff = 1
										Case "S"
											nApplicaDiff = 1
										Case "P"
											nApplicaDiff = 1
										Case "F"
											nApplicaDiff = 1
										Case "I"
											nApplicaDiff = 1
										Case "W"
									End Select


									If strTipoAnagr = "C" Then
									Else
										nApplicaDiff = nApplicaDiff * (-1)
									End If
									nTotImpControlla = nTotImpControlla + (nTotDocMG * nApplicaDiff)
								Next dRowMtm
							End If
						End If

						' Used plafond is the CG part plus the warehouse part.
						nTotDocControlla = nTotDocCG + nTotImpControlla

						' Test di sforamento
						' A declaration with no ceiling (0) has no share of it to use.
						If dImpMaxPlaf <> 0 Then nPercImportoUtilizzato = ArrDbl(nTotDocControlla / dImpMaxPlaf * 100, 2)
						' ArrDbl rounds the percentage to 2 decimals. Example: plafond 10000 with
						' 8500 used gives 85.00. Above dPercControlloImportoDich an info message
						' is shown; above 100 the user must confirm. With a zero ceiling the
						' percentage stays 0.
						If nPercImportoUtilizzato > dPercControlloImportoDich Then
							If nPercImportoUtilizzato > 100 Then
								MsgConfirmDic = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 130433199329532511, "ATTENZIONE" & vbCrLf & "Il presente documento provoca uno SFORAMENTO nel plafond della dichiarazione di intento." & vbCrLf & "Plafond dichiarazione:  " & CStr(dImpMaxPlaf) & vbCrLf & "Plafond utilizzato:     " & CStr(nTotDocControlla) & vbCrLf & "da CG:                  " & CStr(nTotDocCG) & vbCrLf & "da MG:                  " & CStr(nTotImpControlla) & vbCrLf & "Plafond residuo:        " & CStr(dImpMaxPlaf - nTotDocControlla) & vbCrLf & "Confermare comunque l'inserimento del documento?"))
								ThrowRemoteEvent(MsgConfirmDic)
								If MsgConfirmDic.RetValue = "NO" Then
									TestPresalva = False
									Exit Function
								End If
							Else
								MsgConfirmDic = New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 130433199329532523, "ATTENZIONE" & vbCrLf & "% Utilizzo plafond della dichiarazione di intento," & vbCrLf & "superiore alla soglia di monitoraggio impostata." & vbCrLf & "Plafond dichiarazione:  " & CStr(dImpMaxPlaf) & vbCrLf & "Plafond utilizzato:     " & CStr(nTotDocControlla) & vbCrLf & "da CG:                  " & CStr(nTotDocCG) & vbCrLf & "da MG:                  " & CStr(nTotImpControlla) & vbCrLf & "Plafond residuo:        " & CStr(dImpMaxPlaf - nTotDocControlla) & vbCrLf & "% Utilizzo plafond:     " & CStr(nPercImportoUtilizzato)))
								ThrowRemoteEvent(MsgConfirmDic)
							End If
						End If

					End If

				Else
					' With no declaration attached but an account that has declarations, a
					' tb_tipiva 3 row asks for confirmation.
					If IsSoggettoconDichiarazioni(lContoCF) Then
						bTargetCodiva = False
						For nRiga = 0 To dsShared.Tables("MOVIVA").Rows.Count - 1
							oCldPrin.ValCodiceDb(dsShared.Tables("MOVIVA").Rows(nRiga).Item("mi_codiva").ToString, strDittaCorrente, "TABCIVA", "N", "", dttDoc, "", "", "")
							If NTSCInt(dttDoc.Rows(0).Item("tb_tipiva")) = 3 Then
								bTargetCodiva = True
								Exit For
							End If
						Next nRiga

						If bTargetCodiva Then
							MsgConfirmDic = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 130433199329532515, "ATTENZIONE" & vbCrLf & "La registrazione risulta in ESENZIONE per 'Acq. Art. 8 2° comma' (presenza di codici IVA di tale tipo), ma non ha agganciata una Dichiarazione di intento." & vbCrLf & "Confermare comunque l'inserimento della registrazione?"))
							ThrowRemoteEvent(MsgConfirmDic)
							If MsgConfirmDic.RetValue = "NO" Then
								TestPresalva = False
								Exit Function
							End If
						End If
					End If
				End If
			End If

			' Accepts the protocol, scadenze and other changes made since the previous
			' AcceptChanges.
			dsShared.AcceptChanges()

			TestPresalva = True

		Catch ex As Exception
			' GestErrorCallThrow decides whether an unexpected error is rethrown as a new
			' exception built from GestError or sent as a message. In the message case the
			' function returns False, because its result was never set to True.
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
			End If
		End Try

	End Function


End Class
