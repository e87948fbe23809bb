' Fills one row of the shared PRINOT table from a row of the shared CAUCSET template table.
' CompilaRigaDaCaucset first finds the CAUCSET index that the existing PRINOT rows have reached.
' It then moves that index, nLastarSet, forward according to the template's cs_tipoop and copies
' the chosen template's settings into dtrRigaC. On the way it works out the account, the debit or
' credit side, the description, the counterpart and the amount. For these it reads class state
' such as bRegistrazIva, lContoCF, the document totals and arTot, and calls TotDarave and oCldPrin
' lookups. Errors go through GestError and are either rethrown or raised as a remote event.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Math
Imports SytaVan.CLN__STD
Imports SytaVan.CLDCGPRIN
Imports System.Runtime.InteropServices.Marshal

Partial Public Class CLECGPRIN
	Inherits CLE__BASN

	''' <summary>
	''' With bCambioSequenza False the method fills only rows not yet bound to a template. With True
	''' it works only on the last PRINOT row. nLastarSet is declared outside this method and is left
	''' pointing at the template index that was used.
	''' </summary>
	Public Overridable Sub CompilaRigaDaCaucset(ByVal bCambioSequenza As Boolean, ByVal dtrRigaC As DataRow)
		Dim bDatCom As Boolean
		Dim lCont As Integer
		Dim bLast As Boolean
		Dim nLastarDa As Decimal
		Dim nLastarAve As Decimal
		Dim nLastarvalDa As Decimal
		Dim nLastarvalAve As Decimal
		Dim nLastarSaldo As Decimal
		Dim nLastarvalSaldo As Decimal
		Dim rLastar As DataRow
		Dim arRow() As DataRow
		Dim dtTmp As DataTable
		Dim dtPrinot As DataTable

		Dim bBuildRowSintetica As Boolean
		Dim lConto As Integer = 0

		Dim strCksegno As String = ""
		Dim strBuild As String

		bBuildRowSintetica = False
		lCont = 0

		bLast = False
		nLastarDa = 0
		nLastarvalDa = 0
		nLastarSaldo = 0
		nLastarAve = 0
		nLastarvalSaldo = 0
		nLastarvalAve = 0

		rLastar = Nothing
		dtPrinot = Nothing
		arRow = Nothing

		dtTmp = New DataTable

		Dim strBuildDescr As String = ""

		' The setting is read as "0" by default, so copying the document date into pn_datini and
		' pn_datfin is off unless it is configured.
		bDatCom = CBool(oCldPrin.GetSettingBus("BSCGPRIN", "OPZIONI", ".", "PropDataDocPerContiComp", "0", " ", "0"))

		Try

			' A zero cs_riga in the first template slot means the set has no rows to propose, so
			' nothing is filled.
			If NTSCInt(dsShared.Tables("CAUCSET").Rows(0).Item("cs_riga")) = 0 Then
				Exit Sub
			End If

			' A row already bound to a template (pn_csriga set) is left as it is, unless the
			' sequence is being changed.
			If NTSCInt(dtrRigaC.Item("pn_csriga")) <> 0 And bCambioSequenza = False Then
				Exit Sub
			End If

			' DataRow.Equals compares references here. A sequence change applies only when
			' dtrRigaC is the very row at the end of PRINOT.
			If bCambioSequenza = True And Not dsShared.Tables("PRINOT").Rows(dsShared.Tables("PRINOT").Rows.Count - 1).Equals(dtrRigaC) Then
				Exit Sub
			End If

			' A value of -1 means no template index has been found yet. The steps below either set
			' it or treat it as starting from the first slot.
			nLastarSet = -1

			If dsShared.Tables("PRINOT").Select("pn_riga > 0").Length >= 1 Then
				' With the sort order xx_order DESC, pn_csriga DESC, arRow(0) is the
				' furthest-advanced row bound to a template. The loop looks up its CAUCSET index
				' among slots 0 to 199.
				arRow = dsShared.Tables("PRINOT").Select("pn_riga > 0 AND pn_csriga <> 0", "xx_order DESC, pn_csriga DESC")
				If arRow.Length > 0 Then
					lCont = 0
					Do While True
						If NTSCInt(dsShared.Tables("CAUCSET").Rows(lCont).Item("cs_riga")) = NTSCInt(arRow(0).Item("pn_csriga")) Then
							nLastarSet = lCont
							Exit Do
						End If
						lCont = lCont + 1
						If lCont > 199 Then
							Exit Do
						End If
					Loop
					' When the sequence is not compulsory and the highest-numbered row was entered
					' without a template, no further template row is proposed.
					If bSeqObbl = False And nLastarSet > -1 Then
						If NTSCInt(dsShared.Tables("PRINOT").Select("pn_riga > 0", "pn_riga DESC")(0).Item("pn_csriga")) = 0 Then
							Exit Sub
						End If
					End If
				Else
					' Rows exist but none is bound to a template, so the first empty CAUCSET slot
					' (cs_riga 0) is taken as the position.
					For lCont = 0 To dsShared.Tables("CAUCSET").Rows.Count - 1
						If NTSCInt(dsShared.Tables("CAUCSET").Rows(lCont).Item("cs_riga")) = 0 Then
							nLastarSet = lCont
							Exit For
						End If
					Next
				End If
			Else
				' No numbered rows exist yet, so the position comes from dtrRigaC's own pn_csriga,
				' if it has one.
				If NTSCInt(dtrRigaC.Item("pn_csriga")) <> 0 Then
					For lCont = 0 To 199
						If NTSCInt(dsShared.Tables("CAUCSET").Rows(lCont).Item("cs_riga")) = NTSCInt(dtrRigaC.Item("pn_csriga")) Then
							nLastarSet = lCont
							Exit For
						End If
					Next
				End If
			End If

			' In the bRegistrazIva flow the search starts from the first template slot even when
			' nothing was found.
			If bRegistrazIva = True And nLastarSet = -1 Then
				nLastarSet = 0
			End If

			' An empty next slot means the set is exhausted. The method stops there, unless the
			' current template's cs_tipoop is non-zero and so may repeat on the same slot.
			If NTSCInt(dsShared.Tables("CAUCSET").Rows(nLastarSet + 1).Item("cs_riga")) = 0 Then
				If nLastarSet = -1 Then
					Exit Sub
				Else
					If (NTSCInt(dsShared.Tables("CAUCSET").Rows(nLastarSet).Item("cs_tipoop")) = 0) Then
						Exit Sub
					End If
				End If
			End If

			' bLast records that no earlier template was found, so the walk starts from slot 0.
			bLast = False
			If nLastarSet = -1 Then
				nLastarSet = 0
				bLast = True
			End If

			' cs_tipoop decides whether to advance. 0 always moves to the next slot. 2 moves only
			' when the document balances. 3 moves only when the sequence changes on the last row.
			' Any other value stays put. For example, with type 2, totals of 100 and 100 advance,
			' while 100 and 60 keep the same template for another row.
			Select Case NTSCInt(dsShared.Tables("CAUCSET").Rows(nLastarSet).Item("cs_tipoop"))

				Case 0
					nLastarSet = nLastarSet + 1

				Case 2
					nLastarSaldo = 0
					nLastarAve = 0
					' Pending edits on every shared table are committed before the totals are read
					' back from TotDarave.
					dsShared.AcceptChanges()
					TotDarave(0, 0, 0, nLastarSaldo, nLastarAve, 0, 0, False)
					If nLastarSaldo - nLastarAve = 0 Then
						nLastarSet = nLastarSet + 1
					End If

				Case 3
					If dsShared.Tables("PRINOT").Rows.Count > 0 Then
						If bCambioSequenza = True And NTSCInt(dtrRigaC.Item("pn_riga")) = NTSCInt(dsShared.Tables("PRINOT").Rows(dsShared.Tables("PRINOT").Rows.Count - 1).Item("pn_riga")) Then
							nLastarSet = nLastarSet + 1
						End If
					End If
			End Select

			' When starting fresh (bLast), an advance past slot 0 is undone so the first template
			' is used. For example, type 0 gives 1, and the step back gives 0.
			If (bLast And nLastarSet > 0) And bCambioSequenza = False Then
				nLastarSet = nLastarSet - 1
			End If

			' The chosen slot is past the end of the set, so there is no template to copy.
			If NTSCInt(dsShared.Tables("CAUCSET").Rows(nLastarSet).Item("cs_riga")) = 0 Then
				Exit Sub
			End If


			rLastar = dsShared.Tables("CAUCSET").Rows(nLastarSet)

			dtPrinot = dsShared.Tables("PRINOT")

            'NUOVO METODO 1/2/06
            '******************************************************************************************************************
            If bCausaleSpecifica Then
                ' With bCausaleSpecifica the template's cs_cd is used directly as the account.
                lConto = NTSCInt(rLastar.Item("cs_cd"))
            End If

            ' Otherwise, a positive cs_ccd is resolved together with cs_cd into an account through
            ' TrovaContoDaContrEConto.
            If lConto = 0 And (NTSCInt(rLastar.Item("cs_ccd")) > 0) Then
                lConto = oCldPrin.TrovaContoDaContrEConto(strDittaCorrente, NTSCInt(rLastar.Item("cs_ccd")), NTSCInt(rLastar.Item("cs_cd")))
            End If

            ' Reset here, and overwritten only when the final account is found in ANAGRA.
            dtrRigaC.Item("xx_cksegno") = "0"
            ' Automatic choice of the account happens only once there are at least two numbered
            ' rows, or in the bRegistrazIva flow.
            If dtPrinot.Select("pn_riga > 0").Length > 1 Or bRegistrazIva Then

                'se indicato il conto
                If NTSCInt(rLastar.Item("cs_autconto")) = -1 Or NTSCInt(rLastar.Item("cs_autconto")) = 1 Then

                    '--------autoindividua conto cli/for-----------
                    If bRegistrazIva Then
                        ' cs_autconto 1 takes the customer/supplier account itself. -1 takes the
                        ' an_controp stored on its ANAGRA record.
                        If NTSCInt(rLastar.Item("cs_autconto")) = 1 Then
                            lConto = lContoCF
                        Else
                            If lContoCF > 0 Then
                                With oCldPrin
                                    ' ValCodiceDb fills dtTmp with the ANAGRA record. Its result
                                    ' is not checked here, and Rows(0) is read directly.
                                    .ValCodiceDb(lContoCF.ToString, strDittaCorrente, "ANAGRA", "N", "", dtTmp, "", "", "")
                                    lConto = NTSCInt(dtTmp.Rows(0).Item("an_controp"))
                                End With
                            End If
                        End If
                    Else
                        ' Outside bRegistrazIva, the reference account is pn_conto of the first
                        ' numbered PRINOT row.
                        If dtPrinot.Select("pn_riga > 0").Length > 1 Then
                            If NTSCInt(rLastar.Item("cs_autconto")) = 1 Then
                                lConto = NTSCInt(dtPrinot.Select("pn_riga > 0")(0).Item("pn_conto"))
                            Else
                                If (NTSCInt(dtPrinot.Select("pn_riga > 0")(0).Item("pn_conto")) > 0) Then
                                    With oCldPrin
                                        .ValCodiceDb(dtPrinot.Select("pn_riga > 0")(0).Item("pn_conto").ToString, strDittaCorrente, "ANAGRA", "N", "", dtTmp, "", "", "")
                                        lConto = NTSCInt(dtTmp.Rows(0).Item("an_controp"))
                                    End With
                                End If
                            End If
                        End If
                    End If

                Else

                    'se indicato il causale
                    If NTSCInt(rLastar.Item("cs_autconto")) > 0 And dtPrinot.Select("pn_riga > 0").Length > 1 Then
                        ' Any other positive cs_autconto is a template row number. pn_conto is
                        ' copied from the first PRINOT row bound to it, and setting lCont to Count
                        ' ends the loop.
                        lCont = 0
                        Do Until lCont = dtPrinot.Rows.Count
                            If NTSCInt(dtPrinot.Rows(lCont).Item("pn_csriga")) = NTSCInt(rLastar.Item("cs_autconto")) Then
                                lConto = NTSCInt(dtPrinot.Rows(lCont).Item("pn_conto"))
                                lCont = dtPrinot.Rows.Count
                            Else
                                lCont = lCont + 1
                            End If
                        Loop
                    End If

                End If

                'RITROVATO CODICE DA BSVEBMOV 2/6/07
                'se non imposto il conto e autoindivid conto da registro iva ora ritrovo controp
                If dtPrinot.Select("pn_riga > 0").Length < 2 And lConto = 0 And bRegistrazIva And strTipoContoCf <> "S" And bRegIvaProponiControp Then

                    'propongo sempre l'ultimo conto di contropartita utilizzato con questo causale+cf indicato
                    If NTSCInt(dtPrinot.Select("pn_riga > 0")(0).Item("pn_csriga")) = 0 Or (NTSCInt(rLastar.Item("cs_autconto")) = -1) Or (NTSCInt(rLastar.Item("cs_autconto")) = 1) Then
                        ' Proposes the last counterpart used with this causal code and lContoCF.
                        ' This happens only while the document has fewer than two numbered rows
                        ' and no account has been found.
                        lConto = oCldPrin.RegIvaGetLastContropUsata(strDittaCorrente, lContoCF, NTSCInt(dttTabcauc.Rows(0).Item("tb_codcauc")))
                    End If
                End If
            End If

            strCksegno = " "

            If lConto > 0 Then

                With oCldPrin
                    ' dtTmp is reused for each lookup. The document-date step below reads
                    ' an_accperi from whatever record dtTmp holds last.
                    If .ValCodiceDb(lConto.ToString, strDittaCorrente, "ANAGRA", "N", "", dtTmp, "", "", "") Then
                        strCksegno = dtTmp.Rows(0).Item("an_cksegno").ToString
                        dtrRigaC.Item("xx_cksegno") = dtTmp.Rows(0).Item("an_cksegno").ToString
                    Else
                        'Se il conto imposto non esiste nelle anagrafiche lo annullo!
                        'Indicavano come conto la partita iva di un contatto.
                        'Se non annullato, impostava come conto qualsiasi stringa indicassero.
                        lConto = 0
                    End If
                End With

            End If
            ' The template's side, mastro and tcd are copied to the xx_ fields whatever account
            ' was chosen.
            dtrRigaC.Item("xx_daraved") = rLastar.Item("cs_darave")
            dtrRigaC.Item("pn_tipmovc") = "0"

            dtrRigaC.Item("xx_mastrod") = rLastar.Item("cs_mastrod")
            dtrRigaC.Item("xx_tcd") = rLastar.Item("cs_tcd")

            'Se c'e' default del conto lo lascio come facoltativo
            If lConto = 0 And rLastar.Item("cs_propobb").ToString = "O" Then
                dtrRigaC.Item("xx_propobb") = "P"
            ElseIf NTSCInt(rLastar.Item("cs_mastrod")) = 0 And rLastar.Item("cs_propobb").ToString = "M" Then
                'Se non imposto il mastro, per il controllo successivo mi rimette il cd a obbligatorio!
                dtrRigaC.Item("xx_propobb") = "P"
            Else
                dtrRigaC.Item("xx_propobb") = rLastar.Item("cs_propobb")
            End If

            ' Outside a sequence change the account is set and the document date may be copied. A
            ' sequence change also resets the currency to nValuta.
            If bCambioSequenza = False Then
                lCont = nLastarSet
                dtrRigaC.Item("pn_conto") = lConto
                'Propongo data documento a Data inizio e fine solo se richiesto
                If bDatCom And dtTmp.Rows.Count > 0 And IsDate(strDatdoc) Then
                    ' Only an_accperi values "D" or "S" copy strDatdoc into both pn_datini and
                    ' pn_datfin. This also requires bDatCom, a record in dtTmp and a valid
                    ' strDatdoc.
                    strBuild = NTSCStr(dtTmp.Rows(0).Item("an_accperi")).ToUpper
                    If strBuild = "D" OrElse strBuild = "S" Then
                        dtrRigaC.Item("pn_datini") = strDatdoc
                        dtrRigaC.Item("pn_datfin") = strDatdoc
                    End If
                End If
                nLastarSet = lCont
            Else
                dtrRigaC.Item("pn_codvalu") = nValuta
                dtrRigaC.Item("pn_conto") = lConto
            End If

            ' strCksegno stays " " when no account was read. "1" forces debit and "2" forces
            ' credit. " " and "0" keep the template side, and any other value leaves pn_darave
            ' unchanged.
            Select Case strCksegno
                Case " "
                    dtrRigaC.Item("pn_darave") = rLastar.Item("cs_darave")
                Case "0"
                    dtrRigaC.Item("pn_darave") = rLastar.Item("cs_darave")
                Case "1"
                    dtrRigaC.Item("pn_darave") = "D"
                Case "2"
                    dtrRigaC.Item("pn_darave") = "A"
            End Select

            ' Without an account, the displayed account text is cleared so it does not show a
            ' stale value.
            If lConto = 0 Then
                dtrRigaC.Item("xx_conto") = ""
            End If

            dtrRigaC.Item("xx_autdescau") = rLastar.Item("cs_autdescau")
            ' cs_autdescau chooses the description. 0 and unknown values use strDescr. 1 uses
            ' date, number and "/" with the alpha part. 2 adds the first row's account text, or
            ' strContoCF in the bRegistrazIva flow. 3 uses only that account text. For example,
            ' with value 1, lNumdoc 0 and a blank strAlfDoc, the result is strDatdoc plus two
            ' spaces, which are trimmed below.
            Select Case NTSCInt(rLastar.Item("cs_autdescau"))
                Case 0
                    strBuildDescr = strDescr.Trim & " "
                Case 1
                    strBuildDescr = strDatdoc & " " & IIf(lNumdoc <> 0, lNumdoc.ToString, "").ToString & " " & IIf(strAlfDoc.Trim = "", "", "/" & strAlfDoc).ToString
                Case 2
                    If Not bRegistrazIva Then
                        If dtPrinot.Select("pn_riga > 0").Length > 1 Then
                            If NTSCInt(dtPrinot.Select("pn_riga > 0")(0).Item("pn_conto")) <> 0 Then
                                strBuildDescr = strDatdoc & " " & IIf(lNumdoc <> 0, lNumdoc.ToString, "").ToString & " " & IIf(strAlfDoc.Trim = "", "", "/" & strAlfDoc).ToString & " " & dtPrinot.Select("pn_riga > 0")(0).Item("xx_conto").ToString & " "
                            End If
                        End If
                    Else
                        strBuildDescr = strDatdoc & " " & IIf(lNumdoc <> 0, lNumdoc.ToString, "").ToString & " " & IIf(strAlfDoc.Trim = "", "", "/" & strAlfDoc).ToString & " " & strContoCF.Trim
                    End If
                Case 3
                    If bRegistrazIva Then
                        strBuildDescr = strContoCF.Trim & " "
                    Else
                        If dtPrinot.Select("pn_riga > 0").Length > 1 Then
                            If NTSCInt(dtPrinot.Select("pn_riga > 0")(0).Item("pn_conto")) <> 0 Then
                                strBuildDescr = dtPrinot.Select("pn_riga > 0")(0).Item("xx_conto").ToString & " "
                            End If
                        End If
                    End If
                Case Else
                    strBuildDescr = strDescr.Trim & " "
            End Select

            ' Cut to 255 characters before trimming. An empty result becomes a single space, so
            ' pn_descr is never empty.
            If strBuildDescr.Length > 255 Then
                strBuildDescr = strBuildDescr.Substring(0, 255)
            End If
            strBuildDescr = strBuildDescr.Trim
            If strBuildDescr = "" Then
                strBuildDescr = " "
            End If
            dtrRigaC.Item("pn_descr") = strBuildDescr

            ' An empty template description falls back to tb_descauc from the first dttTabcauc
            ' row. If both are empty, a single space is stored.
            If NTSCStr(rLastar.Item("cs_descauc")) = "" Then
                dtrRigaC.Item("pn_descauc") = NTSCStr(dttTabcauc.Rows(0).Item("tb_descauc"))
            Else
                dtrRigaC.Item("pn_descauc") = NTSCStr(rLastar.Item("cs_descauc"))
            End If
            If NTSCStr(dtrRigaC.Item("pn_descauc")) = "" Then
                dtrRigaC.Item("pn_descauc") = " "
            End If

            dtrRigaC.Item("xx_autcontr") = rLastar.Item("cs_autcontr")

            ' cs_autcontr sets the counterpart. 0 clears it. -1 takes pn_conto of the
            ' second-to-last PRINOT row, counting all rows, or lContoCF in the bRegistrazIva flow
            ' when there is a single row. 1 in the bRegistrazIva flow takes lContoCF. Other values
            ' take pn_conto of the first row whose pn_csriga equals that value.
            Select Case NTSCInt(rLastar.Item("cs_autcontr"))
                Case 0
                    dtrRigaC.Item("pn_controp") = 0
                Case -1
                    If dtPrinot.Select("pn_riga > 0").Length > 1 Then
                        dtrRigaC.Item("pn_controp") = dtPrinot.Rows(dtPrinot.Rows.Count - 2).Item("pn_conto")
                    Else
                        'Non prendeva piu il conto del cliente come controp
                        If bRegistrazIva Then dtrRigaC.Item("pn_controp") = lContoCF
                    End If
                Case Else
                    If bRegistrazIva And NTSCInt(rLastar.Item("cs_autcontr")) = 1 Then
                        'se e' indicato il controp di default viene messo
                        dtrRigaC.Item("pn_controp") = lContoCF
                    Else
                        If dtPrinot.Select("pn_riga > 0").Length > 1 Then
                            For lCont = 0 To dtPrinot.Rows.Count - 1
                                If NTSCInt(dtPrinot.Rows(lCont).Item("pn_csriga")) = NTSCInt(rLastar.Item("cs_autcontr")) Then
                                    dtrRigaC.Item("pn_controp") = dtPrinot.Rows(lCont).Item("pn_conto")
                                    Exit For
                                End If
                            Next
                        End If
                    End If
            End Select

            ' Binding the row to cs_riga is what the early exits and the index search test on
            ' later calls.
            dtrRigaC.Item("pn_csriga") = rLastar.Item("cs_riga")
            ' An empty template row description is stored as a single space.
            dtrRigaC.Item("xx_desriga") = IIf(rLastar.Item("cs_desriga").ToString <> "", rLastar.Item("cs_desriga"), " ")

            dtrRigaC.Item("xx_helpriga") = rLastar.Item("cs_helpriga")

            dtrRigaC.Item("pn_movincp") = rLastar.Item("cs_movincp")
            dtrRigaC.Item("pn_movcron") = rLastar.Item("cs_movcron")
            dtrRigaC.Item("xx_tipoop") = rLastar.Item("cs_tipoop")
            dtrRigaC.Item("xx_autimp") = rLastar.Item("cs_autimp")

            dtrRigaC.Item("xx_incrtot1") = rLastar.Item("cs_incrtot1")
            dtrRigaC.Item("xx_incrtot2") = rLastar.Item("cs_incrtot2")
            dtrRigaC.Item("xx_order") = rLastar.Item("cs_order")
            dtrRigaC.Item("xx_autimpss") = rLastar.Item("cs_autimpss")
            dtrRigaC.Item("pn_tipmovr") = rLastar.Item("cs_tipmovr")

            'Impongo importo a zero se decido di non peggiorarlo, 
            'verra forzato dopo l'import evasione in cacc
            dtrRigaC.Item("xx_impnonm") = rLastar.Item("cs_impnonm")
            dtrRigaC.Item("xx_autconto") = rLastar.Item("cs_autconto")
            dtrRigaC.Item("xx_codcacad") = rLastar.Item("cs_codcacad")
            dtrRigaC.Item("xx_codcacaa") = rLastar.Item("cs_codcacaa")

            ' xx_autimp chooses the amount source. 11 to 30 index arTot and arTotval. 3 sums the
            ' signed balance of other rows bound to the previous template slot. 1, 2 and 4 to 7
            ' use class totals. 8 balances the document. 9 copies the last other row. 31 to 33 set
            ' only the non-currency amount. Other values give zero.
            If NTSCInt(dtrRigaC.Item("xx_autimp")) >= 11 And NTSCInt(dtrRigaC.Item("xx_autimp")) <= 30 Then
                nLastarDa = arTot(NTSCInt(dtrRigaC.Item("xx_autimp")))
                nLastarvalDa = arTotval(NTSCInt(dtrRigaC.Item("xx_autimp")))
            ElseIf NTSCInt(dtrRigaC.Item("xx_autimp")) = 3 Then
                'Iva NON Detraibile calcolata per differenza rispetto al calcolo Iva: concerne il conto IVA.       
                nLastarDa = 0
                nLastarvalDa = 0

                If nLastarSet > 0 Then
                    ' The filter is built by string concatenation, and it leaves out dtrRigaC
                    ' itself through its pn_riga.
                    arRow = dtPrinot.Select("pn_riga > 0 AND pn_conto <> 0 AND pn_riga <> " & dtrRigaC.Item("pn_riga").ToString & " AND pn_csriga = " & dsShared.Tables("CAUCSET").Rows(nLastarSet - 1).Item("cs_riga").ToString)
                    For lCont = 0 To arRow.Length - 1
                        nLastarDa = nLastarDa + (NTSCDec(arRow(lCont).Item("pn_dare")) + (NTSCDec(arRow(lCont).Item("pn_avere")) * -1))
                        nLastarvalDa = nLastarvalDa + (NTSCDec(arRow(lCont).Item("pn_dareval")) + (NTSCDec(arRow(lCont).Item("pn_avereval")) * -1))
                    Next
                End If

            Else
                Select Case NTSCInt(dtrRigaC.Item("xx_autimp"))
                    Case 1
                        nLastarDa = dTotImponib
                        nLastarvalDa = dTotImponibVal
                    Case 2
                        nLastarDa = dTotIva
                        nLastarvalDa = dTotIvaVal
                    Case 4
                        nLastarDa = dIvaDetr
                        nLastarvalDa = dIvaDetrVal
                    Case 5
                        nLastarDa = dIvaNoDetr
                        nLastarvalDa = dIvaNoDetrVal
                    Case 6
                        nLastarDa = dImpDetr
                        nLastarvalDa = dImpDetrVal
                    Case 7
                        nLastarDa = dImpNoDetr
                        nLastarvalDa = dImpNoDetrVal
                    Case 8
                        nLastarSaldo = 0
                        nLastarAve = 0
                        nLastarvalSaldo = 0
                        nLastarvalAve = 0
                        dsShared.AcceptChanges()
                        ' After the call, nLastarSaldo, nLastarAve and their currency versions are
                        ' read as the document's debit and credit totals.
                        TotDarave(nLastarvalSaldo, nLastarvalAve, 0, nLastarSaldo, nLastarAve, 0, 0, False)
                        ' This row's own amounts are taken out so the balancing figure covers only
                        ' the other rows. For example, debit 500 and credit 300 with this row at 0
                        ' give 200, which goes to the credit side unless xx_autimpss is "S".
                        nLastarSaldo = nLastarSaldo - NTSCDec(dtrRigaC.Item("pn_dare"))
                        nLastarAve = nLastarAve - NTSCDec(dtrRigaC.Item("pn_avere"))
                        nLastarvalSaldo = nLastarvalSaldo - NTSCDec(dtrRigaC.Item("pn_dareval"))
                        nLastarvalAve = nLastarvalAve - NTSCDec(dtrRigaC.Item("pn_avereval"))
                        nLastarDa = nLastarSaldo - nLastarAve
                        nLastarvalDa = nLastarvalSaldo - nLastarvalAve

                    Case 9 'ora seguo il caso imponib x aggiungere al calcolo
                        nLastarDa = 0
                        nLastarvalDa = 0
                        ' Row 1 has no earlier row to copy from. Otherwise the highest-numbered
                        ' other row with an account gives dare minus avere.
                        If NTSCInt(dtrRigaC.Item("pn_riga")) > 1 Then
                            arRow = dtPrinot.Select("pn_riga > 0 AND pn_conto <> 0 AND pn_riga <> " & dtrRigaC.Item("pn_riga").ToString, "pn_riga DESC")
                            If arRow.Length > 0 Then
                                nLastarDa = nLastarDa + (NTSCDec(arRow(0).Item("pn_dare")) + (NTSCDec(arRow(0).Item("pn_avere")) * -1))
                                nLastarvalDa = nLastarvalDa + (NTSCDec(arRow(0).Item("pn_dareval")) + (NTSCDec(arRow(0).Item("pn_avereval")) * -1))
                            End If
                        End If

                    Case 31 'Tot ritenute 770
                        nLastarDa = dTotRitenuta770
                        If bProfessionista Then
                            nLastarDa = nLastarDa + dTotRitenutaProf
                        End If

                    Case 32 'Tot enasarco
                        nLastarDa = dTotEnasarco

                    Case 33 'Tot contr prev.za (confindutria tabella) 
                        nLastarDa = dTotContrpercip

                End Select
            End If

            ' When the two amounts add up to zero, nothing is written, and the row keeps its
            ' existing amounts and side.
            If Not (nLastarDa + nLastarvalDa) = 0 Then
                dtrRigaC.Item("xx_importoda") = Abs(nLastarDa)
                dtrRigaC.Item("xx_impvalda") = Abs(nLastarvalDa)
                ' A positive amount goes to credit, or to debit when xx_autimpss is "S". A
                ' negative amount goes to the opposite side as an absolute value. Only the chosen
                ' side's fields are written.
                If nLastarDa > 0 Or nLastarvalDa > 0 Then
                    If (dtrRigaC.Item("xx_autimpss")).ToString = "S" Then
                        dtrRigaC.Item("pn_dareval") = nLastarvalDa
                        dtrRigaC.Item("pn_dare") = nLastarDa
                        dtrRigaC.Item("pn_darave") = "D"
                    Else
                        dtrRigaC.Item("pn_avereval") = nLastarvalDa
                        dtrRigaC.Item("pn_avere") = nLastarDa
                        dtrRigaC.Item("pn_darave") = "A"
                    End If
                Else

                    If (dtrRigaC.Item("xx_autimpss")).ToString = "S" Then
                        dtrRigaC.Item("pn_avereval") = Abs(nLastarvalDa)
                        dtrRigaC.Item("pn_avere") = Abs(nLastarDa)
                        dtrRigaC.Item("pn_darave") = "A"
                    Else
                        dtrRigaC.Item("pn_dareval") = Abs(nLastarvalDa)
                        dtrRigaC.Item("pn_dare") = Abs(nLastarDa)
                        dtrRigaC.Item("pn_darave") = "D"
                    End If
                End If

            End If

            ' The filled row is marked unchanged, so these proposed values are not seen as pending
            ' edits.
            dtrRigaC.AcceptChanges()
        Catch ex As Exception
            ' GestErrorCallThrow decides whether the caller gets an NTSException or the error is
            ' raised as a remote event.
            If GestErrorCallThrow() Then
                ' Chi mi ha chiamato tramite CALL vuole gestire l'errore...
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

	End Sub


End Class
