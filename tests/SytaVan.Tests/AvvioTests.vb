''' <summary>Init and the company settings.</summary>
<Collection("db")>
Public Class AvvioTests
  ''' <summary>
  ''' Every test of the "db" collection shares this fixture's database, so a test that changes it
  ''' must put it back, as the version test does in its Finally block.
  ''' </summary>
  Private ReadOnly fx As DbFixture

  Public Sub New(ByVal fixture As DbFixture)
    fx = fixture
  End Sub

  <Fact>
  Public Sub InitCostruisceIlDataLayerELeggiDatiDittaLeggeLaDitta()
    ' The oPrin of a freshly built Host already holds the demo company's data and flags, which the
    ' assertions below read.
    Dim h As New Host(fx)
    Assert.IsType(Of CLDCGPRIN)(h.oPrin.oCldPrin)
    ' Assert.Same shows that oCldPrin and ocldBase are one object under two fields.
    Assert.Same(h.oPrin.ocldBase, h.oPrin.oCldPrin)
    Assert.Equal("Prova S.r.l.", CStr(h.oPrin.dttDitta.Rows(0)("tb_azragsoc")))
    Assert.True(h.oPrin.bRitenute)
    Assert.Equal(0, h.oPrin.nIvaDiff)
    Assert.True(h.oPrin.bGestRatei)
    Assert.Equal("S", h.oPrin.strTipoChiusure)
    ' The split-payment account comes from the counter-account code of the settings.
    Assert.Equal(2702, h.oPrin.lContoIVASplitPayment)
    Assert.False(h.oPrin.bCespiti)
  End Sub

  <Fact>
  Public Sub LeggiDatiDittaSenzaPersonalizzazioniRifiuta()
    ' Read after the demo company, whose settings it must not take.
    Dim h As New Host(fx)
    Assert.False(h.oPrin.LeggiDatiDitta("NESSUNA", Nothing))
    Assert.Contains("Personalizzazioni Contabilità Generale", h.Messaggi())
  End Sub

  <Fact>
  Public Sub InitRifiutaUnDatabaseTroppoVecchio()
    ' Lowering dv_minor to 8 makes the database older than Init accepts, and Init's message must
    ' name 21.9.
    fx.Esegui("UPDATE dbversion SET dv_minor = 8")
    Try
      Dim oPrin As New CLECGPRIN
      Dim oApp As New CLE__APP(fx.strConnection)
      ' Init is called directly, without Host, so the version check is the failure that surfaces.
      Dim ex As NTSException = Assert.Throws(Of NTSException)(Sub() oPrin.Init(oApp, Nothing, New CLELBMENU(oApp), "", False, "", ""))
      Assert.Contains("21.9", ex.Message)
    Finally
      ' Version 9 is restored even when an assertion fails, since the rest of the collection runs
      ' on the same database.
      fx.Esegui("UPDATE dbversion SET dv_minor = 9")
    End Try
  End Sub
End Class
