''' <summary>Withholding taxes and professionals.</summary>
<Collection("db")>
Public Class RitenuteTests
  Private ReadOnly fx As DbFixture

  Public Sub New(ByVal fixture As DbFixture)
    fx = fixture
  End Sub

  ''' <summary>A window's table as the host builds it: the columns of strTabella plus the helper columns.</summary>
  Private Shared Function TabellaFinestra(ByVal h As Host, ByVal strTabella As String, ByVal ParamArray aHelper() As String) As DataTable
    ' The WHERE false query returns no rows, so only the table's column schema is read from the
    ' database.
    Dim dtt As DataTable = h.oPrin.oCldPrin.OpenRecordset("SELECT * FROM " & strTabella & " WHERE false")
    For Each strCol As String In aHelper
      ' Helper columns whose names hold codes or descriptions are typed String; all other helper
      ' columns are Decimal.
      dtt.Columns.Add(strCol, If(strCol.StartsWith("xx_codrtac") OrElse strCol = "xx_codtpco" OrElse strCol = "xx_7cdtri", GetType(String), GetType(Decimal)))
    Next
    dtt.TableName = strTabella
    Dim ds As New DataSet
    ds.Tables.Add(dtt)
    ' The single blank row is created only after SetTableDefaultValueFromDB runs, so any column
    ' defaults it sets are already in that row.
    h.oPrin.oCldPrin.SetTableDefaultValueFromDB(strTabella, ds)
    dtt.Rows.Add(dtt.NewRow())
    Return dtt
  End Function

  ''' <summary>Opens registration lNumreg (0 = new) of strDatreg with causal nCausale (0 = none); the DataSet.</summary>
  Private Shared Function Apri(ByVal h As Host, ByVal strDatreg As String, ByRef lNumreg As Integer, Optional ByVal nCausale As Integer = 0, _
                               Optional ByVal lModuliEx As Integer = 0) As DataSet
    Dim ds As DataSet = Nothing
    Dim nEscomp As Integer = 2026
    h.oPrin.nCodpagAcconti = 0
    ' When lNumreg is 0, Apri opens a new registration and returns its number through lNumreg. The
    ' DataSet comes back through ds, and the validated causal's data lands in the same DataSet.
    Assert.True(h.oPrin.Apri(strDatreg, lNumreg, False, 0, lModuliEx, "A", ds, False, nEscomp), h.Messaggi())
    If nCausale <> 0 Then Assert.True(h.oPrin.edCausale_Validated(nCausale, ""), h.Messaggi())
    Return ds
  End Function

  ''' <summary>A journal line as the grid writes it: a new row filled from the causal's next line, then account and amount.</summary>
  Private Shared Function Riga(ByVal h As Host, ByVal lConto As Integer, ByVal dDare As Decimal, ByVal dAvere As Decimal) As DataRow
    Dim dtt As DataTable = h.oPrin.dsShared.Tables("PRINOT")
    Dim dtr As DataRow = dtt.NewRow
    ' The row is added to the table before CompilaRigaDaCaucset fills it from the causal's next
    ' line.
    dtt.Rows.Add(dtr)
    h.oPrin.CompilaRigaDaCaucset(False, dtr)
    dtr("pn_conto") = lConto
    ' A zero amount is never written, so that column keeps whatever CompilaRigaDaCaucset put
    ' there.
    If dDare <> 0 Then dtr("pn_dare") = dDare
    If dAvere <> 0 Then dtr("pn_avere") = dAvere
    Return dtr
  End Function

  ''' <summary>Saves the open registration behind the licence check: TestPresalva refuses it for the licence only, then this area's checks pass.</summary>
  Private Shared Sub Salva(ByVal h As Host, ByVal strState As String)
    ' The event count is taken first, so that only the events raised by this TestPresalva call are
    ' counted. Exactly one of them may have an empty type: the licence refusal.
    Dim n As Integer = h.lstEventi.Count
    Assert.False(h.oPrin.TestPresalva(strState))
    Assert.Contains("chiave di attivazione", h.Messaggi())
    Assert.Equal(1, h.lstEventi.Skip(n).Count(Function(e) e.strTipo = ""))
    ' The checks of this area come after the licence's for a new registration.
    Assert.True(h.oPrin.TestPreSalvaProfess(strState) And h.oPrin.TestPreSalvaRitenute(strState), h.Messaggi())
    Assert.True(h.oPrin.Salva(strState), h.Messaggi())
  End Sub

  ''' <summary>A fee note of 1000 from the payee supplier, its withholding window confirmed; the saved note's rt_progr.</summary>
  Private Shared Function RegistraNotula(ByVal h As Host, ByVal strDatreg As String, ByRef lNumreg As Integer) As Integer
    lNumreg = 0
    Apri(h, strDatreg, lNumreg, 300)
    Dim dtrF As DataRow = Riga(h, 14001, 0, 1000D)
    ' The window callback loads the RITENUT table for a new note and validates the row. It answers
    ' with the withholding the window computed: 20% of 1000, so 200.
    h.dicRisposte("VISRITFAT:") = Function(e)
                                    Dim dtt As DataTable = h.oPrin.dsShared.Tables("RITENUT")
                                    Assert.True(h.oPrin.SetDataTableRITENUT("PROVA", True, dtt))
                                    Assert.True(h.oPrin.frmPeftTestPreUnload(dtt.Rows(0)), h.Messaggi())
                                    Return dtt.Rows(0)("rt_ritenut").ToString & "|0|0"
                                  End Function
    ' pn_tipmovr is read from the supplier line that Riga just filled from causal 300.
    h.oPrin.RitenuteFatture(CInt(dtrF("pn_tipmovr")), 14001, "Avv. Mario Rossi", 1000D, "A", dtrF)
    Riga(h, 4001, 1000D, 0)
    Salva(h, "N")
    ' The note's rt_progr becomes known only after saving. Payments and invoices later use it to
    ' find the note.
    Return CInt(h.oPrin.dsShared.Tables("RITENUT").Rows(0)("rt_progr"))
  End Function

  <Fact>
  Public Sub NotulaDelPercipienteRegistraLaRitenuta()
    Dim h As New Host(fx)
    Dim lNumreg As Integer
    Dim lProgr As Integer = RegistraNotula(h, "10/03/2026", lNumreg)
    Assert.Equal(200D, h.oPrin.dTotRitenuta770)
    ' A reopen with the same lNumreg loads the saved note, so the figures below are the stored
    ' ones.
    Dim ds As DataSet = Apri(h, "10/03/2026", lNumreg)
    Dim dtr As DataRow = ds.Tables("RITENUT").Rows(0)
    Assert.Equal(lProgr, CInt(dtr("rt_progr")))
    Assert.Equal(1, CInt(dtr("rt_conto")))
    Assert.Equal(1000D, CDec(dtr("rt_7totfat")))
    Assert.Equal(1000D, CDec(dtr("rt_compens")))
    Assert.Equal(200D, CDec(dtr("rt_ritenut")))
    ' Net to the payee: 1000 fee − 200 withheld = 800.
    Assert.Equal(800D, CDec(dtr("rt_totdoc")))
    Assert.Equal("1040", CStr(dtr("rt_7cdtri")))
    ' The note's withholding goes with its line 1, not with the cost line.
    h.oPrin.grvContrCancellaRigheCollegate(2)
    Assert.Equal(1, ds.Tables("RITENUT").Rows.Count)
    h.oPrin.grvContrCancellaRigheCollegate(1)
    Assert.Empty(ds.Tables("RITENUT").Rows)
  End Sub

  <Fact>
  Public Sub PagamentoDellaNotulaScriveLaQuotaEBloccaLaCancellazione()
    Dim h As New Host(fx)
    Dim lNotula As Integer
    Dim lProgr As Integer = RegistraNotula(h, "11/03/2026", lNotula)
    Dim lNumreg As Integer = 0
    ' Causal 301 makes the supplier line a payment; the assertion on pn_tipmovr below checks type
    ' 2.
    Apri(h, "25/03/2026", lNumreg, 301)
    Dim dtrF As DataRow = Riga(h, 14001, 800D, 0)
    Assert.Equal(2, CInt(dtrF("pn_tipmovr")))
    Dim dResiduo As Decimal
    ' The selection callback reads the note's open residual from SALDI, then answers with the
    ' note's registration date, number, line and rt_progr, which links the payment to it.
    h.dicRisposte("VISSERITF:") = Function(e)
                                    Dim dtr As DataRow = h.oPrin.dsShared.Tables("SALDI").Select("rt_progr = " & lProgr)(0)
                                    dResiduo = CDec(dtr("rx_residuo"))
                                    Return CDate(dtr("rx_datreg")).ToShortDateString & "|" & dtr("rx_numreg").ToString & "|" & dtr("rx_rigareg").ToString & "|" & lProgr
                                  End Function
    ' The payment window: a later payment date moves the due date to the 16th of the month after.
    h.dicRisposte("VISRITPAG:") = Function(e)
                                    Dim dtt As DataTable = h.oPrin.dsShared.Tables("PAGCOMP")
                                    Assert.True(h.oPrin.SetDataTableRITENUT("PROVA", False, dtt))
                                    dtt.Rows(0)("rtp_datpag") = CDate("02/04/2026")
                                    Assert.True(h.oPrin.frmPeftTestPreUnload(dtt.Rows(0)))
                                    Return "200|15|0"
                                  End Function
    h.oPrin.RitenutePag(14001, "Avv. Mario Rossi", 2, 1, 800D, "D", False, dtrF, False, False)
    ' Nothing has been paid yet, so the residual is the note's whole net of 800.
    Assert.Equal(800D, dResiduo)
    Assert.Equal(200D, h.oPrin.dTotRitenuta770)
    ' The Enasarco total answered by the payment window is the one the causal's line takes (CLECGPRIN.CompilaRigaDaCaucset.vb).
    Assert.Equal(15D, h.oPrin.dTotEnasarco)
    Riga(h, 4003, 0, 800D)
    Salva(h, "N")

    ' Reopening the payment shows the stored PAGCOMP row. Its 800 paid covers the whole 1000 fee
    ' and the 200 withheld, as instalment 1.
    Dim ds As DataSet = Apri(h, "25/03/2026", lNumreg)
    Dim dtrP As DataRow = ds.Tables("PAGCOMP").Rows(0)
    Assert.Equal(lProgr, CInt(dtrP("rtp_progr")))
    Assert.Equal(1, CInt(dtrP("rtp_numrata")))
    Assert.Equal(800D, CDec(dtrP("rtp_imppag")))
    Assert.Equal(1000D, CDec(dtrP("rtp_compens")))
    Assert.Equal(200D, CDec(dtrP("rtp_impritenut")))
    Assert.Equal(CDate("16/05/2026"), CDate(dtrP("rtp_datscad")))
    Assert.Contains("importo 800,00", h.oPrin.RitenuteGetMgsboxPagamentiAssociati(lProgr))

    ' The note, paid by another registration, can be neither changed nor deleted.
    Apri(h, "11/03/2026", lNotula)
    Assert.False(h.oPrin.TestPreSalvaRitenute("M"))
    Assert.Contains("già stato parzialmente incassato/saldato", h.Messaggi())
    Assert.False(h.oPrin.TestPreSalvaRitenute("D"))
    Assert.Contains("la fattura è stata parzialmente o totalmente pagata", h.Messaggi())
  End Sub

  ''' <summary>A payment registration of dImporto on the payee's note lProgr, linked in the selection window; its number.</summary>
  Private Shared Function PagaNotula(ByVal h As Host, ByVal strDatreg As String, ByVal dImporto As Decimal, ByVal lProgr As Integer, _
                                     ByRef dResiduo As Decimal) As Integer
    Dim lNumreg As Integer = 0
    Apri(h, strDatreg, lNumreg, 301)
    Dim dtrF As DataRow = Riga(h, 14001, dImporto, 0)
    ' A lambda cannot use the ByRef parameter dResiduo, so the callback writes a local that is
    ' copied out after RitenutePag.
    Dim dRes As Decimal
    h.dicRisposte("VISSERITF:") = Function(e)
                                    Dim dtr As DataRow = h.oPrin.dsShared.Tables("SALDI").Select("rt_progr = " & lProgr)(0)
                                    dRes = CDec(dtr("rx_residuo"))
                                    Return CDate(dtr("rx_datreg")).ToShortDateString & "|" & dtr("rx_numreg").ToString & "|1|" & lProgr
                                  End Function
    ' The payment window is answered without being filled or validated.
    h.dicRisposte("VISRITPAG:") = Function(e) "0|0|0"
    h.oPrin.RitenutePag(14001, "Avv. Mario Rossi", 2, 1, dImporto, "D", False, dtrF, False, False)
    dResiduo = dRes
    Riga(h, 4003, 0, dImporto)
    Salva(h, "N")
    Return lNumreg
  End Function

  <Fact>
  Public Sub PagamentiParzialiProseguonoLeRateSulResiduo()
    Dim h As New Host(fx)
    Dim lNotula, lProgr As Integer
    lProgr = RegistraNotula(h, "12/03/2026", lNotula)
    Dim dResiduo As Decimal
    PagaNotula(h, "26/03/2026", 300D, lProgr, dResiduo)
    ' The first payment sees the full 800 residual. It pays 300, so the second payment sees 800 −
    ' 300 = 500.
    Assert.Equal(800D, dResiduo)
    Dim lNumreg As Integer = PagaNotula(h, "27/03/2026", 500D, lProgr, dResiduo)
    Assert.Equal(500D, dResiduo)
    Dim dtrP As DataRow = Apri(h, "27/03/2026", lNumreg).Tables("PAGCOMP").Rows(0)
    Assert.Equal(2, CInt(dtrP("rtp_numrata")))
    ' A net payment of 500 against a note paid 800 net for 1000 gross counts as 500 / 800 × 1000 =
    ' 625 of fee. Its withholding is 20% of 625 = 125, recorded as instalment 2.
    Assert.Equal(625D, CDec(dtrP("rtp_compens")))
    Assert.Equal(125D, CDec(dtrP("rtp_impritenut")))
    ' Paid in full, the note is offered no more.
    h.dicRisposte("VISSERITF:") = Function(e) ""
    lNumreg = 0
    Apri(h, "28/03/2026", lNumreg, 301)
    ' 300 + 500 paid the full 800, so opening the selection again lists no SALDI row for this
    ' note.
    h.oPrin.RitenutePag(14001, "Avv. Mario Rossi", 2, 1, 100D, "D", False, Riga(h, 14001, 100D, 0), False, False)
    Assert.Empty(h.oPrin.dsShared.Tables("SALDI").Select("rt_progr = " & lProgr))
  End Sub

  <Fact>
  Public Sub SenzaRitenutaOPagamentoAbbinatoIlSalvataggioERifiutato()
    Dim h As New Host(fx)
    Dim lNumreg As Integer = 0
    ' Causal 300 expects a withholding window. With none filled, TestPreSalvaRitenute refuses the
    ' save.
    Apri(h, "13/03/2026", lNumreg, 300)
    Riga(h, 14001, 0, 500D)
    Riga(h, 4001, 500D, 0)
    Assert.False(h.oPrin.TestPreSalvaRitenute("N"))
    Assert.Contains("non è stata compilata la sezione relativa alla ritenuta", h.Messaggi())

    lNumreg = 0
    ' Causal 301 expects a linked payment. A supplier line saved without calling RitenutePag is
    ' refused.
    Apri(h, "13/03/2026", lNumreg, 301)
    Dim dtrF As DataRow = Riga(h, 14001, 300D, 0)
    Riga(h, 4003, 0, 300D)
    Assert.False(h.oPrin.TestPreSalvaRitenute("N"))
    Assert.Contains("non ha saldato nessuna fattura mentre la causale lo prevede", h.Messaggi())
    ' No note picked: the payment is kept unlinked and still refused.
    h.dicRisposte("VISSERITF:") = Function(e) ""
    h.oPrin.RitenutePag(14001, "Avv. Mario Rossi", 2, 1, 300D, "D", False, dtrF, False, False)
    Assert.Contains("la causale prevede la selezione di una ritenuta", h.Messaggi())
    ' An empty selection answer still leaves a PAGCOMP row, marked unlinked by rtp_numrata = -1,
    ' and that row is refused too.
    Assert.Equal(-1, CInt(h.oPrin.dsShared.Tables("PAGCOMP").Rows(0)("rtp_numrata")))
    Assert.False(h.oPrin.TestPreSalvaRitenute("N"))
    Assert.Contains("non ha saldato nessuna fattura/nota di accredito", h.Messaggi())
  End Sub

  <Fact>
  Public Sub FornitoreSenzaPercipienteChiedeDiCrearlo()
    Dim h As New Host(fx)
    Dim lNumreg As Integer = 0
    Apri(h, "14/03/2026", lNumreg, 300)
    Dim dtrF As DataRow = Riga(h, 14002, 0, 500D)
    ' Supplier 14002 has no payee, so RitenuteFatture asks whether to create one. NO leaves no
    ' withholding row.
    h.strRisposta = "NO"
    h.oPrin.RitenuteFatture(1, 14002, "Geom. Carlo Neri", 500D, "A", dtrF)
    Assert.Empty(h.oPrin.dsShared.Tables("RITENUT").Rows)
    ' The host's payee form creates it, and the loop finds it.
    h.strRisposta = "YES"
    ' The host's payee form is simulated by inserting payee 2 for account 14002 straight into the
    ' database. The loop then finds it on its next lookup.
    h.dicRisposte("VISPEANPE:") = Function(e)
                                    fx.Esegui("INSERT INTO percip (codditt, pe_codper, pe_conto, pe_7perimp, pe_7perrit) VALUES ('PROVA', 2, 14002, 100, 20)")
                                    Return ""
                                  End Function
    h.dicRisposte("VISRITFAT:") = Function(e) "100|0|0"
    Try
      h.oPrin.RitenuteFatture(1, 14002, "Geom. Carlo Neri", 500D, "A", dtrF)
      Dim dtr As DataRow = h.oPrin.dsShared.Tables("RITENUT").Rows(0)
      Assert.Equal(2, CInt(dtr("rt_conto")))
      Assert.Equal(100D, CDec(dtr("rt_ritenut")))
      ' The payee form is opened with the supplier's account as its message.
      Assert.Equal("14002", h.lstEventi.First(Function(e) e.strTipo = "VISPEANPE:").strMessage)
    Finally
      ' The database is shared by the whole collection, so the payee is removed again.
      ' FinestraRitenutaRifiuta… and FinestraRitenutaCalcola… rely on 14002 having none.
      fx.Esegui("DELETE FROM percip WHERE codditt = 'PROVA' AND pe_codper = 2")
    End Try
  End Sub

  <Fact>
  Public Sub FatturaIvaRilevaLaNotulaRegistrataEControllaIlTotale()
    Dim h As New Host(fx)
    Dim lNotula As Integer
    Dim lProgr As Integer = RegistraNotula(h, "05/03/2026", lNotula)
    Dim lNumreg As Integer = 0
    Dim ds As DataSet = Apri(h, "30/03/2026", lNumreg, 302)
    ' Causal 302 is a VAT invoice of 1000 taxable plus 220 VAT at code 60, totalling 1220. The
    ' header's account, document date and total are validated in the order the screen uses.
    Assert.True(h.oPrin.edConto_Validated("14001", "", ""), h.Messaggi())
    Assert.True(h.oPrin.edDatdoc_Validated("30/03/2026", True), h.Messaggi())
    Assert.True(h.oPrin.edTotdoc_Validated(1220D), h.Messaggi())
    Dim dtrIva As DataRow = ds.Tables("MOVIVA").NewRow
    ds.Tables("MOVIVA").Rows.Add(dtrIva)
    dtrIva("mi_codiva") = 60
    dtrIva("mi_imponib") = 1000D
    h.oPrin.CalcolaTotGriIVA(ds)
    Dim dtrC As DataRow = Riga(h, 4001, 1000D, 0)
    Dim dResiduo As Decimal
    ' Answering with empty date and line, then the note's registration and rt_progr, picks the
    ' note registered earlier. The callback records the note's residual of 800.
    h.dicRisposte("VISSELRIT:") = Function(e)
                                    dResiduo = CDec(h.oPrin.dsShared.Tables("SALDI").Select("rt_progr = " & lProgr)(0)("rx_residuo"))
                                    Return "||" & lNotula & "|" & lProgr
                                  End Function
    h.dicRisposte("VISRITFAT:") = Function(e) "200|0|0"
    h.oPrin.RitenuteFatture(1, 14001, "Avv. Mario Rossi", 1220D, "A", dtrC)
    Assert.Equal(800D, dResiduo)
    Dim dtr As DataRow = ds.Tables("RITENUT").Rows(0)
    ' The invoice takes over the note's own rt_progr rather than a new one. Its date becomes the
    ' invoice's, and rt_ricfatt is S.
    Assert.Equal(lProgr, CInt(dtr("rt_progr")))
    Assert.Equal(CDate("30/03/2026"), CDate(dtr("rt_datreg")))
    Assert.Equal("S", CStr(dtr("rt_ricfatt")))
    Assert.Equal(1220D, CDec(dtr("rt_7totfat")))
    ' The VAT comes from the invoice: 1220 − 1000 = 220.
    Assert.Equal(220D, CDec(dtr("rt_iva")))
    Assert.Equal("A - Prestazioni di lavoro autonomo", CStr(dtr("xx_codtpco")))
    Assert.True(h.oPrin.TestPreSalvaRitenute("N"), h.Messaggi())
    ' The total changed after the window was filled.
    Assert.True(h.oPrin.edTotdoc_Validated(1300D), h.Messaggi())
    ' The window's figures were taken at a total of 1220, so a total of 1300 no longer matches
    ' them and the save is refused.
    Assert.False(h.oPrin.TestPreSalvaRitenute("N"))
    Assert.Contains("sono stati modificati dopo aver compilato la finestra", h.Messaggi())
    ' Saved, the note moves to the invoice.
    Assert.True(h.oPrin.edTotdoc_Validated(1220D), h.Messaggi())
    Salva(h, "N")
    ' The stored note now carries the invoice's date, confirming the move.
    Assert.Equal(CDate("30/03/2026"), CDate(h.oPrin.oCldPrin.GetValue("SELECT rt_datreg FROM ritenut WHERE codditt = 'PROVA' AND rt_progr = @p0", lProgr)))
  End Sub

  <Fact>
  Public Sub FinestraRitenutaCalcolaLaRitenutaEChiedeCausaleETributo()
    Dim h As New Host(fx)
    ' Account 14001 has payee 1, while 14002 has none and yields 0.
    Assert.Equal(1, h.oPrin.GetCodPercipiente("PROVA", 14001, False))
    Assert.Equal(0, h.oPrin.GetCodPercipiente("PROVA", 14002, False))

    Dim dtt As DataTable = TabellaFinestra(h, "ritenut", "xx_codtpco", "xx_7cdtri", "xx_nettoimp")
    ' Each assignment below is handled by the window's column logic as it happens. Fee share 100%
    ' and withholding 20% of 1000 give compens 1000, withholding 200 and net 800.
    Assert.True(h.oPrin.SetDataTableRITENUT("PROVA", True, dtt))
    Dim dtr As DataRow = dtt.Rows(0)
    dtr("rt_7annoc") = 2026
    dtr("rt_7totfat") = 1000D
    dtr("rt_percomp") = 100D
    dtr("rt_perrite") = 20D
    Assert.Equal(1000D, CDec(dtr("rt_compens")))
    Assert.Equal(200D, CDec(dtr("rt_ritenut")))
    Assert.Equal(800D, CDec(dtr("rt_totdoc")))

    ' Without causal and tribute the window cannot be left.
    Assert.False(h.oPrin.frmPeftTestPreUnload(dtr))
    Assert.Contains("La causale è un campo obbligatorio", h.Messaggi())
    dtr("rt_codtpco") = 1
    ' Setting causal 1 fills in tribute 1040 and the descriptions of both causal and tribute.
    Assert.Equal("1040", CStr(dtr("rt_7cdtri")))
    Assert.Equal("A - Prestazioni di lavoro autonomo", CStr(dtr("xx_codtpco")))
    Assert.Equal("Ritenute su redditi di lavoro autonomo", CStr(dtr("xx_7cdtri")))
    Assert.True(h.oPrin.frmPeftTestPreUnload(dtr))
    ' A successful unload leaves the row Unchanged, so its edits are committed.
    Assert.Equal(DataRowState.Unchanged, dtr.RowState)
  End Sub

  <Fact>
  Public Sub FinestraRitenutaRifiutaCausaleDiAltroAnnoETributoIgnoto()
    Dim h As New Host(fx)
    Dim dtt As DataTable = TabellaFinestra(h, "ritenut", "xx_codtpco", "xx_7cdtri", "xx_nettoimp")
    h.oPrin.SetDataTableRITENUT("PROVA", True, dtt)
    Dim dtr As DataRow = dtt.Rows(0)
    dtr("rt_7annoc") = 2024
    dtr("rt_codtpco") = 1
    ' Causal 1 does not exist for 2024, so it is rejected and reset to 0. The unknown tribute 9999
    ' is likewise cleared to an empty string.
    Assert.Contains("Causale compenso 1 inesistente per l'anno indicato (2024)", h.Messaggi())
    Assert.Equal(0, CInt(dtr("rt_codtpco")))
    dtr("rt_7cdtri") = "9999"
    Assert.Contains("Codice tributo 9999 inesistente", h.Messaggi())
    Assert.Equal("", CStr(dtr("rt_7cdtri")))
    Assert.False(h.oPrin.frmPeftTestPreUnload(dtr))
    ' A negative fee asks; NO leaves it at zero.
    dtr("rt_7totfat") = 1000D
    h.strRisposta = "NO"
    ' VAT of 1200 on a total of 1000 would make the fee negative. The NO answer keeps compens at
    ' zero instead.
    dtr("rt_iva") = 1200D
    Assert.Contains("il compenso è negativo", h.lstEventi.Last(Function(e) e.strTipo = "MSG_NOYES").strMessage)
    Assert.Equal(0D, CDec(dtr("rt_compens")))
  End Sub

  ''' <summary>A fee invoice of 1000 + VAT 220 to the studio's customer, its invoice window confirmed; the registration number.</summary>
  Private Shared Function RegistraParcella(ByVal h As Host, ByVal strDatreg As String) As Integer
    Dim lNumreg As Integer = 0
    ' This company's fee invoice always opens with lModuliEx 8192, as do the other registrations
    ' in these tests. Causal 310 with account 14501 invoices 1000 + 220 VAT.
    Dim ds As DataSet = Apri(h, strDatreg, lNumreg, 310, 8192)
    Assert.True(h.oPrin.edConto_Validated("14501", "", ""), h.Messaggi())
    Assert.True(h.oPrin.edDatdoc_Validated(strDatreg, True), h.Messaggi())
    Assert.True(h.oPrin.edTotdoc_Validated(1220D), h.Messaggi())
    Dim dtrIva As DataRow = ds.Tables("MOVIVA").NewRow
    ds.Tables("MOVIVA").Rows.Add(dtrIva)
    dtrIva("mi_codiva") = 60
    dtrIva("mi_imponib") = 1000D
    h.oPrin.CalcolaTotGriIVA(ds)
    Riga(h, 4505, 0, 1000D)
    ' The invoice window loads PRFATT for an issued document, validates it as type "1", and
    ' answers with the withholding it computed.
    h.dicRisposte("VISPROFFT:") = Function(e)
                                    Dim dtt As DataTable = h.oPrin.dsShared.Tables("PRFATT")
                                    Assert.True(h.oPrin.SetDataTablePROFESS("STUDIO", True, dtt))
                                    Assert.True(h.oPrin.frmPrftTestPreUnload(True, "1", dtt.Rows(0)), h.Messaggi())
                                    Return dtt.Rows(0)("rx_ritenut").ToString
                                  End Function
    h.oPrin.ProfessFatture(dtrIva)
    Salva(h, "N")
    Return lNumreg
  End Function

  <Fact>
  Public Sub ParcellaEIncassoConBancaEFatturaScelta()
    Dim h As New Host(fx, "STUDIO")
    Dim lFattura As Integer = RegistraParcella(h, "12/03/2026")
    ' The professional withholding total is kept negative: −200 for this invoice.
    Assert.Equal(-200D, h.oPrin.dTotRitenutaProf)
    Dim ds As DataSet = Apri(h, "12/03/2026", lFattura, 0, 8192)
    Dim dtrF As DataRow = ds.Tables("PRFATT").Rows(0)
    Assert.Equal("1", CStr(dtrF("rx_tipork")))
    Assert.Equal(1, CInt(dtrF("rx_codrtac")))
    Assert.Equal(1220D, CDec(dtrF("rx_totdoc")))
    Assert.Equal(1000D, CDec(dtrF("rx_compens")))
    Assert.Equal(200D, CDec(dtrF("rx_ritenut")))
    ' Net collectable: 1220 total − 200 withheld = 1020.
    Assert.Equal(1020D, CDec(dtrF("rx_netto")))

    ' The collection of the net: the invoice is picked among the open ones, the bank is the line before.
    Dim lNumreg As Integer = 0
    Apri(h, "20/03/2026", lNumreg, 311, 8192)
    ' The bank line is written before the customer line, so the collection picks up 4503 as its
    ' cash/bank account.
    Riga(h, 4503, 1020D, 0)
    Dim dtrC As DataRow = Riga(h, 14501, 0, 1020D)
    Dim dResiduo As Decimal
    ' The callback finds the invoice's SALDI row by registration number and records its residual.
    ' It answers with the invoice's date, number and line.
    h.dicRisposte("VISSELPRO:") = Function(e)
                                    Dim dtr As DataRow = h.oPrin.dsShared.Tables("SALDI").Select("rx_numreg = " & lFattura)(0)
                                    dResiduo = CDec(dtr("rx_residuo"))
                                    Return CDate(dtr("rx_datreg")).ToShortDateString & "|" & lFattura & "|" & dtr("rx_rigareg").ToString
                                  End Function
    h.dicRisposte("VISPROFPG:") = Function(e)
                                    Dim dtt As DataTable = h.oPrin.dsShared.Tables("PRINCPAG")
                                    Assert.True(h.oPrin.SetDataTablePROFESS("STUDIO", False, dtt))
                                    Assert.True(h.oPrin.frmPrftTestPreUnload(True, "1", dtt.Rows(0)), h.Messaggi())
                                    Return ""
                                  End Function
    ' The customer line's pn_movcron and pn_riga identify the line that the collection row is tied
    ' to.
    h.oPrin.ProfessIncpag(14501, "Verdi S.p.A.", CStr(dtrC("pn_movcron")), CInt(dtrC("pn_riga")), 1020D, "A", False, dtrC)
    Assert.Equal(1020D, dResiduo)
    Dim dtrP As DataRow = h.oPrin.dsShared.Tables("PRINCPAG").Rows(0)
    Assert.Equal(4503, CInt(dtrP("rxp_concasban")))
    Assert.Equal(1020D, CDec(dtrP("rxp_impcasban")))
    Assert.Equal(1220D, CDec(dtrP("rxp_impdoc")))
    Assert.Equal(200D, CDec(dtrP("rxp_ritenut")))
    ' The collection links back to the invoice and records the bank amount 1020, the document's
    ' 1220 and its 200 withholding.
    Assert.Equal(lFattura, CInt(dtrP("rxp_numregr")))
    Salva(h, "N")

    ' The invoice, collected by another registration, can be neither changed nor deleted.
    Apri(h, "12/03/2026", lFattura, 0, 8192)
    Assert.Contains("importo 1.020,00", h.oPrin.ProfessGetMgsboxIncassiAssociati(1))
    ' Once collected, the invoice refuses both modification and deletion, each with its own
    ' message.
    Assert.False(h.oPrin.TestPreSalvaProfess("M"))
    Assert.Contains("già stato parzialmente incassato/saldato", h.Messaggi())
    Assert.False(h.oPrin.TestPreSalvaProfess("D"))
    Assert.Contains("la fattura è stata parzialmente o totalmente incassata/pagata", h.Messaggi())
  End Sub

  <Fact>
  Public Sub IncassoSenzaFatturaOConCassaDiversaERifiutato()
    Dim h As New Host(fx, "STUDIO")
    Dim lFattura As Integer = RegistraParcella(h, "13/03/2026")
    Dim lNumreg As Integer = 0
    Apri(h, "21/03/2026", lNumreg, 311, 8192)
    Dim dtrB As DataRow = Riga(h, 4503, 500D, 0)
    Dim dtrC As DataRow = Riga(h, 14501, 0, 500D)
    ' No invoice picked: no collection row, and the causal wants one.
    h.dicRisposte("VISSELPRO:") = Function(e) ""
    ' An empty answer leaves no collection row, and the save is refused because the causal
    ' requires one.
    h.oPrin.ProfessIncpag(14501, "Verdi S.p.A.", "1", 2, 500D, "A", False, dtrC)
    Assert.Contains("la causale prevede la selezione di una fattura da saldare", h.Messaggi())
    Assert.False(h.oPrin.TestPreSalvaProfess("N"))
    Assert.Contains("non ha saldato nessuna fattura mentre la causale lo prevede", h.Messaggi())
    ' An answer without the invoice's number leaves a row that blocks the save.
    h.dicRisposte("VISSELPRO:") = Function(e) "13/03/2026|0|0"
    h.oPrin.ProfessIncpag(14501, "Verdi S.p.A.", "1", 2, 500D, "A", False, dtrC)
    ' An answer carrying invoice number 0 leaves a row with rxp_rigaregr -1, which still blocks
    ' the save.
    Assert.Equal(-1, CInt(h.oPrin.dsShared.Tables("PRINCPAG").Rows(0)("rxp_rigaregr")))
    Assert.False(h.oPrin.TestPreSalvaProfess("N"))
    Assert.Contains("non ha saldato nessuna fattura/nota di accredito", h.Messaggi())
    ' Linked, but the bank line no longer matches the amount collected.
    h.dicRisposte("VISSELPRO:") = Function(e) "13/03/2026|" & lFattura & "|1"
    h.oPrin.ProfessIncpag(14501, "Verdi S.p.A.", "1", 2, 500D, "A", False, dtrC)
    Assert.Equal(500D, CDec(h.oPrin.dsShared.Tables("PRINCPAG").Rows(0)("rxp_impcasban")))
    ' The link records 500 from the bank line. Lowering that line to 400 afterwards makes the
    ' cash/bank totals disagree.
    dtrB("pn_dare") = 400D
    Assert.False(h.oPrin.TestPreSalvaProfess("N"))
    Assert.Contains("Il totale cassa/banca indicato in prima nota è diverso", h.Messaggi())
    ' The collection window: an unknown cash/bank account is cleared and then required; c/o third parties within the amount.
    Dim dtt As DataTable = h.oPrin.dsShared.Tables("PRINCPAG")
    h.oPrin.SetDataTablePROFESS("STUDIO", False, dtt)
    Dim dtrP As DataRow = dtt.Rows(0)
    ' An unknown account is cleared, so the window cannot be left until a valid one such as 4504
    ' is set.
    dtrP("rxp_concasban") = 9999
    Assert.Contains("Conto cassa/banca '9999' inesistente", h.Messaggi())
    Assert.False(h.oPrin.frmPrftTestPreUnload(True, "1", dtrP))
    dtrP("rxp_concasban") = 4504
    Assert.Equal("Cassa", CStr(dtrP("rxp_desconcb")))
    dtrP("rxp_impcterzi") = 600D
    ' The test requires only that 600 of third-party amounts end up equal to xx_imponrit.
    Assert.Equal(CDec(dtrP("xx_imponrit")), CDec(dtrP("rxp_impcterzi")))
    Assert.True(h.oPrin.frmPrftTestPreUnload(True, "1", dtrP))
  End Sub

  <Fact>
  Public Sub DittaProfessionistaLeggeIContiSospesi()
    Dim h As New Host(fx, "STUDIO")
    Assert.True(h.oPrin.bProfessionista)
    Assert.False(h.oPrin.bRitenute)
    ' Suspended revenue through its counter-account code, suspended costs by account.
    Assert.Equal(4501, h.oPrin.lContoRicSosp)
    Assert.Equal(4502, h.oPrin.lContoCostSosp)
    ' A revenue line on an account turned to suspended ones takes the suspended revenue account; a
    ' line whose group is neither cost nor revenue is told so.
    Apri(h, "10/03/2026", 0, 311, 8192)
    ' The flag is set in the shared database and reset in Finally, so later tests see account 4503
    ' unchanged.
    fx.Esegui("UPDATE anagra SET an_sosppr = 'S' WHERE codditt = 'STUDIO' AND an_conto = 4503")
    Try
      ' With the flag set, a line on 4503 gets no default account and the message reports its
      ' group type.
      Assert.Equal(0, CInt(Riga(h, 4503, 100D, 0)("pn_contodef")))
      Assert.Contains("di tipo 'Attività'", h.Messaggi())
      Apri(h, "10/03/2026", 0, 310, 8192)
      Riga(h, 14501, 100D, 0)
      ' On a revenue line under causal 310, account 4505 takes the suspended revenue account 4501.
      Assert.Equal(4501, CInt(Riga(h, 4505, 0, 100D)("pn_contodef")))
    Finally
      fx.Esegui("UPDATE anagra SET an_sosppr = 'N' WHERE codditt = 'STUDIO' AND an_conto = 4503")
    End Try

    ' Clearing the suspended-cost account makes reading the company's data fail. The value is
    ' restored in Finally for the rest of the collection.
    fx.Esegui("UPDATE tabpecg SET tb_concossosp = 0 WHERE codditt = 'STUDIO'")
    Try
      Dim h2 As New Host(fx)
      ' A Host built without a company code is pointed at this company before LeggiDatiDitta is
      ' called directly.
      h2.oPrin.strDittaCorrente = "STUDIO"
      Assert.False(h2.oPrin.LeggiDatiDitta("STUDIO", Nothing))
      Assert.Contains("costi/ricavi sospesi", h2.Messaggi())
    Finally
      fx.Esegui("UPDATE tabpecg SET tb_concossosp = 4502 WHERE codditt = 'STUDIO'")
    End Try
  End Sub

  <Fact>
  Public Sub FinestraParcellaCalcolaRitenutaENetto()
    Dim h As New Host(fx, "STUDIO")
    Dim dtt As DataTable = TabellaFinestra(h, "prfatt", "xx_codrtac", "xx_imponrit")
    Dim dtr As DataRow = dtt.Rows(0)
    ' The total is written before SetDataTablePROFESS, and the later assignments are each
    ' recalculated as they happen. 1220 − 220 VAT = 1000 fee; 20% of that is a 200 withholding, so
    ' the net is 1220 − 200 = 1020.
    dtr("rx_totdoc") = 1220D
    Assert.True(h.oPrin.SetDataTablePROFESS("STUDIO", True, dtt))
    dtr("rx_codrtac") = 1
    Assert.Equal("Soggetto a ritenuta 20%", CStr(dtr("xx_codrtac")))
    dtr("rx_iva") = 220D
    Assert.Equal(1000D, CDec(dtr("rx_compens")))
    Assert.Equal(1000D, CDec(dtr("xx_imponrit")))
    Assert.Equal(200D, CDec(dtr("rx_ritenut")))
    Assert.Equal(1020D, CDec(dtr("rx_netto")))
    Assert.True(h.oPrin.frmPrftTestPreUnload(True, "1", dtr))

    ' A withholding above the total is put back to the computed one.
    dtr("rx_ritenut") = 5000D
    Assert.Contains("non può essere superiore al Totale documento", h.Messaggi())
    Assert.Equal(200D, CDec(dtr("rx_ritenut")))
    ' An issued invoice needs its subjection type; a received one with a withholding asks.
    dtr("rx_codrtac") = 0
    ' Subjection type 0 clears the withholding to 0, leaving the net equal to the whole 1220.
    Assert.Equal({0D, 1220D}, {CDec(dtr("rx_ritenut")), CDec(dtr("rx_netto"))})
    Assert.False(h.oPrin.frmPrftTestPreUnload(True, "1", dtr))
    dtr("rx_ritenut") = 100D
    h.strRisposta = "NO"
    ' A type "3" document with a withholding of 100 asks for confirmation, and the NO answer keeps
    ' the window open.
    Assert.False(h.oPrin.frmPrftTestPreUnload(True, "3", dtr))
  End Sub
End Class
