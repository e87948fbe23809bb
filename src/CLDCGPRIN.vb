Option Strict Off
Option Explicit On

''' <summary>
''' Data layer of the journal-entry entity CLECGPRIN: every member that the entity calls on oCldPrin.
''' </summary>
Partial Public Class CLDCGPRIN
  Inherits CLD__BASE

#Region " Registrations "

  ''' <summary>The company of the registration last opened (CaricaArrayCaucset gets none).</summary>
  Protected strDittaReg As String = ""

  ''' <summary>PRINOT rows with their xx_ helper columns: account descriptions and flags, causal and template fields.</summary>
  Protected Const SQL_PRINOT As String = _
    "SELECT p.*, COALESCE(a.an_descr1, '')::varchar AS xx_conto, COALESCE(c.an_descr1, '')::varchar AS xx_descontrop, " & _
    "COALESCE(a.an_flci, ' ')::varchar AS xx_flci, COALESCE(a.an_accperi, 'N')::varchar AS xx_accperi, " & _
    "COALESCE(a.an_cksegno, '0')::varchar AS xx_cksegno, COALESCE(a.an_tipo, ' ')::varchar AS xx_tipo, " & _
    "COALESCE(a.an_tpsogiva, ' ')::varchar AS xx_tpsogiva, COALESCE(a.an_sosppr, 'N')::varchar AS xx_sosppr, " & _
    "COALESCE(v.tb_desvalu, '')::varchar AS xx_desvalu, COALESCE(d.asd_descr, '')::varchar AS xx_descss, " & _
    "COALESCE(t.tb_tipmov, ' ')::varchar AS xx_tipmov, " & _
    "CASE WHEN p.pn_dare <> 0 THEN p.pn_dare ELSE p.pn_avere END AS xx_importoda, " & _
    "CASE WHEN p.pn_dareval <> 0 THEN p.pn_dareval ELSE p.pn_avereval END AS xx_impvalda, " & _
    "COALESCE(s.cs_darave, ' ')::varchar AS xx_daraved, COALESCE(s.cs_tcd, ' ')::varchar AS xx_tcd, COALESCE(s.cs_cd, 0) AS xx_cd, " & _
    "COALESCE(s.cs_ccd, 0) AS xx_ccd, COALESCE(s.cs_mastrod, 0) AS xx_mastrod, COALESCE(s.cs_propobb, 'P')::varchar AS xx_propobb, " & _
    "COALESCE(s.cs_desriga, '')::varchar AS xx_desriga, COALESCE(s.cs_helpriga, '')::varchar AS xx_helpriga, " & _
    "COALESCE(s.cs_tipoop, 0) AS xx_tipoop, COALESCE(s.cs_autdescau, 0) AS xx_autdescau, COALESCE(s.cs_autimp, 0) AS xx_autimp, " & _
    "COALESCE(s.cs_incrtot1, 0) AS xx_incrtot1, COALESCE(s.cs_incrtot2, 0) AS xx_incrtot2, COALESCE(s.cs_autcontr, 0) AS xx_autcontr, " & _
    "COALESCE(s.cs_order, 0) AS xx_order, COALESCE(s.cs_autimpss, 'N')::varchar AS xx_autimpss, " & _
    "COALESCE(s.cs_impnonm, 'N')::varchar AS xx_impnonm, COALESCE(s.cs_autconto, 0) AS xx_autconto, " & _
    "COALESCE(s.cs_codcacad, 0) AS xx_codcacad, COALESCE(s.cs_codcacaa, 0) AS xx_codcacaa " & _
    "FROM prinot p LEFT JOIN anagra a ON a.codditt = p.codditt AND a.an_conto = p.pn_conto " & _
    "LEFT JOIN anagra c ON c.codditt = p.codditt AND c.an_conto = p.pn_controp " & _
    "LEFT JOIN tabvalu v ON v.tb_codvalu = p.pn_codvalu AND p.pn_codvalu <> 0 " & _
    "LEFT JOIN anaditasd d ON d.codditt = p.codditt AND d.asd_escomp = p.pn_escomp AND d.asd_codstsa = p.pn_codstsa " & _
    "LEFT JOIN tabcauc t ON t.codditt = p.codditt AND t.tb_codcauc = p.pn_causale " & _
    "LEFT JOIN caucset s ON s.codditt = p.codditt AND s.cs_codcauc = p.pn_causale AND s.cs_riga = p.pn_csriga AND p.pn_csriga <> 0 "

  ''' <summary>Loads a registration (or prepares a new one, lNumreg = 0) into dsPrin with every table the entity reads and their helper columns; returns ByRef its causal row, VAT registers/protocols, fiscal year and flags.</summary>
  Public Overridable Function Apri(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, ByRef strPnint As String, _
                                   ByVal bTestaPnInt As Boolean, ByRef dsPrin As DataSet, ByVal lModuliAbilitatiDitta As Integer, _
                                   ByVal bGestRatei As Boolean, ByVal bProfessionista As Boolean, ByVal bRitenute As Boolean, ByVal bCespiti As Boolean, _
                                   ByRef bRegistrazIva As Boolean, ByRef bGiroAutom As Boolean, ByRef bAutoDoubleIvaSTD As Boolean, _
                                   ByRef bCausaleSpecifica As Boolean, ByRef dttTabcauc As DataTable, ByRef nEscomp As Integer, _
                                   ByRef bRegNonModifCanc As Boolean, ByRef strTregiva1 As String, ByRef nRegiva1 As Integer, _
                                   ByRef strAlfpro1 As String, ByRef nNumpro1 As Integer, ByRef strTregiva2 As String, ByRef nRegiva2 As Integer, _
                                   ByRef strAlfpro2 As String, ByRef nNumpro2 As Integer, ByRef bCausale99 As Boolean, _
                                   ByRef strImpBollo As String, ByRef bCa2 As Boolean, ByRef lIIttproesebappo As Integer, _
                                   ByRef lIItttasks As Integer) As Boolean
    Dim dtData As Date = NTSCDate(strDatreg)
    Dim lstPar As New List(Of Object) From {strDitta, dtData, lNumreg}
    Dim dttPrinot As DataTable
    Dim dttMoviva As DataTable
    Dim nCausale As Integer = 0

    strDittaReg = strDitta
    strImpBollo = ""
    bRegistrazIva = False
    bGiroAutom = CBool(GetSettingBusDitt(strDitta, "BSCGPRIN", "OPZIONI", ".", "GiroIvaIndetrAutom", "-1", " ", "-1"))
    bAutoDoubleIvaSTD = True
    bCausaleSpecifica = False
    bRegNonModifCanc = False
    bCausale99 = False
    lIIttproesebappo = 0
    lIItttasks = 0
    strTregiva1 = " " : nRegiva1 = 0 : strAlfpro1 = "§" : nNumpro1 = 0
    strTregiva2 = " " : nRegiva2 = 0 : strAlfpro2 = "§" : nNumpro2 = 0

    dsPrin = New DataSet
    If bTestaPnInt Then lstPar.Add(strPnint)
    dttPrinot = OpenRecordsetIn(New DataTable("PRINOT"), SQL_PRINOT & "WHERE p.codditt = @p0 AND p.pn_datreg = @p1 AND p.pn_numreg = @p2" & _
                                If(bTestaPnInt, " AND p.pn_integr = @p3", "") & " ORDER BY p.pn_riga", lstPar.ToArray)
    For Each dtr As DataRow In dttPrinot.Rows
      If Not bGestRatei AndAlso (dtr("xx_accperi").ToString = "D" OrElse dtr("xx_accperi").ToString = "S") Then dtr("xx_accperi") = "N"
      If Not bProfessionista Then dtr("xx_sosppr") = "N"
    Next
    dsPrin.Tables.Add(dttPrinot)
    If dttPrinot.Rows.Count > 0 Then
      nCausale = NTSCInt(dttPrinot.Rows(0)("pn_causale"))
      nEscomp = NTSCInt(dttPrinot.Rows(0)("pn_escomp"))
      strPnint = dttPrinot.Rows(0)("pn_integr").ToString
    End If

    dttMoviva = OpenRecordsetIn(New DataTable("MOVIVA"), "SELECT m.*, COALESCE(a.an_descr1, '')::varchar AS xx_descr1, " & _
                                "COALESCE(i.tb_desciva, '')::varchar AS xx_desciva, COALESCE(i.tb_revcharge, 'N')::varchar AS xx_revcharge, " & _
                                "'N'::varchar AS xx_rsmvidim FROM moviva m " & _
                                "LEFT JOIN anagra a ON a.codditt = m.codditt AND a.an_conto = m.mi_conto " & _
                                "LEFT JOIN tabciva i ON i.codditt = m.codditt AND i.tb_codciva = m.mi_codiva " & _
                                "WHERE m.codditt = @p0 AND m.mi_datreg = @p1 AND m.mi_numreg = @p2 ORDER BY m.mi_riga", strDitta, dtData, lNumreg)
    dsPrin.Tables.Add(dttMoviva)

    dsPrin.Tables.Add(OpenRecordsetIn(New DataTable("SCADEN"), "SELECT s.*, 0::numeric AS xx_importoda, 0::numeric AS xx_impvalda, " & _
                      "COALESCE(a.an_descr1, '')::varchar AS xx_conto, 'N'::varchar AS xx_abbuono FROM scaden s " & _
                      "LEFT JOIN anagra a ON a.codditt = s.codditt AND a.an_conto = s.sc_conto WHERE s.codditt = @p0 AND " & _
                      "((s.sc_datreg = @p1 AND s.sc_numreg = @p2) OR (s.sc_dtsaldato = @p1 AND s.sc_rgsaldato = @p2) OR " & _
                      "EXISTS (SELECT 1 FROM prinot p WHERE p.codditt = s.codditt AND p.pn_datreg = @p1 AND p.pn_numreg = @p2 AND " & _
                      "p.pn_scadenz = 'S' AND p.pn_numpar <> 0 AND p.pn_conto = s.sc_conto AND p.pn_annpar = s.sc_annpar AND " & _
                      "p.pn_alfpar = s.sc_alfpar AND p.pn_numpar = s.sc_numpar)) " & _
                      "ORDER BY s.sc_conto, s.sc_annpar, s.sc_alfpar, s.sc_numpar, s.sc_numrata", strDitta, dtData, lNumreg))

    dsPrin.Tables.Add(New DataTable("CAUCSET"))
    CaricaCaucset(strDitta, nCausale, dsPrin)

    dsPrin.Tables.Add(OpenRecordsetIn(New DataTable("PRIANA"), "SELECT * FROM priana WHERE codditt = @p0 AND pa_datreg = @p1 AND pa_numreg = @p2 " & _
                      "ORDER BY pa_riga, pa_rigaa", strDitta, dtData, lNumreg))
    dsPrin.Tables.Add(OpenRecordsetIn(New DataTable("PRIANA2"), "SELECT * FROM priana2 WHERE codditt = @p0 AND pa2_datreg = @p1 AND pa2_numreg = @p2 " & _
                      "ORDER BY pa2_riga, pa2_rigarg, pa2_rigaa", strDitta, dtData, lNumreg))
    dsPrin.Tables.Add(OpenRecordsetIn(New DataTable("MOVUSAT"), "SELECT u.*, COALESCE(t.tb_desusat, '')::varchar AS xx_codusat, " & _
                      "COALESCE(t.tb_ceduto, 'N')::varchar AS xx_ceduto FROM movusat u " & _
                      "LEFT JOIN tabusat t ON t.codditt = u.codditt AND t.tb_codusat = u.mu_codusat " & _
                      "WHERE u.codditt = @p0 AND u.mu_datregr = @p1 AND u.mu_numregr = @p2 ORDER BY u.mu_progr", strDitta, dtData, lNumreg))
    dsPrin.Tables.Add(OpenRecordsetIn(New DataTable("PRFATT"), "SELECT f.*, COALESCE(r.tb_desrtac, '')::varchar AS xx_codrtac, " & _
                      "round(f.rx_compens * f.rx_percomp / 100, 2) AS xx_imponrit FROM prfatt f " & _
                      "LEFT JOIN tabrtac r ON r.codditt = f.codditt AND r.tb_codrtac = f.rx_codrtac " & _
                      "WHERE f.codditt = @p0 AND f.rx_datreg = @p1 AND f.rx_numreg = @p2 ORDER BY f.rx_rigareg", strDitta, dtData, lNumreg))
    dsPrin.Tables.Add(OpenRecordsetIn(New DataTable("PRINCPAG"), "SELECT p.*, COALESCE(f.rx_codrtac, 0) AS xxx_codrtac, " & _
                      "COALESCE(r.tb_desrtac, '')::varchar AS xx_codrtac, COALESCE(f.rx_netto, 0) AS xx_netto, COALESCE(f.rx_totdoc, 0) AS xx_totdoc, " & _
                      "COALESCE(f.rx_compens, 0) AS xx_compens, COALESCE(f.rx_nonsogg, 0) AS xx_nonsogg, COALESCE(f.rx_iva, 0) AS xx_iva, " & _
                      "COALESCE(f.rx_ritenut, 0) AS xx_ritenut, COALESCE(round(f.rx_compens * f.rx_percomp / 100, 2), 0) AS xx_imponrit FROM princpag p " & _
                      "LEFT JOIN prfatt f ON f.codditt = p.codditt AND f.rx_datreg = p.rxp_datregr AND f.rx_numreg = p.rxp_numregr AND f.rx_rigareg = p.rxp_rigaregr " & _
                      "LEFT JOIN tabrtac r ON r.codditt = f.codditt AND r.tb_codrtac = f.rx_codrtac " & _
                      "WHERE p.codditt = @p0 AND p.rxp_datreg = @p1 AND p.rxp_numreg = @p2 ORDER BY p.rxp_rigareg, p.rxp_rigaregr", strDitta, dtData, lNumreg))
    dsPrin.Tables.Add(OpenRecordsetIn(New DataTable("RITENUT"), "SELECT r.*, COALESCE((SELECT c.tb_descaus FROM tabcaus c WHERE c.codditt = r.codditt " & _
                      "AND c.tb_codcaus = r.rt_codtpco AND c.tb_anno = r.rt_7annoc), '')::varchar AS xx_codtpco, COALESCE((SELECT t.tb_destrib FROM tabtrib t " & _
                      "WHERE t.codditt = r.codditt AND t.tb_codtrib = r.rt_7cdtri), '')::varchar AS xx_7cdtri, r.rt_compens - r.rt_7quopro AS xx_nettoimp " & _
                      "FROM ritenut r WHERE r.codditt = @p0 AND r.rt_datreg = @p1 AND r.rt_numreg = @p2 ORDER BY r.rt_progr", strDitta, dtData, lNumreg))
    dsPrin.Tables.Add(OpenRecordsetIn(New DataTable("PAGCOMP"), "SELECT * FROM pagcomp WHERE codditt = @p0 AND rtp_datreg = @p1 AND rtp_numreg = @p2 " & _
                      "ORDER BY rtp_rigareg, rtp_progr, rtp_numrata", strDitta, dtData, lNumreg))
    dsPrin.Tables.Add(OpenRecordsetIn(New DataTable("MOVCESP"), "SELECT m.*, COALESCE(a.an_descr1, '')::varchar AS xx_conto, " & _
                      "COALESCE(t.tb_descamc, '')::varchar AS xx_codcamc, COALESCE(c.ae_descr1, '')::varchar AS xx_codcesp FROM movcesp m " & _
                      "LEFT JOIN anagra a ON a.codditt = m.codditt AND a.an_conto = m.me_conto " & _
                      "LEFT JOIN tabcamc t ON t.codditt = m.codditt AND t.tb_codcamc = m.me_codcamc " & _
                      "LEFT JOIN anacesp c ON c.codditt = m.codditt AND c.ae_codcesp = m.me_codcesp " & _
                      "WHERE m.codditt = @p0 AND m.me_datregpn = @p1 AND m.me_numregpn = @p2 ORDER BY m.me_rigaregpn, m.me_codcesp, m.me_riga", _
                      strDitta, dtData, lNumreg))

    ' The causal: its row (for a new registration an empty table with the columns) and its VAT registers.
    If dttTabcauc Is Nothing Then dttTabcauc = New DataTable
    ValCodiceDb(nCausale.ToString, strDitta, "TABCAUC", "N", "", dttTabcauc)
    If dttTabcauc.Rows.Count > 0 Then
      With dttTabcauc.Rows(0)
        bCausaleSpecifica = .Item("tb_codpcon").ToString.Trim <> ""
        If .Item("tb_tipreg").ToString.Trim <> "" Then
          bRegistrazIva = True
          strTregiva1 = .Item("tb_tipreg").ToString
          nRegiva1 = NTSCInt(.Item("tb_numregi"))
          strTregiva2 = .Item("tb_tipreg2").ToString
          nRegiva2 = NTSCInt(.Item("tb_numregi2"))
          ' Line 1 of a VAT registration is the customer's or supplier's, made anew at each save from
          ' the header (CompilaPrimaRigaPrinot): it stays first, for the header's fields, but out of
          ' the grid's lines (pn_riga > 0), as in a new registration.
          For Each dtr As DataRow In dttPrinot.Select("pn_riga = 1")
            dtr("pn_riga") = -1
          Next
          ' So are the lines of the VAT rows (AggiungiRigheIva): they are left out.
          For Each dtr As DataRow In dttPrinot.Select("pn_rigaiva <> 0")
            dttPrinot.Rows.Remove(dtr)
          Next
          dttPrinot.AcceptChanges()
        End If
      End With
      ' The protocols are those of the VAT rows of each register.
      For Each dtr As DataRow In dttMoviva.Rows
        If strAlfpro1 = "§" AndAlso dtr("mi_tregiva").ToString = strTregiva1 AndAlso NTSCInt(dtr("mi_nregiva")) = nRegiva1 Then
          strAlfpro1 = dtr("mi_alfpro").ToString : nNumpro1 = NTSCInt(dtr("mi_numpro"))
        ElseIf strAlfpro2 = "§" AndAlso strTregiva2.Trim <> "" AndAlso dtr("mi_tregiva").ToString = strTregiva2 AndAlso NTSCInt(dtr("mi_nregiva")) = nRegiva2 Then
          strAlfpro2 = dtr("mi_alfpro").ToString : nNumpro2 = NTSCInt(dtr("mi_numpro"))
        End If
      Next
      ' The second register's rows are the copies that DoubleIva makes at each save (of every row, or of
      ' the reverse-charge ones for a foreign credit note): the grid holds the first register's only.
      If strTregiva2.Trim <> "" AndAlso nRegiva2 <> 0 Then
        For Each dtr As DataRow In dttMoviva.Select("mi_tregiva = " & CStrSQL(strTregiva2) & " AND mi_nregiva = " & nRegiva2 & _
                                                    If(dttTabcauc.Rows(0)("tb_tipmov").ToString = "E", " AND xx_revcharge <> 'N'", ""))
          dttMoviva.Rows.Remove(dtr)
        Next
      End If
    End If
    Return True
  End Function

  ''' <summary>Fills ds.Tables("CAUCSET") with the template rows of causal nCausale (cs_deleted "N") padded to 200 (MAXARRAYITEM) rows with blank ones (cs_riga 0, cs_deleted "S").</summary>
  Protected Sub CaricaCaucset(ByVal strDitta As String, ByVal nCausale As Integer, ByRef ds As DataSet)
    Dim dtt As DataTable = ds.Tables("CAUCSET")
    OpenRecordsetIn(dtt, "SELECT c.*, 'N'::varchar AS cs_deleted FROM caucset c WHERE c.codditt = @p0 AND c.cs_codcauc = @p1 ORDER BY c.cs_riga", _
                    strDitta, nCausale)
    SetTableDefaultValueFromDB("CAUCSET", ds)
    dtt.Columns("cs_deleted").DefaultValue = "S"
    dtt.Columns("codditt").DefaultValue = strDitta
    Do While dtt.Rows.Count < 200
      dtt.Rows.Add(dtt.NewRow)
    Loop
    dtt.AcceptChanges()
  End Sub

  ''' <summary>The tables of a registration: DataSet table, database table, date and number columns that link a row to the registration.</summary>
  Protected Shared ReadOnly aTabelleReg(,) As String = { _
    {"PRINOT", "prinot", "pn_datreg", "pn_numreg"}, {"MOVIVA", "moviva", "mi_datreg", "mi_numreg"}, _
    {"PRIANA", "priana", "pa_datreg", "pa_numreg"}, {"PRIANA2", "priana2", "pa2_datreg", "pa2_numreg"}, _
    {"MOVUSAT", "movusat", "mu_datregr", "mu_numregr"}, {"PRFATT", "prfatt", "rx_datreg", "rx_numreg"}, _
    {"PRINCPAG", "princpag", "rxp_datreg", "rxp_numreg"}, {"RITENUT", "ritenut", "rt_datreg", "rt_numreg"}, _
    {"PAGCOMP", "pagcomp", "rtp_datreg", "rtp_numreg"}, {"MOVCESP", "movcesp", "me_datregpn", "me_numregpn"}}

  ''' <summary>Saves (new/update) or deletes ("D") the registration in dsShared in one transaction: the rows of every table are written anew (the entity accepts the DataSet's changes before saving, so row states do not tell what changed); a VAT registration takes row 1 from dttPrinot and, when new, its protocol numbers and sales document number. Returns ByRef the numbers used and szErr ("" or "NUMPRO1_N:"/"NUMPRO2_N:" when a protocol is already used).</summary>
  Public Overridable Function Salva(ByVal strDitta As String, ByRef dsShared As DataSet, ByVal strState As String, ByVal strDatreg As String, _
                                    ByVal lNumeroReg As Integer, ByVal nIvaDiff As Integer, ByVal bRegistrazIva As Boolean, ByVal strPnint As String, _
                                    ByVal lContoCF As Integer, ByVal nAnnpar As Integer, ByVal strAlfpar As String, ByVal lNumpar As Integer, _
                                    ByVal lModuliAbilitatiDitt As Integer, ByVal dttPrinot As DataTable, ByVal bProfessionista As Boolean, _
                                    ByVal bRitenute As Boolean, ByVal bCespiti As Boolean, ByVal strMargine As String, _
                                    ByVal bNoGiroContiSospesi As Boolean, ByVal bGiroAutom As Boolean, ByVal lCurContiva2 As Integer, _
                                    ByVal strSegnoContiva2 As String, ByVal strTregiva2 As String, ByVal nRegiva2 As Integer, _
                                    ByRef nNumpro2 As Integer, ByVal strAlfpro2 As String, ByVal strObbnpro As String, _
                                    ByVal bForzaProt1 As Boolean, ByVal bForzaProt2 As Boolean, ByVal dTiporelProtNum As Integer, _
                                    ByVal dTiporelProtNum2 As Integer, ByVal strTregiva1 As String, ByVal nRegiva1 As Integer, _
                                    ByVal strAlfpro1 As String, ByRef nNumpro1 As Integer, ByVal strObbndoc As String, _
                                    ByVal bConfnumdoc As Boolean, ByVal strAlfDoc As String, ByRef lNumdoc As Integer, _
                                    ByVal strDescauc As String, ByVal nCodCcos As Integer, ByRef szErr As String, ByVal bCa2 As Boolean, _
                                    ByVal bGestPrincomp As Boolean, ByVal lContoClientiCRB As Integer, ByVal bNoControp As Boolean, _
                                    ByVal bModDII As Boolean) As Boolean
    Dim dtData As Date = NTSCDate(strDatreg)
    Dim dicTab As New Dictionary(Of String, DataTable)
    szErr = ""

    ' Copies of the rows to write, keys filled in.
    If strState <> "D" Then
      For i As Integer = 0 To aTabelleReg.GetUpperBound(0)
        If Not dsShared.Tables.Contains(aTabelleReg(i, 0)) Then Continue For
        Dim dtt As DataTable = dsShared.Tables(aTabelleReg(i, 0)).Copy
        dtt.AcceptChanges()
        If aTabelleReg(i, 0) = "PRINOT" Then
          For Each dtr As DataRow In dtt.Select("pn_riga = 0" & If(bRegistrazIva, " OR pn_riga = 1 OR pn_riga = -1", ""))
            dtt.Rows.Remove(dtr)
          Next
          If bRegistrazIva AndAlso dttPrinot.Rows.Count > 0 Then dtt.ImportRow(dttPrinot.Rows(0))
        End If
        For Each dtr As DataRow In dtt.Rows
          dtr("codditt") = strDitta
          dtr(aTabelleReg(i, 2)) = dtData
          dtr(aTabelleReg(i, 3)) = lNumeroReg
        Next
        dicTab(aTabelleReg(i, 0)) = dtt
      Next
      If bRegistrazIva Then
        Dim dtrCF() As DataRow = dicTab("PRINOT").Select("pn_riga = 1")
        For Each dtr As DataRow In dicTab("MOVIVA").Rows
          dtr("mi_integr") = strPnint
          dtr("mi_contocf") = lContoCF
          If dtrCF.Length > 0 Then
            dtr("mi_controp") = dtrCF(0)("pn_controp")
            dtr("mi_datdoc") = NTSCDate(dtrCF(0)("pn_datdoc"))
            dtr("mi_numdoc") = dtrCF(0)("pn_numdoc")
            dtr("mi_alfdoc") = dtrCF(0)("pn_alfdoc")
          End If
        Next
        If dtrCF.Length > 0 Then AggiungiRigheIva(dicTab("PRINOT"), dicTab("MOVIVA"), dtrCF(0), nRegiva2, bGiroAutom)
      End If
    End If

    BeginTrans()
    Try
      ' Numbers of a new VAT registration: protocols of both registers and the sales document number.
      If strState = "N" AndAlso bRegistrazIva Then
        If Not NumeraProtocollo(strDitta, dicTab, dtData, lNumeroReg, strTregiva1, nRegiva1, strAlfpro1, nNumpro1, True) Then
          szErr = "NUMPRO1_N:"
        ElseIf strTregiva2.Trim <> "" AndAlso nRegiva2 <> 0 AndAlso _
               Not NumeraProtocollo(strDitta, dicTab, dtData, lNumeroReg, strTregiva2, nRegiva2, strAlfpro2, nNumpro2, False) Then
          szErr = "NUMPRO2_N:"
        End If
        If szErr <> "" Then
          RollbackTrans()
          Return False
        End If
        If (strTregiva1 = "V" OrElse strTregiva1 = "S") AndAlso lNumdoc <> 0 Then AggNuma(strDitta, "A", strAlfDoc, dtData.Year, lNumdoc, False, False, "", Nothing)
      End If

      ' Open items: those settled by the registration are reopened, those it created removed; then the current ones are written.
      Execute("UPDATE scaden SET sc_flsaldato = 'N', sc_dtsaldato = NULL, sc_rgsaldato = 0 WHERE codditt = @p0 AND sc_dtsaldato = @p1 AND sc_rgsaldato = @p2", _
              strDitta, dtData, lNumeroReg)
      ' Deleted, its instalments that another registration settled are reopened as that one's advances.
      If strState = "D" Then
        Execute("UPDATE scaden SET sc_datreg = sc_dtsaldato, sc_numreg = sc_rgsaldato, sc_darave = CASE sc_darave WHEN 'D' THEN 'A' ELSE 'D' END, " & _
                "sc_importo = -sc_importo, sc_impval = -sc_impval, sc_flsaldato = 'N', sc_dtsaldato = NULL, sc_rgsaldato = 0 " & _
                "WHERE codditt = @p0 AND sc_datreg = @p1 AND sc_numreg = @p2 AND sc_flsaldato = 'S' AND sc_rgsaldato <> 0", strDitta, dtData, lNumeroReg)
      End If
      Execute("DELETE FROM scaden WHERE codditt = @p0 AND sc_datreg = @p1 AND sc_numreg = @p2", strDitta, dtData, lNumeroReg)
      For i As Integer = 0 To aTabelleReg.GetUpperBound(0)
        Execute("DELETE FROM " & aTabelleReg(i, 1) & " WHERE codditt = @p0 AND " & aTabelleReg(i, 2) & " = @p1 AND " & aTabelleReg(i, 3) & " = @p2", _
                strDitta, dtData, lNumeroReg)
      Next
      If strState <> "D" Then
        For i As Integer = 0 To aTabelleReg.GetUpperBound(0)
          If Not dicTab.ContainsKey(aTabelleReg(i, 0)) Then Continue For
          RiscriviRighe(dicTab(aTabelleReg(i, 0)), aTabelleReg(i, 1))
        Next
        Dim dttScad As DataTable = dsShared.Tables("SCADEN").Copy
        dttScad.AcceptChanges()
        For Each dtr As DataRow In dttScad.Rows
          dtr("codditt") = strDitta
        Next
        RiscriviRighe(dttScad, "scaden")
        ' A used good sold by this registration is marked sold (or no longer) as its sale row says.
        If dicTab.ContainsKey("MOVUSAT") Then
          For Each dtr As DataRow In dicTab("MOVUSAT").Select("mu_tipmov = 'V'")
            Execute("UPDATE tabusat SET tb_ceduto = @p2 WHERE codditt = @p0 AND tb_codusat = @p1", strDitta, dtr("mu_codusat"), _
                    If(dtr("xx_ceduto").ToString = "S", "S", "N"))
          Next
        End If
      End If
      CommitTrans()
    Catch
      RollbackTrans()
      Throw
    End Try
    dsShared.AcceptChanges()
    Return True
  End Function

  ''' <summary>
  ''' Adds to dttPrinot, after the grid's lines, a line for each VAT row that the entity counts in the
  ''' journal's totals (TotDarave), register-2 copies included: account mi_conto, side mi_darave,
  ''' amount mi_importo (mi_impval in currency), pn_rigaiva = mi_riga and the row's VAT fields; a
  ''' reverse-charge row of a foreign credit note (causal "E") counts only with its register-2 copy.
  ''' With bGiroAutom the non-deductible share of a debit row, rounded as CalcolaTotGriIVA rounds it,
  ''' goes to the account of the first counter line, on a line with the same pn_rigaiva.
  ''' </summary>
  Protected Sub AggiungiRigheIva(ByVal dttPrinot As DataTable, ByVal dttMoviva As DataTable, ByVal dtrCF As DataRow, _
                                 ByVal nRegiva2 As Integer, ByVal bGiroAutom As Boolean)
    Dim dtrControp() As DataRow = dttPrinot.Select("pn_riga > 1 AND pn_conto <> 0", "pn_riga")
    Dim lRiga As Integer = NTSCInt(dttPrinot.Compute("MAX(pn_riga)", ""))
    Dim nDec As Integer = TrovaNdec(0)
    Dim nDecVal As Integer = TrovaNdec(NTSCInt(dtrCF("pn_codvalu")))
    For Each dtrIva As DataRow In dttMoviva.Select("mi_darave IN ('D', 'A')", "mi_riga")
      If nRegiva2 = 0 AndAlso dtrCF("xx_tipmov").ToString = "E" AndAlso dtrIva("xx_revcharge").ToString <> "N" Then Continue For
      Dim dIndetr As Decimal = 0
      Dim dIndetrVal As Decimal = 0
      If bGiroAutom AndAlso dtrControp.Length > 0 AndAlso dtrIva("mi_darave").ToString = "D" Then
        dIndetr = ArrDblEcc(NTSCDec(dtrIva("mi_importo")) * NTSCDec(dtrIva("mi_indetr")) / 100, nDec)
        dIndetrVal = ArrDblEcc(NTSCDec(dtrIva("mi_impval")) * NTSCDec(dtrIva("mi_indetr")) / 100, nDecVal)
      End If
      lRiga += 1
      AggiungiRigaIva(dttPrinot, dtrCF, dtrIva, lRiga, dtrIva("mi_conto"), NTSCDec(dtrIva("mi_importo")) - dIndetr, NTSCDec(dtrIva("mi_impval")) - dIndetrVal)
      If dIndetr <> 0 OrElse dIndetrVal <> 0 Then
        lRiga += 1
        AggiungiRigaIva(dttPrinot, dtrCF, dtrIva, lRiga, dtrControp(0)("pn_conto"), dIndetr, dIndetrVal)
      End If
    Next
  End Sub

  ''' <summary>Adds line lRiga of VAT row dtrIva on account lConto, side mi_darave, from the header's line dtrCF, with no partita.</summary>
  Private Sub AggiungiRigaIva(ByVal dttPrinot As DataTable, ByVal dtrCF As DataRow, ByVal dtrIva As DataRow, ByVal lRiga As Integer, _
                              ByVal lConto As Integer, ByVal dImporto As Decimal, ByVal dImpval As Decimal)
    Dim dtr As DataRow = dttPrinot.Rows.Add(dtrCF.ItemArray)
    Dim nSegno As Integer = If(dtrIva("mi_darave").ToString = "D", 1, -1)
    dtr("pn_riga") = lRiga : dtr("pn_conto") = lConto : dtr("pn_controp") = dtrCF("pn_conto") : dtr("pn_darave") = dtrIva("mi_darave")
    dtr("pn_dare") = If(nSegno = 1, dImporto, 0) : dtr("pn_avere") = If(nSegno = 1, 0, dImporto) : dtr("pn_importo") = dImporto * nSegno
    dtr("pn_dareval") = If(nSegno = 1, dImpval, 0) : dtr("pn_avereval") = If(nSegno = 1, 0, dImpval) : dtr("pn_impval") = dImpval * nSegno
    dtr("pn_rigaiva") = dtrIva("mi_riga") : dtr("pn_codiva") = dtrIva("mi_codiva") : dtr("pn_aliqiva") = dtrIva("mi_aliqiva")
    dtr("pn_indetr") = dtrIva("mi_indetr") : dtr("pn_imponib") = dtrIva("mi_imponib") : dtr("pn_imponibval") = dtrIva("mi_imponibval")
    dtr("pn_tipacq") = dtrIva("mi_tipacq") : dtr("pn_tregiva") = dtrIva("mi_tregiva") : dtr("pn_nregiva") = dtrIva("mi_nregiva")
    dtr("pn_annpar") = 0 : dtr("pn_alfpar") = " " : dtr("pn_numpar") = 0 : dtr("pn_partite") = "N" : dtr("pn_scadenz") = "N" : dtr("pn_csriga") = 0
  End Sub

  ''' <summary>Writes every row of dtt into strTabella, replacing the rows with the same primary key (a withholding note, used good or asset movement of another registration taken over by this one, an open item of another registration's partita).</summary>
  Protected Sub RiscriviRighe(ByVal dtt As DataTable, ByVal strTabella As String)
    Dim lstKey As New List(Of String)
    For Each dtrCol As DataRow In ColonneTabella(strTabella).Select("is_key = true")
      lstKey.Add(dtrCol("column_name").ToString)
    Next
    dtt.AcceptChanges()
    For Each dtr As DataRow In dtt.Rows
      Execute("DELETE FROM " & strTabella & " WHERE " & String.Join(" AND ", lstKey.Select(Function(c, i) c & " = @p" & i)), _
              lstKey.Select(Function(c) dtr(c)).ToArray)
      dtr.SetAdded()
    Next
    ScriviTabella(dtt, strTabella)
  End Sub

  ''' <summary>Gives the VAT rows of register strTregiva/nRegiva (and the journal lines when bPrimo, register 1) protocol nNumpro of series strAlfpro ("§" = blank), taking the next number of kind "P" when it is 0; False when the number is already used in the year by another registration.</summary>
  Protected Function NumeraProtocollo(ByVal strDitta As String, ByVal dicTab As Dictionary(Of String, DataTable), ByVal dtData As Date, _
                                      ByVal lNumreg As Integer, ByVal strTregiva As String, ByVal nRegiva As Integer, _
                                      ByVal strAlfpro As String, ByRef nNumpro As Integer, ByVal bPrimo As Boolean) As Boolean
    Dim strSerie As String = If(strAlfpro = "§" OrElse strAlfpro = "", " ", strAlfpro)
    Dim strSerieNum As String = strTregiva & strSerie & Right("000" & nRegiva, 3)
    If nNumpro = 0 Then nNumpro = LegNuma(strDitta, "P", strSerieNum, dtData.Year, True)
    If NTSCInt(GetValue("SELECT count(*) FROM moviva WHERE codditt = @p0 AND mi_tregiva = @p1 AND mi_nregiva = @p2 AND mi_alfpro = @p3 AND " & _
                        "mi_numpro = @p4 AND extract(year FROM mi_datreg) = @p5 AND NOT (mi_datreg = @p6 AND mi_numreg = @p7)", _
                        strDitta, strTregiva, nRegiva, strSerie, nNumpro, dtData.Year, dtData, lNumreg)) > 0 Then Return False
    AggNuma(strDitta, "P", strSerieNum, dtData.Year, nNumpro, False, False, "", Nothing)
    For Each dtr As DataRow In dicTab("MOVIVA").Rows
      If dtr("mi_tregiva").ToString = strTregiva AndAlso NTSCInt(dtr("mi_nregiva")) = nRegiva Then
        dtr("mi_numpro") = nNumpro
        dtr("mi_alfpro") = strSerie
      End If
    Next
    If bPrimo Then
      For Each dtr As DataRow In dicTab("PRINOT").Rows
        dtr("pn_numpro") = nNumpro
        dtr("pn_alfpro") = strSerie
      Next
    End If
    Return True
  End Function

  ''' <summary>Moves the print status (tabregb) of the VAT registers used by the registration back to just before it, when they are printed up to it or later.</summary>
  Public Overridable Function AnnullaTabregb(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer) As Boolean
    Dim dtData As Date = NTSCDate(strDatreg)
    Execute("UPDATE tabregb b SET tb_dtulst = @p1, tb_rgulst = @p2 - 1 WHERE b.codditt = @p0 AND b.tb_anno = @p3 AND " & _
            "(b.tb_dtulst > @p1 OR (b.tb_dtulst = @p1 AND b.tb_rgulst >= @p2)) AND EXISTS (SELECT 1 FROM moviva m WHERE m.codditt = b.codditt AND " & _
            "m.mi_datreg = @p1 AND m.mi_numreg = @p2 AND m.mi_tregiva = b.tb_tiporeg AND m.mi_nregiva = b.tb_nreg)", strDitta, dtData, lNumreg, dtData.Year)
    Return True
  End Function

  ''' <summary>Returns the current balance (debit positive) of account lConto in fiscal year nEscomp, plus the previous year nEscompPrec when the company keeps two open years.</summary>
  Public Overridable Function CalcolaSaldoAttuale(ByVal strDitta As String, ByVal lConto As Integer, ByVal nEscomp As Integer, _
                                                  ByVal nEscompPrec As Integer, ByVal bDoppioEsercizio As Boolean) As Decimal
    Return NTSCDec(GetValue("SELECT COALESCE(sum(pn_importo), 0) FROM prinot WHERE codditt = @p0 AND pn_conto = @p1 AND " & _
                            "(pn_escomp = @p2 OR (@p3 AND pn_escomp = @p4))", strDitta, lConto, nEscomp, bDoppioEsercizio, nEscompPrec))
  End Function

  ''' <summary>Loads the template lines (CAUCSET, padded to 200 rows) of causal nCausale, for the company of the open registration, into dsShared.</summary>
  Public Overridable Function CaricaArrayCaucset(ByVal nCausale As Integer, ByVal bRicarica As Boolean, ByRef dsShared As DataSet) As Boolean
    CaricaCaucset(strDittaReg, nCausale, dsShared)
    Return True
  End Function

  ''' <summary>Checks that the document (number, series, year of the document date) is not already registered for account lConto by another registration; False with the message in strMsg when it is.</summary>
  Public Overridable Function ControllaNumdoc(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                              ByVal bControllaNumdoc As Boolean, ByVal lConto As Integer, ByVal lNumdoc As Integer, _
                                              ByVal strAlfdoc As String, ByVal strDatdoc As String, ByVal strAlfpro As String, _
                                              ByVal nNumpro As Integer, ByVal nVerDocIva As Integer, ByRef strMsg As String) As Boolean
    Dim nAnno As Integer = NTSCDate(If(strDatdoc.Trim = "", strDatreg, strDatdoc)).Year
    Dim dtt As DataTable = OpenRecordset("SELECT pn_datreg, pn_numreg FROM prinot WHERE codditt = @p0 AND pn_conto = @p1 AND pn_numdoc = @p2 AND " & _
                                         "pn_alfdoc = @p3 AND extract(year FROM COALESCE(pn_datdoc, pn_datreg)) = @p4 AND " & _
                                         "NOT (pn_datreg = @p5 AND pn_numreg = @p6) ORDER BY pn_datreg, pn_numreg LIMIT 1", _
                                         strDitta, lConto, lNumdoc, If(strAlfdoc = "", " ", strAlfdoc), nAnno, NTSCDate(strDatreg), lNumreg)
    strMsg = ""
    If dtt.Rows.Count = 0 Then Return True
    strMsg = oApp.Tr(Me, 0, "Il documento numero |" & lNumdoc.ToString & "/" & strAlfdoc.Trim & "| del conto |" & lConto.ToString & "| è già stato registrato " & _
             "con la registrazione del |" & NTSCDate(dtt.Rows(0)("pn_datreg")).ToShortDateString & "| numero |" & dtt.Rows(0)("pn_numreg").ToString & "|")
    Return False
  End Function

  ''' <summary>Fills dttOut with the document-number series (numbering kind "A") of the year of strData: tb_numserie, tb_numprog, tb_numval (VAT register).</summary>
  Public Overridable Function ControllaSeriedoc(ByVal strDitta As String, ByVal strData As String, ByRef dttOut As DataTable) As Boolean
    OpenRecordsetIn(If(dttOut, New DataTable), "SELECT tb_numserie, tb_numprog, tb_numval FROM tabnuma WHERE codditt = @p0 AND tb_numtipo = 'A' AND " & _
                    "tb_numanno = @p1 ORDER BY tb_numserie", strDitta, NTSCDate(strData).Year)
    Return True
  End Function

  ''' <summary>Finds the customer/supplier account (an_tipo strTipoConto) with the given VAT number or tax code; returns the lowest one (0 if none) and the number of matches in nNumconti.</summary>
  Public Overridable Function GetContoFromPiCf(ByVal strDitta As String, ByVal strTipoConto As String, ByVal strPariva As String, _
                                               ByVal strCodfis As String, ByRef nNumconti As Integer) As Integer
    Dim dtt As DataTable = OpenRecordset("SELECT count(*) AS n, COALESCE(min(an_conto), 0) AS conto FROM anagra WHERE codditt = @p0 AND an_tipo = @p1 AND " & _
                                         "((@p2 <> '' AND an_pariva = @p2) OR (@p3 <> '' AND upper(an_codfis) = upper(@p3)))", _
                                         strDitta, strTipoConto, strPariva.Trim, strCodfis.Trim)
    nNumconti = NTSCInt(dtt.Rows(0)("n"))
    Return NTSCInt(dtt.Rows(0)("conto"))
  End Function

  ''' <summary>Fills dsOut (table "PRINOT") with the first line of each registration matching the filter: strTipo "N" normal, "S" integrative, otherwise both; causal, account of any line and date range when given; at most nMaxRow, latest first.</summary>
  Public Overridable Function GetDataGriFilt(ByVal strDitta As String, ByVal strTipo As String, ByVal nCausale As Integer, _
                                             ByVal lConto As Integer, ByVal strDatIni As String, ByVal strDatFin As String, _
                                             ByVal nMaxRow As Integer, ByRef dsOut As DataSet) As Boolean
    If dsOut Is Nothing Then dsOut = New DataSet
    If Not dsOut.Tables.Contains("PRINOT") Then dsOut.Tables.Add("PRINOT")
    OpenRecordsetIn(dsOut.Tables("PRINOT"), "SELECT p.pn_datreg, p.pn_numreg, p.pn_integr, p.pn_causale, p.pn_descauc, p.pn_descr, p.pn_conto, " & _
                    "COALESCE(a.an_descr1, '')::varchar AS xx_conto, p.pn_importo, p.pn_numdoc, p.pn_alfdoc, p.pn_datdoc FROM prinot p " & _
                    "LEFT JOIN anagra a ON a.codditt = p.codditt AND a.an_conto = p.pn_conto WHERE p.codditt = @p0 AND " & _
                    "p.pn_riga = (SELECT min(r.pn_riga) FROM prinot r WHERE r.codditt = p.codditt AND r.pn_datreg = p.pn_datreg AND r.pn_numreg = p.pn_numreg) AND " & _
                    "(@p1 NOT IN ('N', 'S') OR p.pn_integr = @p1) AND (@p2 = 0 OR p.pn_causale = @p2) AND (@p3 = 0 OR EXISTS (SELECT 1 FROM prinot c " & _
                    "WHERE c.codditt = p.codditt AND c.pn_datreg = p.pn_datreg AND c.pn_numreg = p.pn_numreg AND c.pn_conto = @p3)) AND " & _
                    "(@p4 = '' OR p.pn_datreg >= @p5) AND (@p6 = '' OR p.pn_datreg <= @p7) ORDER BY p.pn_datreg DESC, p.pn_numreg DESC LIMIT @p8", _
                    strDitta, strTipo, nCausale, lConto, strDatIni.Trim, NTSCDate(strDatIni), strDatFin.Trim, NTSCDate(strDatFin), nMaxRow)
    Return True
  End Function

  ''' <summary>Returns the last registration date used in fiscal year nEscomp (01/01/1900 when none).</summary>
  Public Overridable Function GetLastDatReg(ByVal strDitta As String, ByVal nEscomp As Integer) As Date
    Return NTSCDate(GetValue("SELECT max(pn_datreg) FROM prinot WHERE codditt = @p0 AND pn_escomp = @p1", strDitta, nEscomp))
  End Function

  ''' <summary>Returns the number of journal records (PRINOT) in the database.</summary>
  Public Overridable Function GetPrinotNRecord() As Integer
    Return NTSCInt(GetValue("SELECT count(*) FROM prinot"))
  End Function

  ''' <summary>Returns in strDtLiquidef the date of the last VAT settlement already paid by F24.</summary>
  Public Overridable Function GetUltimaLiquiInF24(ByVal strDitta As String, ByRef strDtLiquidef As String) As Boolean
    Dim oData As Object = GetValue("SELECT tb_dtulliqf24 FROM tabanaz WHERE codditt = @p0", strDitta)
    strDtLiquidef = NTSCDate(oData).ToShortDateString
    Return Not TypeOf oData Is DBNull
  End Function

  ''' <summary>Tells whether the registration is already printed on the stamped VAT registers: one of its VAT rows' registers (tabregb, year of the date) is printed up to a later date, or up to the same date and a number not lower.</summary>
  Public Overridable Function IsRegivaSuBollati(ByVal strDitta As String, ByVal dttDitta As DataTable, ByVal strDatreg As String, _
                                                ByVal lNumreg As Integer) As Boolean
    Dim dtData As Date = NTSCDate(strDatreg)
    Return NTSCInt(GetValue("SELECT count(*) FROM moviva m JOIN tabregb b ON b.codditt = m.codditt AND b.tb_tiporeg = m.mi_tregiva AND " & _
                            "b.tb_nreg = m.mi_nregiva AND b.tb_anno = @p3 WHERE m.codditt = @p0 AND m.mi_datreg = @p1 AND m.mi_numreg = @p2 AND " & _
                            "(b.tb_dtulst > @p1 OR (b.tb_dtulst = @p1 AND b.tb_rgulst >= @p2))", strDitta, dtData, lNumreg, dtData.Year)) > 0
  End Function

  ''' <summary>Takes and returns the next registration number for the company (numbering kind "PN", series " ", year of strDatreg).</summary>
  Public Overridable Function LegAggRegcDitt(ByVal strDitta As String, ByVal strDatreg As String) As Integer
    Return NTSCInt(GetValue("INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numanno, tb_numprog) VALUES (@p0, 'PN', ' ', @p1, 1) " & _
                            "ON CONFLICT (codditt, tb_numtipo, tb_numserie, tb_numanno) DO UPDATE SET tb_numprog = tabnuma.tb_numprog + 1 " & _
                            "RETURNING tb_numprog", strDitta, NTSCDate(strDatreg).Year))
  End Function

  ''' <summary>Reads a numbering counter (kind "A" document, "P" protocol, "Q" partita, "RT", "MU" …) for series and year and returns the next number; when the counter is not set up, 1 if bIncrementa, else 0.</summary>
  Public Overridable Function LegNuma(ByVal strDitta As String, ByVal strTipoNum As String, ByVal strSerie As String, _
                                      ByVal nAnno As Integer, ByVal bIncrementa As Boolean) As Integer
    Dim oProg As Object = GetValue("SELECT tb_numprog FROM tabnuma WHERE codditt = @p0 AND tb_numtipo = @p1 AND tb_numserie = @p2 AND tb_numanno = @p3", _
                                   strDitta, strTipoNum, strSerie, nAnno)
    If TypeOf oProg Is DBNull Then Return If(bIncrementa, 1, 0)
    Return NTSCInt(oProg) + 1
  End Function

  ''' <summary>Records lNumero as used on a numbering counter (kind, series, year), creating the counter when missing; the counter keeps its highest number. Returns lNumero.</summary>
  Public Overridable Function AggNuma(ByVal strDitta As String, ByVal strTipoNum As String, ByVal strSerie As String, _
                                      ByVal nAnno As Integer, ByVal lNumero As Integer, ByVal bFlag1 As Boolean, _
                                      ByVal bFlag2 As Boolean, ByVal strParam As String, ByVal oParam As Object) As Integer
    Execute("INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numanno, tb_numprog) VALUES (@p0, @p1, @p2, @p3, @p4) " & _
            "ON CONFLICT (codditt, tb_numtipo, tb_numserie, tb_numanno) DO UPDATE SET tb_numprog = GREATEST(tabnuma.tb_numprog, @p4)", _
            strDitta, strTipoNum, strSerie, nAnno, lNumero)
    Return lNumero
  End Function




  ''' <summary>Returns the counter account last used with this causal and customer/supplier: the first line after row 1 of the latest such registration (0 if none).</summary>
  Public Overridable Function RegIvaGetLastContropUsata(ByVal strDitta As String, ByVal lContoCF As Integer, ByVal nCausale As Integer) As Integer
    Return NTSCInt(GetValue("SELECT c.pn_conto FROM prinot p JOIN prinot c ON c.codditt = p.codditt AND c.pn_datreg = p.pn_datreg AND " & _
                            "c.pn_numreg = p.pn_numreg AND c.pn_riga > 1 AND c.pn_conto <> 0 WHERE p.codditt = @p0 AND p.pn_riga = 1 AND p.pn_conto = @p1 AND " & _
                            "p.pn_causale = @p2 ORDER BY p.pn_datreg DESC, p.pn_numreg DESC, c.pn_riga LIMIT 1", strDitta, lContoCF, nCausale))
  End Function


  ''' <summary>Returns the account linked to counter code lContr (0 if none).</summary>
  Public Overridable Function TrovaContoDaCodcontr(ByVal strDitta As String, ByVal lContr As Integer) As Integer
    If lContr = 0 Then Return 0
    Return NTSCInt(GetValue("SELECT tb_conto FROM tabcontr WHERE codditt = @p0 AND tb_codcontr = @p1", strDitta, lContr))
  End Function

  ''' <summary>Resolves an account from a counter code and/or an account code; returns the account (0 if unresolved).</summary>
  Public Overridable Function TrovaContoDaContrEConto(ByVal strDitta As String, ByVal lContr As Integer, ByVal lConto As Integer) As Integer
    If lConto <> 0 AndAlso ValCodiceDb(lConto.ToString, strDitta, "ANAGRA", "N") Then Return lConto
    Return TrovaContoDaCodcontr(strDitta, lContr)
  End Function

  ''' <summary>Finds the registration holding a VAT protocol (register type and number, year, series, number); returns True and its date and number in strDatregOut/lNumregOut.</summary>
  Public Overridable Function TrovaNumregFromNumprot(ByVal strDitta As String, ByVal strTregiva As String, ByVal nRegiva As Integer, _
                                                     ByVal nAnnoIva As Integer, ByVal strAlfprot As String, ByVal lNumprot As Integer, _
                                                     ByRef strDatregOut As String, ByRef lNumregOut As Integer) As Boolean
    Dim dtt As DataTable = OpenRecordset("SELECT mi_datreg, mi_numreg FROM moviva WHERE codditt = @p0 AND mi_tregiva = @p1 AND mi_nregiva = @p2 AND " & _
                                         "extract(year FROM mi_datreg) = @p3 AND mi_alfpro = @p4 AND mi_numpro = @p5 ORDER BY mi_datreg, mi_numreg LIMIT 1", _
                                         strDitta, strTregiva, nRegiva, nAnnoIva, If(strAlfprot = "", " ", strAlfprot), lNumprot)
    If dtt.Rows.Count = 0 Then Return False
    strDatregOut = NTSCDate(dtt.Rows(0)("mi_datreg")).ToShortDateString
    lNumregOut = NTSCInt(dtt.Rows(0)("mi_numreg"))
    Return True
  End Function

  ''' <summary>Validates a general-ledger account: it must exist, be of type strTipoConto (when not blank) and of ledger nMastro (when strPropobb is "M"); False with the error in strMsg, or True with, in strMsg, a question when its currency differs from nValuta.</summary>
  Public Overridable Function ValContoCG(ByVal strDitta As String, ByVal strConto As String, ByVal nMastro As Integer, _
                                         ByVal strPropobb As String, ByVal strTipoConto As String, ByVal nValuta As Integer, _
                                         ByRef strMsg As String) As Boolean
    Dim dtt As New DataTable
    strMsg = ""
    If Not ValCodiceDb(strConto, strDitta, "ANAGRA", "N", "", dtt) Then
      strMsg = oApp.Tr(Me, 0, "Conto |" & strConto & "| inesistente")
      Return False
    End If
    With dtt.Rows(0)
      If strTipoConto.Trim <> "" AndAlso .Item("an_tipo").ToString <> strTipoConto Then
        strMsg = oApp.Tr(Me, 0, "Il conto |" & strConto & "| non è del tipo richiesto dalla causale (|" & strTipoConto & "|)")
        Return False
      End If
      If strPropobb = "M" AndAlso nMastro <> 0 AndAlso NTSCInt(.Item("an_mastro")) <> nMastro Then
        strMsg = oApp.Tr(Me, 0, "Il conto |" & strConto & "| non appartiene al mastro |" & nMastro.ToString & "| richiesto dalla causale")
        Return False
      End If
      If NTSCInt(.Item("an_valuta")) <> 0 AndAlso NTSCInt(.Item("an_valuta")) <> nValuta Then
        strMsg = oApp.Tr(Me, 0, "Il conto |" & strConto & "| ha codice valuta |" & .Item("an_valuta").ToString & "| diverso da quello della registrazione: confermi ugualmente?")
      End If
    End With
    Return True
  End Function

  ''' <summary>Returns the type of the ledger group (mastro) of account lConto: "K" costs, "R" revenues, "A"/"Q" assets/liabilities, "O" memorandum …; "" when it has none. Note the account comes before the company.</summary>
  Public Overridable Function RitornaTipoConto(ByVal lConto As Integer, ByVal strDitta As String) As String
    Return NTSCStr(GetValue("SELECT m.tb_tipomast FROM anagra a JOIN tabmast m ON m.codditt = a.codditt AND m.tb_codmast = a.an_mastro " & _
                            "WHERE a.codditt = @p0 AND a.an_conto = @p1", strDitta, lConto))
  End Function

#End Region

End Class
