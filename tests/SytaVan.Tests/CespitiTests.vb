''' <summary>Fixed assets, used goods (margin scheme), analytic and sector checks.</summary>
<Collection("db")>
Public Class CespitiTests
  ''' <summary>
  ''' The database shared by the "db" collection; each test adds its registrations to it.
  ''' </summary>
  Private ReadOnly fx As DbFixture

  Public Sub New(ByVal fixture As DbFixture)
    fx = fixture
  End Sub

  ''' <summary>Opens registration lNumreg (0 = new) of strDatreg as the screen does, with the supplementary modules lModuliSup.</summary>
  Private Shared Function Apri(ByVal h As Host, ByVal strDatreg As String, ByRef lNumreg As Integer, Optional ByVal lModuliSup As Integer = 0, _
                               Optional ByVal lModuli As Integer = 0) As DataSet
    Dim ds As DataSet = Nothing
    ' The financial year given to Apri; every registration date in these tests falls inside it.
    Dim nEscomp As Integer = 2026
    ' Reset before each Apri, so a value left by an earlier call on the same host is not used.
    h.oPrin.nCodpagAcconti = 0
    ' When Apri fails, the host's collected messages become the assertion text. lNumreg is passed
    ' by reference, so a value of 0 opens a new registration.
    Assert.True(h.oPrin.Apri(strDatreg, lNumreg, False, lModuli, 0, "A", ds, False, nEscomp, lModuliSup), h.Messaggi())
    Return ds
  End Function

  ''' <summary>A host of the company with integrated fixed assets granted: bCespiti and acs_tipoamcont as LeggiDatiDitta sets them for the module.</summary>
  Private Function HostCespiti() As Host
    Dim h As New Host(fx)
    ' Set by hand after construction, so the integrated fixed-asset checks run without a module
    ' grant.
    h.oPrin.bCespiti = True
    h.oPrin.strTipoamcont = "F"
    Return h
  End Function

  ''' <summary>A new registration of strDatreg with the journal causal 400.</summary>
  Private Shared Function NuovaGiroconto(ByVal h As Host, ByVal strDatreg As String, ByRef lNumreg As Integer, Optional ByVal lModuliSup As Integer = 0) As DataSet
    Dim strDes As String = ""
    ' Set to 0 so that Apri opens a new registration rather than reloading one.
    lNumreg = 0
    Dim ds As DataSet = Apri(h, strDatreg, lNumreg, lModuliSup)
    ' Validating causal 400 the way the screen does loads that causal into oPrin before any line
    ' is added.
    Assert.True(h.oPrin.edCausale_Validated(400, strDes), h.Messaggi())
    Return ds
  End Function

  ''' <summary>The last message for the user.</summary>
  Private Shared Function Ultimo(ByVal h As Host) As String
    ' Only events with an empty strTipo are plain messages, so questions and requests are skipped.
    ' Last throws if no message was raised.
    Return h.lstEventi.Last(Function(ev) ev.strTipo = "").strMessage
  End Function

  ''' <summary>Adds a row to a window's table as its grid does.</summary>
  Private Shared Function NuovaRiga(ByVal dtt As DataTable) As DataRow
    Dim dtr As DataRow = dtt.NewRow
    ' The row is added before any value is set, so each later assignment runs the table's
    ' column-change checks, as the grid's edits do.
    dtt.Rows.Add(dtr)
    Return dtr
  End Function

  ''' <summary>The host's answer to VISCESPIN: the asset window on dsCemo's MOVCESP, its causal nCamc (0 = keep the rows'), then what the user does.</summary>
  Private Shared Sub FinestraCespiti(ByVal h As Host, ByVal nCamc As Integer, ByVal azione As Action(Of DataTable))
    ' The reply sits under "VISCESPIN:", so the entity's request for the asset window runs this
    ' function, and its RetValue is the empty string returned at the end.
    h.dicRisposte("VISCESPIN:") = Function(e)
                                    Dim dtt As DataTable = h.oPrin.dsCemo.Tables("MOVCESP")
                                    Dim strDes As String = ""
                                    ' With nCamc 0 no causal is validated, so reopened rows keep
                                    ' the causal they were saved with.
                                    If nCamc <> 0 Then Assert.True(h.oPrin.edCausaleCESPITI_Validated(nCamc, strDes), h.Messaggi())
                                    ' Binding the table to company PROVA before the action lets
                                    ' the entity check and fill each edited row.
                                    h.oPrin.SetDataTableCESPITI("PROVA", dtt)
                                    azione(dtt)
                                    Return ""
                                  End Function
  End Sub

  <Fact>
  Public Sub AcquistoCespitiDallaFinestraSalvatoERiaperto()
    Dim h As Host = HostCespiti()
    Dim lNumreg As Integer
    Dim ds As DataSet = NuovaGiroconto(h, "10/02/2026", lNumreg)
    ' The line on account 5000 starts at zero. Its pn_tipmovc of 1 marks it as a line that takes
    ' asset movements.
    Dim dtrCesp As DataRow = AggiungiRiga(ds, 5000, 0, 0)
    Assert.Equal(1, CInt(dtrCesp("pn_tipmovc")))
    FinestraCespiti(h, 1, Sub(dtt)
                            Dim dtr As DataRow = NuovaRiga(dtt)
                            ' Choosing asset 1 fills in its description, normal rate and quantity.
                            dtr("me_codcesp") = 1
                            ' After the two saved movements of asset 1.
                            Assert.Equal(3, CInt(dtr("me_riga")))
                            Assert.Equal("Tornio CNC", CStr(dtr("xx_codcesp")))
                            Assert.Equal(15D, CDec(dtr("me_aliqnorm")))
                            Assert.Equal(1D, CDec(dtr("me_quant")))
                            ' Typing the fiscal value copies it into the civil value.
                            dtr("me_valore") = 10000D
                            Assert.Equal(10000D, CDec(dtr("me_civvalore")))
                            Dim dtr2 As DataRow = NuovaRiga(dtt)
                            dtr2("me_codcesp") = 3
                            ' Asset 3 has no saved movements, so its numbering starts at 1.
                            ' me_riga is counted per asset.
                            Assert.Equal(1, CInt(dtr2("me_riga")))
                            dtr2("me_valore") = 2000D
                            ' The window's close sequence: first the unload check, then the save.
                            Assert.True(h.oPrin.frmCemoTestPreUnload(), h.Messaggi())
                            Assert.True(h.oPrin.frmCemoSalva(False, True), h.Messaggi())
                          End Sub)
    ' The window's rows add up to 10000 + 2000 = 12000, and that total reaches the line.
    h.oPrin.MovimentaCespiti(CInt(dtrCesp("pn_riga")), 0D, "Acquisto tornio e furgone", 0, dtrCesp)
    ' The window's total goes to the line's debit.
    Assert.Equal(12000D, CDec(dtrCesp("pn_dare")))
    ' Both rows of the window are now in the registration's own MOVCESP table.
    Assert.Equal(2, ds.Tables("MOVCESP").Rows.Count)
    ' A credit of 12000 on 5001 balances the asset line.
    AggiungiRiga(ds, 5001, 0, 12000D)
    ' Here the full TestPresalva stops at the activation key. The asset check is therefore run
    ' alone before Salva.
    Assert.False(h.oPrin.TestPresalva("N"))
    Assert.Contains("chiave di attivazione", h.lstEventi.Last.strMessage)
    Assert.True(h.oPrin.TestPreSalvaCespiti("N"), h.Messaggi())
    Assert.True(h.oPrin.Salva("N"), h.Messaggi())

    ' Reopened, the window gets the line's movements back and undoes an edit of a row.
    ds = Apri(h, "10/02/2026", lNumreg)
    ' Both movements come back on reopening, each with its causal description filled in.
    Assert.Equal(2, ds.Tables("MOVCESP").Rows.Count)
    Assert.Equal("Acquisto cespite", CStr(ds.Tables("MOVCESP").Rows(0)("xx_codcamc")))
    ' The line is looked up again because Apri returned a new DataSet.
    dtrCesp = ds.Tables("PRINOT").Select("pn_conto = 5000")(0)
    FinestraCespiti(h, 0, Sub(dtt)
                            Assert.Equal(2, dtt.Rows.Count)
                            ' The reopened window reports movement type "A".
                            Assert.Equal("A", h.oPrin.strCemoTipmov)
                            dtt.Rows(0)("me_valore") = 11000D
                            ' Restoring row 0 puts back its saved value: the 11000 that was typed
                            ' returns to 10000.
                            Assert.True(h.oPrin.RecordRipristinaCESPITI(0, "me_codcesp = 1"))
                            Assert.Equal(10000D, CDec(dtt.Rows(0)("me_valore")))
                            Assert.True(h.oPrin.frmCemoSalva(False, True), h.Messaggi())
                          End Sub)
    h.oPrin.MovimentaCespiti(CInt(dtrCesp("pn_riga")), 12000D, "", 0, dtrCesp)
    ' In modify mode the whole pre-save check passes.
    Assert.True(h.oPrin.TestPresalva("M"), h.Messaggi())
    ' Each movement carries the registration's number.
    Assert.Equal(lNumreg, CInt(ds.Tables("MOVCESP").Rows(1)("me_numregpn")))
  End Sub

  <Fact>
  Public Sub CespitiRifiutaRigaSenzaMovimentiODiversaDaiMovimenti()
    Dim h As Host = HostCespiti()
    Dim lNumreg As Integer
    Dim ds As DataSet = NuovaGiroconto(h, "11/02/2026", lNumreg)
    Dim dtrCesp As DataRow = AggiungiRiga(ds, 5000, 500D, 0)
    AggiungiRiga(ds, 5001, 0, 500D)
    Assert.False(h.oPrin.TestPreSalvaCespiti("N"))
    Assert.Contains("occorre compilare la finestra per la gestione del cespite", h.Messaggi())
    ' The purchase row proposes the line's amount.
    FinestraCespiti(h, 2, Sub(dtt)
                            ' With causal 2, asset 3's row takes the line's 500 as its value and
                            ' leaves the quantity at 0.
                            NuovaRiga(dtt)("me_codcesp") = 3
                            Assert.Equal(500D, CDec(dtt.Rows(0)("me_valore")))
                            Assert.Equal(0D, CDec(dtt.Rows(0)("me_quant")))
                            Assert.True(h.oPrin.frmCemoSalva(False, True), h.Messaggi())
                          End Sub)
    h.oPrin.MovimentaCespiti(CInt(dtrCesp("pn_riga")), 500D, "Incremento furgone", 0, dtrCesp)
    ' Now that the movements match the debit, the check passes.
    Assert.True(h.oPrin.TestPreSalvaCespiti("N"), h.Messaggi())
    ' At 600 the debit no longer equals the fiscal total of 500. The message shows both amounts in
    ' the current culture's number format.
    dtrCesp("pn_dare") = 600D
    Assert.False(h.oPrin.TestPreSalvaCespiti("N"))
    Assert.Contains("colonna DARE (600,00) differisce dalla somma degli importi indicati nella gestione cespiti con sezione FISCALE (500,00)", h.Messaggi())
    ' Deleting the line removes its movements.
    h.oPrin.grvContrCancellaRigheCollegate(CInt(dtrCesp("pn_riga")))
    ' The line's movements leave MOVCESP together with it.
    Assert.Equal(0, ds.Tables("MOVCESP").Rows.Count)
  End Sub

  <Fact>
  Public Sub CessioneAvvisaDeiCespitiCollegatiEConfrontaLAvereColValoreDiVendita()
    Dim h As Host = HostCespiti()
    ' Set before the window opens, so the sale rows are checked with this value.
    h.oPrin.strRilevplus = "F"
    Dim lNumreg As Integer
    Dim ds As DataSet = NuovaGiroconto(h, "12/02/2026", lNumreg)
    Dim dtrCesp As DataRow = AggiungiRiga(ds, 5000, 0, 0)
    FinestraCespiti(h, 3, Sub(dtt)
                            Dim dtr As DataRow = NuovaRiga(dtt)
                            dtr("me_codcesp") = 2
                            ' Asset 2 is linked to a principal asset, and the user only gets an
                            ' information message about it.
                            Assert.Contains("collegato ad un cespite principale", h.lstEventi.Last(Function(ev) ev.strTipo = "MSG_INFO").strMessage)
                            dtr("me_codcesp") = 1
                            ' Asset 1 has secondary assets, and another information message
                            ' reports this.
                            Assert.Contains("Esistono cespiti secondari", h.lstEventi.Last(Function(ev) ev.strTipo = "MSG_INFO").strMessage)
                            dtr("me_valvend") = 9000D
                            dtr("me_valcesced") = 21500D
                            dtr("me_civvalcesced") = 21500D
                            dtr("me_plusval") = 500D
                            ' The fiscal capital gain and sale value are copied into the civil
                            ' columns.
                            Assert.Equal(500D, CDec(dtr("me_civplusval")))
                            Assert.Equal(9000D, CDec(dtr("me_civvalvend")))
                            Assert.True(h.oPrin.frmCemoSalva(False, True), h.Messaggi())
                          End Sub)
    h.oPrin.MovimentaCespiti(CInt(dtrCesp("pn_riga")), 0D, "Vendita tornio", 0, dtrCesp)
    ' The 9000 sale value goes to the line's credit column.
    Assert.Equal(9000D, CDec(dtrCesp("pn_avere")))
    Assert.True(h.oPrin.TestPreSalvaCespiti("N"), h.Messaggi())
    ' A credit of 9500 against a fiscal sale total of 9000 is refused.
    dtrCesp("pn_avere") = 9500D
    Assert.False(h.oPrin.TestPreSalvaCespiti("N"))
    Assert.Contains("colonna AVERE (9.500,00) differisce dalla somma degli importi indicati nella gestione cespiti con sezione FISCALE (9.000,00)", h.Messaggi())
  End Sub

  <Fact>
  Public Sub FinestraCespitiRifiutaCausaliCodiciEDateNonAmmessi()
    Dim h As Host = HostCespiti()
    Dim lNumreg As Integer
    Dim strDes As String = ""
    Dim ds As DataSet = NuovaGiroconto(h, "13/02/2026", lNumreg)
    Dim dtrCesp As DataRow = AggiungiRiga(ds, 5000, 100D, 0)
    ' Causal 5 is rejected for being of amortization type, while 99 fails because it does not
    ' exist.
    Assert.False(h.oPrin.edCausaleCESPITI_Validated(5, strDes))
    Assert.Contains("Non è possibile selezionare causali di tipo 'Ammortamento'", h.Messaggi())
    Assert.False(h.oPrin.edCausaleCESPITI_Validated(99, strDes))
    Assert.Contains("Causale inesistente", h.Messaggi())
    ' Putting the last amortization run later than the registration sets up the date check made
    ' inside the window.
    h.oPrin.dttDitta.Rows(0)("tb_dtulcalamm") = New Date(2026, 12, 31)
    ' Each question the entity asks is answered "NO".
    h.strRisposta = "NO"
    FinestraCespiti(h, 1, Sub(dtt)
                            Dim dtr As DataRow = NuovaRiga(dtt)
                            dtr("me_codcesp") = 99
                            Assert.Contains("Codice cespite 99 inesistente", h.Messaggi())
                            ' An unknown asset code is cleared back to 0.
                            Assert.Equal(0, CInt(dtr("me_codcesp")))
                            dtr("me_codcamc") = 98
                            Assert.Contains("Causale movimentazione cespiti 98 inesistente", h.Messaggi())
                            ' An unknown movement causal is also cleared back to 0.
                            Assert.Equal(0, CInt(dtr("me_codcamc")))
                            dtr("me_datreg") = New Date(2026, 2, 14)
                            ' The typed date is not kept, and the row holds the value asserted
                            ' here instead.
                            Assert.Equal(New Date(2099, 12, 31), CDate(dtr("me_datreg")))
                            ' The registration comes before the last definitive asset run.
                            Assert.False(h.oPrin.frmCemoTestPreSalva(True))
                            Assert.Contains("anteriore ad una delle ultime elaborazioni definitive", h.lstEventi.Last.strMessage)
                            ' A civil value that differs from the fiscal one needs the user's yes.
                            dtr("me_civvalore") = 90D
                            ' The civil value of 90 against a fiscal value of 100 raises a yes/no
                            ' question. With the answer NO, the window may not close.
                            Assert.False(h.oPrin.frmCemoTestPreUnload())
                            Assert.Equal("MSG_NOYES", h.lstEventi.Last.strTipo)
                          End Sub)
    ' This call makes the entity request the window, and that is when the assertions inside run.
    h.oPrin.MovimentaCespiti(CInt(dtrCesp("pn_riga")), 100D, "", 0, dtrCesp)
  End Sub

  <Fact>
  Public Sub CespitiInFatturaConIvaIndetraibileRifiutaIlGirocontoAutomatico()
    Dim h As New Host(fx)
    Dim lNumreg As Integer = 0
    Dim strDes As String = ""
    ' The module of bit 256 granted; the check runs even without the integrated assets.
    Dim ds As DataSet = Apri(h, "21/02/2026", lNumreg, 0, 256)
    ' Causal 102 and account 12501 set up the header of the document that carries VAT.
    Assert.True(h.oPrin.edCausale_Validated(102, strDes), h.Messaggi())
    Assert.True(h.oPrin.edConto_Validated("12501", strDes, ""), h.Messaggi())
    Dim dtrIva As DataRow = ds.Tables("MOVIVA").NewRow
    ds.Tables("MOVIVA").Rows.Add(dtrIva)
    ' On this registration, VAT code 40 together with a line on asset account 5000 trips the check
    ' below.
    dtrIva("mi_codiva") = 40
    dtrIva("mi_imponib") = 1000D
    Dim dtrCesp As DataRow = AggiungiRiga(ds, 5000, 1000D, 0)
    Assert.False(h.oPrin.TestPreSalvaCespiti("N"))
    Assert.Contains("non è possibile utilizzare la funzione di giroconto IVA indetr. automatico", h.Messaggi())
    ' Moving the line to account 2210 is enough to make the check pass.
    dtrCesp("pn_conto") = 2210
    Assert.True(h.oPrin.TestPreSalvaCespiti("N"), h.Messaggi())
  End Sub

  ''' <summary>A new margin-scheme sale (causal 410, customer 15001) with its VAT row of taxable 1000.</summary>
  Private Shared Function NuovaVenditaUsato(ByVal h As Host) As DataSet
    Dim ds As DataSet = Nothing
    Dim lNumreg As Integer = 0
    Dim strDes As String = ""
    ds = Apri(h, "20/02/2026", lNumreg)
    Assert.True(h.oPrin.edCausale_Validated(410, strDes), h.Messaggi())
    ' The VAT register that the causal proposed is validated again for the year.
    Assert.True(h.oPrin.edRegiva1_Validated(h.oPrin.nRegiva1, 2026, strDes, False, False), h.Messaggi())
    Assert.True(h.oPrin.edConto_Validated("15001", strDes, ""), h.Messaggi())
    Assert.True(h.oPrin.edDatdoc_Validated("20/02/2026", True), h.Messaggi())
    Assert.True(h.oPrin.edTotdoc_Validated(1220D), h.Messaggi())
    Dim dtrIva As DataRow = ds.Tables("MOVIVA").NewRow
    ds.Tables("MOVIVA").Rows.Add(dtrIva)
    dtrIva("mi_codiva") = 70
    ' Under the margin scheme the whole total is proposed as taxable; the user types the margin.
    Assert.Equal(1220D, CDec(dtrIva("mi_imponib")))
    dtrIva("mi_imponib") = 1000D
    ' Credits of 1000 + 220 = 1220 balance the document total.
    AggiungiRiga(ds, 5002, 0, 1000D)
    AggiungiRiga(ds, 5006, 0, 220D)
    Return ds
  End Function

  ''' <summary>The used-goods window of VAT row 1 as the host builds it: the host's fields, the table of the registration's shape, SetDataTableUsat.</summary>
  Private Shared Function FinestraUsato(ByVal h As Host, ByVal ds As DataSet, ByVal strTipmov As String) As DataTable
    ' These host fields describe VAT row 1 and are read when the table is bound, so they must be
    ' set first.
    h.oPrin.strUsatTipmov = strTipmov
    h.oPrin.nUsatRiga = 1
    h.oPrin.nUsatCodiva = 70
    h.oPrin.dUsatImporto = 1000D
    h.oPrin.strUsatDescr = "Vendita usato"
    ' Clone copies only the structure, so the window starts empty and its rows are carried back
    ' with ImportRow.
    Dim dtt As DataTable = ds.Tables("MOVUSAT").Clone
    Assert.True(h.oPrin.SetDataTableUsat("PROVA", dtt))
    Return dtt
  End Function

  <Fact>
  Public Sub VenditaBeneUsatoRifiutaIlGiaVendutoEDSalvataConLaRegistrazione()
    Dim h As New Host(fx)
    Dim ds As DataSet = NuovaVenditaUsato(h)
    ' Causal 410 sets the margin type to "A".
    Assert.Equal("A", h.oPrin.strMargine)
    Dim dtt As DataTable = FinestraUsato(h, ds, "FE")
    Dim dtr As DataRow = NuovaRiga(dtt)
    ' Good 4 was bought and sold in 2025.
    dtr("mu_codusat") = 4
    Assert.Contains("Il bene selezionato è già stato venduto!", h.Messaggi())
    ' The rejected good is cleared to 0. The row keeps its defaults: a sale for an issued invoice
    ' and the VAT row's 1000.
    Assert.Equal(0, CInt(dtr("mu_codusat")))
    Assert.Equal("V", CStr(dtr("mu_tipmov")))
    Assert.Equal(1000D, CDec(dtr("mu_importo")))
    ' A new progressive after the saved movements.
    Assert.True(CInt(dtr("mu_progr")) > 2)
    dtr("mu_codusat") = 3
    ' Good 3 is refused as already disposed of.
    Assert.Contains("risulta essere stato ceduto", Ultimo(h))
    dtr("mu_codusat") = 2
    ' Good 2 is refused because its type, F, differs from the A required.
    Assert.Contains("Il tipo del bene selezionato (F) non appartiene alla stessa tipologia di quello richiesto (A)", Ultimo(h))
    dtr("mu_codusat") = 1
    Assert.Equal("Orologio d'epoca", CStr(dtr("xx_codusat")))
    ' The row check passes, and so does the unload check against 1000.
    Assert.True(h.oPrin.TestPreSalvaRigaUsat(dtt), h.Messaggi())
    Assert.True(h.oPrin.frmUsatTestPreUnload(1000D, dtt), h.Messaggi())
    For Each dtrU As DataRow In dtt.Rows
      ' The window's rows are copied into the registration, as happens when the window closes.
      ds.Tables("MOVUSAT").ImportRow(dtrU)
    Next
    Assert.False(h.oPrin.TestPresalva("N"))
    ' The full pre-save check stops at the activation key, so the margin check is run alone.
    Assert.Contains("chiave di attivazione", Ultimo(h))
    Assert.True(h.oPrin.TestPreSalvaMargine(), h.Messaggi())
    ' Each movement is stored with the VAT row's code 70.
    Assert.Equal(70, CInt(ds.Tables("MOVUSAT").Rows(0)("mu_codiva")))
    Assert.True(h.oPrin.Salva("N"), h.Messaggi())

    ' The number given by Salva is used to reopen the same registration.
    Dim lNumreg As Integer = h.oPrin.lNumeroReg
    ds = Apri(h, "20/02/2026", lNumreg)
    Assert.Equal(1, ds.Tables("MOVUSAT").Rows.Count)
    Assert.Equal("Orologio d'epoca", CStr(ds.Tables("MOVUSAT").Rows(0)("xx_codusat")))
    Assert.Equal(1000D, CDec(ds.Tables("MOVUSAT").Rows(0)("mu_importo")))
    ' Now sold here, good 1 is still accepted on this registration's VAT row.
    Dim strDesatti As String = ""
    ' The register is validated again after reopening, as the header edit does.
    Assert.True(h.oPrin.edRegiva1_Validated(h.oPrin.nRegiva1, 2026, strDesatti, False, False), h.Messaggi())
    dtt = FinestraUsato(h, ds, "FE")
    For Each dtrU As DataRow In ds.Tables("MOVUSAT").Rows
      dtt.ImportRow(dtrU)
    Next
    ' Changing the code to 0 and back to 1 makes the check run again on a good that was sold in
    ' this very registration, and it is accepted.
    dtt.Rows(0)("mu_codusat") = 0
    dtt.Rows(0)("mu_codusat") = 1
    Assert.Equal(1, CInt(dtt.Rows(0)("mu_codusat")))
  End Sub

  <Fact>
  Public Sub UsatoRifiutaDoppioniTipiImportiEMargineDiverso()
    Dim h As New Host(fx)
    Dim ds As DataSet = NuovaVenditaUsato(h)
    ' With FR, a received invoice, a new row's type defaults to "A".
    Dim dtt As DataTable = FinestraUsato(h, ds, "FR")
    Dim dtr As DataRow = NuovaRiga(dtt)
    dtr("mu_codusat") = 1
    Assert.Equal("A", CStr(dtr("mu_tipmov")))
    dtr("mu_tipmov") = "V"
    Assert.Contains("Con Fatture ricevute è possibile inserire solo movimenti di tipo 'ACQUISTO' o 'INCREMENTO'", h.Messaggi())
    ' A sale type is refused on a received invoice, and the row goes back to "A".
    Assert.Equal("A", CStr(dtr("mu_tipmov")))
    dtr("xx_ceduto") = "S"
    ' xx_ceduto cannot be set by the user and returns to "N".
    Assert.Equal("N", CStr(dtr("xx_ceduto")))
    ' The same table is switched to issued invoices, so that sales are allowed.
    h.oPrin.strUsatTipmov = "FE"
    dtr("mu_tipmov") = "V"
    dtr("mu_importo") = 600D
    Dim dtr2 As DataRow = NuovaRiga(dtt)
    ' The same good sold twice in this registration; the new row proposes the rest of the taxable amount.
    dtr2("mu_codusat") = 1
    ' The second row is offered the rest of the taxable amount: 1000 − 600 = 400.
    Assert.Equal(400D, CDec(dtr2("mu_importo")))
    Assert.Contains("già stato venduto all'interno di questa registrazione", Ultimo(h))
    Assert.False(h.oPrin.frmUsatTestPreUnload(1000D, dtt))
    ' The duplicate row is left with code 0, and closing the window refuses it.
    Assert.Contains("Non sono ammesse righe con codice bene usato uguale a 0", Ultimo(h))
    ' The same row check also fails outside the unload.
    Assert.False(h.oPrin.TestPreSalvaRigaUsat(dtt))
    dtr2.Delete()
    ' The row is marked deleted, then removed by the grid's delete step, which leaves one row.
    h.oPrin.grvUsatCancellaRiga(dtt)
    Assert.Equal(1, dtt.Rows.Count)
    dtr("mu_importo") = 0D
    Assert.True(h.oPrin.grvUsatRipristina(dtt, 0, ""))
    ' Restoring the row puts back its 600.
    Assert.Equal(600D, CDec(dtr("mu_importo")))
    ' 600 against a taxable amount of 1000: the user must confirm.
    h.strRisposta = "NO"
    Assert.False(h.oPrin.frmUsatTestPreUnload(1000D, dtt))
    For Each dtrU As DataRow In dtt.Rows
      ds.Tables("MOVUSAT").ImportRow(dtrU)
    Next
    ' Once the rows are in the registration, the margin check refuses 600 against a taxable amount
    ' of 1000.
    Assert.False(h.oPrin.TestPreSalvaMargine())
    Assert.Contains("beni usati", Ultimo(h))
  End Sub

  ''' <summary>An analytic row as the host's analytic window writes it: column, value pairs.</summary>
  Private Shared Function RigaAnalitica(ByVal dtt As DataTable, ByVal ParamArray aValori() As Object) As DataRow
    Dim dtr As DataRow = dtt.NewRow
    dtr("codditt") = "PROVA"
    For i As Integer = 0 To aValori.Length - 1 Step 2
      ' The values come in column/value pairs. An odd count makes aValori(i + 1) fall outside the
      ' array.
      dtr(CStr(aValori(i))) = aValori(i + 1)
    Next
    dtt.Rows.Add(dtr)
    Return dtr
  End Function

  <Fact>
  Public Sub AnaliticaRifiutaRigaNonQuadrataESalvaLeRighe()
    Dim h As New Host(fx)
    ' Turns on the analytic accounting checks for this host.
    h.oPrin.bModCI = True
    Dim lNumreg As Integer
    Dim ds As DataSet = NuovaGiroconto(h, "16/02/2026", lNumreg)
    Dim dtrCosto As DataRow = AggiungiRiga(ds, 5004, 300D, 0)
    dtrCosto("pn_codstsa") = 1
    AggiungiRiga(ds, 5001, 0, 300D)
    Dim nRiga As Integer = CInt(dtrCosto("pn_riga"))
    ' Only 200 of the line's 300 goes to the analytic accounts.
    RigaAnalitica(ds.Tables("PRIANA"), "pa_riga", nRiga, "pa_rigaa", 1, "pa_contocg", 5004, "pa_importo", 200D)
    Assert.False(h.oPrin.TestPresalva("N"))
    Assert.Contains("Costo/ricavo non imputato totalmente in C.A. sul conto 5004", h.Messaggi())
    ' The VAIARIGA_ request tells the host which line to move to.
    Assert.Equal("VAIARIGA_:" & nRiga, h.lstEventi.Last.strTipo)
    RigaAnalitica(ds.Tables("PRIANA"), "pa_riga", nRiga, "pa_rigaa", 2, "pa_contocg", 5004, "pa_importo", 100D)
    ' 200 + 100 = 300, so the line is now fully assigned.
    Assert.True(h.oPrin.ControllaPriana(), h.Messaggi())
    ds.Tables("PRIANA").Rows(1)("pa_contocg") = 5003
    ' An analytic row on account 5003 does not match the line's account 5004.
    Assert.False(h.oPrin.ControllaPriana())
    Assert.Contains("Conto movim. in contabilità analitica diverso dal conto movim. in CG 5004", Ultimo(h))
    ds.Tables("PRIANA").Rows(1)("pa_contocg") = 5004
    Assert.False(h.oPrin.TestPresalva("N"))
    Assert.Contains("chiave di attivazione", Ultimo(h))
    ' Salva writes both analytic rows, and they reload below in their original order.
    Assert.True(h.oPrin.Salva("N"), h.Messaggi())
    ds = Apri(h, "16/02/2026", lNumreg)
    Assert.Equal(2, ds.Tables("PRIANA").Rows.Count)
    Assert.Equal(100D, CDec(ds.Tables("PRIANA").Rows(1)("pa_importo")))
  End Sub

  <Fact>
  Public Sub AnaliticaDueConfrontaLaRigaDelSuoLato()
    Dim h As New Host(fx)
    Dim lNumreg As Integer
    ' The supplementary module 128 turns on bCa2 and the PRIANA2 table.
    Dim ds As DataSet = NuovaGiroconto(h, "17/02/2026", lNumreg, 128)
    Assert.True(h.oPrin.bCa2)
    Dim dtrCosto As DataRow = AggiungiRiga(ds, 5004, 300D, 0)
    dtrCosto("pn_codstsa") = 1
    AggiungiRiga(ds, 5001, 0, 300D)
    Dim nRiga As Integer = CInt(dtrCosto("pn_riga"))
    ' A debit line is compared with its side-2 rows, whose amounts are signed the other way.
    Dim dtrAna As DataRow = RigaAnalitica(ds.Tables("PRIANA2"), "pa2_riga", nRiga, "pa2_rigarg", 1, "pa2_rigaa", 1, "pa2_contocg", 5004, "pa2_importo", -300D)
    Assert.False(h.oPrin.ControllaPriana2())
    Assert.Equal("VAIARIGA_:" & nRiga, h.lstEventi.Last.strTipo)
    dtrAna("pa2_rigarg") = 2
    Assert.True(h.oPrin.ControllaPriana2(), h.Messaggi())
    Assert.False(h.oPrin.TestPresalva("N"))
    Assert.Contains("chiave di attivazione", Ultimo(h))
    Assert.True(h.oPrin.Salva("N"), h.Messaggi())
    ds = Apri(h, "17/02/2026", lNumreg, 128)
    Assert.Equal(-300D, CDec(ds.Tables("PRIANA2").Rows(0)("pa2_importo")))
    ' The saved row is stamped with the operator's name.
    Assert.Equal("test", CStr(ds.Tables("PRIANA2").Rows(0)("pa2_opnome")))
  End Sub

  <Fact>
  Public Sub StudiRichiedeIlPuntoAttivitaSuiContiCheLoVogliono()
    Dim h As New Host(fx)
    Dim lNumreg As Integer
    Dim ds As DataSet = NuovaGiroconto(h, "18/02/2026", lNumreg)
    ' ANADITACE of 2026 asks for the activity point (ae_stutpass) without the company flag.
    Assert.Equal("AS", h.oPrin.strGestPunto)
    Dim dtrCosto As DataRow = AggiungiRiga(ds, 5004, 300D, 0)
    AggiungiRiga(ds, 5001, 0, 300D)
    Assert.False(h.oPrin.TestPreSalvaStudi())
    ' The message names the account's description, its code and the 300 amount.
    Assert.Contains("Sul conto 'Spese di manutenzione' (5004) di importo 300", h.Messaggi())
    Assert.Contains("non è stato indicato il codice punto attività", h.Messaggi())
    dtrCosto("pn_codstsa") = 1
    ' Setting activity point 1 fills in its description, and then the check passes.
    Assert.Equal("Punto vendita centro", CStr(dtrCosto("xx_descss")))
    Assert.True(h.oPrin.TestPreSalvaStudi(), h.Messaggi())
  End Sub
End Class
