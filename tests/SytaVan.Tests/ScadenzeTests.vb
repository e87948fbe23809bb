Imports System.IO
Imports System.Threading.Tasks

''' <summary>Open items of an invoice, their settlement, payment files (PT, MAV, PVR).</summary>
<Collection("db")>
Public Class ScadenzeTests
  ''' <summary>
  ''' Shared database fixture of the "db" collection. Every test builds its own Host on it and uses
  ''' fx.Esegui to insert the rows it needs. Each test deletes those rows in a Finally block, so the
  ''' other tests see the seeded data unchanged.
  ''' </summary>
  Private ReadOnly fx As DbFixture

  ''' <summary>
  ''' xUnit passes in the collection fixture, so every test class in the "db" collection gets the
  ''' same DbFixture instance.
  ''' </summary>
  Public Sub New(ByVal fixture As DbFixture)
    fx = fixture
  End Sub

  ''' <summary>
  ''' Runs the selection of open items from a payment file as the screen does: SelezScadFase1 asks
  ''' the file through strEvento, the host answers with the path of a file holding the lines given.
  ''' </summary>
  Private Shared Function DaFile(ByVal h As Host, ByVal dtrCurr As DataRow, ByVal strEvento As String, ByVal bPt As Boolean, ByVal bMav As Boolean, _
                                 ByVal bPvr As Boolean, ByVal ParamArray aRighe() As String) As DataSet
    ' A fresh temporary file per call. The Finally block below deletes it even when the assertion
    ' fails.
    Dim strFile As String = Path.GetTempFileName()
    File.WriteAllLines(strFile, aRighe)
    ' The answer captures strFile. After the Finally block it points to a deleted file, so any
    ' test that triggers the same event again must register a new answer first, as the tests below
    ' do.
    h.dicRisposte(strEvento) = Function(e) strFile
    Dim dsTmp As New DataSet
    ' These locals are passed to SelezScadFase1 and never read again here, so values the selection
    ' writes into them are discarded.
    Dim lAbbAtt, lAbbPas, nRigaAbbuono As Integer
    Dim strTipoCF As String = "", strErr As String = ""
    ' The helper sets a registration date and number only when there is no current line. With a
    ' line, the date and number come from the caller's Apri.
    If dtrCurr Is Nothing Then h.oPrin.strDatreg = "28/02/2026" : h.oPrin.lNumeroReg = 77
    Try
      ' Selection must succeed. The failure text joins strErr with the host's messages, so a
      ' discarded record that makes the whole file fail shows up in the test output.
      Assert.True(h.oPrin.SelezScadFase1(dtrCurr, False, bPt, bMav, bPvr, lAbbAtt, lAbbPas, nRigaAbbuono, dsTmp, strTipoCF, strErr, False, False), _
                  strErr & h.Messaggi())
    Finally
      File.Delete(strFile)
    End Try
    ' The caller reads the selected instalments from the SCADEN table of this DataSet.
    Return dsTmp
  End Function

  ''' <summary>
  ''' Covers a PVR file end to end. Of two records that differ only in the instalment field, the one
  ''' for instalment 1 is selected and marked settled, and the other only yields a message. A file
  ''' whose only record is discarded makes the selection return False. The second phase then turns
  ''' the empty line into the customer's credit plus a bank debit line.
  ''' </summary>
  <Fact>
  Public Sub FilePvrSaldaLaRataTrovataESegnalaQuellaSenzaScadenza()
    Dim h As New Host(fx)
    Dim ds As DataSet = Apri(h, "28/02/2026", 0)
    Assert.True(h.oPrin.edCausale_Validated(202, ""), h.Messaggi())
    ' An empty line (account 0, no amounts) that the selection and SelezScadFase2 fill in.
    Dim dtrCurr As DataRow = AggiungiRiga(ds, 0, 0, 0)
    ' Layout 1: account 13001, year 26, series 00, partita 1, instalment 1, EUR 610.00; the second
    ' record names instalment 9, which does not exist.
    Dim strRec As String = "01" & New String("0"c, 3) & "1" & New String("0"c, 17) & "000013001" & "26" & "00" & "00001" & "{0}" & "0" & "EUR" & "000000061000"
    ' String.Format puts "01" and then "09" into the instalment placeholder, so the two lines
    ' differ only there.
    Dim dsTmp As DataSet = DaFile(h, dtrCurr, "VISSELPVR:", False, False, True, String.Format(strRec, "01"), String.Format(strRec, "09"))
    Dim dtt As DataTable = dsTmp.Tables("SCADEN")
    ' Only the record for instalment 1 survives; the one naming instalment 9 finds nothing.
    Assert.Equal(1, dtt.Rows.Count)
    ' The amount field "000000061000" ends in two decimal places, giving 610.00.
    Assert.Equal({1D, 610D}, {CDec(dtt.Rows(0)("sc_numrata")), CDec(dtt.Rows(0)("sc_importo"))})
    Assert.Equal("S", CStr(dtt.Rows(0)("sc_flsaldato")))
    ' The settled instalment is stamped with the number of the registration being built.
    Assert.Equal(h.oPrin.lNumeroReg, CInt(dtt.Rows(0)("sc_rgsaldato")))
    ' The discarded record only adds a message. The selection as a whole still succeeded, since
    ' the helper's assertion passed.
    Assert.Contains("Nessuna scadenza aperta", h.Messaggi())
    ' A file whose every record is discarded selects nothing.
    Dim strFile As String = Path.GetTempFileName()
    File.WriteAllLines(strFile, {String.Format(strRec, "09")})
    h.dicRisposte("VISSELPVR:") = Function(e) strFile
    Dim dsVuoto As New DataSet
    ' Literals stand in for the by-reference outputs. With every record discarded, the selection
    ' returns False.
    Assert.False(h.oPrin.SelezScadFase1(dtrCurr, False, False, False, True, 0, 0, 0, dsVuoto, "", ""))
    File.Delete(strFile)
    ' The file's collection becomes the customer's credit and the bank's debit.
    Assert.True(h.oPrin.SelezScadFase2(dtrCurr, False, 0, 0, -1, dsTmp, "", "", 3001, 0, False, False, 0, 0D), h.Messaggi())
    ' The account field "000013001" of the record becomes the line's account 13001, and the 610 is
    ' booked as a credit.
    Assert.Equal({13001D, 610D}, {CDec(dtrCurr("pn_conto")), CDec(dtrCurr("pn_avere"))})
    Assert.Equal(610D, CDec(ds.Tables("PRINOT").Select("pn_conto = 3001")(0)("pn_dare")))
  End Sub

  <Fact>
  Public Sub FilePvrParzialeSalvaIlResiduoDaIncassareCheUnSecondoFileSalda()
    fx.Esegui("INSERT INTO scaden (codditt, sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_numrata, sc_datreg, sc_numreg, sc_darave, sc_importo, sc_importoda) " & _
              "VALUES ('PROVA', 13001, 2026, ' ', 94, 2, '2026-01-20', 294, 'D', 610, 610)")
    Try
      ' Layout 1, partita 2026/ /94 of Rossi: 400.00 of instalment 2, then 210.00 of its remainder 12.
      Dim strRec As String = "01" & New String("0"c, 3) & "1" & New String("0"c, 17) & "000013001" & "26" & "00" & "00094" & "{0}" & "0" & "EUR" & "{1}"
      ' Each pair holds the instalment field and the amount field of one file: "02" with 400.00,
      ' then "12" with 210.00.
      For Each aFile() As String In {New String() {"02", "000000040000"}, New String() {"12", "000000021000"}}
        ' A new Host and registration per file. The second file can only find remainder 12 through
        ' what the first Salva wrote to the database.
        Dim h As New Host(fx)
        Dim ds As DataSet = Apri(h, "28/02/2026", 0)
        Assert.True(h.oPrin.edCausale_Validated(202, ""), h.Messaggi())
        Dim dtrCurr As DataRow = AggiungiRiga(ds, 0, 0, 0)
        Dim dsTmp As DataSet = DaFile(h, dtrCurr, "VISSELPVR:", False, False, True, String.Format(strRec, aFile(0), aFile(1)))
        ' The first file selects two rows (the settled 400 and the open remainder); the second
        ' selects just the remainder.
        Assert.Equal(If(aFile(0) = "02", 2, 1), dsTmp.Tables("SCADEN").Rows.Count)
        Assert.True(h.oPrin.SelezScadFase2(dtrCurr, False, 0, 0, -1, dsTmp, "", "", 3001, 0, False, False, 0, 0D), h.Messaggi())
        ' Each registration is saved before the next file is read. Salva with "N" saves; "D" is
        ' used elsewhere to delete.
        Assert.True(h.oPrin.Salva("N"), h.Messaggi())
      Next
      ' A separate Host reads the committed rows, independent of the registrations above.
      Dim dttRate As DataTable = New Host(fx).oPrin.oCldPrin.OpenRecordset("SELECT sc_numrata, sc_importo, sc_importoda, sc_flsaldato FROM scaden " & _
                                                                             "WHERE sc_conto = 13001 AND sc_numpar = 94 ORDER BY sc_numrata")
      ' Each instalment becomes "number amount amount-due flag". Instalment 2 keeps 400 of its
      ' 610, and remainder 12 holds 210, both with flag S.
      Assert.Equal({"2 400 400 S", "12 210 210 S"}, dttRate.AsEnumerable.Select(Function(r) String.Join(" ", r("sc_numrata"), CDec(r("sc_importo")).ToString("0"), _
                                                                                                       CDec(r("sc_importoda")).ToString("0"), r("sc_flsaldato"))).ToArray)
    Finally
      ' Filtering on partita 94 removes both the seeded instalment and remainder 12 created by the
      ' saves.
      fx.Esegui("DELETE FROM scaden WHERE sc_numpar = 94")
    End Try
  End Sub

  <Fact>
  Public Sub FileBancopostaConPrefissoAnnoEFileMavTrovanoLaRata()
    ' Partita 202600001 is the number that the year-prefix settings make out of year 2026 and
    ' partita 1. The three settings switch the prefix on for years 2026 through 2026.
    fx.Esegui("INSERT INTO scaden (codditt, sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_numrata, sc_darave, sc_importo, sc_importoda) " & _
              "VALUES ('PROVA', 13001, 2026, ' ', 202600001, 1, 'D', 250, 250);" & _
              "INSERT INTO settings (st_prog, st_sezione, st_sottosez, st_chiave, st_valore) VALUES " & _
              "('Bscgprin', 'Opzioni', '.', 'BancopostaAddAnnoNumdoc', '1'), ('Bscgprin', 'Opzioni', '.', 'BancopostaAddAnnoNumdocDaAnno', '2026'), " & _
              "('Bscgprin', 'Opzioni', '.', 'BancopostaAddAnnoNumdocAAnno', '2026')")
    Try
      Dim h As New Host(fx)
      ' These three properties configure the Bancoposta reading. The account number must equal the
      ' one written at position 16 of each line.
      h.oPrin.bGestBancoposta = True
      h.oPrin.strNumCCBancoPosta = "000012345678"
      h.oPrin.strSeriePartitaBancoposta = " "
      ' Bancoposta: current account at 16, paid 27/02/26 at 28, causal 896, 250.00, partita 1 of
      ' 2026 (202600001 with the year prefix), customer code 000123; the second line has another
      ' amount and is discarded.
      Dim strPt As String = New String(" "c, 15) & "000012345678" & "260227" & "896" & "{0}" & New String(" "c, 15) & "000001" & "2026" & "000123"
      ' Both lines are identical except for the amount. 0000025000 matches the seeded 250.00;
      ' 0000099900 does not and is dropped.
      Dim ds As DataSet = DaFile(h, Nothing, "VISSELPT_:", True, False, False, String.Format(strPt, "0000025000"), String.Format(strPt, "0000099900"))
      Assert.Equal(1, ds.Tables("SCADEN").Rows.Count)
      ' Year 2026 followed by partita 00001 gives 202600001, the seeded partita.
      Assert.Equal(202600001, CInt(ds.Tables("SCADEN").Rows(0)("sc_numpar")))
      ' M.AV.: header, a 14 record of 610.00, its 59 record with account, partita and instalment 2.
      Dim str14 As String = " 14" & New String(" "c, 25) & "07000" & "0000000061000"
      Dim str59 As String = " 59" & New String(" "c, 62) & "000013001" & "2026" & " " & "000001" & "02"
      ' The " IM" header comes first, then the 14 record with 610.00, then the 59 record that
      ' locates instalment 2 of partita 1 on account 13001.
      ds = DaFile(h, Nothing, "VISSELMAV:", False, True, False, " IM", str14, str59)
      Assert.Equal(2, CInt(ds.Tables("SCADEN").Rows(0)("sc_numrata")))
      Assert.Equal("S", CStr(ds.Tables("SCADEN").Rows(0)("sc_flsaldato")))
      ' A 14 record that the file ends before its 59 record is discarded.
      Dim strFile As String = Path.GetTempFileName()
      ' Only the header and a 14 record: the file ends before the matching 59 record.
      File.WriteAllLines(strFile, {" IM", str14})
      h.dicRisposte("VISSELMAV:") = Function(e) strFile
      ' The selection runs on a separate task, so a loop that never ends fails the Wait below
      ' instead of blocking the test run.
      Dim tsk As Task(Of Boolean) = Task.Run(Function() h.oPrin.SelezScadFase1(Nothing, False, False, True, False, 0, 0, 0, New DataSet, "", ""))
      ' Task.Wait with a timeout returns False if the task has not finished within 10 seconds.
      Assert.True(tsk.Wait(10000))
      ' The selection completes and reports failure, with the message checked next.
      Assert.False(tsk.Result)
      Assert.Contains("non contiene gli estremi", h.Messaggi())
      File.Delete(strFile)
    Finally
      ' Removes the seeded instalment and every setting whose key starts with BancopostaAdd, as
      ' inserted above.
      fx.Esegui("DELETE FROM scaden WHERE sc_numpar = 202600001; DELETE FROM settings WHERE st_chiave LIKE 'BancopostaAdd%'")
    End Try
  End Sub

  ''' <summary>Writes instalment nRata of partita 2026/ /nNumpar of Rossi as the host's instalment grid does.</summary>
  Private Shared Function Rata(ByVal h As Host, ByVal nNumpar As Integer, ByVal nRata As Integer, ByVal dImporto As Decimal) As DataRow
    Dim dtr As DataRow = h.oPrin.dsShared.Tables("SCADEN").NewRow
    h.oPrin.dsShared.Tables("SCADEN").Rows.Add(dtr)
    dtr("sc_conto") = 13001 : dtr("sc_annpar") = 2026 : dtr("sc_alfpar") = " " : dtr("sc_numpar") = nNumpar
    dtr("sc_numrata") = nRata : dtr("sc_datsca") = New Date(2026, 2 + nRata, 28) : dtr("sc_darave") = "D"
    dtr("sc_importo") = dImporto : dtr("sc_importoda") = dImporto : dtr("sc_integr") = "N"
    dtr("sc_datreg") = CDate(h.oPrin.strDatreg) : dtr("sc_numreg") = h.oPrin.lNumeroReg
    Return dtr
  End Function

  ''' <summary>
  ''' An invoice of 1220 (1000 taxable on VAT code 50, plus a revenue line of 1000) whose
  ''' instalments come from the host's CALC_SCAD answer. The sum of 600 + 610 = 1210 is rejected
  ''' until it is corrected to 1220. After saving and reopening, two instalments total 1220.
  ''' Deleting the invoice after another registration settled instalment 1 leaves only that
  ''' instalment, now a negative credit.
  ''' </summary>
  <Fact>
  Public Sub FatturaConDueRateScritteDalHostSalvaERiapreUnaSommaDiversaERifiutata()
    Dim h As New Host(fx)
    ' Starts at 0. The test later reopens with this same variable, so it relies on Apri to put the
    ' new registration's number into it.
    Dim lNumreg As Integer = 0
    Dim ds As DataSet = Apri(h, "10/02/2026", lNumreg)
    Dim strDes As String = "", strNote As String = ""
    Assert.True(h.oPrin.edCausale_Validated(201, strDes), h.Messaggi())
    Assert.True(h.oPrin.edConto_Validated("13001", strDes, strNote), h.Messaggi())
    Assert.True(h.oPrin.edDatdoc_Validated("10/02/2026", True), h.Messaggi())
    ' And, unlike AndAlso, runs all three validations even if one returns False.
    Assert.True(h.oPrin.edAnnpar_Validated(2026) And h.oPrin.edAlfapar_Validated(" ") And h.oPrin.edNumpar_Validated(2), h.Messaggi())
    Assert.True(h.oPrin.edTotdoc_Validated(1220D), h.Messaggi())
    Dim dtrIva As DataRow = ds.Tables("MOVIVA").NewRow
    ds.Tables("MOVIVA").Rows.Add(dtrIva)
    dtrIva("mi_codiva") = 50
    dtrIva("mi_imponib") = 1000D
    AggiungiRiga(ds, 3010, 0, 1000D)
    ' A new document without instalments asks the host to compute them; it writes two, wrongly.
    Dim dtrRata1 As DataRow = Nothing
    ' The lambda keeps a reference to instalment 1 in dtrRata1, so the test can correct its amount
    ' later.
    h.dicRisposte("CALC_SCAD:") = Function(e)
                                    dtrRata1 = Rata(h, 2, 1, 600D)
                                    Rata(h, 2, 2, 610D)
                                    Return ""
                                  End Function
    ' A new document with no instalments triggers CALC_SCAD. Presave still fails, because the
    ' host's instalments do not add up.
    Assert.False(h.oPrin.TestPresalva("N"))
    ' The rows written to dsShared by the answer are visible in ds.
    Assert.Equal(2, ds.Tables("SCADEN").Rows.Count)
    ' The instalments now exist, so CALC_SCAD is not asked again. The message compares the total
    ' of 1220 with 600 + 610 = 1210 on account 13001.
    Assert.False(h.oPrin.TestPresalva("N"))
    Assert.Contains("(1220) e somma scadenze aperte (1210) diverse su conto di testata: 13001", h.Messaggi())
    ' 610 + 610 = 1220 now matches the document total.
    dtrRata1("sc_importo") = 610D : dtrRata1("sc_importoda") = 610D
    Assert.False(h.oPrin.TestPresalva("N"))
    ' Presave still returns False, and the last event is the activation-key message. Salva
    ' succeeds just below.
    Assert.Contains("chiave di attivazione", h.lstEventi.Last.strMessage)
    Assert.True(h.oPrin.Salva("N"), h.Messaggi())
    ' Reopening reads the instalments back from the database.
    ds = Apri(h, "10/02/2026", lNumreg)
    Assert.Equal(2, ds.Tables("SCADEN").Rows.Count)
    Assert.Equal(1220D, ds.Tables("SCADEN").AsEnumerable.Sum(Function(r) CDec(r("sc_importo"))))
    ' Deleted after another registration settled its first instalment, that one is reopened as the
    ' other's advance and the second removed.
    fx.Esegui("UPDATE scaden SET sc_flsaldato = 'S', sc_dtsaldato = '2026-02-27', sc_rgsaldato = 297 WHERE codditt = 'PROVA' AND sc_conto = 13001 AND " & _
              "sc_numpar = 2 AND sc_numrata = 1")
    ds = Apri(h, "10/02/2026", lNumreg)
    ' Deleting the invoice with a settled instalment raises MSG_CANCOK.
    Assert.True(h.oPrin.Salva("D"), h.Messaggi())
    Assert.Contains(h.lstEventi, Function(e) e.strTipo = "MSG_CANCOK")
    Dim dttRate As DataTable = h.oPrin.oCldPrin.OpenRecordset("SELECT * FROM scaden WHERE codditt = 'PROVA' AND sc_conto = 13001 AND sc_numpar = 2")
    ' Instalment 2 is removed. Instalment 1 stays, now registered under 297, open, on side A, with
    ' its 610 turned into -610.
    Assert.Equal(1, dttRate.Rows.Count)
    With dttRate.Rows(0)
      Assert.Equal(297, CInt(.Item("sc_numreg")))
      Assert.Equal("N", CStr(.Item("sc_flsaldato")))
      Assert.Equal("A", CStr(.Item("sc_darave")))
      Assert.Equal(-610D, CDec(.Item("sc_importo")))
    End With
  End Sub

  <Fact>
  Public Sub IncassoDaScadenzarioSaldaLaPrimaRataSalvaRiapreECancellandoLaRiapre()
    Dim h As New Host(fx)
    Dim lNumreg As Integer = 0
    Dim ds As DataSet = Apri(h, "28/02/2026", lNumreg)
    Dim strDes As String = ""
    Assert.True(h.oPrin.edCausale_Validated(202, strDes), h.Messaggi())
    ' From an empty line the host offers the due-date zoom; it answers with its filter, then ticks
    ' the first instalment as the zoom does.
    Dim dtrCurr As DataRow = AggiungiRiga(ds, 0, 0, 0)
    ' The answer is a filter whose conditions are separated by "§".
    h.dicRisposte("VISSELSCA:") = Function(e) "sc_conto = 13001§sc_annpar = 2026§sc_numpar = 1"
    Dim dsTmp As New DataSet
    Dim lAbbAtt, lAbbPas, nRigaAbbuono As Integer
    Dim strTipoCF As String = "", strErr As String = ""
    Assert.True(h.oPrin.SelezScadFase1(dtrCurr, False, False, False, False, lAbbAtt, lAbbPas, nRigaAbbuono, dsTmp, strTipoCF, strErr), strErr & h.Messaggi())
    ' Both instalments of partita 1 are returned; the test marks only the first as settled, as the
    ' zoom would.
    Assert.Equal(2, dsTmp.Tables("SCADEN").Rows.Count)
    ' The selection fills lAbbAtt with account 3030.
    Assert.Equal(3030, lAbbAtt)
    With dsTmp.Tables("SCADEN").Rows(0)
      .Item("sc_flsaldato") = "S" : .Item("sc_dtsaldato") = CDate("28/02/2026") : .Item("sc_rgsaldato") = lNumreg
    End With
    ' Only the marked instalment is booked: 610 as credit on 13001, and a 3001 debit line appended
    ' at the end.
    Assert.True(h.oPrin.SelezScadFase2(dtrCurr, False, lAbbAtt, lAbbPas, nRigaAbbuono, dsTmp, strTipoCF, strErr, 3001, 0, False, False, 0, 0D), strErr & h.Messaggi())
    Assert.Equal(13001, CInt(dtrCurr("pn_conto")))
    Assert.Equal(610D, CDec(dtrCurr("pn_avere")))
    ' Relies on SelezScadFase2 appending the cash line as the last row of PRINOT.
    Dim dtrCassa As DataRow = ds.Tables("PRINOT").Rows(ds.Tables("PRINOT").Rows.Count - 1)
    Assert.Equal(3001, CInt(dtrCassa("pn_conto")))
    Assert.Equal(610D, CDec(dtrCassa("pn_dare")))
    Assert.False(h.oPrin.TestPresalva("N"))
    Assert.Contains("chiave di attivazione", h.lstEventi.Last.strMessage)
    Assert.True(h.oPrin.Salva("N"), h.Messaggi())
    ds = Apri(h, "28/02/2026", lNumreg)
    ' After reopening, instalment 1 carries the flag S and this registration's number.
    Dim dtrRata As DataRow = ds.Tables("SCADEN").Select("sc_numrata = 1")(0)
    Assert.Equal("S", CStr(dtrRata("sc_flsaldato")))
    Assert.Equal(lNumreg, CInt(dtrRata("sc_rgsaldato")))
    ' Deleting the collection reopens the instalment.
    Assert.True(h.oPrin.Salva("D"), h.Messaggi())
    Dim dttDb As New DataTable
    Assert.True(h.oPrin.oCldPrin.GetScadenOpen("PROVA", "20/01/2026", 201, "N", dttDb))
    Assert.Equal(2, dttDb.Select("sc_flsaldato = 'N'").Length)
  End Sub

  ''' <summary>A new collection of 28/02/2026 (causal 202) with a line on partita 2026/ /nNumpar of Rossi and its bank line.</summary>
  Private Shared Function Incasso(ByVal h As Host, ByVal nNumpar As Integer, ByVal dImporto As Decimal) As DataSet
    Dim ds As DataSet = Apri(h, "28/02/2026", 0)
    Assert.True(h.oPrin.edCausale_Validated(202, ""), h.Messaggi())
    Dim dtr As DataRow = AggiungiRiga(ds, 13001, 0, 0)
    dtr("pn_annpar") = 2026 : dtr("pn_alfpar") = " " : dtr("pn_numpar") = nNumpar
    dtr("pn_avere") = dImporto
    AggiungiRiga(ds, 3001, dImporto, 0)
    Return ds
  End Function

  <Fact>
  Public Sub ControllaScadenzeChiudeSpezzaOCreaLaRataEAltrimentiRifiuta()
    fx.Esegui("INSERT INTO prinot (codditt, pn_datreg, pn_numreg, pn_riga, pn_conto, pn_darave, pn_dare, pn_importo, pn_annpar, pn_numpar, pn_scadenz) " & _
              "VALUES ('PROVA', '2026-01-25', 290, 1, 13001, 'D', 500, 500, 2026, 90, 'S');" & _
              "INSERT INTO scaden (codditt, sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_numrata, sc_datreg, sc_numreg, sc_darave, sc_importo, sc_importoda) " & _
              "VALUES ('PROVA', 13001, 2026, ' ', 90, 1, '2026-01-25', 290, 'D', 500, 500)")
    Try
      Dim h As New Host(fx)
      ' The whole partita collected: both open instalments are closed by the registration.
      Dim ds As DataSet = Incasso(h, 1, 1220D)
      Assert.False(h.oPrin.TestPresalva("N"))
      Assert.Contains("chiave di attivazione", h.lstEventi.Last.strMessage)
      Assert.Equal(2, ds.Tables("SCADEN").Select("sc_flsaldato = 'S' AND sc_rgsaldato = " & h.oPrin.lNumeroReg).Length)
      ' Part of a single instalment: it is split into a settled one and the rest.
      h.oPrin.bSaldaESpezzaAutScadenzaUnica = True
      ' 200 of partita 90's single 500 instalment. With the split flag on, instalment 1 keeps 500
      ' - 200 = 300, and a new instalment 2 of 200 is settled.
      ds = Incasso(h, 90, 200D)
      Assert.False(h.oPrin.TestPresalva("N"))
      Assert.Equal(300D, CDec(ds.Tables("SCADEN").Select("sc_numrata = 1")(0)("sc_importo")))
      Assert.Equal("S", CStr(ds.Tables("SCADEN").Select("sc_numrata = 2 AND sc_importo = 200")(0)("sc_flsaldato")))
      ' A new partita gets the default direct-remittance instalment.
      h.oPrin.nCodpagRDDefault = 201
      ' Partita 91 has no instalments. With nCodpagRDDefault set, one is created for the 300
      ' credit, stored as -300, with sc_codstpg 1.
      ds = Incasso(h, 91, 300D)
      Assert.False(h.oPrin.TestPresalva("N"))
      Assert.Contains("chiave di attivazione", h.lstEventi.Last.strMessage)
      Assert.Equal(-300D, CDec(ds.Tables("SCADEN").Select("sc_numpar = 91")(0)("sc_importo")))
      Assert.Equal(1, CInt(ds.Tables("SCADEN").Select("sc_numpar = 91")(0)("sc_codstpg")))
      ' Otherwise a balance that differs from the open instalments is refused.
      h.oPrin.bAutoCollegaScadenze = False
      ' With automatic linking off, 100 against the open 1220 of partita 1 is refused. The message
      ' formats the sum as 1.220,00.
      Incasso(h, 1, 100D)
      Assert.False(h.oPrin.TestPresalva("N"))
      Assert.Contains("e somma scadenze aperte (1.220,00) diverse sulla partita 1/", h.lstEventi.Last.strMessage)
    Finally
      fx.Esegui("DELETE FROM prinot WHERE pn_numreg = 290; DELETE FROM scaden WHERE sc_numpar = 90")
    End Try
  End Sub

  <Fact>
  Public Sub AccontoCreaLaRataEdELaFatturaLoSegnalaELoChiude()
    Dim h As New Host(fx)
    Dim lAcconto As Integer = 0
    Dim ds As DataSet = Apri(h, "05/02/2026", lAcconto)
    Assert.True(h.oPrin.edCausale_Validated(204, ""), h.Messaggi())
    Dim dtr As DataRow = AggiungiRiga(ds, 13001, 0, 0)
    dtr("pn_annpar") = 1900 : dtr("pn_alfpar") = "." : dtr("pn_numpar") = 999999999
    dtr("pn_avere") = 500D
    AggiungiRiga(ds, 3001, 500D, 0)
    Assert.False(h.oPrin.TestPresalva("N"))
    Assert.Contains("chiave di attivazione", h.lstEventi.Last.strMessage)
    Dim dtrAcc As DataRow = ds.Tables("SCADEN").Rows(0)
    Assert.Equal(-500D, CDec(dtrAcc("sc_importo")))
    Assert.Equal(201, CInt(dtrAcc("sc_codpaga")))
    Assert.True(h.oPrin.Salva("N"), h.Messaggi())
    Try
      ' An invoice to the same customer tells of the open advance, and the advances zoom closes it.
      Dim lNumreg As Integer = 0
      ds = Apri(h, "12/02/2026", lNumreg)
      Assert.True(h.oPrin.edCausale_Validated(201, ""), h.Messaggi())
      Assert.True(h.oPrin.edConto_Validated("13001", "", ""), h.Messaggi())
      ' Last with a predicate throws if no MSG_INFO event exists, which also fails the test.
      Assert.Contains("1900/./999999999/1 - 500,00", h.lstEventi.Last(Function(e) e.strTipo = "MSG_INFO").strMessage)
      ' These validations' results are not asserted; only the resulting lines are checked.
      h.oPrin.edAnnpar_Validated(2026) : h.oPrin.edNumpar_Validated(3) : h.oPrin.edTotdoc_Validated(1220D)
      AggiungiRiga(ds, 3010, 0, 1000D)
      Dim dsTmp As New DataSet
      Dim lAbbAtt, lAbbPas, nRigaAbbuono As Integer
      Dim strTipoCF As String = "", strErr As String = ""
      ' The final True switches the selection to the open advances of the header customer; there
      ' is no current line.
      Assert.True(h.oPrin.SelezScadFase1(Nothing, False, False, False, False, lAbbAtt, lAbbPas, nRigaAbbuono, dsTmp, strTipoCF, strErr, True), strErr)
      With dsTmp.Tables("SCADEN").Rows(0)
        .Item("sc_flsaldato") = "S" : .Item("sc_dtsaldato") = CDate("12/02/2026") : .Item("sc_rgsaldato") = lNumreg
      End With
      ' The second phase, also with the advances flag, builds the two 13001 lines checked below.
      Assert.True(h.oPrin.SelezScadFase2(Nothing, False, 0, 0, -1, dsTmp, strTipoCF, strErr, 0, 0, False, False, 0, 0D, True), strErr & h.Messaggi())
      Dim aRighe() As DataRow = ds.Tables("PRINOT").Select("pn_conto = 13001", "pn_riga")
      Assert.Equal(2, aRighe.Length)
      ' The invoice's partita 3 gets a credit of 500, reducing what the invoice leaves open.
      Assert.Equal({3, 500D, 0D}, {CInt(aRighe(0)("pn_numpar")), CDec(aRighe(0)("pn_avere")), CDec(aRighe(0)("pn_dare"))})
      ' The advance's partita gets the matching debit of 500, and its instalment is marked
      ' settled.
      Assert.Equal({999999999, 500D}, {CInt(aRighe(1)("pn_numpar")), CDec(aRighe(1)("pn_dare"))})
      Assert.Equal("S", CStr(ds.Tables("SCADEN").Select("sc_numpar = 999999999")(0)("sc_flsaldato")))
    Finally
      ' The saved advance is reopened and deleted even when an assertion above failed. AndAlso
      ' skips Salva if Apri fails.
      Assert.True(h.oPrin.Apri("05/02/2026", lAcconto, False, 0, 0, "A", ds, False, 2026) AndAlso h.oPrin.Salva("D"), h.Messaggi())
    End Try
  End Sub

  <Fact>
  Public Sub SelezioneRifiutaCausaleNonDiSaldoEScadenzeIvaDifferitaEUnAbbuonoVaSulSuoConto()
    Dim h As New Host(fx)
    Dim dsTmp As New DataSet
    Dim lAbbAtt, lAbbPas, nRigaAbbuono As Integer
    Dim strTipoCF As String = "", strErr As String = ""
    Dim ds As DataSet = Apri(h, "28/02/2026", 0)
    Assert.True(h.oPrin.edCausale_Validated(201, ""), h.Messaggi())
    ' Causal 201 is refused before any zoom; the reason is in strErr.
    Assert.False(h.oPrin.SelezScadFase1(AggiungiRiga(ds, 0, 0, 0), False, False, False, False, lAbbAtt, lAbbPas, nRigaAbbuono, dsTmp, strTipoCF, strErr))
    Assert.Contains("deve essere del tipo 'Saldo scadenze'", strErr)
    ' The instalments of a deferred-VAT invoice are taken out of the zoom of an ordinary collection.
    fx.Esegui("INSERT INTO prinot (codditt, pn_datreg, pn_numreg, pn_riga, pn_conto, pn_iednumregr) VALUES ('PROVA', '2026-01-27', 295, 1, 13001, 295);" & _
              "INSERT INTO scaden (codditt, sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_numrata, sc_datreg, sc_numreg, sc_importo) " & _
              "VALUES ('PROVA', 13001, 2026, ' ', 97, 1, '2026-01-27', 295, 100)")
    Try
      ds = Apri(h, "28/02/2026", 0)
      Assert.True(h.oPrin.edCausale_Validated(202, ""), h.Messaggi())
      h.dicRisposte("VISSELSCA:") = Function(e) "sc_numpar = 97"
      ' The only instalment of partita 97 belongs to registration 295, whose line carries
      ' pn_iednumregr. It is removed with an info message, so nothing is found.
      Assert.False(h.oPrin.SelezScadFase1(AggiungiRiga(ds, 0, 0, 0), False, False, False, False, lAbbAtt, lAbbPas, nRigaAbbuono, dsTmp, strTipoCF, strErr))
      Assert.Contains("IVA ad esegibilità differita", h.lstEventi.Last(Function(e) e.strTipo = "MSG_INFO").strMessage)
      Assert.Contains("Nessuna scadenza trovata", strErr)
    Finally
      ' Removes the seeded registration line and instalment whether or not the assertions passed.
      fx.Esegui("DELETE FROM prinot WHERE pn_numreg = 295; DELETE FROM scaden WHERE sc_numreg = 295")
    End Try
    ' Instalment 1 collected for 600: the zoom books the other 10 as a write-off.
    ds = Apri(h, "28/02/2026", 0)
    Assert.True(h.oPrin.edCausale_Validated(202, ""), h.Messaggi())
    Dim dtrCurr As DataRow = AggiungiRiga(ds, 0, 0, 0)
    h.dicRisposte("VISSELSCA:") = Function(e) "sc_conto = 13001§sc_numpar = 1§sc_numrata = 1"
    Assert.True(h.oPrin.SelezScadFase1(dtrCurr, False, False, False, False, lAbbAtt, lAbbPas, nRigaAbbuono, dsTmp, strTipoCF, strErr), strErr)
    Dim dtt As DataTable = dsTmp.Tables("SCADEN")
    ' ImportRow copies instalment 1 to make the second row that becomes the write-off.
    dtt.ImportRow(dtt.Rows(0))
    For Each dtr As DataRow In dtt.Rows
      dtr("sc_flsaldato") = "S" : dtr("sc_dtsaldato") = CDate("28/02/2026") : dtr("sc_rgsaldato") = h.oPrin.lNumeroReg
    Next
    dtt.Rows(0)("sc_importo") = 600D
    ' The copy becomes instalment 11 of 10 flagged as write-off, so 600 + 10 = 610, the
    ' instalment's full amount.
    dtt.Rows(1)("sc_numrata") = 11 : dtt.Rows(1)("sc_importo") = 10D : dtt.Rows(1)("xx_abbuono") = "S"
    ' The customer is credited with the full 610. The 10 goes as a debit to 3031 and the 600 to
    ' cash account 3001.
    Assert.True(h.oPrin.SelezScadFase2(dtrCurr, False, lAbbAtt, lAbbPas, nRigaAbbuono, dsTmp, strTipoCF, strErr, 3001, 0, False, False, 0, 0D), strErr & h.Messaggi())
    Assert.Equal(610D, CDec(dtrCurr("pn_avere")))
    Assert.Equal(10D, CDec(ds.Tables("PRINOT").Select("pn_conto = 3031")(0)("pn_dare")))
    Assert.Equal(600D, CDec(ds.Tables("PRINOT").Select("pn_conto = 3001")(0)("pn_dare")))
  End Sub

  <Fact>
  Public Sub IncassoInValutaRilevaLaDifferenzaCambio()
    ' Currency 59 with 2 decimals. The instalment stores both the amount (125) and the currency
    ' amount (100) at rate 1.25.
    fx.Esegui("INSERT INTO tabvalu (tb_codvalu, tb_desvalu, tb_ndec, tb_divmol) VALUES (59, 'GBP', 2, 'M');" & _
              "INSERT INTO scaden (codditt, sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_numrata, sc_datreg, sc_numreg, sc_darave, sc_importo, " & _
              "sc_importoda, sc_codvalu, sc_cambio, sc_impval, sc_impvalda) VALUES ('PROVA', 13001, 2026, ' ', 92, 1, '2026-01-22', 292, 'D', 125, 125, 59, 1.25, 100, 100)")
    Try
      Dim h As New Host(fx)
      Dim ds As DataSet = Apri(h, "28/02/2026", 0)
      Assert.True(h.oPrin.edCausale_Validated(202, ""), h.Messaggi())
      Assert.True(h.oPrin.edValuta_Validated(59, ""), h.Messaggi())
      ' The collection rate is set directly on oPrin, not through a validation.
      h.oPrin.dCambio = 1.2D
      ' 100 GBP booked at 1.25 are collected at 1.2: a loss of 5 on the exchange.
      Dim dtrCurr As DataRow = AggiungiRiga(ds, 0, 0, 0)
      h.dicRisposte("VISSELSCA:") = Function(e) "sc_numpar = 92"
      Dim dsTmp As New DataSet
      Dim lAbbAtt, lAbbPas, nRigaAbbuono As Integer
      Dim strTipoCF As String = "", strErr As String = ""
      Assert.True(h.oPrin.SelezScadFase1(dtrCurr, False, False, False, False, lAbbAtt, lAbbPas, nRigaAbbuono, dsTmp, strTipoCF, strErr), strErr)
      With dsTmp.Tables("SCADEN").Rows(0)
        .Item("sc_flsaldato") = "S" : .Item("sc_dtsaldato") = CDate("28/02/2026") : .Item("sc_rgsaldato") = h.oPrin.lNumeroReg
      End With
      Assert.True(h.oPrin.SelezScadFase2(dtrCurr, False, lAbbAtt, lAbbPas, nRigaAbbuono, dsTmp, strTipoCF, strErr, 3001, 0, False, False, 0, 0D), strErr & h.Messaggi())
      Assert.Equal({125D, 100D}, {CDec(dtrCurr("pn_avere")), CDec(dtrCurr("pn_avereval"))})
      Assert.Equal(5D, CDec(ds.Tables("PRINOT").Select("pn_conto = 3041")(0)("pn_dare")))
      ' The cash line is in the collection's currency.
      Dim dtrCassa As DataRow = ds.Tables("PRINOT").Select("pn_conto = 3001")(0)
      ' The cash line carries currency 59, 100 in currency and 100 × 1.2 = 120.
      Assert.Equal({59D, 100D, 120D}, {CDec(dtrCassa("pn_codvalu")), CDec(dtrCassa("pn_dareval")), CDec(dtrCassa("pn_dare"))})
    Finally
      fx.Esegui("DELETE FROM scaden WHERE sc_numpar = 92; DELETE FROM tabvalu WHERE tb_codvalu = 59")
    End Try
  End Sub

  <Fact>
  Public Sub CodicePvrTrovaIlFornitoreEAttivitaIvaPerCassaAvvisa()
    Dim h As New Host(fx)
    ' A 42-character slip in EUR: supplier code 010123456 (at our supplier), amount 125.50.
    Assert.True(h.oPrin.ImportPVR("21" & "0000012550" & New String("0"c, 20) & "010123456" & "0"), h.Messaggi())
    ' These are all the events, in order: account 13002, currency 0, and a total of 125,5 in
    ' decimal-comma form.
    Assert.Equal({"CONTO__CF:13002", "CODVALU_N:0", "TOTALEDOC:125,5"}, h.lstEventi.Select(Function(e) e.strTipo).ToArray)
    ' A short string with a letter finds no supplier, and the import returns False.
    Assert.False(h.oPrin.ImportPVR("99999X"))
    Assert.Contains("Non è stato trovato nessun fornitore", h.Messaggi())
    ' A new invoice whose VAT activity is cash-basis while its causal is not.
    Apri(h, "28/02/2026", 0)
    Assert.True(h.oPrin.edCausale_Validated(201, ""), h.Messaggi())
    Assert.True(h.oPrin.CheckIvaDiCassa())
    Assert.DoesNotContain("Iva per cassa", h.Messaggi())
    ' The change is undone in Finally, so activity 50 goes back to 'N' for the other tests.
    fx.Esegui("UPDATE tabatti SET tb_subforn = 'S' WHERE tb_codatti = 50")
    Try
      Assert.True(h.oPrin.CheckIvaDiCassa())
      Assert.Contains("causale NON di tipo 'Iva per cassa'", h.Messaggi())
    Finally
      fx.Esegui("UPDATE tabatti SET tb_subforn = 'N' WHERE tb_codatti = 50")
    End Try
  End Sub

  <Fact>
  Public Sub AccontoAlFornitoreChiusoDallaFatturaDAcquisto()
    fx.Esegui("INSERT INTO scaden (codditt, sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_numrata, sc_datreg, sc_numreg, sc_darave, sc_importo, sc_importoda) " & _
              "VALUES ('PROVA', 13002, 1900, '.', 999999999, 1, '2026-01-10', 293, 'D', 300, 300)")
    Try
      Dim h As New Host(fx)
      Dim ds As DataSet = Apri(h, "12/02/2026", 0)
      Assert.True(h.oPrin.edCausale_Validated(205, ""), h.Messaggi())
      Assert.True(h.oPrin.edConto_Validated("13002", "", ""), h.Messaggi())
      Assert.Contains("1900/./999999999/1 - 300,00", h.lstEventi.Last(Function(e) e.strTipo = "MSG_INFO").strMessage)
      h.oPrin.edAnnpar_Validated(2026) : h.oPrin.edNumpar_Validated(4) : h.oPrin.edTotdoc_Validated(610D)
      ' A 500 debit on account 3050, the invoice's only other line before the advance is applied.
      AggiungiRiga(ds, 3050, 500D, 0)
      Dim dsTmp As New DataSet
      Dim lAbbAtt, lAbbPas, nRigaAbbuono As Integer
      Dim strTipoCF As String = "", strErr As String = ""
      Assert.True(h.oPrin.SelezScadFase1(Nothing, False, False, False, False, lAbbAtt, lAbbPas, nRigaAbbuono, dsTmp, strTipoCF, strErr, True), strErr)
      With dsTmp.Tables("SCADEN").Rows(0)
        .Item("sc_flsaldato") = "S" : .Item("sc_dtsaldato") = CDate("12/02/2026") : .Item("sc_rgsaldato") = h.oPrin.lNumeroReg
      End With
      Assert.True(h.oPrin.SelezScadFase2(Nothing, False, 0, 0, -1, dsTmp, strTipoCF, strErr, 0, 0, False, False, 0, 0D, True), strErr & h.Messaggi())
      ' The supplier is debited on the invoice's partita and credited on the advance's, both lines of 300.
      Dim dtrFatt As DataRow = ds.Tables("PRINOT").Select("pn_conto = 13002 AND pn_numpar = 4")(0)
      Dim dtrAcc As DataRow = ds.Tables("PRINOT").Select("pn_conto = 13002 AND pn_numpar = 999999999")(0)
      Assert.Equal({300D, 300D}, {CDec(dtrFatt("pn_dare")), CDec(dtrFatt("xx_importoda"))})
      Assert.Equal({300D, 300D}, {CDec(dtrAcc("pn_avere")), CDec(dtrAcc("xx_importoda"))})
    Finally
      fx.Esegui("DELETE FROM scaden WHERE sc_numreg = 293")
    End Try
  End Sub

  <Fact>
  Public Sub PagamentoDiUnaNotulaConRitenutaRilevaLaRitenuta()
    fx.Esegui("INSERT INTO prinot (codditt, pn_datreg, pn_numreg, pn_riga, pn_conto, pn_darave, pn_avere, pn_importo, pn_annpar, pn_numpar, pn_scadenz) " & _
              "VALUES ('PROVA', '2026-01-26', 294, 1, 14001, 'A', 800, -800, 2026, 96, 'S');" & _
              "INSERT INTO ritenut (codditt, rt_progr, rt_datreg, rt_numreg, rt_rigareg, rt_conto, rt_annpar, rt_alfpar, rt_numpar, rt_codtpco, rt_7annoc, " & _
              "rt_7cdtri, rt_7totfat, rt_totdoc, rt_compens, rt_ritenut, rt_percomp, rt_perrite) VALUES ('PROVA', 294, '2026-01-26', 294, 1, 1, 2026, ' ', 96, " & _
              "1, 2026, '1040', 1000, 800, 1000, 200, 100, 20);" & _
              "INSERT INTO scaden (codditt, sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_numrata, sc_datreg, sc_numreg, sc_darave, sc_importo, sc_importoda) " & _
              "VALUES ('PROVA', 14001, 2026, ' ', 96, 1, '2026-01-26', 294, 'A', -800, 800)")
    Try
      Dim h As New Host(fx)
      Dim ds As DataSet = Apri(h, "28/02/2026", 0)
      Assert.True(h.oPrin.edCausale_Validated(203, ""), h.Messaggi())
      Dim dtrCurr As DataRow = AggiungiRiga(ds, 0, 0, 0)
      h.dicRisposte("VISSELSCA:") = Function(e) "sc_conto = 14001§sc_numpar = 96"
      Dim dsTmp As New DataSet
      Dim lAbbAtt, lAbbPas, nRigaAbbuono As Integer
      Dim strTipoCF As String = "", strErr As String = ""
      Assert.True(h.oPrin.SelezScadFase1(dtrCurr, False, False, False, False, lAbbAtt, lAbbPas, nRigaAbbuono, dsTmp, strTipoCF, strErr), strErr)
      ' The selection flags the instalment as belonging to a note with withholding.
      Assert.Equal(1, CInt(dsTmp.Tables("SCADEN").Rows(0)("xx_ritenut")))
      With dsTmp.Tables("SCADEN").Rows(0)
        .Item("sc_flsaldato") = "S" : .Item("sc_dtsaldato") = CDate("28/02/2026") : .Item("sc_rgsaldato") = h.oPrin.lNumeroReg
      End With
      Assert.True(h.oPrin.SelezScadFase2(dtrCurr, False, lAbbAtt, lAbbPas, nRigaAbbuono, dsTmp, strTipoCF, strErr, 3001, 4002, False, False, 0, 0D), strErr & h.Messaggi())
      ' The payment line becomes a withholding payment of the note, for its 200 of withholding.
      Assert.Equal(2, CInt(dtrCurr("pn_tipmovr")))
      Dim dtrPag As DataRow = ds.Tables("PAGCOMP").Rows(0)
      Assert.Equal({294D, 800D, 1D}, {CDec(dtrPag("rtp_progr")), CDec(dtrPag("rtp_imppag")), CDec(dtrPag("rtp_numrata"))})
      ' 1000 of fees minus the 800 paid leaves the 200 withheld.
      Assert.Equal(200D, h.oPrin.dTotRitenuta770)
    Finally
      ' Removes the note line, the withholding record and the instalment, all keyed by 294.
      fx.Esegui("DELETE FROM prinot WHERE pn_numreg = 294; DELETE FROM ritenut WHERE rt_progr = 294; DELETE FROM scaden WHERE sc_numreg = 294")
    End Try
  End Sub

  <Fact>
  Public Sub FatturaConRataSaldataDaAltraRegistrazioneChiedePrimaDiRiaprirla()
    ' The UPDATE matches on partita and instalment only, with no codditt filter.
    fx.Esegui("INSERT INTO prinot (codditt, pn_datreg, pn_numreg, pn_riga, pn_conto, pn_darave, pn_avere, pn_importo, pn_annpar, pn_numpar, pn_scadenz) " & _
              "VALUES ('PROVA', '2026-02-27', 296, 1, 13001, 'A', 610, -610, 2026, 1, 'S');" & _
              "UPDATE scaden SET sc_flsaldato = 'S', sc_dtsaldato = '2026-02-27', sc_rgsaldato = 296 WHERE sc_numpar = 1 AND sc_numrata = 1")
    Try
      Dim h As New Host(fx)
      ' Opens the existing invoice numbered 201 of 20/01/2026, the one whose two instalments the
      ' other tests use.
      Dim ds As DataSet = Apri(h, "20/01/2026", 201)
      h.oPrin.edTotdoc_Validated(1220D)
      Assert.Equal(2, ds.Tables("SCADEN").Rows.Count)
      ' The host drops the settled instalment: the user is asked before it is reopened.
      ds.Tables("SCADEN").Select("sc_numrata = 1")(0).Delete()
      ' The host refuses the confirmation, so TestPresalva must return False.
      h.dicRisposte("MSG_CANCOK") = Function(e) "CANCEL"
      Assert.False(h.oPrin.TestPresalva("M"))
      Assert.Contains("erano presenti delle scadenze saldate", h.lstEventi.Last.strMessage)
    Finally
      ' Reopens every instalment settled by 296, which undoes the UPDATE above, and removes the
      ' collection line.
      fx.Esegui("DELETE FROM prinot WHERE pn_numreg = 296; UPDATE scaden SET sc_flsaldato = 'N', sc_dtsaldato = NULL, sc_rgsaldato = 0 WHERE sc_rgsaldato = 296")
    End Try
  End Sub

End Class
