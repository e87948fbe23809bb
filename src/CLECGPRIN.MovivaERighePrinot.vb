' Handles column-change events for MOVIVA and PRINOT rows and sets the PRINOT column defaults. The
' MOVIVA handlers keep dependent columns consistent: the base amount and tax follow mi_imponibval,
' mi_tipacq follows mi_rivend, and xx_rsmvidim follows mi_flcee. BeforeColUpdate_PRINOT is the
' PRINOT entry point. It fills a row whose pn_riga is still 0 through OnAddNewRowPRINOT, skips
' unchanged values, validates through CheckCellaShort, then calls a per-column method found by
' reflection. The methods share class fields such as gnCrighe, nValuta, dCambio, strDatreg,
' bNonValidare and dttTabcauc, and each routes its errors through GestErrorCallThrow.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports SytaVan.CLN__STD
Imports SytaVan.CLNMENU
Imports SytaVan.CLN_BASE
Imports SytaVan.CLN_GVSC
Imports SytaVan.CLE_GVSC

Partial Public Class CLECGPRIN
	Inherits CLE__BASN

    Public Overridable Sub AfterColUpdate_MOVIVA_mi_imponibval(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Try
            ' mi_imponib is converted from the currency value only when there is a currency code
            ' above zero and a nonzero exchange rate; otherwise mi_imponib keeps its old value.
            If (nValuta > 0) And (dCambio <> 0) Then
                e.Row("mi_imponib") = oCldPrin.ConvImpValuta(strDittaCorrente, False, _
                    CLN__STD.NTSCDec(e.Row("mi_imponibval")), nValuta, _
                    CLN__STD.NTSCDate(strDatreg), dCambio, False)
            End If

            ' When strMargine is "N", the tax is computed on the currency amount mi_imponibval
            ' with the row's VAT code, rounded to the decimals TrovaNdec gives for nValuta; any
            ' other strMargine value forces the tax to zero.
            If strMargine = "N" Then
                e.Row("mi_impval") = oCldPrin.CalcolaIva(NTSCDec(e.Row("mi_imponibval")), _
                    NTSCInt(e.Row("mi_codiva")), oCldPrin.TrovaNdec(nValuta))
            Else
                e.Row("mi_impval") = 0
            End If
        Catch ex As Exception
            ' GestErrorCallThrow chooses between rethrowing the handled error as an NTSException
            ' and raising it as a remote event; every method here repeats this choice.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
            End If
        End Try

    End Sub

	Public Overridable Sub AfterColUpdate_MOVIVA_mi_rivend(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
		
		Try
			' A proposed "S" forces mi_tipacq to "R". Any other value turns only an existing "R"
			' back to "N", so a row with mi_tipacq "X" and mi_rivend "N" keeps "X".
			If e.ProposedValue.ToString = "S" Then
				If e.Row("mi_tipacq").ToString <> "R" Then
					e.Row("mi_tipacq") = "R"
				End If
			Else
				If e.Row("mi_tipacq").ToString = "R" Then
					e.Row("mi_tipacq") = "N"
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
	
	Public Overridable Sub AfterColUpdate_MOVIVA_mi_flcee(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
		
		Try
			' xx_rsmvidim becomes "S" only when the counterpart type is "R", strTregiva1 is not
			' "A" and the proposed mi_flcee is "M"; every other combination gives "N".
			If strTipsogContoCf = "R" And strTregiva1 <> "A" Then
				If CLN__STD.NTSCStr(e.ProposedValue) = "M" Then
					e.Row("xx_rsmvidim") = "S"
				Else
					e.Row("xx_rsmvidim") = "N"
				End If
			Else
				e.Row("xx_rsmvidim") = "N"
			End If
		Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
            End If
		End Try

	End Sub

	Public Overridable Sub SetDefaultValuePRINOT(ByRef ds As DataSet)

        Dim dt As DataTable
		Try
			dt = ds.Tables("PRINOT")
			dt.Columns("codditt").DefaultValue = strDittaCorrente
			' A pn_riga default of 0 is how BeforeColUpdate_PRINOT recognises a row that
			' OnAddNewRowPRINOT has not yet filled, so changing this default breaks that
			' detection.
			dt.Columns("pn_riga").DefaultValue = 0
			dt.Columns("pn_conto").DefaultValue = 0
			dt.Columns("pn_alfpar").DefaultValue = ""
			dt.Columns("pn_numpar").DefaultValue = 0
			dt.Columns("pn_annpar").DefaultValue = 0
			dt.Columns("pn_dare").DefaultValue = 0
			dt.Columns("pn_avere").DefaultValue = 0
			dt.Columns("pn_controp").DefaultValue = 0
			dt.Columns("pn_avereval").DefaultValue = 0
			dt.Columns("pn_dareval").DefaultValue = 0
			dt.Columns("pn_descr").DefaultValue = " "
			dt.Columns("pn_partite").DefaultValue = "N"
			dt.Columns("pn_scadenz").DefaultValue = "N"
			dt.Columns("xx_flci").DefaultValue = " "
			' Three date columns default to the IntSetDate result for 01/01/1900, while
			' pn_ieddatregr and pn_datdoc below default to DBNull instead.
			dt.Columns("pn_dtvaluta").DefaultValue = IntSetDate("01/01/1900")
			dt.Columns("pn_datini").DefaultValue = IntSetDate("01/01/1900")
			dt.Columns("pn_datfin").DefaultValue = IntSetDate("01/01/1900")
			dt.Columns("pn_spunta").DefaultValue = "N"
			dt.Columns("pn_chiusecb").DefaultValue = "N"
			dt.Columns("xx_accperi").DefaultValue = "N"
			dt.Columns("xx_conto").DefaultValue = ""
			dt.Columns("xx_descontrop").DefaultValue = ""
			dt.Columns("pn_codvalu").DefaultValue = 0
			dt.Columns("xx_desvalu").DefaultValue = ""
			dt.Columns("pn_cambio").DefaultValue = 0
			dt.Columns("pn_darave").DefaultValue = "D"
			dt.Columns("xx_importoda").DefaultValue = 0
			dt.Columns("xx_impvalda").DefaultValue = 0
			dt.Columns("xx_daraved").DefaultValue = " "
			dt.Columns("xx_tcd").DefaultValue = " "
			dt.Columns("xx_cd").DefaultValue = 0
			dt.Columns("xx_mastrod").DefaultValue = 0
			dt.Columns("xx_ccd").DefaultValue = 0
			dt.Columns("xx_desriga").DefaultValue = " "
			dt.Columns("xx_helpriga").DefaultValue = " "
			dt.Columns("xx_propobb").DefaultValue = "P"
			dt.Columns("xx_cksegno").DefaultValue = "0"
			dt.Columns("pn_csriga").DefaultValue = 0
			dt.Columns("pn_movincp").DefaultValue = "0"
			dt.Columns("pn_movcron").DefaultValue = "0"
			dt.Columns("pn_descauc").DefaultValue = ""
			dt.Columns("pn_codstsa").DefaultValue = 0
			dt.Columns("xx_tipoop").DefaultValue = "0"
			dt.Columns("xx_autdescau").DefaultValue = "0"
			dt.Columns("xx_autimp").DefaultValue = 0
			dt.Columns("xx_incrtot1").DefaultValue = 0
			dt.Columns("xx_incrtot2").DefaultValue = 0
			dt.Columns("xx_autcontr").DefaultValue = 0
			dt.Columns("xx_order").DefaultValue = 0
			dt.Columns("xx_autimpss").DefaultValue = "N"
			dt.Columns("xx_descss").DefaultValue = ""
			dt.Columns("pn_contodef").DefaultValue = 0
			dt.Columns("pn_tipmovr").DefaultValue = 0
			dt.Columns("pn_tipmovc").DefaultValue = 0
			dt.Columns("xx_sosppr").DefaultValue = "N"
            dt.Columns("xx_impnonm").DefaultValue = "N"
            dt.Columns("xx_autconto").DefaultValue = 0
            dt.Columns("xx_codcacad").DefaultValue = 0
            dt.Columns("xx_codcacaa").DefaultValue = 0
            dt.Columns("pn_ieddatregr").DefaultValue = DBNull.Value
            dt.Columns("pn_iednumregr").DefaultValue = 0
            dt.Columns("pn_iedrigaregr").DefaultValue = 0
            dt.Columns("pn_causale").DefaultValue = 0
            dt.Columns("pn_alfdoc").DefaultValue = ""
            dt.Columns("pn_numdoc").DefaultValue = 0
            dt.Columns("pn_datdoc").DefaultValue = DBNull.Value
            dt.Columns("xx_tpsogiva").DefaultValue = ""
            dt.Columns("xx_tipo").DefaultValue = ""
            dt = Nothing
        Catch ex As Exception
            If (GestErrorCallThrow()) Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
            End If
        End Try

    End Sub

    Public Overridable Function PrinRecordRipristina(ByVal nRow As Integer, ByVal strFilter As String) As Boolean
        Try
            ' The nRow index is zero-based within the rows that match strFilter. If the filter is
            ' invalid or the index is out of range, the exception is swallowed and the function
            ' returns the Boolean default, False.
            dsShared.Tables("PRINOT").[Select](strFilter)(nRow).RejectChanges()
            Return True
        Catch exc As Exception
        End Try
    End Function

    Public Overridable Sub OnAddNewRowPRINOT(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Try
            If e.Row("pn_riga") Is Nothing Then
                Exit Sub
            End If
            ' In a VAT registration the first row gets number 2, because gnCrighe goes 0 to 1 to
            ' 2. Otherwise the first row gets 1, and each later row adds one.
            If (gnCrighe = 0) And bRegistrazIva Then
                gnCrighe += 1
            End If
            gnCrighe += 1
            e.Row("pn_riga") = gnCrighe
            ' Reference fields come from the partita values in a VAT registration; otherwise they
            ' come from the document number and prefix, with the year taken from strDatreg.
            If bRegistrazIva Then
                e.Row("pn_numpar") = lNumpar
                e.Row("pn_alfpar") = strAlfpar
                e.Row("pn_annpar") = nAnnpar
            Else
                e.Row("pn_numpar") = lNumdoc
                e.Row("pn_alfpar") = strAlfDoc
                e.Row("pn_annpar") = CLN__STD.NTSCDate(strDatreg).Year
            End If
            e.Row("xx_conto") = strDescr
            e.Row("pn_dtvaluta") = CLN__STD.NTSCDate(strDatreg)
            e.Row("pn_datini") = CLN__STD.NTSCDate(strDatreg)
            e.Row("pn_datfin") = CLN__STD.NTSCDate(strDatreg)
            e.Row("pn_codvalu") = nValuta
            e.Row("pn_cambio") = dCambio
            ' dttTabcauc must hold at least one row. Without it, this line fails and the error
            ' path below runs.
            e.Row("pn_descauc") = dttTabcauc.Rows(0)("tb_descauc")
            e.Row("pn_descr") = strDescr
            e.Row("CODDITT") = strDittaCorrente
            e.Row("pn_escomp") = nEscompCorr
            e.Row("pn_datreg") = CLN__STD.NTSCDate(strDatreg)
            e.Row("pn_numreg") = lNumeroReg
            e.Row("pn_flcee") = "M"
            e.Row("pn_flrsm1") = "O"
            e.Row("pn_flrsm2") = "N"
            e.Row("pn_rivend") = "N"
            e.Row("pn_mista") = "N"
            e.Row("pn_codforf") = 0
            e.Row("pn_codagr") = 0
            e.Row("pn_topagr") = 0
            e.Row("pn_integr") = strPnint
            e.Row("pn_codccos") = 0
            e.Row("pn_ultdesc") = " "
            e.Row("pn_imponib") = 0
            e.Row("pn_imponibval") = 0
            e.Row("pn_fllg") = " "
            e.Row("pn_flri") = " "
            e.Row("pn_flst") = " "
            e.Row("pn_tregiva") = " "
            e.Row("pn_nregiva") = 0
            e.Row("pn_codiva") = 0
            e.Row("pn_aliqiva") = 0
            e.Row("pn_indetr") = 0
            e.Row("pn_tipacq") = " "
            e.Row("pn_rigaiva") = 0
            e.Row("pn_causale") = dttTabcauc.Rows(0)("tb_codcauc")
            e.Row("pn_spunta") = "N"
            e.Row("pn_chiusecb") = "N"
            e.Row("pn_scadenz") = "N"
            e.Row("pn_partite") = "N"
            e.Row("xx_tipmov") = dttTabcauc.Rows(0)("tb_tipmov")
        Catch ex As Exception
            ' bNonValidare is cleared on failure so that later edits are validated again instead
            ' of being skipped by BeforeColUpdate_PRINOT.
            bNonValidare = False
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
            End If
        End Try

    End Sub

    Public Overridable Sub BeforeColUpdate_PRINOT(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Dim strErrore As String = ""
        Dim mi As System.Reflection.MethodInfo
        Dim strFuncName As String
        Try
            ' While bNonValidare is set, the method makes no change at all: no row fill, no check
            ' and no column method.
            If bNonValidare Then
                Exit Sub
            End If
            ' OnAddNewRowPRINOT sets pn_riga before any other column, so once it runs the row no
            ' longer reads "0" and the fill happens only once per row.
            If e.Column.ColumnName <> "pn_riga" Then
                If e.Row("pn_riga").ToString = "0" Then
                    OnAddNewRowPRINOT(sender, e)
                End If
            End If
            ' For an unchanged value, the method records the column as upper-case name plus
            ' semicolon, for example "PN_DARE;", and stops without validation or dispatch.
            If ValoriUguali(e.ProposedValue.ToString, e.Row(e.Column.ColumnName).ToString) Then
                strPrevCelValue = e.Column.ColumnName.ToUpper & ";"
                Exit Sub
            End If
            ' CheckCellaShort returns its message through strErrore, and the thrown NTSException
            ' then goes through the same GestErrorCallThrow routing as other errors.
            If Not CheckCellaShort(e, strErrore) Then
                Throw New NTSException(strErrore)
            End If
            ' For a change to pn_conto, the method looks for a public method named
            ' BeforeColUpdate_PRINOT_pn_conto, since GetMethod with only a name finds public
            ' members. If none exists, nothing more is done. An exception inside the invoked
            ' method arrives here wrapped in a TargetInvocationException.
            strFuncName = "BeforeColUpdate_PRINOT_" & e.Column.ColumnName.ToLower
            mi = Me.GetType().GetMethod(strFuncName)
            If Not mi Is Nothing Then
                mi.Invoke(Me, New Object() {sender, e})
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
            End If
        End Try

    End Sub

End Class
