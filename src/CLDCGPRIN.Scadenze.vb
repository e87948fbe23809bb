Option Strict Off
Option Explicit On

Partial Public Class CLDCGPRIN

#Region " Open items "

  ''' <summary>
  ''' The instalments (scaden rows) of the company that meet strCondizioni (SQL on the scaden
  ''' columns, values @p1 … of aValori), ordered by partita and instalment, with the helper columns
  ''' the entity reads: xx_conto (account description), xx_importoda/xx_impvalda (the amount to
  ''' settle: the open amount of the instalment) and xx_abbuono ('N').
  ''' </summary>
  Private Function CaricaScaden(ByVal strDitta As String, ByVal strCondizioni As String, ByVal ParamArray aValori() As Object) As DataTable
    Dim lstPar As New List(Of Object) From {strDitta}
    lstPar.AddRange(aValori)
    Return OpenRecordset("SELECT scaden.*, coalesce((SELECT an_descr1 FROM anagra WHERE anagra.codditt = scaden.codditt AND " & _
                         "anagra.an_conto = scaden.sc_conto), '') AS xx_conto, sc_importoda AS xx_importoda, " & _
                         "sc_impvalda AS xx_impvalda, 'N'::varchar(1) AS xx_abbuono FROM scaden WHERE codditt = @p0 AND (" & _
                         strCondizioni & ") ORDER BY sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_numrata", lstPar.ToArray)
  End Function

  ''' <summary>Adds to dsShared (SCADEN) the instalments of partita nAnnpar/strAlfpar/nNumpar of account lConto that it does not hold yet.</summary>
  Public Overridable Function AggiungiScad(ByVal strDitta As String, ByRef dsShared As DataSet, ByVal lConto As Integer, _
                                           ByVal nAnnpar As Integer, ByVal strAlfpar As String, ByVal nNumpar As Integer, _
                                           ByVal strPnint As String) As Boolean
    Dim dttScad As DataTable = dsShared.Tables("SCADEN")
    For Each dtr As DataRow In CaricaScaden(strDitta, "sc_conto = @p1 AND sc_annpar = @p2 AND sc_alfpar = @p3 AND sc_numpar = @p4 AND sc_integr = @p5", _
                                            lConto, nAnnpar, strAlfpar, nNumpar, strPnint).Rows
      If dttScad.Select("sc_conto = " & lConto & " AND sc_annpar = " & nAnnpar & " AND sc_alfpar = " & CStrSQL(strAlfpar) & _
                        " AND sc_numpar = " & nNumpar & " AND sc_numrata = " & NTSCInt(dtr("sc_numrata"))).Length = 0 Then
        dttScad.ImportRow(dtr)
      End If
    Next
    Return True
  End Function

  ''' <summary>
  ''' Fills dsOut (table "SCADEN") with the instalments of the company for strPnint: only the open
  ''' ones when bSoloAperte, only those of lConto when it is not 0, and those meeting every
  ''' condition of strWhere (SQL conditions joined by "§", as the entity builds them). With
  ''' bDaDistRIBA it also fills table "SCADEN_TMP" with the entries (effdist) of the Ri.Ba. lists
  ''' of those instalments (sc_anndist/sc_numdist), each as the list holds it: sc_controp (the
  ''' customer), sc_annpar, sc_alfpar, sc_numpar, sc_numrata and sc_importoda (the listed amount).
  ''' </summary>
  Public Overridable Function Apri_Carica_Scaden(ByRef dsOut As DataSet, ByVal strDitta As String, ByVal strDatreg As String, _
                                                 ByVal lNumreg As Integer, ByVal bSoloAperte As Boolean, ByVal lConto As Integer, _
                                                 ByVal strPnint As String, ByVal strWhere As String, _
                                                 Optional ByVal bDaDistRIBA As Boolean = False) As Boolean
    Dim lstCond As New List(Of String) From {"sc_integr = @p1"}
    If bSoloAperte Then lstCond.Add("sc_flsaldato <> 'S'")
    If lConto <> 0 Then lstCond.Add("sc_conto = @p2")
    For Each strCond As String In strWhere.Split("§"c)
      If strCond.Trim <> "" Then lstCond.Add("(" & strCond & ")")
    Next
    Dim dtt As DataTable = CaricaScaden(strDitta, String.Join(" AND ", lstCond), strPnint, lConto)
    dtt.TableName = "SCADEN"
    If dsOut Is Nothing Then dsOut = New DataSet
    If dsOut.Tables.Contains("SCADEN") Then dsOut.Tables.Remove("SCADEN")
    dsOut.Tables.Add(dtt)
    If bDaDistRIBA Then
      Dim dttDist As DataTable = OpenRecordset("SELECT codditt, ed_anndist AS sc_anndist, ed_numdist AS sc_numdist, ed_conto AS sc_controp, " & _
                                               "ed_annpar AS sc_annpar, ed_alfpar AS sc_alfpar, ed_numpar AS sc_numpar, ed_numrata AS sc_numrata, " & _
                                               "ed_importo AS sc_importoda FROM effdist WHERE codditt = @p0 AND (ed_anndist, ed_numdist) IN " & _
                                               "(SELECT sc_anndist, sc_numdist FROM scaden WHERE codditt = @p0 AND sc_numdist <> 0 AND " & _
                                               String.Join(" AND ", lstCond) & ") ORDER BY ed_anndist, ed_numdist, ed_conto, ed_annpar, " & _
                                               "ed_alfpar, ed_numpar, ed_numrata", strDitta, strPnint, lConto)
      dttDist.TableName = "SCADEN_TMP"
      If dsOut.Tables.Contains("SCADEN_TMP") Then dsOut.Tables.Remove("SCADEN_TMP")
      dsOut.Tables.Add(dttDist)
    End If
    Return True
  End Function

  ''' <summary>Returns the debit-minus-credit balance of a partita in the journal, leaving out the registration strDatreg/lNumreg.</summary>
  Public Overridable Function CalcolaSaldoPrinotNoCurrentReg(ByVal strDitta As String, ByVal lConto As Integer, ByVal nAnnpar As Integer, _
                                                             ByVal strAlfpar As String, ByVal lNumpar As Integer, ByVal strDatreg As String, _
                                                             ByVal lNumreg As Integer, ByVal strPnint As String) As Decimal
    Return NTSCDec(GetValue("SELECT coalesce(sum(pn_dare - pn_avere), 0) FROM prinot WHERE codditt = @p0 AND pn_conto = @p1 AND " & _
                            "pn_annpar = @p2 AND pn_alfpar = @p3 AND pn_numpar = @p4 AND pn_integr = @p5 AND " & _
                            "NOT (pn_datreg = @p6 AND pn_numreg = @p7)", _
                            strDitta, lConto, nAnnpar, strAlfpar, lNumpar, strPnint, NTSCDate(strDatreg), lNumreg))
  End Function

  ''' <summary>
  ''' Fills dttOut with the open instalments of account lConto on the side opposite to strDarave
  ''' (advances received or paid, credit notes); True when there is any.
  ''' </summary>
  Public Overridable Function CheckAccontiNoteAccred(ByVal strDitta As String, ByVal lConto As Integer, ByVal strDarave As String, _
                                                     ByVal strPnint As String, ByRef dttOut As DataTable) As Boolean
    Dim dtt As DataTable = CaricaScaden(strDitta, "sc_conto = @p1 AND sc_darave = @p2 AND sc_integr = @p3 AND sc_flsaldato <> 'S'", _
                                        lConto, If(strDarave = "A", "D", "A"), strPnint)
    If dttOut Is Nothing Then dttOut = New DataTable
    dttOut.Clear()
    dttOut.Merge(dtt)
    Return dttOut.Rows.Count > 0
  End Function

  ''' <summary>Sets column xx_ivadiff of each instalment to the number of deferred-VAT lines (pn_iednumregr) of the registration that created it.</summary>
  Public Overridable Function CheckScadenInIvadiff(ByVal strDitta As String, ByRef dttScaden As DataTable) As Boolean
    For Each dtr As DataRow In dttScaden.Rows
      dtr("xx_ivadiff") = NTSCInt(GetValue("SELECT count(*) FROM prinot WHERE codditt = @p0 AND pn_datreg = @p1 AND pn_numreg = @p2 AND pn_iednumregr <> 0", _
                                           strDitta, dtr("sc_datreg"), NTSCInt(dtr("sc_numreg"))))
    Next
    Return True
  End Function

  ''' <summary>Sets column xx_ritenut of each instalment to the number of withholding notes (RITENUT) of the registration that created it.</summary>
  Public Overridable Function CheckScadenInRitenut(ByVal strDitta As String, ByRef dttScaden As DataTable) As Boolean
    For Each dtr As DataRow In dttScaden.Rows
      dtr("xx_ritenut") = NTSCInt(GetValue("SELECT count(*) FROM ritenut WHERE codditt = @p0 AND rt_datreg = @p1 AND rt_numreg = @p2", _
                                           strDitta, dtr("sc_datreg"), NTSCInt(dtr("sc_numreg"))))
    Next
    Return True
  End Function

  ''' <summary>Returns the customer ("C") or supplier ("F") account whose code at their place (an_codnost) is strNNPVR or strNRPVR (0 if none).</summary>
  Public Overridable Function GetCliFornPVR(ByVal strDitta As String, ByVal strTipo As String, ByVal strNNPVR As String, _
                                            ByVal strNRPVR As String) As Integer
    Return NTSCInt(GetValue("SELECT min(an_conto) FROM anagra WHERE codditt = @p0 AND an_tipo = @p1 AND an_codnost <> '' AND " & _
                            "trim(an_codnost) IN (@p2, @p3)", strDitta, strTipo, strNNPVR.Trim, strNRPVR.Trim))
  End Function

  ''' <summary>Returns the payment code used for advance payments: the first direct remittance (tb_tippaga 3), 0 if none.</summary>
  Public Overridable Function GetCodpagAcconti() As Integer
    Return NTSCInt(GetValue("SELECT min(tb_codpaga) FROM tabpaga WHERE tb_tippaga = 3"))
  End Function

  ''' <summary>Returns the highest instalment number (sc_numrata) of the partita, 0 when it has none.</summary>
  Public Overridable Function GetMaxRataScaden(ByVal strDitta As String, ByVal lConto As Integer, ByVal nAnnpar As Integer, _
                                               ByVal strAlfpar As String, ByVal lNumpar As Integer) As Integer
    Return NTSCInt(GetValue("SELECT coalesce(max(sc_numrata), 0) FROM scaden WHERE codditt = @p0 AND sc_conto = @p1 AND sc_annpar = @p2 AND " & _
                            "sc_alfpar = @p3 AND sc_numpar = @p4", strDitta, lConto, nAnnpar, strAlfpar, lNumpar))
  End Function

  ''' <summary>Fills dttOut with the instalments created by the registration strDatreg/lNumreg, with their settlement state.</summary>
  Public Overridable Function GetScadenOpen(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                            ByVal strPnint As String, ByRef dttOut As DataTable) As Boolean
    If dttOut Is Nothing Then dttOut = New DataTable
    dttOut.Clear()
    dttOut.Merge(CaricaScaden(strDitta, "sc_datreg = @p1 AND sc_numreg = @p2 AND sc_integr = @p3", NTSCDate(strDatreg), lNumreg, strPnint))
    Return True
  End Function

  ''' <summary>Returns the currency code whose description is strDescr (e.g. "EUR", "CHF"), with its divide/multiply flag and decimals ByRef (0 if not found).</summary>
  Public Overridable Function GetTabvaluFromDescr(ByVal strDescr As String, ByRef strDValu As String, ByRef nNumdec As Integer) As Integer
    Dim dtt As DataTable = OpenRecordset("SELECT tb_codvalu, tb_divmol, tb_ndec FROM tabvalu WHERE tb_desvalu = @p0 ORDER BY tb_codvalu", strDescr)
    If dtt.Rows.Count = 0 Then Return 0
    strDValu = NTSCStr(dtt.Rows(0)("tb_divmol"))
    nNumdec = NTSCInt(dtt.Rows(0)("tb_ndec"))
    Return NTSCInt(dtt.Rows(0)("tb_codvalu"))
  End Function

  ''' <summary>
  ''' Fills dttRitenut with the withholding notes of the invoice strDatreg/lNumreg (rt_ritenut, rt_altriprev,
  ''' rt_7totfat, rt_totdoc) with the credit (pn_avere) of the invoice line each note belongs to (rt_rigareg).
  ''' </summary>
  Public Overridable Function RitenutCheckRitenutaRilevataInFattura(ByVal strDitta As String, ByRef dttRitenut As DataTable, _
                                                                    ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean
    If dttRitenut Is Nothing Then dttRitenut = New DataTable
    OpenRecordsetIn(dttRitenut, "SELECT r.rt_ritenut, r.rt_altriprev, r.rt_7totfat, r.rt_totdoc, coalesce(p.pn_avere, 0) AS pn_avere " & _
                    "FROM ritenut r LEFT JOIN prinot p ON p.codditt = r.codditt AND p.pn_datreg = r.rt_datreg AND p.pn_numreg = r.rt_numreg AND " & _
                    "p.pn_riga = r.rt_rigareg WHERE r.codditt = @p0 AND r.rt_datreg = @p1 AND r.rt_numreg = @p2 ORDER BY r.rt_progr", _
                    strDitta, NTSCDate(strDatreg), lNumreg)
    Return True
  End Function

  ''' <summary>Fills dttOut with the settled instalments of the partite of dttScaden (settled by other registrations), in the shape of dttScaden's source.</summary>
  Public Overridable Function SaldaScadenzeGetScadenzeSaldate(ByVal strDitta As String, ByVal dttScaden As DataTable, _
                                                              ByRef dttOut As DataTable) As Boolean
    Dim lstFatte As New List(Of String)
    If dttOut Is Nothing Then dttOut = New DataTable
    dttOut.Clear()
    For Each dtr As DataRow In dttScaden.Rows
      If dtr.RowState = DataRowState.Deleted Then Continue For
      Dim strChiave As String = String.Join("|", dtr("sc_conto"), dtr("sc_annpar"), dtr("sc_alfpar"), dtr("sc_numpar"), dtr("sc_integr"))
      If lstFatte.Contains(strChiave) Then Continue For
      lstFatte.Add(strChiave)
      dttOut.Merge(CaricaScaden(strDitta, "sc_conto = @p1 AND sc_annpar = @p2 AND sc_alfpar = @p3 AND sc_numpar = @p4 AND " & _
                                "sc_integr = @p5 AND sc_flsaldato = 'S'", NTSCInt(dtr("sc_conto")), NTSCInt(dtr("sc_annpar")), _
                                NTSCStr(dtr("sc_alfpar")), NTSCInt(dtr("sc_numpar")), NTSCStr(dtr("sc_integr"))))
    Next
    Return True
  End Function

#End Region

End Class
