Imports System.Globalization

''' <summary>
''' Plays the host's part: opens the demo company with the journal-entry entity, prints every
''' event it raises (answering questions with YES), changes and saves the saved registration and
''' the saved VAT invoice, then enters a new one and a collection of an invoice's first instalment, and shows what
''' TestPresalva says of them.
''' </summary>
Module Program
  Private WithEvents oPrin As CLECGPRIN

  Sub Main()
    CultureInfo.DefaultThreadCurrentCulture = New CultureInfo("it-IT")
    CultureInfo.CurrentCulture = CultureInfo.DefaultThreadCurrentCulture
    Dim oApp As New CLE__APP(If(Environment.GetEnvironmentVariable("SYTAVAN_DB"),
                                "Host=localhost;Username=postgres;Password=postgres;Database=sytavan"))
    oApp.User.Nome = "demo"
    oPrin = New CLECGPRIN
    oPrin.strDittaCorrente = "PROVA"
    oPrin.Init(oApp, Nothing, New CLELBMENU(oApp), "", False, "", "")
    If Not oPrin.LeggiDatiDitta("PROVA", Nothing) Then Return
    Console.WriteLine("Ditta " & oPrin.strDittaCorrente & ": " & oPrin.dttDitta.Rows(0)("tb_azragsoc").ToString)
    Console.WriteLine("  ritenute " & oPrin.bRitenute & ", IVA differita " & oPrin.nIvaDiff & ", ratei " & oPrin.bGestRatei &
                      ", chiusure " & oPrin.strTipoChiusure & ", conto IVA split payment " & oPrin.lContoIVASplitPayment)

    ' The saved registration: a line changed (both sides, so that it stays balanced), saved, reopened.
    Dim ds As DataSet = Nothing
    Dim lNumreg As Integer = 1
    If Not Apri("15/01/2026", lNumreg, ds) Then Return
    Stampa(ds, "Registrazione 15/01/2026 n. 1 aperta")
    Dim dImporto As Decimal = CDec(ds.Tables("PRINOT").Rows(0)("pn_dare")) + 100D
    ds.Tables("PRINOT").Rows(0)("pn_dare") = dImporto
    ds.Tables("PRINOT").Rows(1)("pn_avere") = dImporto
    Console.WriteLine("TestPresalva: " & oPrin.TestPresalva("M"))
    Console.WriteLine("Salva: " & oPrin.Salva("M"))
    If Not Apri("15/01/2026", lNumreg, ds) Then Return
    Stampa(ds, "Registrazione riaperta")

    ' The demo VAT invoice 20/01/2026 n. 201: the header shows its total (line 1, the customer's), the
    ' description of its lines is changed, it is saved and reopened with its VAT rows and protocol.
    lNumreg = 201
    If Not Apri("20/01/2026", lNumreg, ds) Then Return
    oPrin.edTotdoc_Validated(CDec(ds.Tables("PRINOT").Rows(0)("pn_dare")))
    For Each dtr As DataRow In ds.Tables("PRINOT").Select("pn_riga > 0")
      dtr("pn_descr") = "Fattura 1 del 20/01/2026, vendita merci"
    Next
    Console.WriteLine("TestPresalva: " & oPrin.TestPresalva("M"))
    Console.WriteLine("Salva: " & oPrin.Salva("M"))
    If Not Apri("20/01/2026", lNumreg, ds) Then Return
    Stampa(ds, "Fattura 20/01/2026 n. 201 riaperta, protocollo " & oPrin.nNumpro1)
    For Each dtr As DataRow In ds.Tables("MOVIVA").Rows
      Console.WriteLine(String.Format("  IVA {0} {1,6} cod. {2,3} {3,10:N2} {4,10:N2}  registro {5}{6} protocollo {7}", dtr("mi_riga"), dtr("mi_conto"),
                                      dtr("mi_codiva"), dtr("mi_imponib"), dtr("mi_importo"), dtr("mi_tregiva"), dtr("mi_nregiva"), dtr("mi_numpro")))
    Next

    ' A new registration with causal 2 and two lines: the licence refuses its save.
    lNumreg = 0
    If Not Apri("20/01/2026", lNumreg, ds) Then Return
    Dim strDescauc As String = ""
    Console.WriteLine("Nuova registrazione n. " & lNumreg & ", causale 2: " & oPrin.edCausale_Validated(2, strDescauc) & " " & strDescauc)
    For Each aRiga As Object() In {New Object() {1010, "pn_dare"}, New Object() {1000, "pn_avere"}}
      Dim dtr As DataRow = ds.Tables("PRINOT").NewRow
      ds.Tables("PRINOT").Rows.Add(dtr)
      dtr("pn_conto") = aRiga(0)
      dtr(CStr(aRiga(1))) = 250D
    Next
    Stampa(ds, "Nuova registrazione")
    Console.WriteLine("TestPresalva: " & oPrin.TestPresalva("N"))

    ' A collection (causal 202) of the first instalment of the demo invoice 20/01/2026 n. 201: the
    ' due-date zoom is answered with its filter and its first instalment ticked, as the screen does.
    lNumreg = 0
    If Not Apri("28/02/2026", lNumreg, ds) Then Return
    Console.WriteLine("Incasso n. " & lNumreg & ", causale 202: " & oPrin.edCausale_Validated(202, strDescauc) & " " & strDescauc)
    Dim dtrIncasso As DataRow = ds.Tables("PRINOT").NewRow
    ds.Tables("PRINOT").Rows.Add(dtrIncasso)
    strZoomScadenze = "sc_conto = 13001§sc_annpar = 2026§sc_numpar = 1"
    Dim dsScad As New DataSet
    Dim lAbbAtt, lAbbPas, nRigaAbbuono As Integer
    Dim strTipoCF As String = "", strErr As String = ""
    If Not oPrin.SelezScadFase1(dtrIncasso, False, False, False, False, lAbbAtt, lAbbPas, nRigaAbbuono, dsScad, strTipoCF, strErr) Then Return
    With dsScad.Tables("SCADEN").Rows(0)
      .Item("sc_flsaldato") = "S" : .Item("sc_dtsaldato") = CDate("28/02/2026") : .Item("sc_rgsaldato") = lNumreg
    End With
    If Not oPrin.SelezScadFase2(dtrIncasso, False, lAbbAtt, lAbbPas, nRigaAbbuono, dsScad, strTipoCF, strErr, 3001, 0, False, False, 0, 0D) Then Return
    Stampa(ds, "Incasso della prima rata")
    Console.WriteLine("TestPresalva: " & oPrin.TestPresalva("N"))
  End Sub

  ''' <summary>Opens registration lNumreg (0 = new) of strDatreg; no module is granted (masks 0).</summary>
  Private Function Apri(ByVal strDatreg As String, ByRef lNumreg As Integer, ByRef ds As DataSet) As Boolean
    Dim bCausale99 As Boolean
    Return oPrin.Apri(strDatreg, lNumreg, False, 0, 0, "A", ds, bCausale99, 2026)
  End Function

  Private Sub Stampa(ByVal ds As DataSet, ByVal strTitolo As String)
    Console.WriteLine(strTitolo & ":")
    For Each dtr As DataRow In ds.Tables("PRINOT").Rows
      Console.WriteLine(String.Format("  {0,2} {1,6} {2,-20} {3,10:N2} {4,10:N2} {5}", dtr("pn_riga"), dtr("pn_conto"), dtr("xx_conto"),
                                      dtr("pn_dare"), dtr("pn_avere"), dtr("pn_descr")))
    Next
  End Sub

  ''' <summary>The filter with which the due-date zoom answers.</summary>
  Private strZoomScadenze As String = ""

  Private Sub oPrin_RemoteEvent(ByVal sender As Object, ByRef e As NTSEventArgs) Handles oPrin.RemoteEvent
    Console.WriteLine("[" & e.strTipo & "] " & e.strMessage)
    If e.strTipo.StartsWith("MSG_") Then e.RetValue = "YES"
    If e.strTipo = "VISSELSCA:" Then e.RetValue = strZoomScadenze
  End Sub
End Module
