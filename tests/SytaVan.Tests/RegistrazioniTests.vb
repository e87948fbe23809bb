''' <summary>J2-J8: registrations of the demo company (open, causal, lines, header, save, delete, lookups).</summary>
<Collection("db")>
Public Class RegistrazioniTests
  Private ReadOnly fx As DbFixture

  Public Sub New(ByVal fixture As DbFixture)
    fx = fixture
  End Sub

  ''' <summary>Opens registration lNumreg (0 = new) of strDatreg as the screen does; the DataSet, or Nothing when refused.</summary>
  Private Shared Function Apri(ByVal h As Host, ByVal strDatreg As String, ByRef lNumreg As Integer) As DataSet
    Dim ds As DataSet = Nothing
    Dim bCausale99 As Boolean
    Dim nEscomp As Integer = 2026
    h.oPrin.nCodpagAcconti = 0 ' GetCodpagAcconti belongs to the open-items area (not merged yet)
    If Not h.oPrin.Apri(strDatreg, lNumreg, False, 0, 0, "A", ds, bCausale99, nEscomp) Then Return Nothing
    Return ds
  End Function

  <Fact>
  Public Sub ApriNuovaRegistrazioneDaUnNumeroETutteLeTabelle()
    Dim h As New Host(fx)
    Dim lNumreg As Integer = 0
    Dim ds As DataSet = Apri(h, "20/01/2026", lNumreg)
    Assert.True(ds IsNot Nothing, h.Messaggi())
    Assert.True(lNumreg > 1)
    For Each strTab As String In {"PRINOT", "MOVIVA", "SCADEN", "PRIANA", "PRIANA2", "MOVUSAT", "PRFATT", "PRINCPAG", "RITENUT", "PAGCOMP", "MOVCESP"}
      Assert.Equal(0, ds.Tables(strTab).Rows.Count)
    Next
    Assert.Equal(200, ds.Tables("CAUCSET").Rows.Count)
    Assert.True(h.oPrin.bNew)
    Assert.Equal("D", CStr(ds.Tables("PRINOT").Columns("pn_darave").DefaultValue))
    Assert.Equal(GetType(Decimal), ds.Tables("PRINOT").Columns("xx_importoda").DataType)
    ' A date outside every fiscal year is refused with its message.
    lNumreg = 0
    Assert.Null(Apri(h, "10/10/2024", lNumreg))
    Assert.Contains("esercizio", h.Messaggi())
  End Sub

  <Fact>
  Public Sub ApriEsistenteCaricaRigheECausaleEInesistenteRifiuta()
    Dim h As New Host(fx)
    Dim lNumreg As Integer = 1
    Dim ds As DataSet = Apri(h, "15/01/2026", lNumreg)
    Assert.True(ds IsNot Nothing, h.Messaggi())
    Assert.Equal(2, ds.Tables("PRINOT").Rows.Count)
    Assert.Equal("Banca c/c", CStr(ds.Tables("PRINOT").Rows(0)("xx_conto")))
    Assert.Equal("Cassa", CStr(ds.Tables("PRINOT").Rows(0)("xx_descontrop")))
    Assert.Equal(500D, CDec(ds.Tables("PRINOT").Rows(1)("xx_importoda")))
    Assert.Equal(2, CInt(h.oPrin.dttTabcauc.Rows(0)("tb_codcauc")))
    Assert.Equal(2, h.oPrin.gnCrighe)
    Assert.Equal(2, h.oPrin.nCodCaucOpen)
    Assert.Equal(1010, CInt(ds.Tables("CAUCSET").Rows(0)("cs_cd")))
    Assert.False(h.oPrin.bNew)
    lNumreg = 999
    Assert.Null(Apri(h, "15/01/2026", lNumreg))
    Assert.Contains("Registrazione inesistente", h.Messaggi())
  End Sub

  <Fact>
  Public Sub SalvaModificaEConRiaperturaRestituisceIlSalvato()
    Dim h As New Host(fx)
    Dim lNumreg As Integer = 1
    Dim ds As DataSet = Apri(h, "15/01/2026", lNumreg)
    ds.Tables("PRINOT").Rows(0)("pn_dare") = 650D
    ds.Tables("PRINOT").Rows(1)("pn_avere") = 650D
    Assert.True(h.oPrin.PrinIsChanged())
    Assert.True(h.oPrin.TestPresalva("M"), h.Messaggi())
    Assert.True(h.oPrin.Salva("M"), h.Messaggi())
    ds = Apri(h, "15/01/2026", lNumreg)
    Assert.Equal(650D, CDec(ds.Tables("PRINOT").Rows(0)("pn_importo")))
    Assert.Equal(-650D, CDec(ds.Tables("PRINOT").Rows(1)("pn_importo")))
  End Sub

  ''' <summary>Adds a journal line as the grid does: a new row, then its cells.</summary>
  Private Shared Function AggiungiRiga(ByVal ds As DataSet, ByVal lConto As Integer, ByVal dDare As Decimal, ByVal dAvere As Decimal) As DataRow
    Dim dtr As DataRow = ds.Tables("PRINOT").NewRow
    ds.Tables("PRINOT").Rows.Add(dtr)
    dtr("pn_conto") = lConto
    If dDare <> 0 Then dtr("pn_dare") = dDare
    If dAvere <> 0 Then dtr("pn_avere") = dAvere
    Return dtr
  End Function

  <Fact>
  Public Sub SalvaNuovaDopoIlRifiutoDellaLicenzaERiapre()
    Dim h As New Host(fx)
    Dim lNumreg As Integer = 0
    Dim ds As DataSet = Apri(h, "21/01/2026", lNumreg)
    Dim strDes As String = ""
    Assert.True(h.oPrin.edCausale_Validated(2, strDes), h.Messaggi())
    Assert.Equal("Versamento in banca", strDes)
    AggiungiRiga(ds, 1010, 80D, 0)
    AggiungiRiga(ds, 1000, 0, 80D)
    Assert.False(h.oPrin.TestPresalva("N"))
    Assert.Contains("chiave di attivazione", h.lstEventi.Last.strMessage)
    Assert.True(h.oPrin.Salva("N"), h.Messaggi())
    Dim lNuovo As Integer = lNumreg
    ds = Apri(h, "21/01/2026", lNumreg)
    Assert.Equal(lNuovo, lNumreg)
    Assert.Equal(2, ds.Tables("PRINOT").Rows.Count)
    Assert.Equal("Cassa", CStr(ds.Tables("PRINOT").Rows(1)("xx_conto")))
    Assert.Equal(-80D, CDec(ds.Tables("PRINOT").Rows(1)("pn_importo")))
  End Sub
End Class
