' Column-change handlers for the PRINOT rows: each BeforeColUpdate handler checks or normalizes a
' proposed value and, when it rejects one, puts back the row's current value instead of failing.
' AfterColUpdate_PRINOT runs after a column change and calls a column-specific
' AfterColUpdate_PRINOT_<column> method found by reflection. It then keeps pn_darave and the
' derived amounts in step with the amount columns and recomputes the totals. The shared fields
' strPrevCelValue and bNonValidare let code write columns without running all of this processing.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Reflection
Imports SytaVan.CLN__STD
Imports SytaVan.CLDCGPRIN
Imports SytaVan.CLN__STD_Dataregistrazione
Imports SytaVan.CLNCGCON


Partial Public Class CLECGPRIN
	Inherits CLE__BASN

	''' <summary>
	''' A zero code means no currency, so the description, rate and foreign-currency amounts are all
	''' cleared. Any other code must exist in TABVALU, and a valid code also loads today's rate for
	''' it.
	''' </summary>
	Public Overridable Sub BeforeColUpdate_PRINOT_pn_codvalu(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs)
		Dim strDesvalu As String = ""

		Try
			If CLN__STD.NTSCInt(e.ProposedValue) = 0 Then
				e.Row("xx_desvalu") = ""
				e.Row("pn_cambio") = 0
				e.Row("pn_dareval") = 0
				e.Row("pn_avereval") = 0
				e.Row("xx_impvalda") = 0
			Else
				If Not oCldPrin.ValCodiceDb(e.ProposedValue.ToString(), _
												  strDittaCorrente, "TABVALU", "N", strDesvalu, Nothing, "", "", "") Then
					ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129040465776822740, "Codice valuta |'" & e.ProposedValue.ToString() & "'| inesistente")))
					' Setting the proposed value back to the stored one turns the change into a
					' no-op, while the message tells the user why.
					e.ProposedValue = e.Row("pn_codvalu")
				Else
					' On success, ValCodiceDb returns the description through strDesvalu.
					e.Row("xx_desvalu") = strDesvalu
					' While the flag is on, the after-update handler still sets bPrinHasChanges
					' but returns before the refresh event, the dispatch and the totals.
					bNonValidare = True
					' The rate is looked up for the new code at strDatreg, the registration date
					' in use.
					e.Row("pn_cambio") = CercaCambioDiOggi(CLN__STD.NTSCInt(e.ProposedValue), strDatreg)
					bNonValidare = False
				End If
			End If
		Catch ex As Exception
			' GestErrorCallThrow decides whether the error is rethrown to the caller or only sent
			' to the interface as a remote event. Here and in every other handler, the row change
			' goes ahead when the error is not rethrown. Validation suspended for the new rate is
			' resumed.
			bNonValidare = False
			If CLN__STD.GestErrorCallThrow() Then
				Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Sub

	''' <summary>
	''' Rejects a zero rate only when a currency code is set and bInInsertScadenze is off. For
	''' example, with pn_codvalu 3 a proposed 0 is refused and the old rate stays, but with
	''' pn_codvalu 0 any rate is accepted.
	''' </summary>
	Public Overridable Sub BeforeColUpdate_PRINOT_pn_cambio(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs)
	
		Try
			If CLN__STD.NTSCDec(e.ProposedValue) = 0 And Not CLN__STD.NTSCInt(e.Row("pn_codvalu")) = 0 Then
				If Not bInInsertScadenze Then
					ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127995240762500000, "Digitare il valore del cambio")))
					e.ProposedValue = e.Row("pn_cambio")
					Exit Sub
				End If
			End If
		Catch ex As Exception
			If CLN__STD.GestErrorCallThrow() Then
				Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Sub

	''' <summary>
	''' An empty description is stored as a single space. A DBNull proposal also converts to an
	''' empty string, so it becomes a space too.
	''' </summary>
	Public Overridable Sub BeforeColUpdate_PRINOT_pn_descauc(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs)
	
		Try
			If e.ProposedValue.ToString() = "" Then e.ProposedValue = " "
		Catch ex As Exception
			If CLN__STD.GestErrorCallThrow() Then
				Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Sub

	''' <summary>
	''' A zero code clears the description. Any other code must exist in ANADITASD for the current
	''' company and the nEscompCorr value, which is passed as a string filter.
	''' </summary>
	Public Overridable Sub BeforeColUpdate_PRINOT_pn_codstsa(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs)
		Dim strDescss As String = ""

		Try
			If CLN__STD.NTSCInt(e.ProposedValue) = 0 Then
				e.Row("xx_descss") = ""
			Else
				If Not oCldPrin.ValCodiceDb(e.ProposedValue.ToString(), strDittaCorrente, "ANADITASD", "N", strDescss, Nothing, nEscompCorr.ToString(), "", "") Then
					ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127995256278593750, "Codice punto attività di settore non presente in tabella")))
					e.ProposedValue = e.Row("pn_codstsa")
				Else
					e.Row("xx_descss") = strDescss
				End If
			End If
		Catch ex As Exception
			If CLN__STD.GestErrorCallThrow() Then
				Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Sub

	''' <summary>
	''' The series string goes through TestSerieMaxLen, and the proposed value is replaced only when
	''' the normalized form differs.
	''' </summary>
	Public Overridable Sub BeforeColUpdate_PRINOT_xpn_alfdoc(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs)
		Dim strSerie As String = ""

		Try
			strSerie = CLN__STD.TestSerieMaxLen(CLN__STD.NTSCStr(e.ProposedValue), False)
			If strSerie <> CLN__STD.NTSCStr(e.ProposedValue) Then
				e.ProposedValue = strSerie
			End If
		Catch ex As Exception
			If CLN__STD.GestErrorCallThrow() Then
				Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Sub

	''' <summary>
	''' Applies the same series normalization to the xpn_alfpar column.
	''' </summary>
	Public Overridable Sub BeforeColUpdate_PRINOT_xpn_alfpar(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs)
		Dim strSerie As String = ""

		Try
			strSerie = CLN__STD.TestSerieMaxLen(CLN__STD.NTSCStr(e.ProposedValue), False)
			If strSerie <> CLN__STD.NTSCStr(e.ProposedValue) Then
				e.ProposedValue = strSerie
			End If
		Catch ex As Exception
			If CLN__STD.GestErrorCallThrow() Then
				Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Sub

	''' <summary>
	''' Applies the same series normalization to the xpn_alfpro column.
	''' </summary>
	Public Overridable Sub BeforeColUpdate_PRINOT_xpn_alfpro(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs)
		Dim strSerie As String = ""

		Try
			strSerie = CLN__STD.TestSerieMaxLen(CLN__STD.NTSCStr(e.ProposedValue), False)
			If strSerie <> CLN__STD.NTSCStr(e.ProposedValue) Then
				e.ProposedValue = strSerie
			End If
		Catch ex As Exception
			If CLN__STD.GestErrorCallThrow() Then
				Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Sub

	Public Overridable Sub AfterColUpdate_PRINOT(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs)
		Dim strNome As String
		Dim mtdMethod As MethodInfo

		Try
			' strPrevCelValue holds upper-case column names, each ending in ';'. If this column is
			' listed, one occurrence is removed and the change is ignored completely. For example,
			' "PN_DARE;PN_CONTO;" becomes "PN_DARE;" on a pn_conto change.
			If strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";") > -1 Then
				strPrevCelValue = strPrevCelValue.Remove(strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper & ";"), e.Column.ColumnName.ToUpper.Length + 1)
				Exit Sub
			End If

			' This is set before the bNonValidare check, so writes made under suppression still
			' count as unsaved changes.
			bPrinHasChanges = True
		
			If bNonValidare Then Exit Sub
		
			' Tells the interface which table and column changed, using '§' as the separator.
			ThrowRemoteEvent(New NTSEventArgs("GRIAGG", e.Column.Table.TableName & "§" & e.Column.ColumnName))

			e.Row.EndEdit()
			e.Row.EndEdit()

			' GetMethod matches names case-sensitively by default, so the column name is
			' lower-cased to fit handler names such as AfterColUpdate_PRINOT_pn_dare. Because
			' GetType is the runtime type, public methods of a subclass are found too.
			strNome = "AfterColUpdate_PRINOT_" & e.Column.ColumnName.ToLower()

			mtdMethod = Me.GetType().GetMethod(strNome)
			If Not mtdMethod Is Nothing Then
				mtdMethod.Invoke(Me, New Object() {sender, e})
			End If

			' In professional mode, movement type 1 is allowed only on the first row of the shared
			' PRINOT table. On any other row it is reset to 0 and the user is told.
			If bProfessionista Then
				If CLN__STD.NTSCInt(e.Row("pn_tipmovr")) = 1 Then
					If Not dsShared.Tables("PRINOT").Rows(0).Equals(e.Row) Then
						e.Row("pn_tipmovr") = 0
						ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127995187102656250, "Gestione professionisti: il tipo movimento ritenute/percipienti impostato su 'Documento' può essere utilizzato solo sulla prima riga")))
					End If
				End If
			End If

			' The derived fields are rewritten under bNonValidare, so these writes do not cause
			' nested refreshes, dispatches or totals.
			If e.Column.ColumnName.ToUpper = "PN_DARE" Or e.Column.ColumnName.ToUpper = "PN_AVERE" Or e.Column.ColumnName.ToUpper = "PN_DAREVAL" Or e.Column.ColumnName.ToUpper = "PN_AVEREVAL" Then
				bNonValidare = True
				' The avere side wins whenever either of its amounts is nonzero. For example, with
				' pn_avere 100, the side becomes "A" and xx_importoda becomes 100 even if pn_dare
				' is also set.
				If Not CLN__STD.NTSCDec(e.Row("pn_avere")) = 0 Or Not CLN__STD.NTSCDec(e.Row("pn_avereval")) = 0 Then

					If Not e.Row("pn_darave").ToString = "A" Then
						e.Row("pn_darave") = "A"
					End If

					' Each derived value is written only when it differs, which avoids needless
					' column-change events.
					If Not CLN__STD.NTSCDec(e.Row("xx_importoda")) = CLN__STD.NTSCDec(e.Row("pn_avere")) Then
						e.Row("xx_importoda") = e.Row("pn_avere")
					End If

					' The foreign-currency amount is copied only when a rate is set. With
					' pn_cambio 0, xx_impvalda keeps its earlier value until the clearing step
					' below.
					If Not CLN__STD.NTSCDec(e.Row("pn_avereval")) = 0 And Not CLN__STD.NTSCDec(e.Row("pn_cambio")) = 0 Then
						If Not CLN__STD.NTSCDec(e.Row("xx_impvalda")) = CLN__STD.NTSCDec(e.Row("pn_avereval")) Then
							e.Row("xx_impvalda") = e.Row("pn_avereval")
						End If
					End If
				Else

					If Not CLN__STD.NTSCDec(e.Row("pn_dare")) = 0 Or Not CLN__STD.NTSCDec(e.Row("pn_dareval")) = 0 Then
						If Not e.Row("pn_darave").ToString = "D" Then
							e.Row("pn_darave") = "D"
						End If

						If Not CLN__STD.NTSCDec(e.Row("xx_importoda")) = CLN__STD.NTSCDec(e.Row("pn_dare")) Then
							e.Row("xx_importoda") = e.Row("pn_dare")
						End If

						If Not CLN__STD.NTSCDec(e.Row("pn_dareval")) = 0 And Not CLN__STD.NTSCDec(e.Row("pn_cambio")) = 0 Then
							If Not CLN__STD.NTSCDec(e.Row("xx_impvalda")) = CLN__STD.NTSCDec(e.Row("pn_dareval")) Then
								e.Row("xx_impvalda") = e.Row("pn_dareval")
							End If
						End If
					End If
				End If
				' When both local amounts are zero, the derived amount is reset so that no stale
				' value remains.
				If CLN__STD.NTSCDec(e.Row("pn_dare")) = 0 And CLN__STD.NTSCDec(e.Row("pn_avere")) = 0 And Not CLN__STD.NTSCDec(e.Row("xx_importoda")) = 0 Then
					e.Row("xx_importoda") = 0
				End If
				If CLN__STD.NTSCDec(e.Row("pn_dareval")) = 0 And CLN__STD.NTSCDec(e.Row("pn_avereval")) = 0 And Not CLN__STD.NTSCDec(e.Row("xx_impvalda")) = 0 Then
					e.Row("xx_impvalda") = 0
				End If
				' A zero derived amount also clears the pn_ied* reference fields. This runs even
				' when xx_importoda was already zero.
				If CLN__STD.NTSCDec(e.Row("xx_importoda")) = 0 Then
					e.Row("pn_ieddatregr") = DBNull.Value
					e.Row("pn_iednumregr") = 0
					e.Row("pn_iedrigaregr") = 0
				End If
				bNonValidare = False
			End If

			' Totals are recomputed only for changes that get this far, not for skipped or
			' suppressed ones.
			AggiornaTotalizzatori()
		Catch ex As Exception
			' Resets the flag so that a failure partway through the amount block does not leave
			' later changes suppressed.
			bNonValidare = False
			If CLN__STD.GestErrorCallThrow() Then
				Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Sub

	''' <summary>
	''' Uses only the first row of dttTabcauc. When its tb_flacconto and the row's pn_partite are
	''' both "S", the pn_alfpar, pn_numpar and pn_annpar fields are set to fixed values.
	''' </summary>
	Public Overridable Sub AfterColUpdate_PRINOT_pn_conto(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs)
	
		Try
			If CLN__STD.NTSCStr(dttTabcauc.Rows(0).Item("tb_flacconto")) = "S" And CLN__STD.NTSCStr(e.Row("pn_partite")) = "S" Then
				e.Row("pn_alfpar") = "."
				e.Row("pn_numpar") = 999999999
				e.Row("pn_annpar") = 1900
			End If
		Catch ex As Exception
			If CLN__STD.GestErrorCallThrow() Then
				Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Sub

	Public Overridable Sub AfterColUpdate_PRINOT_pn_alfpar(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs)
	
		Try
			' In the after-change handler the proposed value is the new pn_alfpar. AggiungiScad is
			' called only for a non-empty value on a row with pn_partite "S".
			If CLN__STD.NTSCStr(e.ProposedValue) <> "" And CLN__STD.NTSCStr(e.Row("pn_partite")) = "S" Then
				AggiungiScad(CLN__STD.NTSCInt(e.Row("pn_conto")), CLN__STD.NTSCInt(e.Row("pn_annpar")), _
								CLN__STD.NTSCStr(e.Row("pn_alfpar")), CLN__STD.NTSCInt(e.Row("pn_numpar")))
			End If
		Catch ex As Exception
			If CLN__STD.GestErrorCallThrow() Then
				Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Sub

	''' <summary>
	''' Unlike the pn_alfpar handler, this one does not check the value; any change calls
	''' AggiungiScad whenever pn_partite is "S".
	''' </summary>
	Public Overridable Sub AfterColUpdate_PRINOT_pn_numpar(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs)
	
		Try
			If CLN__STD.NTSCStr(e.Row("pn_partite")) = "S" Then
				AggiungiScad(CLN__STD.NTSCInt(e.Row("pn_conto")), CLN__STD.NTSCInt(e.Row("pn_annpar")), _
								CLN__STD.NTSCStr(e.Row("pn_alfpar")), CLN__STD.NTSCInt(e.Row("pn_numpar")))
			End If
		Catch ex As Exception
			If CLN__STD.GestErrorCallThrow() Then
				Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Sub

	''' <summary>
	''' Same rule as for pn_numpar: any change to the year calls AggiungiScad when pn_partite is
	''' "S".
	''' </summary>
	Public Overridable Sub AfterColUpdate_PRINOT_pn_annpar(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs)
	
		Try
			If CLN__STD.NTSCStr(e.Row("pn_partite")) = "S" Then
				AggiungiScad(CLN__STD.NTSCInt(e.Row("pn_conto")), CLN__STD.NTSCInt(e.Row("pn_annpar")), _
								CLN__STD.NTSCStr(e.Row("pn_alfpar")), CLN__STD.NTSCInt(e.Row("pn_numpar")))
			End If
		Catch ex As Exception
			If CLN__STD.GestErrorCallThrow() Then
				Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Sub

	''' <summary>
	''' This runs from the dispatch before the amount block in AfterColUpdate_PRINOT, so that block
	''' then sees only the dare side. For example, with pn_avere 50, entering 80 here zeroes the
	''' avere amounts and sets "D", and xx_importoda then becomes 80.
	''' </summary>
	Public Overridable Sub AfterColUpdate_PRINOT_pn_dare(ByVal sender As System.Object, ByVal e As System.Data.DataColumnChangeEventArgs)
	
		Try
			If Not CLN__STD.NTSCDec(e.ProposedValue) = 0 Then
				If Not CLN__STD.NTSCDec(e.Row("pn_avereval")) = 0 Then e.Row("pn_avereval") = 0
				If Not CLN__STD.NTSCDec(e.Row("pn_avere")) = 0 Then e.Row("pn_avere") = 0
				If Not e.Row("pn_darave").ToString = "D" Then e.Row("pn_darave") = "D"
			End If
		Catch ex As Exception
			If CLN__STD.GestErrorCallThrow() Then
				Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
			End If
		End Try
	End Sub
End Class
