''' <summary>Registrations in a foreign currency and exchange rates.</summary>
<Collection("db")>
Public Class ValutaTests
  Private ReadOnly fx As DbFixture

  Public Sub New(ByVal fixture As DbFixture)
    fx = fixture
  End Sub

  ''' <summary>A new invoice of 20/01/2026 (causal nCausale) to the USD customer 12003.</summary>
  Private Shared Function NuovaFattura(ByVal h As Host, Optional ByVal nCausale As Integer = 101) As DataSet
    Dim ds As DataSet = Nothing
    Dim lNumreg As Integer = 0
    Dim strDes As String = ""
    h.oPrin.nCodpagAcconti = 0
    Assert.True(h.oPrin.Apri("20/01/2026", lNumreg, False, 0, 0, "A", ds, False, 2026), h.Messaggi())
    Assert.True(h.oPrin.edCausale_Validated(nCausale, strDes), h.Messaggi())
    h.oPrin.lContoCF = 12003
    Assert.True(h.oPrin.edDatdoc_Validated("20/01/2026", True), h.Messaggi())
    Return ds
  End Function

  ''' <summary>A new journal line written as the grid does: currency, then the foreign amount.</summary>
  Private Shared Function Riga(ByVal ds As DataSet, ByVal nValuta As Integer, ByVal dImpval As Decimal) As DataRow
    Dim dtr As DataRow = ds.Tables("PRINOT").NewRow
    ds.Tables("PRINOT").Rows.Add(dtr)
    dtr("pn_codvalu") = nValuta
    dtr("xx_impvalda") = dImpval
    Return dtr
  End Function

  <Fact>
  Public Sub RegistrazioneInValutaConverteRigheERigheIvaAlCambio()
    Dim h As New Host(fx)
    Try
      Dim ds As DataSet = NuovaFattura(h)
      Dim strDes As String = ""
      Assert.True(h.oPrin.edValuta_Validated(1, strDes))
      Assert.Equal("USD", strDes)
      Assert.False(h.oPrin.edValuta_Validated(7, strDes))
      Assert.Contains("Codice valuta '7' inesistente", h.Messaggi())
      Assert.Equal(1, h.oPrin.nValuta)
      ' The rate of the day is proposed for the line: 1000.00 USD at 1.25 is 1250.00 on its side.
      Dim dtr As DataRow = Riga(ds, 1, 1000D)
      Assert.Equal(1.25D, CDec(dtr("pn_cambio")))
      Assert.Equal("USD", CStr(dtr("xx_desvalu")))
      Assert.Equal(1250D, CDec(dtr("xx_importoda")))
      Assert.Equal(1250D, CDec(dtr("pn_dare")))
      Assert.Equal(1000D, CDec(dtr("pn_dareval")))
      ' A second line in base currency only.
      Dim dtr2 As DataRow = ds.Tables("PRINOT").NewRow
      ds.Tables("PRINOT").Rows.Add(dtr2)
      dtr2("xx_importoda") = 50D
      Assert.Equal(50D, CDec(dtr2("pn_dare")))
      ' A line with a foreign credit amount typed in its credit column.
      Dim dtr3 As DataRow = ds.Tables("PRINOT").NewRow
      ds.Tables("PRINOT").Rows.Add(dtr3)
      dtr3("pn_codvalu") = 1
      dtr3("pn_avereval") = 400D
      Assert.Equal(500D, CDec(dtr3("pn_avere")))
      Assert.Equal("A", CStr(dtr3("pn_darave")))
      ' The header rate, refused for the rates table, then the VAT row in the foreign currency.
      h.strRisposta = "NO"
      Dim dTot As Decimal = 0
      Assert.True(h.oPrin.edCambio_Validated(1, 1.25D, "20/01/2026", dTot, 1220.67D), h.Messaggi())
      Assert.Equal(1525.84D, dTot)
      Dim dtrIva As DataRow = ds.Tables("MOVIVA").NewRow
      ds.Tables("MOVIVA").Rows.Add(dtrIva)
      dtrIva("mi_codiva") = 22
      dtrIva("mi_imponibval") = 1000.55D
      Assert.Equal(1250.69D, CDec(dtrIva("mi_imponib")))
      Assert.Equal(220.12D, CDec(dtrIva("mi_impval")))
      ' A new rate, accepted for the table, reconverts the lines and the VAT rows.
      h.strRisposta = "YES"
      Assert.True(h.oPrin.edCambio_Validated(1, 1.3D, "20/01/2026", dTot, 1220.67D), h.Messaggi())
      Assert.Equal(1.3D, h.oPrin.CercaCambioDiOggi(1, "20/01/2026"))
      Assert.Equal(1.25D, h.oPrin.CercaCambioDiOggi(1, "19/01/2026"))
      Assert.Equal(1300D, CDec(dtr("pn_dare")))
      Assert.Equal(50D, CDec(dtr2("pn_dare")))
      Assert.Equal(520D, CDec(dtr3("pn_avere")))
      Assert.Equal("A", CStr(dtr3("pn_darave")))
      Assert.Equal(1300.72D, CDec(dtrIva("mi_imponib")))
      Assert.Equal(220.12D, CDec(dtrIva("mi_impval")))
      Assert.Equal(286.16D, CDec(dtrIva("mi_importo")))
      ' A foreign VAT amount typed by the user is converted too.
      dtrIva("mi_impval") = 200D
      Assert.Equal(260D, CDec(dtrIva("mi_importo")))
    Finally
      fx.Esegui("DELETE FROM cambi WHERE cb_datcamb = '2026-01-20'")
    End Try
  End Sub

  <Fact>
  Public Sub BeniUsatiInValutaConservanoImponibileAlCambio()
    Dim h As New Host(fx)
    Try
      Dim ds As DataSet = NuovaFattura(h, 107)
      Dim strDes As String = ""
      Assert.True(h.oPrin.edRegiva1_Validated(2, 2026, strDes, False, False), h.Messaggi())
      Assert.Equal("S", h.oPrin.strMargine)
      Assert.True(h.oPrin.edValuta_Validated(1, strDes))
      h.strRisposta = "NO"
      Dim dTot As Decimal = 0
      Assert.True(h.oPrin.edCambio_Validated(1, 1.25D, "20/01/2026", dTot, 1000D), h.Messaggi())
      Dim dtrIva As DataRow = ds.Tables("MOVIVA").NewRow
      ds.Tables("MOVIVA").Rows.Add(dtrIva)
      dtrIva("mi_codiva") = 22
      dtrIva("mi_imponibval") = 1000D
      Assert.Equal(1250D, CDec(dtrIva("mi_imponib")))
      Assert.Equal(0D, CDec(dtrIva("mi_impval")))
      ' Under the margin scheme a new rate converts the taxable amount and keeps the foreign one.
      Assert.True(h.oPrin.edCambio_Validated(1, 1.3D, "20/01/2026", dTot, 1000D), h.Messaggi())
      Assert.Equal(1300D, CDec(dtrIva("mi_imponib")))
      Assert.Equal(1000D, CDec(dtrIva("mi_imponibval")))
      Assert.Equal(0D, CDec(dtrIva("mi_importo")))
    Finally
      fx.Esegui("DELETE FROM cambi WHERE cb_datcamb = '2026-01-20'")
    End Try
  End Sub
End Class
