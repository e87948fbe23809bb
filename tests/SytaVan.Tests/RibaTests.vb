''' <summary>Settlement of the instalments of a Ri.Ba. bank list (closing of the customers' c/RB account).</summary>
<Collection("db")>
Public Class RibaTests
  Private ReadOnly fx As DbFixture

  Public Sub New(ByVal fixture As DbFixture)
    fx = fixture
  End Sub

  ''' <summary>
  ''' Opens a new collection of a Ri.Ba. list (causal 262) on 05/03/2026 and runs SelezScadFase1 from
  ''' an empty line as the screen does, the host answering VISSELRIB: with strFiltro.
  ''' </summary>
  Private Shared Function DaDistinta(ByVal h As Host, ByVal strFiltro As String, ByRef lNumreg As Integer, ByRef dtrCurr As DataRow, _
                                     ByRef dsTmp As DataSet) As DataSet
    Dim ds As DataSet = Nothing
    lNumreg = 0
    Assert.True(h.oPrin.Apri("05/03/2026", lNumreg, False, 0, 0, "A", ds, False, 2026), h.Messaggi())
    Assert.True(h.oPrin.edCausale_Validated(262, ""), h.Messaggi())
    ' The empty PRINOT row is the line the user starts from. SelezScadFase1 receives it as
    ' dtrCurr, and the caller later passes the same row to SelezScadFase2, which writes the c/RB
    ' line into it.
    dtrCurr = ds.Tables("PRINOT").NewRow
    ds.Tables("PRINOT").Rows.Add(dtrCurr)
    ' The answer is installed before SelezScadFase1 runs, so the host's VISSELRIB: prompt gets the
    ' caller's filter string instead of waiting for a user.
    h.dicRisposte("VISSELRIB:") = Function(e) strFiltro
    ' SelezScadFase1 fills this fresh DataSet with the matching instalments in table SCADEN. The
    ' caller marks rows there and hands the same DataSet to SelezScadFase2.
    dsTmp = New DataSet
    Dim lAbbAtt, lAbbPas, nRigaAbbuono As Integer
    Dim strTipoCF As String = "", strErr As String = ""
    Assert.True(h.oPrin.SelezScadFase1(dtrCurr, False, False, False, False, lAbbAtt, lAbbPas, nRigaAbbuono, dsTmp, strTipoCF, strErr, False, True), _
                strErr & h.Messaggi())
    Return ds
  End Function

  <Fact>
  Public Sub IncassoDaDistintaRibaChiudeCrbColClienteSalvaERiapre()
    Dim h As New Host(fx)
    Dim lNumreg As Integer, dtrCurr As DataRow = Nothing, dsTmp As DataSet = Nothing
    Dim ds As DataSet = DaDistinta(h, "sc_conto = 3102§sc_anndist = 2026§sc_numdist = 1", lNumreg, dtrCurr, dsTmp)
    ' The filter for list 2026/1 on account 3102 yields two instalments, and no SCADEN_TMP table
    ' is left behind in the selection.
    Assert.Equal(2, dsTmp.Tables("SCADEN").Rows.Count)
    Assert.False(dsTmp.Tables.Contains("SCADEN_TMP"))
    ' The zoom ticks both instalments of the list.
    For Each dtr As DataRow In dsTmp.Tables("SCADEN").Rows
      ' Setting the settled flag, the collection date and this registration's number on a row is
      ' how the zoom marks it as ticked for SelezScadFase2.
      dtr("sc_flsaldato") = "S" : dtr("sc_dtsaldato") = CDate("05/03/2026") : dtr("sc_rgsaldato") = lNumreg
    Next
    Dim strTipoCF As String = "", strErr As String = ""
    Assert.True(h.oPrin.SelezScadFase2(dtrCurr, False, 0, 0, -1, dsTmp, strTipoCF, strErr, 0, 0, False, False, 0, 0D, False, True), strErr & h.Messaggi())
    ' Phase 2 turns the starting line into the c/RB debit for the whole list. It also adds one
    ' customer credit on 3101 per instalment, so 2 × 610 = 1220 balances the debit.
    Assert.Equal(3102, CInt(dtrCurr("pn_conto")))
    Assert.Equal(1220D, CDec(dtrCurr("pn_dare")))
    Dim aCli() As DataRow = ds.Tables("PRINOT").Select("pn_conto = 3101")
    Assert.Equal(2, aCli.Length)
    Assert.All(aCli, Sub(r) Assert.Equal(610D, CDec(r("pn_avere"))))
    ' TestPresalva refuses only because of the licence message. Salva is then called directly, as
    ' the host does after that refusal.
    Assert.False(h.oPrin.TestPresalva("N"))
    Assert.Contains("chiave di attivazione", h.lstEventi.Last.strMessage)
    Assert.True(h.oPrin.Salva("N"), h.Messaggi())
    Assert.True(h.oPrin.Apri("05/03/2026", lNumreg, False, 0, 0, "A", ds, False, 2026), h.Messaggi())
    ' The reopened registration keeps three lines: the c/RB debit plus the two customer credits.
    Assert.Equal(3, ds.Tables("PRINOT").Rows.Count)
    ' Both the c/RB instalments and the customer's are settled by the collection.
    For Each a As Object() In {New Object() {"05/02/2026", 262}, New Object() {"25/01/2026", 261}}
      Dim dttDb As New DataTable
      ' Registration 262 of 05/02 holds the c/RB instalments and 261 of 25/01 holds the
      ' customer's. Each must now have two rows settled by the new collection.
      Assert.True(h.oPrin.oCldPrin.GetScadenOpen("PROVA", CStr(a(0)), CInt(a(1)), "N", dttDb))
      Assert.Equal(2, dttDb.Select("sc_flsaldato = 'S' AND sc_rgsaldato = " & lNumreg).Length)
    Next
  End Sub

  <Fact>
  Public Sub VoceDiDistintaConImportoDiversoEAvvisataEScartata()
    Dim h As New Host(fx)
    ' List 2026/2 holds partita 27's second instalment for 650, but the emission made it 700.
    Dim oCld As CLDCGPRIN = h.oPrin.oCldPrin
    For nRata As Integer = 1 To 2
      ' Rata n gets sc_importo -(100 + 300n) and sc_importoda 100 + 300n, so rata 1 is 400 and
      ' rata 2 is 700. The effdist rows record 400 and 650, so only rata 2 disagrees with the
      ' list.
      oCld.Execute("INSERT INTO scaden (codditt, sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_numrata, sc_datreg, sc_numreg, sc_darave, " & _
                   "sc_importo, sc_importoda, sc_controp, sc_fldis, sc_anndist, sc_numdist) VALUES ('PROVA', 3102, 2026, ' ', 27, @p0, " & _
                   "'2026-02-05', 262, 'A', @p1, @p2, 3101, 'S', 2026, 2)", nRata, -100D - 300D * nRata, 100D + 300D * nRata)
      oCld.Execute("INSERT INTO effdist VALUES ('PROVA', 2026, 2, 3101, 2026, ' ', 27, @p0, @p1)", nRata, If(nRata = 1, 400D, 650D))
    Next
    Dim lNumreg As Integer, dtrCurr As DataRow = Nothing, dsTmp As DataSet = Nothing
    DaDistinta(h, "sc_conto = 3102§sc_numdist = 2", lNumreg, dtrCurr, dsTmp)
    ' Only rata 1 survives the selection. Rata 2 is dropped, and the warning names its key and the
    ' list's amount of 650.
    Assert.Equal(1, dsTmp.Tables("SCADEN").Rows.Count)
    Assert.Equal(1, CInt(dsTmp.Tables("SCADEN").Rows(0)("sc_numrata")))
    Assert.Contains("IMPORTO DIVERSO", h.Messaggi())
    Assert.Contains("3101 / 2026 / ' ' / 27 / 2 / 650", h.Messaggi())
  End Sub

End Class
