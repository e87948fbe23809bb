Imports System.Globalization

''' <summary>
''' Plays the host's part: opens the demo company with the journal-entry entity, prints every
''' event it raises (answering questions with YES) and what it loaded.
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
  End Sub

  Private Sub oPrin_RemoteEvent(ByVal sender As Object, ByRef e As NTSEventArgs) Handles oPrin.RemoteEvent
    Console.WriteLine("[" & e.strTipo & "] " & e.strMessage)
    If e.strTipo.StartsWith("MSG_") Then e.RetValue = "YES"
  End Sub
End Module
