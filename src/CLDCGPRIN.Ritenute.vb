Option Strict Off
Option Explicit On

Partial Public Class CLDCGPRIN

#Region " Withholding "

  ''' <summary>
  ''' Adds to dsShared a "SALDI" table (rx_datreg, rx_numreg, rx_rigareg, rx_residuo, rt_progr) with the withholding
  ''' notes of payee lCodperc still to be paid: the notes of other registrations and, with bFattura, those of this
  ''' registration in dsShared RITENUT. The residual is rt_totdoc less rtp_imppag paid (rt_7totfat less rtp_7totfat
  ''' with bRitRegistrata), counting the payments saved by other registrations and those in dsShared PAGCOMP but for
  ''' line nRiga.
  ''' </summary>
  Public Overridable Function GetSaldiFattureRitenute(ByVal strDitta As String, ByVal lCodperc As Integer, ByVal strSegno As String, _
                                                      ByRef dsShared As DataSet, ByVal dImporto As Decimal, ByVal strDatreg As String, _
                                                      ByVal lNumreg As Integer, ByVal nRiga As Integer, ByVal bCliente As Boolean, _
                                                      ByVal bFattura As Boolean, ByVal bRitRegistrata As Boolean) As Boolean
    Dim dttSaldi As DataTable = NuovaTabellaSaldi(True)
    Dim dttNote As DataTable = OpenRecordset("SELECT rt_datreg, rt_numreg, rt_rigareg, rt_progr, rt_totdoc, rt_7totfat FROM ritenut " & _
                                             "WHERE codditt = @p0 AND rt_conto = @p1 AND NOT (rt_datreg = @p2 AND rt_numreg = @p3) " & _
                                             "ORDER BY rt_datreg, rt_numreg, rt_rigareg", strDitta, lCodperc, NTSCDate(strDatreg), lNumreg)
    If bFattura Then
      For Each dtrRit As DataRow In dsShared.Tables("RITENUT").Select("rt_conto = " & lCodperc.ToString)
        dttNote.ImportRow(dtrRit)
      Next
    End If
    Dim strColTot As String = If(bRitRegistrata, "rt_7totfat", "rt_totdoc")
    Dim strColPag As String = If(bRitRegistrata, "rtp_7totfat", "rtp_imppag")
    For Each dtrNota As DataRow In dttNote.Rows
      Dim lProgr As Integer = NTSCInt(dtrNota("rt_progr"))
      Dim dPagato As Decimal = NTSCDec(GetValue("SELECT COALESCE(sum(" & strColPag & "), 0) FROM pagcomp WHERE codditt = @p0 AND rtp_progr = @p1 " & _
                                                "AND NOT (rtp_datreg = @p2 AND rtp_numreg = @p3)", strDitta, lProgr, NTSCDate(strDatreg), lNumreg))
      For Each dtrPag As DataRow In dsShared.Tables("PAGCOMP").Select("rtp_progr = " & lProgr.ToString & " AND rtp_rigareg <> " & nRiga.ToString)
        dPagato += NTSCDec(dtrPag(strColPag))
      Next
      Dim dResiduo As Decimal = NTSCDec(dtrNota(strColTot)) - dPagato
      If dResiduo <> 0 Then
        dttSaldi.Rows.Add(NTSCDate(dtrNota("rt_datreg")), NTSCInt(dtrNota("rt_numreg")), NTSCInt(dtrNota("rt_rigareg")), dResiduo, lProgr)
      End If
    Next
    dttSaldi.AcceptChanges()
    MettiSaldi(dsShared, dttSaldi)
    Return True
  End Function

  ''' <summary>
  ''' Adds to dsShared a "SALDI" table (rx_datreg, rx_numreg, rx_rigareg, rx_residuo, rt_progr) with the fee notes of
  ''' payee lCodperc that an invoice may take over: the withholdings registered without VAT rows and not yet linked to
  ''' an invoice (rt_ricfatt 'N'); the residual is rt_totdoc less the payments saved.
  ''' </summary>
  Public Overridable Function GetSaldiNotule(ByVal strDitta As String, ByVal lCodperc As Integer, ByRef dsShared As DataSet) As Boolean
    Dim dttSaldi As DataTable = NuovaTabellaSaldi(True)
    Dim dttNote As DataTable = OpenRecordset( _
      "SELECT r.rt_datreg, r.rt_numreg, r.rt_rigareg, r.rt_progr, r.rt_totdoc - COALESCE((SELECT sum(p.rtp_imppag) FROM pagcomp p " & _
      "WHERE p.codditt = r.codditt AND p.rtp_progr = r.rt_progr), 0) AS residuo FROM ritenut r " & _
      "WHERE r.codditt = @p0 AND r.rt_conto = @p1 AND r.rt_ricfatt = 'N' AND NOT EXISTS (SELECT 1 FROM moviva m " & _
      "WHERE m.codditt = r.codditt AND m.mi_datreg = r.rt_datreg AND m.mi_numreg = r.rt_numreg) " & _
      "ORDER BY r.rt_datreg, r.rt_numreg, r.rt_rigareg", strDitta, lCodperc)
    For Each dtrNota As DataRow In dttNote.Rows
      dttSaldi.Rows.Add(dtrNota("rt_datreg"), dtrNota("rt_numreg"), dtrNota("rt_rigareg"), dtrNota("residuo"), dtrNota("rt_progr"))
    Next
    dttSaldi.AcceptChanges()
    MettiSaldi(dsShared, dttSaldi)
    Return True
  End Function

  ''' <summary>Tells whether withholding lProgr has payments saved by a registration other than strDatreg/lNumreg.</summary>
  Public Overridable Function RitenuteFatturaIsPagata(ByVal strDitta As String, ByVal lProgr As Integer, ByVal strDatreg As String, _
                                                      ByVal lNumreg As Integer) As Boolean
    Return NTSCInt(GetValue("SELECT count(*) FROM pagcomp WHERE codditt = @p0 AND rtp_progr = @p1 AND NOT (rtp_datreg = @p2 AND rtp_numreg = @p3)", _
                            strDitta, lProgr, NTSCDate(strDatreg), lNumreg)) > 0
  End Function

  ''' <summary>
  ''' Returns the payee code (percip.pe_codper) of account lConto, 0 if none; when dttPercip is given it gets the
  ''' payee's row (pe_7tipo, pe_7cdcau, pe_7perimp, pe_7perrit, pe_7percom, pe_7perpre …).
  ''' </summary>
  Public Overridable Function RitenuteGetCodPercipiente(ByVal strDitta As String, ByVal bModAnagen As Boolean, ByVal lConto As Integer, _
                                                        ByRef dttPercip As DataTable) As Integer
    Dim dtt As DataTable = OpenRecordsetIn(If(dttPercip, New DataTable), "SELECT * FROM percip WHERE codditt = @p0 AND pe_conto = @p1 ORDER BY pe_codper", _
                                           strDitta, lConto)
    If dtt.Rows.Count = 0 Then Return 0
    Return NTSCInt(dtt.Rows(0)("pe_codper"))
  End Function

  ''' <summary>Returns the highest payment instalment number (rtp_numrata) saved for withholding lProgr, 0 if none.</summary>
  Public Overridable Function RitenuteGetMaxNumrataPag(ByVal strDitta As String, ByVal lProgr As Integer) As Integer
    Return NTSCInt(GetValue("SELECT max(rtp_numrata) FROM pagcomp WHERE codditt = @p0 AND rtp_progr = @p1", strDitta, lProgr))
  End Function

  ''' <summary>Returns the message text listing the payments saved for withholding lProgr, one a line ("" if none).</summary>
  Public Overridable Function RitenuteGetMgsboxPagamentiAssociati(ByVal strDitta As String, ByVal lProgr As Integer) As String
    Dim dtt As DataTable = OpenRecordset("SELECT rtp_datreg, rtp_numreg, rtp_rigareg, rtp_numrata, rtp_imppag FROM pagcomp " & _
                                         "WHERE codditt = @p0 AND rtp_progr = @p1 ORDER BY rtp_numrata", strDitta, lProgr)
    If dtt.Rows.Count = 0 Then Return ""
    Dim strMsg As String = "Pagamenti associati alla ritenuta n. " & lProgr.ToString & ":"
    For Each dtr As DataRow In dtt.Rows
      strMsg &= vbCrLf & "rata " & dtr("rtp_numrata").ToString & ": reg. del " & NTSCDate(dtr("rtp_datreg")).ToShortDateString & _
                " n. " & dtr("rtp_numreg").ToString & " riga " & dtr("rtp_rigareg").ToString & ", importo " & _
                Format(NTSCDec(dtr("rtp_imppag")), oApp.FormatImporti)
    Next
    Return strMsg
  End Function

  ''' <summary>Fills dttOut with the payments, saved by other registrations, of the withholdings of the invoice strDatreg/lNumreg.</summary>
  Public Overridable Function RitenuteGetPagamDaFattura(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                                        ByRef dttOut As DataTable) As Boolean
    OpenRecordsetIn(dttOut, "SELECT p.* FROM pagcomp p JOIN ritenut r ON r.codditt = p.codditt AND r.rt_progr = p.rtp_progr " & _
                    "WHERE r.codditt = @p0 AND r.rt_datreg = @p1 AND r.rt_numreg = @p2 AND NOT (p.rtp_datreg = @p1 AND p.rtp_numreg = @p2) " & _
                    "ORDER BY p.rtp_datreg, p.rtp_numreg, p.rtp_rigareg", strDitta, NTSCDate(strDatreg), lNumreg)
    Return True
  End Function

  ''' <summary>
  ''' Fills dttOut with one row of the sums (Pagato, Compens, Nonsogg, IVA, Ritenut, Prritenutdit, Prritenutper,
  ''' Altriprev, Nonsoggiva, Noncon, Quopro, Ritsos, Impenp, Altsom, Regtra, Regsos, Impopr, Ritpre, Imppre, Totfat)
  ''' of the payments of withholding lProgr saved by registrations other than strDatreg/lNumreg.
  ''' </summary>
  Public Overridable Function RitenuteGetSummPagatoNoRegCorr(ByVal strDitta As String, ByVal lProgr As Integer, ByVal strDatreg As String, _
                                                             ByVal lNumreg As Integer, ByRef dttOut As DataTable) As Boolean
    OpenRecordsetIn(dttOut, "SELECT COALESCE(sum(rtp_imppag), 0) AS Pagato, COALESCE(sum(rtp_compens), 0) AS Compens, " & _
                    "COALESCE(sum(rtp_nonsogg), 0) AS Nonsogg, COALESCE(sum(rtp_iva), 0) AS IVA, COALESCE(sum(rtp_impritenut), 0) AS Ritenut, " & _
                    "COALESCE(sum(rtp_prritendit), 0) AS Prritenutdit, COALESCE(sum(rtp_prritenper), 0) AS Prritenutper, " & _
                    "COALESCE(sum(rtp_altriprev), 0) AS Altriprev, COALESCE(sum(rtp_nonsoggiva), 0) AS Nonsoggiva, " & _
                    "COALESCE(sum(rtp_7noncon), 0) AS Noncon, COALESCE(sum(rtp_7quopro), 0) AS Quopro, COALESCE(sum(rtp_7ritsos), 0) AS Ritsos, " & _
                    "COALESCE(sum(rtp_7impenp), 0) AS Impenp, COALESCE(sum(rtp_7altsom), 0) AS Altsom, COALESCE(sum(rtp_7regtra), 0) AS Regtra, " & _
                    "COALESCE(sum(rtp_7regsos), 0) AS Regsos, COALESCE(sum(rtp_7impopr), 0) AS Impopr, COALESCE(sum(rtp_7ritpre), 0) AS Ritpre, " & _
                    "COALESCE(sum(rtp_7imppre), 0) AS Imppre, COALESCE(sum(rtp_7totfat), 0) AS Totfat FROM pagcomp " & _
                    "WHERE codditt = @p0 AND rtp_progr = @p1 AND NOT (rtp_datreg = @p2 AND rtp_numreg = @p3)", _
                    strDitta, lProgr, NTSCDate(strDatreg), lNumreg)
    Return True
  End Function

  ''' <summary>
  ''' Fills dttOut with the RITENUT record of progressive lProgr and the helper columns of dsShared RITENUT
  ''' (xx_codtpco causal description, xx_7cdtri tribute description, xx_nettoimp = rt_compens - rt_7quopro).
  ''' </summary>
  Public Overridable Function RitenuteLegRitenutaRkAll(ByVal strDitta As String, ByVal lProgr As Integer, ByRef dttOut As DataTable) As Boolean
    dttOut = OpenRecordsetIn(If(dttOut, New DataTable), _
      "SELECT r.*, COALESCE((SELECT c.tb_descaus FROM tabcaus c WHERE c.codditt = r.codditt AND c.tb_codcaus = r.rt_codtpco " & _
      "AND c.tb_anno = r.rt_7annoc), '')::varchar AS xx_codtpco, COALESCE((SELECT t.tb_destrib FROM tabtrib t WHERE t.codditt = r.codditt " & _
      "AND t.tb_codtrib = r.rt_7cdtri), '')::varchar AS xx_7cdtri, r.rt_compens - r.rt_7quopro AS xx_nettoimp " & _
      "FROM ritenut r WHERE r.codditt = @p0 AND r.rt_progr = @p1", strDitta, lProgr)
    Return True
  End Function

  ''' <summary>A new "SALDI" table: rx_datreg, rx_numreg, rx_rigareg, rx_residuo and, for withholdings, rt_progr.</summary>
  Private Function NuovaTabellaSaldi(ByVal bRitenute As Boolean) As DataTable
    Dim dttSaldi As New DataTable("SALDI")
    dttSaldi.Columns.Add("rx_datreg", GetType(Date))
    dttSaldi.Columns.Add("rx_numreg", GetType(Integer))
    dttSaldi.Columns.Add("rx_rigareg", GetType(Integer))
    dttSaldi.Columns.Add("rx_residuo", GetType(Decimal))
    If bRitenute Then dttSaldi.Columns.Add("rt_progr", GetType(Integer))
    Return dttSaldi
  End Function

  ''' <summary>Puts dttSaldi into dsShared in place of its "SALDI" table, if any.</summary>
  Private Sub MettiSaldi(ByVal dsShared As DataSet, ByVal dttSaldi As DataTable)
    If dsShared.Tables.Contains("SALDI") Then dsShared.Tables.Remove("SALDI")
    dsShared.Tables.Add(dttSaldi)
  End Sub

#End Region

#Region " Professionals "

  ''' <summary>
  ''' Adds to dsShared a "SALDI" table (rx_datreg, rx_numreg, rx_rigareg, rx_residuo) with the professional's invoices
  ''' of account lConto still to be collected/paid: those of other registrations (rx_netto less the collections
  ''' saved by other registrations and those in dsShared PRINCPAG but for line nRiga) and, with bFattura, the
  ''' invoice of this registration in dsShared PRFATT.
  ''' </summary>
  Public Overridable Function GetSaldiFattureProfess(ByVal strDitta As String, ByVal lConto As Integer, ByVal strSegno As String, _
                                                     ByRef dsShared As DataSet, ByVal dImporto As Decimal, ByVal strDatreg As String, _
                                                     ByVal lNumreg As Integer, ByVal nRiga As Integer, ByVal bCliente As Boolean, _
                                                     ByVal bFattura As Boolean, ByVal bRitAcconto As Boolean) As Boolean
    Dim dttSaldi As DataTable = NuovaTabellaSaldi(False)
    Dim dttFatt As DataTable = OpenRecordset( _
      "SELECT f.rx_datreg, f.rx_numreg, f.rx_rigareg, f.rx_netto - COALESCE((SELECT sum(p.rxp_totincpag) FROM princpag p " & _
      "WHERE p.codditt = f.codditt AND p.rxp_datregr = f.rx_datreg AND p.rxp_numregr = f.rx_numreg AND p.rxp_rigaregr = f.rx_rigareg " & _
      "AND NOT (p.rxp_datreg = @p2 AND p.rxp_numreg = @p3)), 0) AS residuo FROM prfatt f " & _
      "WHERE f.codditt = @p0 AND f.rx_conto = @p1 AND NOT (f.rx_datreg = @p2 AND f.rx_numreg = @p3) " & _
      "ORDER BY f.rx_datreg, f.rx_numreg, f.rx_rigareg", strDitta, lConto, NTSCDate(strDatreg), lNumreg)
    If bFattura Then
      For Each dtrFatt As DataRow In dsShared.Tables("PRFATT").Select("rx_conto = " & lConto.ToString)
        dttFatt.Rows.Add(dtrFatt("rx_datreg"), dtrFatt("rx_numreg"), dtrFatt("rx_rigareg"), dtrFatt("rx_netto"))
      Next
    End If
    For Each dtrFatt As DataRow In dttFatt.Rows
      Dim dResiduo As Decimal = NTSCDec(dtrFatt("residuo"))
      For Each dtrInc As DataRow In dsShared.Tables("PRINCPAG").Select("rxp_datregr = " & CDataSQL(NTSCDate(dtrFatt("rx_datreg"))) & _
                                                                      " AND rxp_numregr = " & dtrFatt("rx_numreg").ToString & _
                                                                      " AND rxp_rigaregr = " & dtrFatt("rx_rigareg").ToString & _
                                                                      " AND rxp_rigareg <> " & nRiga.ToString)
        dResiduo -= NTSCDec(dtrInc("rxp_totincpag"))
      Next
      If dResiduo <> 0 Then dttSaldi.Rows.Add(NTSCDate(dtrFatt("rx_datreg")), NTSCInt(dtrFatt("rx_numreg")), NTSCInt(dtrFatt("rx_rigareg")), dResiduo)
    Next
    dttSaldi.AcceptChanges()
    MettiSaldi(dsShared, dttSaldi)
    Return True
  End Function

  ''' <summary>Returns the comma-separated list of the cash/bank accounts (an_totcron 16) of the company, "" if none.</summary>
  Public Overridable Function ProfessGetAnagra_totcron16(ByVal strDitta As String) As String
    Dim dtt As DataTable = OpenRecordset("SELECT an_conto FROM anagra WHERE codditt = @p0 AND an_totcron = 16 ORDER BY an_conto", strDitta)
    Return String.Join(",", dtt.Rows.Cast(Of DataRow).Select(Function(dtr) dtr("an_conto").ToString))
  End Function

  ''' <summary>Returns the message text listing the collections/payments saved for invoice line nRiga of registration strDatreg/lNumreg, one a line ("" if none).</summary>
  Public Overridable Function ProfessGetMgsboxIncassiAssociati(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                                               ByVal nRiga As Integer) As String
    Dim dtt As DataTable = OpenRecordset("SELECT rxp_datreg, rxp_numreg, rxp_rigareg, rxp_totincpag FROM princpag WHERE codditt = @p0 " & _
                                         "AND rxp_datregr = @p1 AND rxp_numregr = @p2 AND rxp_rigaregr = @p3 ORDER BY rxp_datreg, rxp_numreg, rxp_rigareg", _
                                         strDitta, NTSCDate(strDatreg), lNumreg, nRiga)
    If dtt.Rows.Count = 0 Then Return ""
    Dim strMsg As String = "Incassi/pagamenti associati alla fattura:"
    For Each dtr As DataRow In dtt.Rows
      strMsg &= vbCrLf & "reg. del " & NTSCDate(dtr("rxp_datreg")).ToShortDateString & " n. " & dtr("rxp_numreg").ToString & _
                " riga " & dtr("rxp_rigareg").ToString & ", importo " & Format(NTSCDec(dtr("rxp_totincpag")), oApp.FormatImporti)
    Next
    Return strMsg
  End Function

  ''' <summary>
  ''' Fills dttOut with the collections/payments saved against the invoices of registration strDatreg/lNumreg, each
  ''' with its invoice's rx_netto and rx_nettoinc (the sum collected/paid on it): rxp_datreg, rxp_numreg, rxp_rigareg,
  ''' rxp_datregr, rxp_numregr, rxp_rigaregr, rxp_totincpag.
  ''' </summary>
  Public Overridable Function ProfessGetRegIncassiDaFattura(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                                            ByRef dttOut As DataTable) As Boolean
    OpenRecordsetIn(dttOut, "SELECT f.rx_netto, sum(p.rxp_totincpag) OVER (PARTITION BY f.rx_rigareg) AS rx_nettoinc, p.rxp_datreg, p.rxp_numreg, " & _
                    "p.rxp_rigareg, p.rxp_datregr, p.rxp_numregr, p.rxp_rigaregr, p.rxp_totincpag FROM prfatt f JOIN princpag p ON p.codditt = f.codditt " & _
                    "AND p.rxp_datregr = f.rx_datreg AND p.rxp_numregr = f.rx_numreg AND p.rxp_rigaregr = f.rx_rigareg " & _
                    "WHERE f.codditt = @p0 AND f.rx_datreg = @p1 AND f.rx_numreg = @p2 ORDER BY f.rx_rigareg, p.rxp_datreg, p.rxp_numreg, p.rxp_rigareg", _
                    strDitta, NTSCDate(strDatreg), lNumreg)
    Return True
  End Function

  ''' <summary>
  ''' Fills dttOut with the PRFATT invoice row picked in the selection window: strChiave is its registration date,
  ''' nSerie its registration number and nNumero its line (the SALDI row's rx_datreg, rx_numreg, rx_rigareg);
  ''' empty when there is none (number 0: no invoice).
  ''' </summary>
  Public Overridable Function ProfessLegPrfattRkAll(ByVal strDitta As String, ByVal strChiave As String, ByVal nSerie As Integer, _
                                                    ByVal nNumero As Integer, ByRef dttOut As DataTable) As Boolean
    OpenRecordsetIn(dttOut, "SELECT * FROM prfatt WHERE codditt = @p0 AND rx_datreg = @p1 AND rx_numreg = @p2 AND rx_rigareg = @p3", _
                    strDitta, NTSCDate(strChiave), nSerie, nNumero)
    Return dttOut.Rows.Count > 0
  End Function

#End Region

End Class
