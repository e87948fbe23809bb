Imports System.IO

''' <summary>J12-J13: open items of an invoice, their settlement, payment files (PT, MAV, PVR).</summary>
<Collection("db")>
Public Class ScadenzeTests
  Private ReadOnly fx As DbFixture

  Public Sub New(ByVal fixture As DbFixture)
    fx = fixture
  End Sub

  ''' <summary>Opens registration lNumreg (0 = new) of strDatreg as the screen does; the DataSet, or Nothing when refused.</summary>
  Private Shared Function Apri(ByVal h As Host, ByVal strDatreg As String, ByRef lNumreg As Integer) As DataSet
    Dim ds As DataSet = Nothing
    Dim nEscomp As Integer = 2026
    If Not h.oPrin.Apri(strDatreg, lNumreg, False, 0, 0, "A", ds, False, nEscomp) Then Return Nothing
    Return ds
  End Function

  ''' <summary>
  ''' Runs the selection of open items from a payment file as the screen does: SelezScadFase1 asks
  ''' the file through strEvento, the host answers with the path of a file holding the lines given.
  ''' </summary>
  Private Shared Function DaFile(ByVal h As Host, ByVal strEvento As String, ByVal bPt As Boolean, ByVal bMav As Boolean, _
                                 ByVal bPvr As Boolean, ByVal ParamArray aRighe() As String) As DataSet
    Dim strFile As String = Path.GetTempFileName()
    File.WriteAllLines(strFile, aRighe)
    h.dicRisposte(strEvento) = Function(e) strFile
    Dim dsTmp As New DataSet
    Dim lAbbAtt, lAbbPas, nRigaAbbuono As Integer
    Dim strTipoCF As String = "", strErr As String = ""
    h.oPrin.strDatreg = "28/02/2026" : h.oPrin.lNumeroReg = 77
    Try
      Assert.True(h.oPrin.SelezScadFase1(Nothing, False, bPt, bMav, bPvr, lAbbAtt, lAbbPas, nRigaAbbuono, dsTmp, strTipoCF, strErr, False, False), _
                  strErr & h.Messaggi())
    Finally
      File.Delete(strFile)
    End Try
    Return dsTmp
  End Function

  <Fact>
  Public Sub FilePvrSaldaLaRataTrovataESegnalaQuellaSenzaScadenza()
    Dim h As New Host(fx)
    ' Layout 1: account 13001, year 26, series 00, partita 1, instalment 1, EUR 610.00; the second
    ' record names instalment 9, which does not exist.
    Dim strRec As String = "01" & New String("0"c, 3) & "1" & New String("0"c, 17) & "000013001" & "26" & "00" & "00001" & "{0}" & "0" & "EUR" & "000000061000"
    Dim ds As DataSet = DaFile(h, "VISSELPVR:", False, False, True, String.Format(strRec, "01"), String.Format(strRec, "09"))
    Dim dtt As DataTable = ds.Tables("SCADEN")
    Assert.Equal(1, dtt.Rows.Count)
    Assert.Equal(1, CInt(dtt.Rows(0)("sc_numrata")))
    Assert.Equal(610D, CDec(dtt.Rows(0)("sc_importo")))
    Assert.Equal("S", CStr(dtt.Rows(0)("sc_flsaldato")))
    Assert.Equal(77, CInt(dtt.Rows(0)("sc_rgsaldato")))
    Assert.Equal(0, CInt(dtt.Rows(0)("xx_ritenut")))
    Assert.Contains("Nessuna scadenza aperta", h.Messaggi())
  End Sub

  <Fact>
  Public Sub FileBancopostaConPrefissoAnnoEFileMavTrovanoLaRata()
    fx.Esegui("INSERT INTO scaden (codditt, sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_numrata, sc_darave, sc_importo, sc_importoda) " & _
              "VALUES ('PROVA', 13001, 2026, ' ', 202600001, 1, 'D', 250, 250);" & _
              "INSERT INTO settings (st_prog, st_sezione, st_sottosez, st_chiave, st_valore) VALUES " & _
              "('Bscgprin', 'Opzioni', '.', 'BancopostaAddAnnoNumdoc', '1'), ('Bscgprin', 'Opzioni', '.', 'BancopostaAddAnnoNumdocDaAnno', '2026'), " & _
              "('Bscgprin', 'Opzioni', '.', 'BancopostaAddAnnoNumdocAAnno', '2026')")
    Try
      Dim h As New Host(fx)
      h.oPrin.bGestBancoposta = True
      h.oPrin.strNumCCBancoPosta = "000012345678"
      h.oPrin.strSeriePartitaBancoposta = " "
      ' Bancoposta: current account at 16, paid 27/02/26 at 28, causal 896, 250.00, partita 1 of
      ' 2026 (202600001 with the year prefix), customer code 000123; the second line has another
      ' amount and is discarded.
      Dim strPt As String = New String(" "c, 15) & "000012345678" & "260227" & "896" & "{0}" & New String(" "c, 15) & "000001" & "2026" & "000123"
      Dim ds As DataSet = DaFile(h, "VISSELPT_:", True, False, False, String.Format(strPt, "0000025000"), String.Format(strPt, "0000099900"))
      Assert.Equal(1, ds.Tables("SCADEN").Rows.Count)
      Assert.Equal(202600001, CInt(ds.Tables("SCADEN").Rows(0)("sc_numpar")))
      ' M.AV.: header, a 14 record of 610.00, its 59 record with account, partita and instalment 2.
      Dim str14 As String = " 14" & New String(" "c, 25) & "07000" & "0000000061000"
      Dim str59 As String = " 59" & New String(" "c, 62) & "000013001" & "2026" & " " & "000001" & "02"
      ds = DaFile(h, "VISSELMAV:", False, True, False, " IM", str14, str59)
      Assert.Equal(2, CInt(ds.Tables("SCADEN").Rows(0)("sc_numrata")))
      Assert.Equal("S", CStr(ds.Tables("SCADEN").Rows(0)("sc_flsaldato")))
    Finally
      fx.Esegui("DELETE FROM scaden WHERE sc_numpar = 202600001; DELETE FROM settings WHERE st_chiave LIKE 'BancopostaAdd%'")
    End Try
  End Sub

End Class
