''' <summary>Registrations of the demo company (open, causal, lines, header, save, delete, lookups).</summary>
<Collection("db")>
Public Class RegistrazioniTests
  ''' <summary>
  ''' The one DbFixture of the "db" collection, shared by every test here and in IvaTests. Rows a
  ''' test inserts stay for the later tests unless a Finally removes them, which is why many inserts
  ''' use "on conflict do nothing".
  ''' </summary>
  Private ReadOnly fx As DbFixture

  ''' <summary>
  ''' xUnit passes the collection's single fixture in, so each test builds its own Host on the same
  ''' database and connection string.
  ''' </summary>
  Public Sub New(ByVal fixture As DbFixture)
    fx = fixture
  End Sub

  <Fact>
  Public Sub ApriNuovaRegistrazioneDaUnNumeroETutteLeTabelle()
    Dim h As New Host(fx)
    ' Zero asks for a new registration. Apri takes lNumreg ByRef, so it writes the assigned number
    ' back here, and the assertion below checks it.
    Dim lNumreg As Integer = 0
    Dim ds As DataSet = Apri(h, "20/01/2026", lNumreg)
    Assert.True(ds IsNot Nothing, h.Messaggi())
    Assert.True(lNumreg > 1)
    ' Each detail table must exist and be empty. A misspelt name makes Tables(strTab) return
    ' Nothing, so .Rows throws instead of failing the Equal.
    For Each strTab As String In {"PRINOT", "MOVIVA", "SCADEN", "PRIANA", "PRIANA2", "MOVUSAT", "PRFATT", "PRINCPAG", "RITENUT", "PAGCOMP", "MOVCESP"}
      Assert.Equal(0, ds.Tables(strTab).Rows.Count)
    Next
    Assert.Equal(200, ds.Tables("CAUCSET").Rows.Count)
    Assert.True(h.oPrin.bNew)
    ' A DataColumn DefaultValue fills every NewRow, so a grid line with no side written starts on
    ' the debit side "D".
    Assert.Equal("D", CStr(ds.Tables("PRINOT").Columns("pn_darave").DefaultValue))
    Assert.Equal(GetType(Decimal), ds.Tables("PRINOT").Columns("xx_importoda").DataType)
    ' A date outside every fiscal year is refused with its message.
    lNumreg = 0
    ' The helper returns Nothing whenever oPrin.Apri returns False, so the refusal shows up as a
    ' null DataSet.
    Assert.Null(Apri(h, "10/10/2024", lNumreg))
    Assert.Contains("esercizio", h.Messaggi())
    ' A date on the printed journal asks for the password: a wrong one refuses the new registration.
    fx.Esegui("UPDATE tabanaz SET tb_dtullg = '2026-01-31' WHERE codditt = 'PROVA'")
    Try
      ' A separate Host keeps the INPUTPWD answer and this refusal out of h's event list, so
      ' Messaggi() shows only this attempt.
      Dim h2 As New Host(fx)
      ' Host.OnEvento matches these keys by the start of the event kind. Any event beginning with
      ' INPUTPWD therefore gets this string, not the default "YES".
      h2.dicRisposte("INPUTPWD") = Function(e) "sbagliata"
      ' A literal passed to the ByRef parameter goes through a temporary in VB, so the number Apri
      ' writes back is thrown away.
      Assert.Null(Apri(h2, "20/01/2026", 0))
      Assert.Contains("inserimento non consentito", h2.Messaggi())
    Finally
      fx.Esegui("UPDATE tabanaz SET tb_dtullg = '1900-01-01' WHERE codditt = 'PROVA'")
    End Try
  End Sub

  <Fact>
  Public Sub ApriEsistenteCaricaRigheECausaleEInesistenteRifiuta()
    Dim h As New Host(fx)
    ' Registration 1 of 15/01/2026 comes from the demo company script the fixture loads. The
    ' asserts expect its two lines to come back with their account and contra descriptions filled.
    Dim lNumreg As Integer = 1
    Dim ds As DataSet = Apri(h, "15/01/2026", lNumreg)
    Assert.True(ds IsNot Nothing, h.Messaggi())
    Assert.Equal(2, ds.Tables("PRINOT").Rows.Count)
    Assert.Equal("Banca c/c", CStr(ds.Tables("PRINOT").Rows(0)("xx_conto")))
    Assert.Equal("Cassa", CStr(ds.Tables("PRINOT").Rows(0)("xx_descontrop")))
    Assert.Equal(500D, CDec(ds.Tables("PRINOT").Rows(1)("xx_importoda")))
    ' Opening an existing registration also loads its causal: dttTabcauc, gnCrighe, nCodCaucOpen
    ' and the CAUCSET template all reflect causal 2.
    Assert.Equal(2, CInt(h.oPrin.dttTabcauc.Rows(0)("tb_codcauc")))
    Assert.Equal(2, h.oPrin.gnCrighe)
    Assert.Equal(2, h.oPrin.nCodCaucOpen)
    Assert.Equal(1010, CInt(ds.Tables("CAUCSET").Rows(0)("cs_cd")))
    Assert.False(h.oPrin.bNew)
    ' Number 999 is absent from the demo data, so Apri returns Nothing and reports "Registrazione
    ' inesistente".
    lNumreg = 999
    Assert.Null(Apri(h, "15/01/2026", lNumreg))
    Assert.Contains("Registrazione inesistente", h.Messaggi())
  End Sub

  <Fact>
  Public Sub SalvaModificaEConRiaperturaRestituisceIlSalvato()
    Dim h As New Host(fx)
    ' NuovaSalvata returns the number of a saved two-line registration of 500 on this date.
    Dim lNumreg As Integer = NuovaSalvata(h, "16/01/2026", 500D)
    Dim ds As DataSet = Apri(h, "16/01/2026", lNumreg)
    ' Both sides go to 650 so the registration still balances. Changing one side alone is refused,
    ' as SalvaRifiutaUnaRegistrazioneNonQuadrata shows.
    ds.Tables("PRINOT").Rows(0)("pn_dare") = 650D
    ds.Tables("PRINOT").Rows(1)("pn_avere") = 650D
    Assert.True(h.oPrin.PrinIsChanged())
    Assert.True(h.oPrin.TestPresalva("M"), h.Messaggi())
    Assert.True(h.oPrin.Salva("M"), h.Messaggi())
    ds = Apri(h, "16/01/2026", lNumreg)
    ' After the save pn_importo is signed: +650 on the debit line and -650 on the credit line.
    Assert.Equal(650D, CDec(ds.Tables("PRINOT").Rows(0)("pn_importo")))
    Assert.Equal(-650D, CDec(ds.Tables("PRINOT").Rows(1)("pn_importo")))
  End Sub

  <Fact>
  Public Sub SalvaNuovaDopoIlRifiutoDellaLicenzaERiapre()
    Dim h As New Host(fx)
    Dim lNumreg As Integer = 0
    Dim ds As DataSet = Apri(h, "21/01/2026", lNumreg)
    Dim strDes As String = ""
    Assert.True(h.oPrin.edCausale_Validated(2, strDes), h.Messaggi())
    Assert.Equal("Versamento in banca", strDes)
    ' A line of no amount first: the contra accounts go to the two lines that have one.
    AggiungiRiga(ds, 1020, 0, 0)
    AggiungiRiga(ds, 1010, 80D, 0)
    AggiungiRiga(ds, 1000, 0, 80D)
    ' The first save check stops on the licence activation key message. The test then calls
    ' Salva("N") anyway, and the save goes through.
    Assert.False(h.oPrin.TestPresalva("N"))
    Assert.Contains("chiave di attivazione", h.lstEventi.Last.strMessage)
    Assert.True(h.oPrin.Salva("N"), h.Messaggi())
    ' Salva does not change lNumreg, so it still holds the number Apri assigned. The reopen below
    ' must hand back that same number.
    Dim lNuovo As Integer = lNumreg
    ds = Apri(h, "21/01/2026", lNumreg)
    Assert.Equal(lNuovo, lNumreg)
    Assert.Equal(3, ds.Tables("PRINOT").Rows.Count)
    Assert.Equal("Cassa", CStr(ds.Tables("PRINOT").Rows(2)("xx_conto")))
    Assert.Equal(-80D, CDec(ds.Tables("PRINOT").Rows(2)("pn_importo")))
    ' The zero-amount line gets no contra account. The two lines with amounts point at each other:
    ' the 1010 line gets 1000, and the 1000 line gets 1010.
    Assert.Equal({1000, 1010}, {CInt(ds.Tables("PRINOT").Rows(1)("pn_controp")), CInt(ds.Tables("PRINOT").Rows(2)("pn_controp"))})
  End Sub

  ''' <summary>Saves a new registration of causal 2 (debit 1010, credit 1000) on strDatreg, as after the licence's refusal; its number.</summary>
  Private Shared Function NuovaSalvata(ByVal h As Host, ByVal strDatreg As String, ByVal dImporto As Decimal) As Integer
    ' Zero asks Apri for a new number, which it writes back so the helper can return it.
    Dim lNumreg As Integer = 0
    Dim ds As DataSet = Apri(h, strDatreg, lNumreg)
    Assert.True(h.oPrin.edCausale_Validated(2, ""), h.Messaggi())
    AggiungiRiga(ds, 1010, dImporto, 0)
    AggiungiRiga(ds, 1000, 0, dImporto)
    ' Expected False, refused on the licence key; Salva is then called anyway, the order the
    ' summary describes.
    Assert.False(h.oPrin.TestPresalva("N"))
    Assert.True(h.oPrin.Salva("N"), h.Messaggi())
    Return lNumreg
  End Function

  <Fact>
  Public Sub CausaleCaricaIlModelloEProponeLeRigheSconosciutaRifiutata()
    Dim h As New Host(fx)
    Dim ds As DataSet = Apri(h, "20/01/2026", 0)
    ' Causal 77 is not in the demo tables, so validation fails with "Causale obbligatoria".
    Assert.False(h.oPrin.edCausale_Validated(77, ""))
    Assert.Contains("Causale obbligatoria", h.Messaggi())
    Assert.True(h.oPrin.edCausale_Validated(2, ""), h.Messaggi())
    Assert.Equal(200, ds.Tables("CAUCSET").Rows.Count)
    ' Each new row filled by CompilaRigaDaCaucset(False, …) is expected to take the next template
    ' line's account: 1010 first, then 1000.
    For Each lConto As Integer In {1010, 1000}
      Dim dtr As DataRow = ds.Tables("PRINOT").NewRow
      ds.Tables("PRINOT").Rows.Add(dtr)
      h.oPrin.CompilaRigaDaCaucset(False, dtr)
      Assert.Equal(lConto, CInt(dtr("pn_conto")))
    Next
    ' The credit line keeps its template side, so its amount goes to credit.
    Dim dtrAvere As DataRow = ds.Tables("PRINOT").Rows(1)
    Assert.Equal({"A", "A"}, {CStr(dtrAvere("xx_daraved")), CStr(dtrAvere("pn_darave"))})
    ' xx_importoda does not say which side it is on. On a row whose side is "A" the 300 lands in
    ' pn_avere and pn_dare stays 0.
    dtrAvere("xx_importoda") = 300D
    Assert.Equal({0D, 300D}, {CDec(dtrAvere("pn_dare")), CDec(dtrAvere("pn_avere"))})
    ' After that chart-specific causal, an ordinary one finds its line's account through the
    ' contract (10, split payment: 2702), not in the code 5 of the line.
    fx.Esegui("insert into tabcauc (codditt, tb_codcauc, tb_descauc) values ('PROVA', 3, 'Giroconto da contratto') on conflict do nothing; " & _
              "insert into caucset (codditt, cs_codcauc, cs_riga, cs_order, cs_tcd, cs_ccd, cs_cd, cs_darave) values ('PROVA', 3, 1, 1, 'S', 10, 5, 'D') on conflict do nothing")
    ds = Apri(h, "20/01/2026", 0)
    ' Causal 2 is validated first, then 3, so the switch between the two causals is what the 2702
    ' check exercises.
    Assert.True(h.oPrin.edCausale_Validated(2, ""), h.Messaggi())
    Assert.True(h.oPrin.edCausale_Validated(3, ""), h.Messaggi())
    Dim dtrContr As DataRow = ds.Tables("PRINOT").NewRow
    ds.Tables("PRINOT").Rows.Add(dtrContr)
    h.oPrin.CompilaRigaDaCaucset(False, dtrContr)
    Assert.Equal(2702, CInt(dtrContr("pn_conto")))
  End Sub

  <Fact>
  Public Sub RigheContoInesistenteRifiutatoTotaliCancellazioneERipristino()
    Dim h As New Host(fx)
    Dim lNumreg As Integer = NuovaSalvata(h, "23/01/2026", 40D)
    Dim ds As DataSet = Apri(h, "23/01/2026", lNumreg)
    Dim dtr As DataRow = ds.Tables("PRINOT").Rows(0)
    ' Account 1999 does not exist, so the change is rejected with a message and the cell goes back
    ' to 1010.
    dtr("pn_conto") = 1999
    Assert.Contains("Conto 1999 inesistente", h.Messaggi())
    Assert.Equal(1010, CInt(dtr("pn_conto")))
    dtr("pn_conto") = 1020
    Assert.Equal("Spese generali", CStr(dtr("xx_conto")))
    ' Undo of one line's edit.
    Assert.True(h.oPrin.PrinRecordRipristina(0, "pn_riga = 1"))
    Assert.Equal(1010, CInt(dtr("pn_conto")))
    ' An account in another currency is asked about (its currency shown); "NO" keeps the old one.
    fx.Esegui("insert into anagra (codditt, an_conto, an_descr1, an_valuta) values ('PROVA', 1500, 'Banca USD', 2) on conflict do nothing")
    h.strRisposta = "NO"
    dtr("pn_conto") = 1500
    ' The lookup takes the last MSG_YESNO event, not the last event of any kind, to read the
    ' currency question that "NO" answered.
    Assert.Contains("con codice valuta 2 diverso", h.lstEventi.Last(Function(e) e.strTipo = "MSG_YESNO").strMessage)
    Assert.Equal(1010, CInt(dtr("pn_conto")))
    h.strRisposta = "YES"
    ' With "YES" back, contra 1020 is accepted and described, and the invalid 1999 that follows is
    ' rolled back to 1020.
    dtr("pn_controp") = 1020
    Assert.Equal("Spese generali", CStr(dtr("xx_descontrop")))
    dtr("pn_controp") = 1999
    Assert.Equal(1020, CInt(dtr("pn_controp")))
    Dim nRiga As Integer = CInt(AggiungiRiga(ds, 1000, 0, 5D)("pn_riga"))
    Assert.Equal(3, nRiga)
    Dim dDare, dAvere As Decimal
    h.oPrin.TotDarave(0, 0, 0, dDare, dAvere, 0, 0, True)
    Assert.Equal({40D, 45D}, {dDare, dAvere})
    Dim dtrTerza As DataRow = ds.Tables("PRINOT").Rows(2)
    ' The check runs before Delete because deleting a row added since the last AcceptChanges
    ' removes it from the table. Its fields can no longer be read, hence nRiga was kept for
    ' grvContrCancellaRigheCollegate.
    Assert.True(h.oPrin.TestPreGrvContrCancellaRigheCollegate(dtrTerza))
    dtrTerza.Delete()
    h.oPrin.grvContrCancellaRigheCollegate(nRiga)
    Assert.Equal(2, ds.Tables("PRINOT").Rows.Count)
    Assert.True(h.oPrin.PrinIsChanged())
    ' Ripristina undoes every pending change, so PrinIsChanged turns False again.
    Assert.True(h.oPrin.Ripristina())
    Assert.False(h.oPrin.PrinIsChanged())
  End Sub

  <Fact>
  Public Sub TestataClienteDaPartitaIvaEDocumentoGiaRegistrato()
    ' Registration 90 holds document 7 in series ' ' for customer 11001, which the duplicate
    ' message at the end is expected to find.
    fx.Esegui("insert into prinot (codditt, pn_datreg, pn_numreg, pn_riga, pn_escomp, pn_causale, pn_conto, pn_numdoc, pn_alfdoc, pn_datdoc) " & _
              "values ('PROVA', '2026-01-05', 90, 1, 2026, 10, 11001, 7, ' ', '2026-01-05') on conflict do nothing")
    Dim h As New Host(fx)
    h.oPrin.bControllaNumdoc = True
    Dim ds As DataSet = Apri(h, "22/01/2026", 0)
    Assert.True(h.oPrin.edCausale_Validated(10, ""), h.Messaggi())
    Assert.True(h.oPrin.bRegistrazIva)
    ' The text typed in the account field is expected to lead to customer 11001, announced by a
    ' CONTO__CF event.
    Assert.True(h.oPrin.edConto_Leave("01234567890"))
    Assert.Equal("CONTO__CF:11001", h.lstEventi.Last.strTipo)
    Dim strDes As String = "", strNote As String = ""
    Assert.False(h.oPrin.edConto_Validated("11999", strDes, strNote, 0, 0))
    Assert.True(h.oPrin.edConto_Validated("11001", strDes, strNote, 0, 0), h.Messaggi())
    Assert.StartsWith("Rossi S.p.A.", strDes)
    ' The sales document number is proposed from the "A" counter of the series, the partita number from the "Q" one.
    fx.Esegui("insert into tabnuma (codditt, tb_numtipo, tb_numserie, tb_numanno, tb_numprog) values ('PROVA', 'A', 'B', 2026, 14), " & _
              "('PROVA', 'Q', 'B', 2026, 4) on conflict do nothing")
    Dim nProt As Integer
    ' Counter "A" of series B stands at 14, so the proposed number is 15.
    Assert.True(h.oPrin.edAlfdoc_Validated("B", False, nProt))
    Assert.Equal(15, nProt)
    ' Each GetNumPart call advances the "Q" counter: 4 becomes 5, then 6. Series C has no counter
    ' row and gives 0.
    Assert.Equal({5, 6}, {h.oPrin.GetNumPart("B", "2026"), h.oPrin.GetNumPart("B", "2026")})
    Assert.Equal(0, h.oPrin.GetNumPart("C", "2026"))
    Assert.False(h.oPrin.edAnnpar_Validated(1800))
    Assert.False(h.oPrin.edNumpar_Validated(-1))
    ' VB's And, unlike AndAlso, runs all three validations even when one returns False.
    Assert.True(h.oPrin.edTotdoc_Validated(122D) And h.oPrin.edAnnpar_Validated(2026) And h.oPrin.edAlfapar_Validated("B"))
    Assert.True(h.oPrin.edAlfdoc_Validated(" ", False, nProt))
    Assert.True(h.oPrin.edDatdoc_Validated("20/01/2026", True))
    ' Document 7 in series ' ' matches registration 90. Validation still returns True and only
    ' reports the duplicate as a message.
    Assert.True(h.oPrin.edNumdoc_Validated(7, True))
    Assert.Contains("già stato registrato", h.Messaggi())
  End Sub

  <Fact>
  Public Sub SalvaFatturaNumeraProtocolloEDocumentoERiscriveLaRigaCliente()
    Dim h As New Host(fx)
    Dim lNumreg As Integer = 0
    Dim ds As DataSet = Apri(h, "12/02/2026", lNumreg)
    ' And again evaluates all five header validations, so h.Messaggi() collects every failure at
    ' once.
    Assert.True(h.oPrin.edCausale_Validated(10, "") And h.oPrin.edConto_Validated("11001", "", "", 0, 0) And _
                h.oPrin.edDatdoc_Validated("12/02/2026", True) And h.oPrin.edNumdoc_Validated(31, True) And h.oPrin.edTotdoc_Validated(122D), h.Messaggi())
    Dim dtrIva As DataRow = ds.Tables("MOVIVA").NewRow
    ds.Tables("MOVIVA").Rows.Add(dtrIva)
    dtrIva("mi_codiva") = 1
    dtrIva("mi_imponib") = 100D
    Dim dtr As DataRow = ds.Tables("PRINOT").NewRow
    ds.Tables("PRINOT").Rows.Add(dtr)
    ' The next template line supplies account 1400, and the 100 credit balances the 122 debit
    ' together with the 22 of VAT.
    h.oPrin.CompilaRigaDaCaucset(False, dtr)
    dtr("pn_avere") = 100D
    Assert.True(h.oPrin.Salva("N"), h.Messaggi())
    ds = Apri(h, "12/02/2026", lNumreg)
    Assert.Equal({11001, 1400}, ds.Tables("PRINOT").Rows.Cast(Of DataRow).Select(Function(r) CInt(r("pn_conto"))).ToArray)
    Assert.Equal(122D, CDec(ds.Tables("PRINOT").Rows(0)("pn_dare")))
    Assert.Equal(22D, CDec(ds.Tables("MOVIVA").Rows(0)("mi_importo")))
    Assert.Equal(11001, CInt(ds.Tables("MOVIVA").Rows(0)("mi_contocf")))
    ' The protocol number kept in nNumpro1 is expected to equal counter "P" of series 'V 010'
    ' after the save. The document counter "A" is expected to hold the typed 31.
    Assert.Equal(CInt(Valore("select tb_numprog from tabnuma where tb_numtipo = 'P' and tb_numserie = 'V 010' and tb_numanno = 2026")), h.oPrin.nNumpro1)
    Assert.Equal(31, CInt(Valore("select tb_numprog from tabnuma where tb_numtipo = 'A' and tb_numserie = ' ' and tb_numanno = 2026")))
    ' Changed in another session (the host validates the header's total, on line 1, which is out of
    ' the grid's lines) and saved again, line 1 is rewritten from the header, not doubled.
    h = New Host(fx)
    ds = Apri(h, "12/02/2026", lNumreg)
    Assert.Equal(-1, CInt(ds.Tables("PRINOT").Rows(0)("pn_riga")))
    ' The total is read from the customer line's own debit, 122, so the header validated equals
    ' the saved one.
    h.oPrin.edTotdoc_Validated(CDec(ds.Tables("PRINOT").Rows(0)("pn_dare")))
    ds.Tables("PRINOT").Rows(1)("pn_descr") = "Modificata"
    ' And runs Salva even when TestPresalva is False; the Assert then fails and shows both calls'
    ' messages.
    Assert.True(h.oPrin.TestPresalva("M") And h.oPrin.Salva("M"), h.Messaggi())
    ds = Apri(h, "12/02/2026", lNumreg)
    ' Still exactly two lines with 122 on the customer line, so the customer line was rewritten,
    ' not added again.
    Assert.Equal({11001, 1400}, ds.Tables("PRINOT").Rows.Cast(Of DataRow).Select(Function(r) CInt(r("pn_conto"))).ToArray)
    Assert.Equal(122D, CDec(ds.Tables("PRINOT").Rows(0)("pn_dare")))
    Assert.Equal("Modificata", CStr(ds.Tables("PRINOT").Rows(1)("pn_descr")))
  End Sub

  <Fact>
  Public Sub SalvaRifiutaUnaRegistrazioneNonQuadrata()
    Dim h As New Host(fx)
    Dim lNumreg As Integer = NuovaSalvata(h, "26/01/2026", 30D)
    Dim ds As DataSet = Apri(h, "26/01/2026", lNumreg)
    ' A 31 debit against a 30 credit leaves the registration unbalanced, so the save check refuses
    ' it.
    ds.Tables("PRINOT").Rows(0)("pn_dare") = 31D
    Assert.False(h.oPrin.TestPresalva("M"))
    Assert.Contains("Manca quadratura Dare/Avere", h.Messaggi())
  End Sub

  <Fact>
  Public Sub CancellaTogliLaRegistrazioneOppureRifiutaPerIncassiDifferiti()
    Dim h As New Host(fx)
    Dim lNumreg As Integer = NuovaSalvata(h, "27/01/2026", 20D)
    Apri(h, "27/01/2026", lNumreg)
    ' Salva("D") deletes the registration, so the reopen that follows returns Nothing.
    Assert.True(h.oPrin.Salva("D"), h.Messaggi())
    Assert.Null(Apri(h, "27/01/2026", lNumreg))
    ' Open items created by the registration and linked to deferred collections stop the delete.
    lNumreg = NuovaSalvata(h, "28/01/2026", 20D)
    ' The open item carries this registration's date and number and a nonzero sc_codincdiff. It is
    ' not removed afterwards, so it stays in the shared database.
    fx.Esegui("insert into scaden (codditt, sc_conto, sc_annpar, sc_numpar, sc_numrata, sc_datreg, sc_numreg, sc_codincdiff) " & _
              "values ('PROVA', 1010, 2026, " & lNumreg & ", 1, '2026-01-28', " & lNumreg & ", 3)")
    Apri(h, "28/01/2026", lNumreg)
    Assert.False(h.oPrin.Salva("D"))
    Assert.Contains("Incassi/pagamenti differiti", h.Messaggi())
    ' The refused delete leaves the registration in place and still openable.
    Assert.NotNull(Apri(h, "28/01/2026", lNumreg))
  End Sub

  <Fact>
  Public Sub RicercheUltimaDataProtocolloFiltroSaldo()
    Dim h As New Host(fx)
    ' 31/12/2026 is the last day of 2026, so no later registration date exists in the year for
    ' GetLastDatReg to return instead.
    Dim lNumreg As Integer = NuovaSalvata(h, "31/12/2026", 70D)
    Assert.Equal(New Date(2026, 12, 31), h.oPrin.GetLastDatReg("PROVA", 2026))
    Dim ds As DataSet = Nothing
    ' Single() throws if the filter returns zero rows or more than one, so the filter must match
    ' this registration alone.
    Assert.True(h.oPrin.GetDataGriFilt("B", 2, 1000, "31/12/2026", "31/12/2026", 10, ds))
    Assert.Equal(lNumreg, CInt(ds.Tables("PRINOT").Rows.Cast(Of DataRow).Single()("pn_numreg")))
    fx.Esegui("insert into moviva (codditt, mi_datreg, mi_numreg, mi_riga, mi_tregiva, mi_nregiva, mi_numpro) values ('PROVA', '2026-12-31', " & lNumreg & ", 1, 'V', 97, 41)")
    Dim strDatreg As String = "", lTrovato As Integer
    ' Protocol 41 of register V 97 finds the row just inserted and returns its date and number;
    ' protocol 42 finds nothing.
    Assert.True(h.oPrin.TrovaNumregFromNumprot("V", 97, 2026, " ", 41, strDatreg, lTrovato))
    Assert.Equal({"31/12/2026", lNumreg.ToString}, {strDatreg, lTrovato.ToString})
    Assert.False(h.oPrin.TrovaNumregFromNumprot("V", 97, 2026, " ", 42, strDatreg, lTrovato))
    ' Its register printed beyond it: opened as on the stamped registers, until the print is cancelled back.
    fx.Esegui("insert into tabregb (codditt, tb_tiporeg, tb_nreg, tb_anno, tb_dtulst, tb_rgulst) values ('PROVA', 'V', 97, 2026, '2027-01-15', 0)")
    Apri(h, "31/12/2026", lNumreg)
    Assert.True(h.oPrin.bRegsubollato)
    Assert.True(h.oPrin.AnnullaTabregb())
    Apri(h, "31/12/2026", lNumreg)
    Assert.False(h.oPrin.bRegsubollato)
    ' The sum covers every 2026 line on 1010 saved so far by any test, so the expected balance
    ' depends on the shared database at that moment.
    Dim dSaldo As Decimal = CDec(Valore("select sum(pn_importo) from prinot where pn_conto = 1010 and pn_escomp = 2026"))
    Assert.Equal(dSaldo, h.oPrin.CalcolaSaldoAttuale(1010))
  End Sub

  <Fact>
  Public Sub FatturaPropongoLUltimaContropartitaDelCliente()
    ' Causal 11's template has a customer line and two lines with account 0. Registration 91 gives
    ' customer 11001 an earlier line on 1400.
    fx.Esegui("insert into tabcauc (codditt, tb_codcauc, tb_descauc, tb_codpcon, tb_tipreg, tb_numregi, tb_contiva, tb_segnoiva) " & _
              "values ('PROVA', 11, 'Fattura senza ricavo', 'PCON', 'V', 1, 1300, 'A') on conflict do nothing; " & _
              "insert into caucset (codditt, cs_codcauc, cs_riga, cs_order, cs_tcd, cs_cd, cs_darave) values ('PROVA', 11, 1, 1, 'C', 0, 'D'), " & _
              "('PROVA', 11, 2, 2, 'S', 0, 'A'), ('PROVA', 11, 3, 3, 'S', 0, 'A') on conflict do nothing; " & _
              "insert into prinot (codditt, pn_datreg, pn_numreg, pn_riga, pn_escomp, pn_causale, pn_conto) values " & _
              "('PROVA', '2026-01-02', 91, 1, 2026, 11, 11001), ('PROVA', '2026-01-02', 91, 2, 2026, 11, 1400) on conflict do nothing")
    Dim h As New Host(fx)
    Dim ds As DataSet = Apri(h, "22/01/2026", 0)
    Assert.True(h.oPrin.edCausale_Validated(11, ""), h.Messaggi())
    Assert.True(h.oPrin.edConto_Validated("11001", "", "", 0, 0), h.Messaggi())
    Dim dtr As DataRow = ds.Tables("PRINOT").NewRow
    ds.Tables("PRINOT").Rows.Add(dtr)
    h.oPrin.CompilaRigaDaCaucset(False, dtr)
    ' The template line has no account, so 1400 is expected to come from the customer's earlier
    ' registration.
    Assert.Equal(1400, CInt(dtr("pn_conto")))
    ' A change of sequence on that only line moves it to the next template line.
    h.oPrin.CompilaRigaDaCaucset(True, dtr)
    Assert.Equal(3, CInt(dtr("pn_csriga")))
  End Sub

  <Fact>
  Public Sub SalvaNuovaRifiutaUnProtocolloGiaUsatoSulSecondoRegistro()
    ' Causal 12 uses purchase register A 1 and sales register V 1. Registration 92 already uses
    ' protocol 5 with series ' ' on V 1.
    fx.Esegui("insert into tabcauc (codditt, tb_codcauc, tb_descauc, tb_codpcon, tb_tipreg, tb_numregi, tb_contiva, tb_segnoiva, tb_tipreg2, " & _
              "tb_numregi2, tb_contiva2, tb_segnoiva2) values ('PROVA', 12, 'Acquisto reverse charge', 'PCON', 'A', 1, 1300, 'D', 'V', 1, 1300, 'A') on conflict do nothing; " & _
              "insert into caucset (codditt, cs_codcauc, cs_riga, cs_order, cs_tcd, cs_cd, cs_darave) values ('PROVA', 12, 1, 1, 'F', 0, 'A'), " & _
              "('PROVA', 12, 2, 2, 'S', 1020, 'D') on conflict do nothing; insert into tabduri (codditt, tb_tiporeg, tb_nreg, tb_anno, tb_desregi, tb_ucodatti) " & _
              "values ('PROVA', 'A', 1, 2026, 'Acquisti', 50) on conflict do nothing; insert into moviva (codditt, mi_datreg, mi_numreg, mi_riga, mi_tregiva, mi_nregiva, " & _
              "mi_alfpro, mi_numpro) values ('PROVA', '2026-01-03', 92, 1, 'V', 1, ' ', 5) on conflict do nothing")
    Dim h As New Host(fx)
    Dim ds As DataSet = Apri(h, "24/01/2026", 0)
    Assert.True(h.oPrin.edCausale_Validated(12, ""), h.Messaggi())
    Assert.True(h.oPrin.edConto_Validated("11501", "", "", 0, 0), h.Messaggi())
    Dim dtr As DataRow = ds.Tables("MOVIVA").NewRow
    ds.Tables("MOVIVA").Rows.Add(dtr)
    dtr("mi_codiva") = 1
    dtr("mi_imponib") = 100D
    ' Writing nNumpro2 directly skips edNumpro2_Validated, so the duplicate protocol is first
    ' caught inside Salva.
    h.oPrin.nNumpro2 = 5
    Assert.False(h.oPrin.Salva("N"))
    Assert.Contains("secondo registro IVA", h.Messaggi())
    Assert.DoesNotContain("primo", h.Messaggi())
    ' The last event is NUMPRO2_N: followed by 0, and the messages mention only the second
    ' register, never the first.
    Assert.Equal("NUMPRO2_N:0", h.lstEventi.Last.strTipo)
  End Sub

  ''' <summary>
  ''' Returns the first column of the first row, or DBNull for a NULL result. It uses its own
  ''' connection, separate from the oPrin session.
  ''' </summary>
  Private Function Valore(ByVal strSQL As String) As Object
    ' The Using disposes both the command and the connection, even when ExecuteScalar throws.
    Using conn As New Npgsql.NpgsqlConnection(fx.strConnection), cmd As New Npgsql.NpgsqlCommand(strSQL, conn)
      conn.Open()
      Return cmd.ExecuteScalar()
    End Using
  End Function
End Class
