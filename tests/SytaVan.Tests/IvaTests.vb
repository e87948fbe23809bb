''' <summary>VAT rows, registers and protocols, deferred VAT, intent declarations.</summary>
<Collection("db")>
Public Class IvaTests
  Private ReadOnly fx As DbFixture

  Public Sub New(ByVal fixture As DbFixture)
    fx = fixture
  End Sub

  ''' <summary>A new registration of 20/01/2026 with causal nCausale, account lConto and document total dTotdoc, as the screen fills its header.</summary>
  Private Shared Function NuovaFattura(ByVal h As Host, ByVal nCausale As Integer, ByVal lConto As Integer, ByVal dTotdoc As Decimal) As DataSet
    Dim ds As DataSet = Nothing
    Dim lNumreg As Integer = 0
    Dim nEscomp As Integer = 2026
    Dim strDes As String = ""
    h.oPrin.nCodpagAcconti = 0
    Assert.True(h.oPrin.Apri("20/01/2026", lNumreg, False, 0, 0, "A", ds, False, nEscomp), h.Messaggi())
    Assert.True(h.oPrin.edCausale_Validated(nCausale, strDes), h.Messaggi())
    Assert.True(h.oPrin.edConto_Validated(lConto.ToString, strDes, "", 0, 0), h.Messaggi())
    Assert.True(h.oPrin.edDatdoc_Validated("20/01/2026", True), h.Messaggi())
    Assert.True(h.oPrin.edTotdoc_Validated(dTotdoc), h.Messaggi())
    Assert.True(h.oPrin.edNumdoc_Validated(15, True), h.Messaggi())
    If h.oPrin.bRegistrazIva Then
      Dim strDesatti As String = ""
      Assert.True(h.oPrin.edRegiva1_Validated(h.oPrin.nRegiva1, 2026, strDesatti, False, False), h.Messaggi())
      Assert.True(h.oPrin.edNumpro1_Validated(h.oPrin.RitornaNumPro(h.oPrin.strTregiva1, h.oPrin.strAlfpro1, h.oPrin.nRegiva1, 1), 0), h.Messaggi())
    End If
    Return ds
  End Function

  ''' <summary>A new VAT row, its cells written as the grid does (code first, then the taxable amount when given).</summary>
  Private Shared Function RigaIva(ByVal ds As DataSet, ByVal nCodiva As Integer, Optional ByVal dImponib As Decimal = -1) As DataRow
    Dim dtr As DataRow = ds.Tables("MOVIVA").NewRow
    ds.Tables("MOVIVA").Rows.Add(dtr)
    dtr("mi_codiva") = nCodiva
    If dImponib >= 0 Then dtr("mi_imponib") = dImponib
    Return dtr
  End Function

  <Fact>
  Public Sub RigheIvaCalcolanoImpostaScorporoETotali()
    Dim h As New Host(fx)
    Dim ds As DataSet = NuovaFattura(h, 101, 12001, 1220D)
    ' The first row proposes the rest of the document total, split out at the code's rate.
    Dim dtr As DataRow = RigaIva(ds, 22)
    Assert.Equal(1, CInt(dtr("mi_riga")))
    Assert.Equal(2100, CInt(dtr("mi_conto")))
    Assert.Equal("A", CStr(dtr("mi_darave")))
    Assert.Equal(22D, CDec(dtr("mi_aliqiva")))
    Assert.Equal(1000D, CDec(dtr("mi_imponib")))
    Assert.Equal(220D, CDec(dtr("mi_importo")))
    ' A taxable amount typed by the user gets its VAT.
    dtr("mi_imponib") = 300D
    Assert.Equal(66D, CDec(dtr("mi_importo")))
    ' A second row with the non-deductible code.
    Dim dtr2 As DataRow = RigaIva(ds, 40, 700D)
    Assert.Equal(2, CInt(dtr2("mi_riga")))
    Assert.Equal(40D, CDec(dtr2("mi_indetr")))
    Assert.Equal(154D, CDec(dtr2("mi_importo")))
    h.oPrin.CalcolaTotGriIVA(ds)
    Assert.Equal(1000D, h.oPrin.dTotImponib)
    Assert.Equal(220D, h.oPrin.dTotIva)
    ' An unknown code and an account that is not the causal's VAT account are refused.
    dtr2("mi_codiva") = 49
    Assert.Contains("Codice IVA non corretto", h.Messaggi())
    Assert.Equal(40, CInt(dtr2("mi_codiva")))
    dtr2("mi_conto") = 2200
    Assert.Equal(2100, CInt(dtr2("mi_conto")))
    Assert.True(h.oPrin.TestPreSalvaRigaIva(), h.Messaggi())
  End Sub

  <Fact>
  Public Sub FatturaClienteSalvataERiapertaConRigheIvaEProtocollo()
    Dim h As New Host(fx)
    Dim ds As DataSet = NuovaFattura(h, 101, 12001, 1220D)
    RigaIva(ds, 22)
    AggiungiRiga(ds, 2200, 0, 1000D)
    ' A protocol number that is not the register's next one is given back with its event.
    Dim nProt As Integer = h.oPrin.nNumpro1
    Assert.True(h.oPrin.edNumpro1_Validated(nProt + 5, 0))
    Assert.False(h.oPrin.TestPresalva("N"))
    Assert.Contains(h.lstEventi, Function(e) e.strTipo = "NUMPRO1_N:" & nProt)
    Assert.Equal(nProt, h.oPrin.nNumpro1)
    Assert.False(h.oPrin.TestPresalva("N"))
    Assert.Contains("chiave di attivazione", h.lstEventi.Last.strMessage)
    Assert.True(h.oPrin.Salva("N"), h.Messaggi())
    Dim lNumreg As Integer = h.oPrin.lNumeroReg
    ds = Nothing
    Assert.True(h.oPrin.Apri("20/01/2026", lNumreg, False, 0, 0, "A", ds, False, 2026), h.Messaggi())
    Assert.Equal(1, ds.Tables("MOVIVA").Rows.Count)
    With ds.Tables("MOVIVA").Rows(0)
      Assert.Equal(1000D, CDec(.Item("mi_imponib")))
      Assert.Equal(220D, CDec(.Item("mi_importo")))
      Assert.Equal(12001, CInt(.Item("mi_contocf")))
      Assert.Equal(nProt, CInt(.Item("mi_numpro")))
    End With
    Assert.Equal(1220D, CDec(ds.Tables("PRINOT").Rows(0)("pn_dare")))
    Assert.Equal(nProt, h.oPrin.nNumpro1)
    ' Reopened as saved, the VAT grid is unchanged until a cell is.
    Assert.False(h.oPrin.CastellettoIvaCambiato())
    ds.Tables("MOVIVA").Rows(0)("mi_imponib") = 900D
    Assert.True(h.oPrin.CastellettoIvaCambiato())
  End Sub

  <Fact>
  Public Sub DichiarazioneDIntentoEPlafondSuperato()
    Dim h As New Host(fx)
    Dim dsDic As DataSet = Nothing
    Assert.True(h.oPrin.GetDichint(dsDic, 12002, "20/01/2026"))
    Assert.Equal(5000D, CDec(dsDic.Tables("DICHINT").Rows(0)("di_impmaxplaf")))
    Assert.True(h.oPrin.GetDichint(dsDic, 12002, "20/01/2027"))
    Assert.Equal(0, dsDic.Tables("DICHINT").Rows.Count)
    Assert.False(h.oPrin.IsSoggettoconDichiarazioni(12001))
    Dim lProgr As Integer = -1
    Assert.False(h.oPrin.GetIntrac("20/01/2026", 77, lProgr))
    fx.Esegui("INSERT INTO intrac (codditt, ic_progr, ic_datreg, ic_numreg) VALUES ('PROVA', 5, '2026-01-20', 77)")
    Assert.True(h.oPrin.GetIntrac("20/01/2026", 77, lProgr))
    Assert.Equal(5, lProgr)
    fx.Esegui("DELETE FROM intrac WHERE ic_progr = 5")
    h.oPrin.bModDII = True
    Dim ds As DataSet = NuovaFattura(h, 101, 12002, 6000D)
    Assert.Equal(6000D, CDec(RigaIva(ds, 8)("mi_imponib")))
    AggiungiRiga(ds, 2200, 0, 6000D)
    h.oPrin.nAnnDic = 2026 : h.oPrin.lNumDic = 1
    Assert.True(h.oPrin.Salva("N"), h.Messaggi())
    ' Reopened (the checks run behind the licence's), its taxable amount counts on the ceiling of
    ' 5000 and goes over it.
    Dim lNumreg As Integer = h.oPrin.lNumeroReg
    ds = Nothing
    Assert.True(h.oPrin.Apri("20/01/2026", lNumreg, False, 0, 0, "A", ds, False, 2026), h.Messaggi())
    Assert.Equal(1, h.oPrin.lNumDic)
    ' Reopened, the header shows the document's total, which the host validates.
    h.oPrin.edTotdoc_Validated(6000D)
    h.dicRisposte("MSG_YESNO") = Function(e) If(e.strMessage.Contains("Dichiarazione"), "NO", "YES")
    h.strRisposta = "NO"
    Assert.False(h.oPrin.TestPresalva("M"))
    Assert.Contains("SFORAMENTO", h.lstEventi.Last.strMessage)
    Assert.Contains("Plafond utilizzato:     6000", h.lstEventi.Last.strMessage)
    ' A declaration with no ceiling has none to go over.
    fx.Esegui("UPDATE dichint SET di_impmaxplaf = 0 WHERE di_conto = 12002")
    Try
      Assert.True(h.oPrin.TestPresalva("M"), h.Messaggi())
    Finally
      fx.Esegui("UPDATE dichint SET di_impmaxplaf = 5000 WHERE di_conto = 12002")
    End Try
    ' A declaration that does not exist is refused; with none attached the user is asked.
    h.oPrin.lNumDic = 2
    Assert.False(h.oPrin.TestPresalva("M"))
    Assert.Contains("Dichiarazione di intento inesistente", h.lstEventi.Last.strMessage)
    h.oPrin.nAnnDic = 0 : h.oPrin.lNumDic = 0
    Assert.False(h.oPrin.TestPresalva("M"))
    Assert.Contains("non ha agganciata una Dichiarazione di intento", h.lstEventi.Last.strMessage)
    ' Warehouse documents count too when the company links them: an invoice (A) does, a
    ' document of type Z does not.
    fx.Esegui("UPDATE anaditac SET ac_collmgdi = 'S' WHERE codditt = 'PROVA'; " &
              "INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_conto, tm_totdoc, tm_dianno, tm_dinumero) VALUES " &
              "('PROVA', 'A', 2026, ' ', 1, 12002, 1000, 2026, 1), ('PROVA', 'Z', 2026, ' ', 2, 12002, 3000, 2026, 1)")
    Try
      h.oPrin.nAnnDic = 2026 : h.oPrin.lNumDic = 1
      Assert.False(h.oPrin.TestPresalva("M"))
      Assert.Equal("da MG:                  1000,00", h.lstEventi.Last.strMessage.Split(vbCrLf).First(Function(l) l.StartsWith("da MG")))
    Finally
      fx.Esegui("UPDATE anaditac SET ac_collmgdi = 'N' WHERE codditt = 'PROVA'; DELETE FROM testmag WHERE tm_conto = 12002")
    End Try
  End Sub

  <Fact>
  Public Sub RegistriIvaEProtocolliControllati()
    Dim h As New Host(fx)
    fx.Esegui("INSERT INTO moviva (codditt, mi_datreg, mi_numreg, mi_riga, mi_tregiva, mi_nregiva, mi_alfpro, mi_numpro) " &
              "VALUES ('PROVA', '2026-03-10', 900, 1, 'A', 1, 'X', 50)")
    Try
      NuovaFattura(h, 102, 12501, 122D)
      Dim strDesatti As String = ""
      Dim bBloccaNumpro, bBloccaNumregiva As Boolean
      ' The only purchase register of a year is locked; a register without activity is cleared.
      Assert.True(h.oPrin.edRegiva1_Validated(1, 2025, strDesatti, bBloccaNumpro, bBloccaNumregiva))
      Assert.True(bBloccaNumregiva)
      Assert.Equal("Commercio all'ingrosso", strDesatti)
      Assert.False(h.oPrin.edRegiva1_Validated(4, 2026, strDesatti, bBloccaNumpro, bBloccaNumregiva))
      h.oPrin.strTregiva1 = "V"
      Assert.True(h.oPrin.edRegiva1_Validated(9, 2026, strDesatti, bBloccaNumpro, bBloccaNumregiva))
      Assert.Contains("non è associato a nessuna attività IVA", h.lstEventi.Last.strMessage)
      Assert.Equal(0, h.oPrin.nRegiva1)
      h.oPrin.strTregiva1 = "A"
      Assert.True(h.oPrin.edRegiva1_Validated(1, 2026, strDesatti, bBloccaNumpro, bBloccaNumregiva))
      ' Series X: protocol 50 is used on 10/03/2026 (a later date), 52 is not the next one.
      Assert.True(h.oPrin.edAlfpro1_Validated("X"))
      h.lstEventi.Clear()
      Assert.True(h.oPrin.edNumpro1_Validated(50, 0))
      Assert.Contains("già stato utilizzato nella registrazione: " & vbCrLf & "Numero 900 in data 10/03/2026", h.Messaggi())
      Assert.Contains("data precedente", h.lstEventi.Last.strMessage)
      h.lstEventi.Clear()
      Assert.True(h.oPrin.edNumpro1_Validated(52, 0))
      Assert.Contains("l'ultimo numero protocollo usato è: 50", h.Messaggi())
    Finally
      fx.Esegui("DELETE FROM moviva WHERE mi_numreg = 900")
    End Try
  End Sub

  <Fact>
  Public Sub ReverseChargeCopiaLeRigheSulSecondoRegistro()
    Dim h As New Host(fx)
    Dim ds As DataSet = NuovaFattura(h, 103, 12501, 1000D)
    Dim strDesatti As String = ""
    Assert.False(h.oPrin.edRegiva2_Validated(0, 2026, strDesatti, False, False))
    Assert.Contains("numero reg. IVA 2 obbligatorio", h.lstEventi.Last.strMessage)
    h.lstEventi.Clear()
    Assert.True(h.oPrin.edRegiva2_Validated(h.oPrin.nRegiva2, 2026, strDesatti, False, False), h.Messaggi())
    Assert.Equal("RC", h.oPrin.strAlfpro2)
    Assert.True(h.oPrin.edAlfpro2_Validated("RC"))
    Assert.Contains(h.lstEventi, Function(e) e.strTipo = "ALFPROT_2:RC")
    Assert.True(h.oPrin.edNumpro2_Validated(h.oPrin.RitornaNumPro(h.oPrin.strTregiva2, h.oPrin.strAlfpro2, h.oPrin.nRegiva2, 2), 0), h.Messaggi())
    Assert.Equal(220D, CDec(RigaIva(ds, 41, 1000D)("mi_importo")))
    AggiungiRiga(ds, 2210, 1000D, 0)
    Assert.False(h.oPrin.TestPresalva("N"))
    Assert.Contains("chiave di attivazione", h.lstEventi.Last.strMessage)
    Assert.True(h.oPrin.Salva("N"), h.Messaggi())
    Dim lNumreg As Integer = h.oPrin.lNumeroReg
    ds = Nothing
    ' Reopened, the grid holds the first register's row and the copy's protocol; saved again, the
    ' copy is made anew.
    Assert.True(h.oPrin.Apri("20/01/2026", lNumreg, False, 0, 0, "A", ds, False, 2026), h.Messaggi())
    Assert.Equal(1, ds.Tables("MOVIVA").Rows.Count)
    Assert.Equal("RC", h.oPrin.strAlfpro2)
    h.oPrin.edTotdoc_Validated(1000D)
    Assert.True(h.oPrin.TestPresalva("M"), h.Messaggi())
    Assert.True(h.oPrin.Salva("M"), h.Messaggi())
    Dim dttCopia As DataTable = h.oPrin.oCldPrin.OpenRecordset("SELECT * FROM moviva WHERE codditt = 'PROVA' AND mi_datreg = @p0 AND " & _
                                                                "mi_numreg = @p1 AND mi_tregiva = 'V'", CDate("20/01/2026"), lNumreg)
    Assert.Equal(1, dttCopia.Rows.Count)
    With dttCopia.Rows(0)
      Assert.Equal(2, CInt(.Item("mi_riga")))
      Assert.Equal(2120, CInt(.Item("mi_conto")))
      Assert.Equal("A", CStr(.Item("mi_darave")))
      Assert.Equal("RC", CStr(.Item("mi_alfpro")))
      Assert.Equal(220D, CDec(.Item("mi_importo")))
    End With
  End Sub

  <Fact>
  Public Sub IvaDifferitaFatturaEIncassoCollegato()
    Dim h As New Host(fx)
    Dim lFattura As Integer = FatturaIvaDifferita(h)
    ' The collection: the customer's line is linked to the invoice picked among its open ones.
    Dim h2 As New Host(fx)
    Dim dsInc As DataSet = Nothing
    Dim lNumreg As Integer = 0
    Dim strDes As String = ""
    h2.oPrin.nCodpagAcconti = 0
    Assert.True(h2.oPrin.Apri("25/01/2026", lNumreg, False, 0, 0, "A", dsInc, False, 2026), h2.Messaggi())
    Assert.True(h2.oPrin.edCausale_Validated(105, strDes), h2.Messaggi())
    Assert.Equal(2, h2.oPrin.nIvaDiff)
    Dim dtr As DataRow = AggiungiRiga(dsInc, 12001, 0, 500D)
    AggiungiRiga(dsInc, 1010, 500D, 0)
    Assert.False(h2.oPrin.TestPreSalvaIvadiff())
    Assert.Contains("non ha saldato nessuna fattura", h2.lstEventi.Last.strMessage)
    Dim dResiduo(0) As Decimal
    ScegliFattura(h2, lFattura, dResiduo)
    h2.oPrin.IncassoIvaDiff(12001, "", CInt(dtr("pn_riga")), 500D, "A", False, dtr)
    Assert.Equal(1220D, dResiduo(0))
    Assert.Equal(lFattura, CInt(dtr("pn_iednumregr")))
    Assert.True(h2.oPrin.TestPreSalvaIvadiff(), h2.Messaggi())
    Assert.True(h2.oPrin.Salva("N"), h2.Messaggi())
    ' What is left to collect shrinks; the invoice, reopened, has its VAT locked.
    h2.oPrin.IncassoIvaDiff(12001, "", CInt(dtr("pn_riga")), 500D, "A", False, dtr)
    Assert.Equal(720D, dResiduo(0))
    Dim ds As DataSet = Nothing
    Assert.True(h.oPrin.Apri("20/01/2026", lFattura, False, 0, 0, "A", ds, False, 2026), h.Messaggi())
    Assert.True(h.oPrin.bBloccaIva)
  End Sub

  <Fact>
  Public Sub AcquistoEsteroCopiaSoloLeRigheReverseChargeConNumeriNuovi()
    Dim h As New Host(fx)
    Dim ds As DataSet = NuovaFattura(h, 106, 12501, 1122D)
    Dim strDesatti As String = ""
    Assert.True(h.oPrin.edRegiva2_Validated(h.oPrin.nRegiva2, 2026, strDesatti, False, False), h.Messaggi())
    Assert.True(h.oPrin.edNumpro2_Validated(h.oPrin.RitornaNumPro(h.oPrin.strTregiva2, h.oPrin.strAlfpro2, h.oPrin.nRegiva2, 2), 0), h.Messaggi())
    h.oPrin.bAutoDoubleIva = False ' as for a registration of a causal of type E reopened
    RigaIva(ds, 41, 1000D)
    RigaIva(ds, 22, 100D)
    AggiungiRiga(ds, 2210, 1100D, 0)
    Assert.False(h.oPrin.TestPresalva("N"))
    Assert.Contains("chiave di attivazione", h.lstEventi.Last.strMessage)
    Assert.True(h.oPrin.Salva("N"), h.Messaggi())
    Dim lNumreg As Integer = h.oPrin.lNumeroReg
    Dim dttIva As DataTable = h.oPrin.oCldPrin.OpenRecordset("SELECT * FROM moviva WHERE codditt = 'PROVA' AND mi_datreg = @p0 AND " & _
                                                               "mi_numreg = @p1 ORDER BY mi_riga", CDate("20/01/2026"), lNumreg)
    Assert.Equal({"1 2110 41", "2 2110 22", "3 2120 41"}, dttIva.Rows.Cast(Of DataRow).Select(Function(r) r("mi_riga").ToString & " " & r("mi_conto").ToString & " " & r("mi_codiva").ToString).ToArray)
    ' The reverse-charge row and its copy both have their journal lines, so the journal balances.
    Assert.Equal({"12501 -1122.00 0", "2210 1100.00 0", "2110 220.00 1", "2110 22.00 2", "2120 -220.00 3"}, Righe(h, lNumreg))
    ' A causal of type E with no second register: the reverse-charge row, out of the totals, has no line.
    fx.Esegui("INSERT INTO tabcauc (codditt, tb_codcauc, tb_descauc, tb_tipmov, tb_tipreg, tb_numregi, tb_contiva, tb_segnoiva) VALUES " & _
              "('PROVA', 112, 'Acquisto estero senza integrazione', 'E', 'A', 1, 2110, 'D') ON CONFLICT DO NOTHING; " & _
              "INSERT INTO caucset (codditt, cs_codcauc, cs_riga, cs_order, cs_tcd, cs_cd, cs_darave) VALUES " & _
              "('PROVA', 112, 1, 1, 'F', 0, 'A'), ('PROVA', 112, 2, 2, 'S', 2210, 'D') ON CONFLICT DO NOTHING")
    Dim h2 As New Host(fx)
    ds = NuovaFattura(h2, 112, 12501, 1122D)
    RigaIva(ds, 41, 1000D)
    RigaIva(ds, 22, 100D)
    AggiungiRiga(ds, 2210, 1100D, 0)
    Assert.False(h2.oPrin.TestPresalva("N"))
    Assert.Contains("chiave di attivazione", h2.lstEventi.Last.strMessage)
    Assert.True(h2.oPrin.Salva("N"), h2.Messaggi())
    Assert.Equal({"12501 -1122.00 0", "2210 1100.00 0", "2110 22.00 2"}, Righe(h2, h2.oPrin.lNumeroReg))
  End Sub

  <Fact>
  Public Sub AcquistoConIvaIndetraibileRigheControllateERimosse()
    Dim h As New Host(fx)
    Dim ds As DataSet = NuovaFattura(h, 102, 12501, 1220D)
    Assert.Equal(10, h.oPrin.GetCodivaCF())
    Dim dsTacq As DataSet = Nothing
    Assert.True(h.oPrin.GetTipacq(dsTacq))
    Assert.Equal(2, dsTacq.Tables("TABTACQ").Rows.Count)
    Dim dtr As DataRow = RigaIva(ds, 40, 1000D)
    Assert.Equal("D", CStr(dtr("mi_darave")))
    Assert.Equal(220D, CDec(dtr("mi_importo")))
    ' The non-deductible share (40% of 220) goes onto the cost line.
    h.oPrin.CalcolaTotGriIVA(ds)
    Dim dtrCosto As DataRow = AggiungiRiga(ds, 2210, 1000D, 0)
    Assert.True(h.oPrin.AddIvaIndedControp(dtrCosto))
    Assert.Equal(1088D, CDec(dtrCosto("pn_dare")))
    Assert.Equal(1088D, CDec(dtrCosto("xx_importoda")))
    ' A row with only a taxable amount is refused until it is removed.
    Dim dtr2 As DataRow = ds.Tables("MOVIVA").NewRow
    ds.Tables("MOVIVA").Rows.Add(dtr2)
    dtr2("mi_imponib") = 50D
    Assert.False(h.oPrin.TestPreSalvaRigaIva())
    Assert.Contains("Il codice IVA deve essere diverso da 0", h.lstEventi.Last.strMessage)
    Dim nRiga As Integer = CInt(dtr2("mi_riga"))
    dtr2.Delete()
    h.oPrin.grvIvaCancellaRiga(nRiga)
    Assert.Equal(1, ds.Tables("MOVIVA").Rows.Count)
    Assert.True(h.oPrin.TestPreSalvaRigaIva(), h.Messaggi())
    Assert.True(h.oPrin.CastellettoIvaCambiato())
  End Sub

  ''' <summary>The saved journal lines of registration lNumreg of 20/01/2026: account, signed amount and VAT row, in order.</summary>
  Private Shared Function Righe(ByVal h As Host, ByVal lNumreg As Integer) As String()
    Return h.oPrin.oCldPrin.OpenRecordset("SELECT pn_conto || ' ' || pn_importo || ' ' || pn_rigaiva AS riga FROM prinot WHERE codditt = 'PROVA' AND " & _
                                          "pn_datreg = '2026-01-20' AND pn_numreg = @p0 ORDER BY pn_riga", lNumreg).AsEnumerable.Select(Function(r) CStr(r(0))).ToArray
  End Function

  <Fact>
  Public Sub AcquistoConIvaIndetraibileSalvaLeRigheIvaQuadrateConESenzaGirocontoERisalvaUguale()
    Try
      For Each bGiro As Boolean In {True, False}
        If Not bGiro Then fx.Esegui("INSERT INTO settings (codditt, st_prog, st_sezione, st_sottosez, st_chiave, st_valore) VALUES " & _
                                    "('PROVA', 'BSCGPRIN', 'OPZIONI', '.', 'GiroIvaIndetrAutom', '0')")
        Dim h As New Host(fx)
        Dim ds As DataSet = NuovaFattura(h, 102, 12501, 1342D)
        Assert.Equal(bGiro, h.oPrin.bGiroAutom)
        RigaIva(ds, 22, 800D)
        RigaIva(ds, 40, 300D)
        AggiungiRiga(ds, 2210, 1100D, 0)
        Assert.False(h.oPrin.TestPresalva("N"))
        Assert.Contains("chiave di attivazione", h.lstEventi.Last.strMessage)
        Assert.True(h.oPrin.Salva("N"), h.Messaggi())
        Dim lNumreg As Integer = h.oPrin.lNumeroReg
        ' VAT 176 + 66 on the VAT account; with the giro, 40% of 66 (26.40) goes on to the cost account.
        Dim aRighe() As String = Righe(h, lNumreg)
        Assert.Equal(If(bGiro, {"12501 -1342.00 0", "2210 1100.00 0", "2110 176.00 1", "2110 39.60 2", "2210 26.40 2"}, _
                               {"12501 -1342.00 0", "2210 1100.00 0", "2110 176.00 1", "2110 66.00 2"}), aRighe)
        ' Reopened, the grid holds its own line only; saved again, the lines are the same.
        ds = Apri(h, "20/01/2026", lNumreg)
        Assert.Equal(1, ds.Tables("PRINOT").Select("pn_riga > 0").Length)
        h.oPrin.edTotdoc_Validated(1342D)
        Assert.True(h.oPrin.TestPresalva("M"), h.Messaggi())
        Assert.True(h.oPrin.Salva("M"), h.Messaggi())
        Assert.Equal(aRighe, Righe(h, lNumreg))
      Next
    Finally
      fx.Esegui("DELETE FROM settings WHERE st_chiave = 'GiroIvaIndetrAutom'")
    End Try
  End Sub

  ''' <summary>A deferred-VAT invoice (causal 104) to customer 12001 of 1000 + 22% VAT, saved; its number.</summary>
  Private Shared Function FatturaIvaDifferita(ByVal h As Host) As Integer
    Dim ds As DataSet = NuovaFattura(h, 104, 12001, 1220D)
    Assert.Equal(1, h.oPrin.nIvaDiff)
    RigaIva(ds, 22)
    AggiungiRiga(ds, 2200, 0, 1000D)
    Assert.True(h.oPrin.TestPreSalvaIvadiff(), h.Messaggi())
    Assert.True(h.oPrin.Salva("N"), h.Messaggi())
    Return h.oPrin.lNumeroReg
  End Function

  ''' <summary>Answers the VISSELIVA: request with invoice lFattura of the SALDI table, keeping its rest in dResiduo.</summary>
  Private Shared Sub ScegliFattura(ByVal h As Host, ByVal lFattura As Integer, ByVal dResiduo As Decimal())
    h.dicRisposte("VISSELIVA:") = Function(e)
                                     Dim dtrS As DataRow = h.oPrin.dsShared.Tables("SALDI").Select("rx_numreg = " & lFattura)(0)
                                     dResiduo(0) = CDec(dtrS("rx_residuo"))
                                     Return "20/01/2026|" & lFattura & "|" & CInt(dtrS("rx_rigareg"))
                                   End Function
  End Sub

  <Fact>
  Public Sub NotaDiCreditoIvaDifferitaSoloConICodiciDellaFattura()
    Dim h As New Host(fx)
    Dim lFattura As Integer = FatturaIvaDifferita(h)
    Dim h2 As New Host(fx)
    Dim ds As DataSet = NuovaFattura(h2, 108, 12001, 122D)
    Assert.Equal(2, h2.oPrin.nIvaDiff)
    Dim dtr As DataRow = RigaIva(ds, 10, 100D)
    AggiungiRiga(ds, 2200, 100D, 0)
    Dim dResiduo(0) As Decimal
    ScegliFattura(h2, lFattura, dResiduo)
    ' The invoice has only code 22: the link is refused and cleared.
    h2.oPrin.IncassoIvaDiff(12001, "", 0, 122D, "A", True, Nothing)
    Assert.Contains("codici IVA diversi da quelli utilizzati nella fattura", h2.lstEventi.Last.strMessage)
    Assert.Equal(0, h2.oPrin.lIvadifNumregr)
    Assert.False(h2.oPrin.TestPreSalvaIvadiff())
    dtr("mi_codiva") = 22
    dtr("mi_imponib") = 100D
    h2.oPrin.IncassoIvaDiff(12001, "", 0, 122D, "A", True, Nothing)
    Assert.Equal(lFattura, h2.oPrin.lIvadifNumregr)
    Assert.True(h2.oPrin.TestPreSalvaIvadiff(), h2.Messaggi())
    Assert.True(h2.oPrin.Salva("N"), h2.Messaggi())
    ' Reopened, the credit note takes the invoice's codes again and refuses any other.
    Dim lNumreg As Integer = h2.oPrin.lNumeroReg
    ds = Nothing
    Assert.True(h2.oPrin.Apri("20/01/2026", lNumreg, False, 0, 0, "A", ds, False, 2026), h2.Messaggi())
    Assert.Equal(22, h2.oPrin.nCodIvaOk(0))
    ds.Tables("MOVIVA").Rows(0)("mi_codiva") = 10
    Assert.Contains("non è presente nella fattura richiamata", h2.Messaggi())
    Assert.Equal(0, CInt(ds.Tables("MOVIVA").Rows(0)("mi_codiva")))
  End Sub

  <Fact>
  Public Sub IvaPerCassaGiaIncassataChiedePrimaDiCancellare()
    Dim h As New Host(fx)
    Dim ds As DataSet = NuovaFattura(h, 109, 12001, 1220D)
    RigaIva(ds, 22)
    AggiungiRiga(ds, 2200, 0, 1000D)
    Assert.True(h.oPrin.Salva("N"), h.Messaggi())
    Dim lNumreg As Integer = h.oPrin.lNumeroReg
    ds = Nothing
    Assert.True(h.oPrin.Apri("20/01/2026", lNumreg, False, 0, 0, "A", ds, False, 2026), h.Messaggi())
    h.strRisposta = "NO"
    Assert.True(h.oPrin.TestPreCancella(), h.Messaggi())
    ' A collection line of another registration that refers to the invoice.
    fx.Esegui("INSERT INTO prinot (codditt, pn_datreg, pn_numreg, pn_riga, pn_conto, pn_avere, pn_ieddatregr, pn_iednumregr, pn_iedrigaregr) " &
              "VALUES ('PROVA', '2026-02-10', 901, 1, 12001, 500, '2026-01-20', " & lNumreg & ", 1)")
    Try
      Assert.False(h.oPrin.TestPreCancella())
      Assert.Contains("Iva di cassa: Attenzione, la registrazione risulta essere già incassata", h.lstEventi.Last.strMessage)
    Finally
      fx.Esegui("DELETE FROM prinot WHERE pn_numreg = 901")
    End Try
  End Sub

  <Fact>
  Public Sub AutotrasportoConProRataIndetraibileEDataDiCompetenza()
    Dim h As New Host(fx)
    Dim ds As DataSet = NuovaFattura(h, 110, 12501, 1220D)
    ' The register's activity has 20% pro-rata: of the 60% left deductible a fifth is not.
    Assert.Equal(52D, CDec(RigaIva(ds, 40, 1000D)("mi_indetr")))
    Assert.Equal(20D, CDec(RigaIva(ds, 22, 0D)("mi_indetr")))
    ' Quarterly settlement: the VAT accrues at the end of the next quarter.
    Assert.Equal("30/06/2026", h.oPrin.CalcolaDtcomiva())
  End Sub

  <Fact>
  Public Sub ProtocolloDelSecondoRegistroGiaUsatoSegnalato()
    Dim h As New Host(fx)
    fx.Esegui("INSERT INTO moviva (codditt, mi_datreg, mi_numreg, mi_riga, mi_tregiva, mi_nregiva, mi_alfpro, mi_numpro) " &
              "VALUES ('PROVA', '2026-01-10', 902, 1, 'V', 1, 'RC', 40)")
    Try
      ' Protocols not mandatory for the causal: register 1 has none, register 2 gets one.
      NuovaFattura(h, 111, 12501, 1000D)
      Assert.Equal(0, h.oPrin.nNumpro1)
      Dim strDesatti As String = ""
      Assert.True(h.oPrin.edRegiva2_Validated(h.oPrin.nRegiva2, 2026, strDesatti, False, False), h.Messaggi())
      Assert.True(h.oPrin.edNumpro2_Validated(40, 0))
      Assert.Contains("40/RC (registro tipo 'V') è già stato utilizzato", h.Messaggi())
      ' A second register of another activity than the first's is questioned; NO refuses it.
      h.strRisposta = "NO"
      Assert.False(h.oPrin.edRegiva2_Validated(2, 2026, strDesatti, False, False))
      Assert.Contains("attività diversa da quello del registro IVA 1", String.Join("|", h.lstEventi.Select(Function(e) e.strMessage)))
      Assert.Equal(0, h.oPrin.nRegiva2)
      ' So is a first register of another activity than the second's.
      h.oPrin.nRegiva2 = 1
      Assert.False(h.oPrin.edRegiva1_Validated(3, 2026, strDesatti, False, False))
      Assert.Contains("attività diversa da quello del registro IVA 2", h.lstEventi.Last.strMessage)
      Assert.Equal(0, h.oPrin.nRegiva1)
    Finally
      fx.Esegui("DELETE FROM moviva WHERE mi_numreg = 902")
    End Try
  End Sub
End Class
