' Settles the installment rows picked in dsTmp against the registration being entered and turns
' them into journal rows in the shared DataSet. Installments are filtered and completed, then the
' ones settled by this registration (date strDatreg, number lNumeroReg) are grouped by account,
' party, currency and exchange rate. The first group overwrites the current PRINOT row dtrCurr,
' and each later group adds a copy of it. The SelezScadFase2_* helpers are called per group for
' withholding, RIBA, rounding and cash rows. Afterwards the installments move from dsTmp into
' dsShared, and optional final rounding, expense, cash and exchange-difference rows are appended.
' The flag bInInsertScadenze is raised for the whole run and always lowered on exit.
Imports System
Imports Microsoft.VisualBasic

Imports SytaVan.CLN__STD

Imports System.Data

Partial Public Class CLECGPRIN
  Inherits CLE__BASN

  ''' <summary>
  ''' Returns True when every step succeeds and False when fetching installments settled elsewhere,
  ''' a grouping or a helper fails. After a caught exception that is raised as a remote event rather
  ''' than thrown, the function ends without a Return and so yields the Boolean default False. Only
  ''' dtrCurr, dsTmp, strTipoCF and strErr are written back to the caller, and only on the custom
  ''' path.
  ''' </summary>
  Public Overridable Function SelezScadFase2(ByRef dtrCurr As System.Data.DataRow, _
                                             ByVal bRiferimFattureInCG As Boolean, _
                                             ByVal lAbbAtt As Integer, _
                                             ByVal lAbbPas As Integer, _
                                             ByVal nRigaAbbuono As Integer, _
                                             ByRef dsTmp As DataSet, _
                                             ByRef strTipoCF As String, _
                                             ByRef strErr As String, _
                                             ByVal lContoCassa As Integer, _
                                             ByVal lContoRitenuta As Integer, _
                                             ByVal bCassaFinale As Boolean, _
                                             ByVal bAbbuoniFinale As Boolean, _
                                             ByVal lContoSpese As Integer, _
                                             ByVal dImportoSpese As Decimal, _
                                             ByVal bZoomAcconti As Boolean, _
                                             ByVal bDaDistRIBA As Boolean) As Boolean

    Dim nRiga As Integer = 0, i As Integer = 0
    Dim dTotAbbuonoFinale As Decimal, dTotAbbuonoFinaleVal As Decimal

    Dim drsTmp() As DataRow, drsTmpSaldateAltreReg() As DataRow

    Dim dtbTmpRaggr As New DataTable(), dtbTmpScadSaldateAltreReg As New DataTable()
    Dim obyGroupBy As CLEGROUPBY = Nothing
    Dim nRigheGruppoRaggr As Integer
    Dim lControp As Integer

    Dim dTotImportoVal As Decimal
    dTotAbbuonoFinale = 0
    dTotAbbuonoFinaleVal = 0
    Dim bContoAttribuito As Boolean = False
    Dim dTotAcconto As Decimal
    Dim dTotAccontoVal As Decimal
    Dim dTotCassa As Decimal = 0
    Dim dTotCassaVal As Decimal = 0
    Dim dImpVal As Decimal
    Dim strNoteCassa As New System.Text.StringBuilder()

    Dim dTotImportoCassaFinale As Decimal = 0
    Dim dTotImportoValCassaFinale As Decimal = 0

    Try

      ' per le implementazioni
      Dim oRet As Object = Nothing
      ' The argument list follows the parameter order exactly, because a custom implementation
      ' receives it by position and the ByRef values are read back from indexes 0, 5, 6 and 7.
      Dim arlPar As New System.Collections.ArrayList(New Object() {dtrCurr, _
                                                                   bRiferimFattureInCG, _
                                                                   lAbbAtt, _
                                                                   lAbbPas, _
                                                                   nRigaAbbuono, _
                                                                   dsTmp, _
                                                                   strTipoCF, _
                                                                   strErr, _
                                                                   lContoCassa, _
                                                                   lContoRitenuta, _
                                                                   bCassaFinale, _
                                                                   bAbbuoniFinale, _
                                                                   lContoSpese, _
                                                                   dImportoSpese, _
                                                                   bZoomAcconti, _
                                                                   bDaDistRIBA})
      ' When a custom implementation handles the call, its result replaces the whole standard body
      ' below.
      If CheckInvokeCustomFunction(CustomClass, _
                                   Me, _
                                   System.Reflection.MethodInfo.GetCurrentMethod, _
                                   arlPar, _
                                   oRet) = True Then
        dtrCurr = CType(arlPar(0), DataRow)
        dsTmp = CType(arlPar(5), DataSet)
        strTipoCF = NTSCStr(arlPar(6))
        strErr = NTSCStr(arlPar(7))
        Return CBool(oRet)
      End If

      ' Committing both DataSets here sets the baseline that the RejectChanges calls on failure
      ' fall back to.
      dsShared.AcceptChanges()
      dsTmp.AcceptChanges()

      bInInsertScadenze = True

      ' qui cancello le righe che vengono ri-importate, le quali però non sono saldate e chiuse (totalmente) con la registrazione corrente
      ' ma chiuse con registrazione di data precedente.
      ' ad esempio, la fattura n.1 viene pagata con la nota di credito n.1, ma l'anno scorso (quindi le due registrazioni non sono contemporanee)
      drsTmp = dsTmp.Tables("SCADEN").Select("sc_flsaldato = 'N'")
      For nRiga = 0 To drsTmp.Length - 1
        ' considero, tra le rate importate, solo quelle non saldate
        drsTmpSaldateAltreReg = dsTmp.Tables("SCADEN").Select("sc_annpar = " & drsTmp(nRiga)("sc_annpar").ToString() & _
                                                              " AND sc_alfpar = " & CStrSQL(drsTmp(nRiga)("sc_alfpar").ToString()) & _
                                                              " AND sc_numpar = " & drsTmp(nRiga)("sc_numpar").ToString() & _
                                                              " AND sc_integr = " & CStrSQL(drsTmp(nRiga)("sc_integr").ToString()) & _
                                                              " AND sc_conto = " & drsTmp(nRiga)("sc_conto").ToString() & _
                                                              " AND sc_flsaldato = 'S'")
        ' se non esistono rate saldate relative ad una determinata scadenza (saldata nell'anno corrente), allora si 
        ' cancella la nuova importazione.
        If drsTmpSaldateAltreReg.Length = 0 Then drsTmp(nRiga).Delete()
      Next        ' ciclo di scorrimento rate
      ' The deletions must be committed before the table is read again, because reading values
      ' from a row still marked Deleted throws, and later loops walk Rows and import them.
      dsTmp.Tables("SCADEN").AcceptChanges()


      ' calcolo della cassa "per competenza"
      lControp = lContoCassa
      Dim drTmp As DataRow
      dTotImportoValCassaFinale = 0
      ' The contra account stays lContoCassa only when the settled amounts have a non-zero sum.
      ' Settled amounts of +100 and -100 sum to 0, so lControp becomes 0.
      drsTmp = dsTmp.Tables("SCADEN").Select("sc_flsaldato = 'S'")
      For Each drTmp In drsTmp
        dTotImportoValCassaFinale += NTSCDec(drTmp("sc_importo"))
      Next
      If dTotImportoValCassaFinale = 0 Then lControp = 0
      ' The same variable is reused later as the final cash total, so it must restart from zero.
      dTotImportoValCassaFinale = 0

      ' "toglie" dall'importazione le scadenze selezionate che sono saldate con registrazioni precedenti, in modo tale da non visualizzarle
      ' (e poi eventualmente farle salare e/o importare semplicemente quelle il cui acconto è stato chiuso con l'operazione di CG in esame)
      If dsTmp.Tables("SCADEN").Rows.Count > 0 Then
        ' Installments of these parties that are already settled by other registrations come back
        ' in dtbTmpScadSaldateAltreReg. A failure here returns without rolling back, and Finally
        ' still lowers the flag.
        If oCldPrin.SaldaScadenzeGetScadenzeSaldate(strDittaCorrente, dsTmp.Tables("SCADEN"), dtbTmpScadSaldateAltreReg) = False Then
          Return False
        End If

        ' A fetched installment is imported only when no row with the same account, party and
        ' sc_numrata is already present, so none is duplicated.
        For nRiga = 0 To dtbTmpScadSaldateAltreReg.Rows.Count - 1
          drsTmp = dsTmp.Tables("SCADEN").Select("sc_conto = " & dtbTmpScadSaldateAltreReg.Rows(nRiga)("sc_conto").ToString() & _
                                                 " AND sc_annpar = " & dtbTmpScadSaldateAltreReg.Rows(nRiga)("sc_annpar").ToString() & _
                                                 " AND sc_alfpar = '" & dtbTmpScadSaldateAltreReg.Rows(nRiga)("sc_alfpar").ToString() & "'" & _
                                                 " AND sc_integr = '" & dtbTmpScadSaldateAltreReg.Rows(nRiga)("sc_integr").ToString() & "'" & _
                                                 " AND sc_numpar = " & dtbTmpScadSaldateAltreReg.Rows(nRiga)("sc_numpar").ToString() & _
                                                 " AND sc_numrata = " & dtbTmpScadSaldateAltreReg.Rows(nRiga)("sc_numrata").ToString())
          If drsTmp.Length = 0 Then dsTmp.Tables("SCADEN").ImportRow(dtbTmpScadSaldateAltreReg.Rows(nRiga))
        Next
        ' Emptied because the variable is later reused as a one-row PRINOT template.
        dtbTmpScadSaldateAltreReg.Clear()
      End If


      '*** aggrego le scadenze ***        
      obyGroupBy = New CLEGROUPBY()
      dtbTmpRaggr.Clear()

      ' The group-by field list below names xx_ritenut, so the column is added when missing.
      ' Existing rows then hold null in it.
      If dsTmp.Tables("SCADEN").Columns.Contains("xx_ritenut") = False Then dsTmp.Tables("SCADEN").Columns.Add("xx_ritenut", GetType(System.Int32))

      ' Only installments settled by exactly this registration are grouped. Each group sums
      ' sc_importo into importo and sc_impval into impval. With bRiferimFattureInCG the
      ' description becomes part of the key, so the same party with two descriptions yields two
      ' groups.
      If obyGroupBy.NTSGroupBy(dsTmp.Tables("SCADEN"), _
                               dtbTmpRaggr, _
                               "xx_ritenut, sc_datreg, sc_numreg, sc_conto, sc_annpar, sc_numpar, sc_alfpar, sc_codvalu, sc_cambio, sum(sc_importo) as importo, sum(sc_impval) as impval" & IIf(bRiferimFattureInCG, ", sc_descr", "").ToString(), _
                               "sc_flsaldato = 'S' AND sc_dtsaldato = " & CDataSQL(strDatreg) & " AND sc_rgsaldato = " & lNumeroReg.ToString(), _
                               "sc_conto, sc_annpar, sc_numpar, sc_alfpar, sc_codvalu, sc_cambio" & IIf(bRiferimFattureInCG, ", sc_descr", "").ToString()) = False Then
        ' On a failed grouping every change since the baseline is discarded.
        dsShared.RejectChanges()
        dsTmp.RejectChanges()
        Return False
      End If

      ' per altre implementazioni particolari
      If dtbTmpRaggr.Rows.Count > 0 And bZoomAcconti = True Then
        nRigheGruppoRaggr = dsShared.Tables("PRINOT").Rows.Count - 1
        Return SelezScadFase2_ChiudiAcconti(dsTmp.Tables("SCADEN"), dtbTmpRaggr, nRigheGruppoRaggr)
      End If

      ' A group currency is kept only if every group shares it and it equals the registration
      ' currency nValuta; otherwise it is 0. For example, groups in 3 and 3 with nValuta 3 give 3,
      ' groups in 3 and 5 give 0, and no groups give 0. Once it is 0 it cannot turn non-zero
      ' again.
      Dim lValutaSaldoGruppo As Integer = -1

      For Each drCur As DataRow In dtbTmpRaggr.Rows
        If lValutaSaldoGruppo = -1 Then
          lValutaSaldoGruppo = NTSCInt(drCur("sc_codvalu"))
        ElseIf lValutaSaldoGruppo <> NTSCInt(drCur("sc_codvalu")) Then
          lValutaSaldoGruppo = 0
        End If
      Next
      If lValutaSaldoGruppo = -1 Then lValutaSaldoGruppo = 0
      If lValutaSaldoGruppo <> nValuta Then lValutaSaldoGruppo = 0

      '*************** inserimento da ZOOM RAGG
      ' modifica del 05-05-2005
      ' se il gruppo ha un solo raggruppamento, oppure se il primo conto non è stato ancora valorizzato,
      ' la riga del debitore verrà aggiornata con la chiusura del primo conto, che viene usato come
      ' "debitore generico".
      ' in seguito, aggiungeremo nuove righe come debitoro, facendo un controllo, in modo tale che la prima
      ' riga non deve essere eguale a se stessa
      If dtbTmpRaggr.Rows.Count > 0 Then
        ' Group 0 fills the current row dtrCurr, and each further group becomes a new PRINOT row
        ' cloned from dtrCurr, so it inherits the columns that are not overwritten here.
        For i = 0 To dtbTmpRaggr.Rows.Count - 1

          If i = 0 Then
            If NTSCInt(dtbTmpRaggr.Rows(i)("sc_codvalu")) <> 0 Then
              ' se la valuta è 0 (INT) non cambio la valuta visualizzata
              ' nella maschera EVCGPRIN
              ThrowRemoteEvent(New NTSEventArgs("VISVALUTA:", ""))
            End If
            ' A lone row with no amounts has its account cleared and its Caucset references
            ' removed, so the block below assigns the group's account to it.
            If dtrCurr.Table.Rows.Count = 1 And NTSCDec(dtrCurr("pn_dare")) = 0 And NTSCDec(dtrCurr("pn_avere")) = 0 Then
              dtrCurr("pn_conto") = 0
              TogliRiferimentiCaucset(dtrCurr)
            End If
            ' An account already typed by the user is kept. Only an empty one takes the account of
            ' the first group.
            If NTSCInt(dtrCurr("pn_conto")) = 0 Then
              ' serve per due condizioni:
              ' 1) se il pn_conto non è stato compilato
              ' 2) se conto è stato compilato, non deve riscriverlo

              bContoAttribuito = True

              ' riempio il conto anche se sono più di uno o no
              dtrCurr("pn_conto") = NTSCInt(dtbTmpRaggr.Rows(i)("sc_conto"))
            End If
            dtrCurr("pn_annpar") = NTSCInt(dtbTmpRaggr.Rows(i)("sc_annpar"))
            dtrCurr("pn_alfpar") = NTSCStr(dtbTmpRaggr.Rows(i)("sc_alfpar"))
            dtrCurr("pn_numpar") = NTSCInt(dtbTmpRaggr.Rows(i)("sc_numpar"))
            dtrCurr("pn_codvalu") = NTSCInt(dtbTmpRaggr.Rows(i)("sc_codvalu"))
            dtrCurr("pn_cambio") = NTSCDec(dtbTmpRaggr.Rows(i)("sc_cambio"))
            dtrCurr("pn_controp") = lControp
            If bRiferimFattureInCG = True Then
              dtrCurr("pn_descr") = NTSCStr(dtbTmpRaggr.Rows(i)("sc_descr"))
            End If

            ' la valuta è quella della scadenza selezionata, e non quella di ZOOM_RAGG
            If NTSCDec(dtbTmpRaggr.Rows(i)("importo")) > 0 Then
              dtrCurr("xx_importoda") = NTSCDec(dtbTmpRaggr.Rows(i)("importo"))
              dtrCurr("xx_impvalda") = NTSCDec(dtbTmpRaggr.Rows(i)("impval"))
              dtrCurr("pn_darave") = "A"
              dtrCurr("pn_dare") = 0
              dtrCurr("pn_dareval") = 0
              dtrCurr("pn_avere") = NTSCDec(dtbTmpRaggr.Rows(i)("importo"))
              dtrCurr("pn_avereval") = NTSCDec(dtbTmpRaggr.Rows(i)("impval"))

            Else
              dtrCurr("xx_importoda") = NTSCDec(dtbTmpRaggr.Rows(i)("importo")) * -1
              dtrCurr("xx_impvalda") = NTSCDec(dtbTmpRaggr.Rows(i)("impval")) * -1

              dtrCurr("pn_darave") = "D"
              dtrCurr("pn_dare") = NTSCDec(dtbTmpRaggr.Rows(i)("importo")) * -1
              dtrCurr("pn_dareval") = NTSCDec(dtbTmpRaggr.Rows(i)("impval")) * -1
              dtrCurr("pn_avere") = 0
              dtrCurr("pn_avereval") = 0
            End If

          Else
            ' *** INSERISCE UNA NUOVA SCADENZA ***
            ' da aggiornare poi dopo il ciclo di inserimento scadenze
            gnCrighe += 1
            dtbTmpScadSaldateAltreReg.Clear()
            ' Cloning PRINOT gives a table with the same schema, so dtrCurr can be imported as a
            ' template and then appended to PRINOT.
            dtbTmpScadSaldateAltreReg = dsShared.Tables("PRINOT").Clone()
            dtbTmpScadSaldateAltreReg.ImportRow(dtrCurr)
            dtbTmpScadSaldateAltreReg.Rows(0)("pn_riga") = gnCrighe

            If CLN__STD.NTSCInt(dtbTmpRaggr.Rows(i)("sc_codvalu")) <> 0 Then
              ' se la valuta è 0 (INT) non cambio la valuta visualizzata
              ' nella maschera EVCGPRIN
              ThrowRemoteEvent(New NTSEventArgs("VISVALUTA:", ""))
            End If

            dsShared.Tables("PRINOT").ImportRow(dtbTmpScadSaldateAltreReg.Rows(0))

            ' ImportRow appends at the end, so the last row is the copy just added.
            With dsShared.Tables("PRINOT").Rows(dsShared.Tables("PRINOT").Rows.Count - 1)
              .Item("pn_conto") = NTSCInt(dtbTmpRaggr.Rows(i)("sc_conto"))
              .Item("pn_annpar") = NTSCInt(dtbTmpRaggr.Rows(i)("sc_annpar"))
              .Item("pn_alfpar") = NTSCStr(dtbTmpRaggr.Rows(i)("sc_alfpar"))
              .Item("pn_numpar") = NTSCInt(dtbTmpRaggr.Rows(i)("sc_numpar"))
              .Item("pn_codvalu") = NTSCInt(dtbTmpRaggr.Rows(i)("sc_codvalu"))
              .Item("pn_cambio") = NTSCDec(dtbTmpRaggr.Rows(i)("sc_cambio"))
              .Item("pn_controp") = lControp
              If bRiferimFattureInCG = True Then
                .Item("pn_descr") = NTSCStr(dtbTmpRaggr.Rows(i)("sc_descr"))
              End If


              ' la valuta è quella della scadenza selezionata, e non quella di ZOOM_RAGG
              If NTSCDec(dtbTmpRaggr.Rows(i)("importo")) > 0 Then
                .Item("xx_importoda") = NTSCDec(dtbTmpRaggr.Rows(i)("importo"))
                .Item("xx_impvalda") = NTSCDec(dtbTmpRaggr.Rows(i)("impval"))
                .Item("pn_darave") = "A"
                .Item("pn_dare") = 0
                .Item("pn_dareval") = 0
                .Item("pn_avere") = NTSCDec(dtbTmpRaggr.Rows(i)("importo"))
                .Item("pn_avereval") = NTSCDec(dtbTmpRaggr.Rows(i)("impval"))
              Else
                .Item("xx_importoda") = NTSCDec(dtbTmpRaggr.Rows(i)("importo")) * -1
                .Item("xx_impvalda") = NTSCDec(dtbTmpRaggr.Rows(i)("impval")) * -1

                .Item("pn_darave") = "D"
                .Item("pn_dare") = NTSCDec(dtbTmpRaggr.Rows(i)("importo")) * -1
                .Item("pn_dareval") = NTSCDec(dtbTmpRaggr.Rows(i)("impval")) * -1
                .Item("pn_avere") = 0
                .Item("pn_avereval") = 0
              End If
            End With
            dtbTmpScadSaldateAltreReg.Clear()

          End If

          ' se è necessario, si rileverà la riga col conto della ritenuta
          nRigheGruppoRaggr = dsShared.Tables("PRINOT").Rows.Count - 1
          SelezScadFase2_RilevaRitenuta(dtbTmpRaggr, nRigheGruppoRaggr, i, lContoRitenuta)

          ' With RIBA the customer closing replaces the per-group rounding and cash handling.
          ' Without RIBA, those two run per group only when they are not deferred to a single
          ' final row.
          If bDaDistRIBA = True Then
            nRigheGruppoRaggr = dsShared.Tables("PRINOT").Rows.Count - 1
            SelezScadFase2_RibaChiudiCli(dsTmp.Tables("SCADEN"), dtbTmpRaggr.Rows(i), nRigheGruppoRaggr)
          Else
            ' valgono SOLO se NON bDaDistRIBA
            If bAbbuoniFinale = False Then
              SelezScadFase2_RilevaAbbuoni(dtbTmpRaggr, dtbTmpRaggr.Rows(i), nRigheGruppoRaggr, lAbbAtt, lAbbPas, strTipoCF, dsTmp)
            End If
            If bCassaFinale = False Then
              ' The last argument is True only when all groups share the registration's foreign
              ' currency.
              SelezScadFase2_RilevaCassa(dtbTmpRaggr.Rows(i), nRigheGruppoRaggr, lContoCassa, IIf(lValutaSaldoGruppo > 0, True, False))
            End If
          End If

          ' si aumentano l'importo o di debito o di credito
          If lValutaSaldoGruppo <> 0 Then
            If NTSCDec(dtbTmpRaggr.Rows(i)("importo")) > 0 Then

              dImpVal = oCldPrin.ConvImpValuta(strDittaCorrente, False, NTSCDec(dtbTmpRaggr.Rows(i)("impval")), _
                                               nValuta, NTSCDate(strDatreg), dCambio, False)
              dTotAcconto = NTSCDec(dtbTmpRaggr.Rows(i)("importo")) - dImpVal

              If dTotAcconto >= 0 Then
                dTotImportoVal += dTotAcconto
              Else
                dTotAccontoVal += Math.Abs(dTotAcconto)
              End If

            Else
              ' For non-positive groups both amounts are flipped before subtracting. Importo -100
              ' with impval converting to -98 gives 100 - 98 = 2, which is added to
              ' dTotAccontoVal.
              dImpVal = oCldPrin.ConvImpValuta(strDittaCorrente, False, NTSCDec(dtbTmpRaggr.Rows(i)("impval")), _
                                               nValuta, NTSCDate(strDatreg), dCambio, False) * -1
              dTotAcconto = (NTSCDec(dtbTmpRaggr.Rows(i)("importo")) * -1) - dImpVal
              If dTotAcconto >= 0 Then
                dTotAccontoVal += dTotAcconto
              Else
                dTotImportoVal += Math.Abs(dTotAcconto)
              End If

            End If
          End If
          ' Committed after each group so the row state stays unchanged for the next group and for
          ' a later rollback.
          dsShared.Tables("PRINOT").AcceptChanges()

          ' estendo le note da inserire sulla registrazione della riga della prima nota
          If bCassaFinale = True Then
            ' With a single final cash row, a note "account document-date, " is collected for each
            ' group from the first matching installment already in dsShared. The account text
            ' keeps at most its first 7 characters.
            drsTmp = dsShared.Tables("SCADEN").Select("sc_conto = " & NTSCInt(dtbTmpRaggr.Rows(i)("sc_conto")).ToString & _
                                                       " AND sc_annpar = " & NTSCInt(dtbTmpRaggr.Rows(i)("sc_annpar")).ToString & _
                                                       " AND sc_alfpar = '" & NTSCStr(dtbTmpRaggr.Rows(i)("sc_alfpar")) & _
                                                       "' AND sc_numpar = " & NTSCInt(dtbTmpRaggr.Rows(i)("sc_numpar")).ToString)
            If drsTmp.Length > 0 Then
              strNoteCassa.Append(NTSCStr(drsTmp(0)("xx_conto")).PadLeft(7).Substring(0, 7).Trim() & " " & NTSCStr(drsTmp(0)("sc_numdoc")) & "-" & NTSCDate(drsTmp(0)("sc_datdoc")).ToString("dd/MM/yy") & ", ")
            End If
          End If

        Next        ' scorrimento di dtbTmpRaggr
      End If

      ' The same table is reused for every later grouping, so it is emptied each time.
      dtbTmpRaggr.Clear()

      ' includere gli abbuoni
      If nRigaAbbuono <> -1 Then

        ' l'importo dell'abbuono finale è ricavato dallo zoom_ragg
        If obyGroupBy.NTSGroupBy(dsTmp.Tables("SCADEN"), _
                                 dtbTmpRaggr, _
                                 "sum(sc_importo) as importo, sum(sc_impval) as impval", _
                                 "sc_flsaldato = 'S' and xx_abbuono = 'S'", _
                                 "") = False Then
          dsShared.RejectChanges()
          dsTmp.RejectChanges()
          Return False
        End If

        If dtbTmpRaggr.Rows.Count > 0 Then
          dTotAbbuonoFinale = NTSCDec(dtbTmpRaggr.Rows(0)("importo"))
          dTotAbbuonoFinaleVal = NTSCDec(dtbTmpRaggr.Rows(0)("impval"))
        End If
        dtbTmpRaggr.Clear()

        If lValutaSaldoGruppo = 0 Then
          dTotAbbuonoFinaleVal = 0
        End If
      End If        ' rilevazione abbuono corrente

      '*************** inserimento da ZOOM RAGG

      dtbTmpRaggr.Clear()

      ' ***************** questo mi serve per l'inserimento delle righe separate nella scrittura auto della cassa *********
      ' per aggregare le scadenze saldate solo per pn_conto, pn_annpar, pn_alfpar, pn_numpar, e non sc_tipork
      obyGroupBy.NTSGroupBy(dsTmp.Tables("SCADEN"), _
                            dtbTmpRaggr, _
                            "sc_conto, sc_annpar, sc_alfpar, sc_numpar", _
                            "sc_flsaldato = 'S'", _
                            "sc_conto, sc_annpar, sc_alfpar, sc_numpar")

      For i = 0 To dtbTmpRaggr.Rows.Count - 1

        drsTmp = dsShared.Tables("SCADEN").Select("sc_conto = " & dtbTmpRaggr.Rows(i)("sc_conto").ToString & _
                                                  " AND sc_annpar = " & dtbTmpRaggr.Rows(i)("sc_annpar").ToString & _
                                                  " AND sc_alfpar = " & CStrSQL(dtbTmpRaggr.Rows(i)("sc_alfpar").ToString) & _
                                                  " AND sc_numpar = " & dtbTmpRaggr.Rows(i)("sc_numpar").ToString)

        For nRiga = 0 To drsTmp.Length - 1
          drsTmp(nRiga).Delete()
        Next

      Next
      dsShared.Tables("SCADEN").AcceptChanges()
      dtbTmpRaggr.Clear()

      ' aggiunge le scadenze saldate in questo giroteo all'effettivo dset DSSHARED.
      ' le altre scadenze saldate, invece, sono in dsTmp, ma non se le fila di pezza
      For nRiga = 0 To dsTmp.Tables("SCADEN").Rows.Count - 1
        dsShared.Tables("SCADEN").ImportRow(dsTmp.Tables("SCADEN").Rows(nRiga))
      Next
      ' Clearing empties the caller's DataSet as well, because only the reference was passed.
      dsTmp.Clear()
      ' ******************************************************************************************************************

      ' trasferimento nella prima nota
      If bAbbuoniFinale = True Then
        ' >>>>>>  bAbbuoniFinale = True quando è richiesta la configurazione automatica
        ' degli abbuoni in prima (in genere cliente = abb. attivi, fornitori = abb. passivi)
        ' e non è stata indicata nella scrittura generale una preferenza, quindi è stata
        ' dessa disabilitata.

        ' quindi l'abbuono è presente solo se è diverso da zero
        If nRigaAbbuono <> -1 And dTotAbbuonoFinale <> 0 Then

          dsShared.Tables("PRINOT").Rows.Add(dsShared.Tables("PRINOT").NewRow())
          ' A value of 0 means the row was not generated from the Caucset, so the new row is not
          ' compiled from it.
          If nRigaAbbuono > 0 Then
            ' se nRigaAbbuono è == 0 significa che la registrazione è stata sicuramente
            ' generata senza il concorso del Caucset, e che quindi non deve essere trasferita nessuna
            ' da qui !
            CompilaRigaDaCaucset(True, dsShared.Tables("PRINOT").Rows(dsShared.Tables("PRINOT").Rows.Count - 1))
          End If

          With dsShared.Tables("PRINOT").Rows(dsShared.Tables("PRINOT").Rows.Count - 1)
            If strTipoCF = "F" Then
              If dTotAbbuonoFinale < 0 Then
                .Item("pn_conto") = lAbbAtt
              Else
                .Item("pn_conto") = lAbbPas
              End If
            Else
              If dTotAbbuonoFinale > 0 Then
                .Item("pn_conto") = lAbbPas
              Else
                .Item("pn_conto") = lAbbAtt
              End If
            End If
            ' Without a common currency the row is in base currency. With one, only the currency
            ' columns are set, and the base-amount columns keep what the new or compiled row
            ' already holds.
            If lValutaSaldoGruppo = 0 Then
              .Item("pn_codvalu") = 0
              .Item("pn_cambio") = 0
            End If

            If dTotAbbuonoFinale > 0 Then
              If lValutaSaldoGruppo = 0 Then .Item("xx_importoda") = dTotAbbuonoFinale
              .Item("xx_impvalda") = dTotAbbuonoFinaleVal
              .Item("pn_darave") = "D"
              If lValutaSaldoGruppo = 0 Then .Item("pn_dare") = dTotAbbuonoFinale
              .Item("pn_dareval") = dTotAbbuonoFinaleVal
              .Item("pn_avere") = 0
              .Item("pn_avereval") = 0
            Else
              If lValutaSaldoGruppo = 0 Then .Item("xx_importoda") = dTotAbbuonoFinale * -1
              .Item("xx_impvalda") = dTotAbbuonoFinaleVal * -1
              .Item("pn_darave") = "A"
              .Item("pn_dare") = 0
              .Item("pn_dareval") = 0
              If lValutaSaldoGruppo = 0 Then .Item("pn_avere") = dTotAbbuonoFinale * -1
              .Item("pn_avereval") = dTotAbbuonoFinaleVal * -1
            End If

          End With

          dsShared.Tables("PRINOT").AcceptChanges()

        End If

      End If

      ' inserimento riga spese "per competenza"
      If lContoSpese <> 0 And dImportoSpese <> 0 Then
        dsShared.Tables("PRINOT").Rows.Add(dsShared.Tables("PRINOT").NewRow())

        With dsShared.Tables("PRINOT").Rows(dsShared.Tables("PRINOT").Rows.Count - 1)
          .Item("pn_datreg") = strDatreg
          .Item("pn_conto") = lContoSpese
          .Item("pn_controp") = lContoCassa
          .Item("pn_codvalu") = 0
          .Item("pn_cambio") = 0
          If dImportoSpese > 0 Then
            .Item("xx_importoda") = dImportoSpese
            .Item("xx_impvalda") = 0

            .Item("pn_darave") = "D"
            .Item("pn_dare") = dImportoSpese
            .Item("pn_dareval") = 0
            .Item("pn_avere") = 0
            .Item("pn_avereval") = 0
          Else
            .Item("xx_importoda") = dImportoSpese * -1
            .Item("xx_impvalda") = 0

            .Item("pn_darave") = "A"
            .Item("pn_dare") = 0
            .Item("pn_dareval") = 0
            .Item("pn_avere") = dImportoSpese * -1
            .Item("pn_avereval") = 0
          End If
        End With
        dsShared.Tables("PRINOT").AcceptChanges()
      End If

      ' inserimento riga cassa 
      If bCassaFinale = True Or (lContoSpese <> 0 And dImportoSpese <> 0) Then
        ' The cash row is built from the totals returned by TotDarave. Without a common currency
        ' the currency totals are forced to zero.
        TotDarave(dTotCassa, dTotCassaVal, 0, dTotImportoCassaFinale, dTotImportoValCassaFinale, 0, 0, True)

        If lValutaSaldoGruppo = 0 Then
          dTotCassa = 0 : dTotCassaVal = 0
        End If


        ' No cash row is added when the difference is zero. A negative difference such as -300
        ' gives a debit of 300, and a positive one gives a credit.
        If dTotImportoCassaFinale - dTotImportoValCassaFinale <> 0 Then
          dsShared.Tables("PRINOT").Rows.Add(dsShared.Tables("PRINOT").NewRow())

          With dsShared.Tables("PRINOT").Rows(dsShared.Tables("PRINOT").Rows.Count - 1)

            .Item("pn_datreg") = strDatreg
            .Item("pn_conto") = lContoCassa

            If lValutaSaldoGruppo = 0 Then
              .Item("pn_codvalu") = 0
              .Item("pn_cambio") = 0
            End If

            If dTotImportoCassaFinale - dTotImportoValCassaFinale < 0 Then

              If lValutaSaldoGruppo = 0 Then .Item("xx_importoda") = (dTotImportoCassaFinale - dTotImportoValCassaFinale) * -1
              .Item("xx_impvalda") = (dTotCassa - dTotCassaVal) * -1

              .Item("pn_darave") = "D"
              If lValutaSaldoGruppo = 0 Then .Item("pn_dare") = (dTotImportoCassaFinale - dTotImportoValCassaFinale) * -1
              .Item("pn_dareval") = (dTotCassa - dTotCassaVal) * -1
              .Item("pn_avere") = 0
              .Item("pn_avereval") = 0


            Else

              If lValutaSaldoGruppo = 0 Then .Item("xx_importoda") = dTotImportoCassaFinale - dTotImportoValCassaFinale
              .Item("xx_impvalda") = dTotCassa - dTotCassaVal

              .Item("pn_darave") = "A"
              .Item("pn_dare") = 0
              .Item("pn_dareval") = 0
              If lValutaSaldoGruppo = 0 Then .Item("pn_avere") = dTotImportoCassaFinale - dTotImportoValCassaFinale
              .Item("pn_avereval") = dTotCassa - dTotCassaVal

            End If

            ' An empty description is filled from the collected notes, capped at 250 characters
            ' plus "..., ". The trailing ", " separator is then cut, so a capped text ends in
            ' "...".
            If bCassaFinale = True And NTSCStr(.Item("pn_descr")).Trim = "" Then
              If strNoteCassa.ToString.Length > 250 Then
                .Item("pn_descr") = strNoteCassa.ToString.Substring(0, 250) & "..., "
              Else
                .Item("pn_descr") = strNoteCassa.ToString()
              End If
              If NTSCStr(.Item("pn_descr")) <> "" Then
                .Item("pn_descr") = NTSCStr(.Item("pn_descr")).Substring(0, NTSCStr(.Item("pn_descr")).Length - 2)
              End If
            End If

          End With

          dsShared.Tables("PRINOT").AcceptChanges()

        End If

      End If

      ' The exchange-difference row is needed only with a common foreign currency, and its failure
      ' is returned as False.
      If lValutaSaldoGruppo <> 0 Then
        If SelezScadFase2_RilevaDiffAttPassCambio(dTotAccontoVal, dTotImportoVal) = False Then Return False
      End If
      bInInsertScadenze = False
      Return True

    Catch excOP As Exception
      ' Every change since the baseline is undone before the error is reported.
      dsShared.RejectChanges()
      dsTmp.RejectChanges()
      bInInsertScadenze = False
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(excOP, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(excOP, Me, "", oApp.InfoError, "", False)))
      End If
    Finally
      ' Finally also lowers the flag on the early returns, including the custom path and the
      ' SelezScadFase2_ChiudiAcconti hand-off.
      bInInsertScadenze = False
    End Try

  End Function
End Class
