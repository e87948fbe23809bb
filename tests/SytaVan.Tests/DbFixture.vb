Imports System.Globalization
Imports System.IO
Imports Npgsql

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh test database (the database of SYTAVAN_DB with "_test" added) made from
''' src/db/schema.sql and the demo company of examples/PrimaNota/ditta.sql.
''' </summary>
Public Class DbFixture
  Public ReadOnly strConnection As String

  Public Sub New()
    CultureInfo.DefaultThreadCurrentCulture = New CultureInfo("it-IT")
    CultureInfo.CurrentCulture = CultureInfo.DefaultThreadCurrentCulture
    Dim csb As New NpgsqlConnectionStringBuilder(If(Environment.GetEnvironmentVariable("SYTAVAN_DB"),
                                                    "Host=localhost;Username=postgres;Password=postgres;Database=sytavan"))
    csb.Database &= "_test"
    strConnection = csb.ConnectionString
    Dim strDb As String = csb.Database
    csb.Database = "postgres"
    Using conn As New NpgsqlConnection(csb.ConnectionString)
      conn.Open()
      Using cmd As New NpgsqlCommand("DROP DATABASE IF EXISTS " & strDb & " WITH (FORCE)", conn)
        cmd.ExecuteNonQuery()
      End Using
      Using cmd As New NpgsqlCommand("CREATE DATABASE " & strDb, conn)
        cmd.ExecuteNonQuery()
      End Using
    End Using
    Esegui(Path.Combine(Radice(), "src", "db", "schema.sql"))
    Esegui(Path.Combine(Radice(), "examples", "PrimaNota", "ditta.sql"))
  End Sub

  ''' <summary>Runs a statement or a file of statements on the test database.</summary>
  Public Sub Esegui(ByVal strSqlOFile As String)
    Using conn As New NpgsqlConnection(strConnection)
      conn.Open()
      Using cmd As New NpgsqlCommand(If(File.Exists(strSqlOFile), File.ReadAllText(strSqlOFile), strSqlOFile), conn)
        cmd.ExecuteNonQuery()
      End Using
    End Using
  End Sub

  Private Shared Function Radice() As String
    Dim strDir As String = AppContext.BaseDirectory
    Do Until File.Exists(Path.Combine(strDir, "src", "db", "schema.sql"))
      strDir = Path.GetDirectoryName(strDir.TrimEnd(Path.DirectorySeparatorChar))
    Loop
    Return strDir
  End Function
End Class

<CollectionDefinition("db")>
Public Class DbCollection
  Implements ICollectionFixture(Of DbFixture)
End Class

''' <summary>The entity as the host joins it, with every event it raises and the answers it gets.</summary>
Public Class Host
  Public ReadOnly oApp As CLE__APP
  Public ReadOnly oPrin As New CLECGPRIN
  Public ReadOnly lstEventi As New List(Of NTSEventArgs)
  ''' <summary>The answer to every question; "YES" unless a test says otherwise.</summary>
  Public strRisposta As String = "YES"
  ''' <summary>Answers to "VIS…:" and other requests, by the start of their kind.</summary>
  Public ReadOnly dicRisposte As New Dictionary(Of String, Func(Of NTSEventArgs, String))

  Public Sub New(ByVal fx As DbFixture, Optional ByVal strDitta As String = "PROVA")
    CultureInfo.CurrentCulture = New CultureInfo("it-IT")
    oApp = New CLE__APP(fx.strConnection)
    oApp.User.Nome = "test"
    AddHandler oPrin.RemoteEvent, AddressOf OnEvento
    oPrin.strDittaCorrente = strDitta
    oPrin.Init(oApp, Nothing, New CLELBMENU(oApp), "", False, "", "")
    Assert.True(oPrin.LeggiDatiDitta(strDitta, Nothing), Messaggi())
  End Sub

  Private Sub OnEvento(ByVal sender As Object, ByRef e As NTSEventArgs)
    lstEventi.Add(e)
    Dim strTipo As String = e.strTipo
    Dim strChiave As String = dicRisposte.Keys.FirstOrDefault(Function(k) strTipo.StartsWith(k))
    If strChiave IsNot Nothing Then
      e.RetValue = dicRisposte(strChiave)(e)
    ElseIf e.strTipo.StartsWith("MSG_") Then
      e.RetValue = strRisposta
    End If
  End Sub

  ''' <summary>The messages for the user so far, one a line.</summary>
  Public Function Messaggi() As String
    Return String.Join(vbLf, lstEventi.Where(Function(e) e.strTipo = "").Select(Function(e) e.strMessage))
  End Function
End Class

''' <summary>What the host's screen does.</summary>
Public Module Griglie
  ''' <summary>Opens registration lNumreg (0 = new) of strDatreg of 2026; the DataSet, or Nothing when refused.</summary>
  Public Function Apri(ByVal h As Host, ByVal strDatreg As String, ByRef lNumreg As Integer) As DataSet
    Dim ds As DataSet = Nothing
    If Not h.oPrin.Apri(strDatreg, lNumreg, False, 0, 0, "A", ds, False, 2026) Then Return Nothing
    Return ds
  End Function

  ''' <summary>Adds a journal line as the grid does: a new row, then its cells.</summary>
  Public Function AggiungiRiga(ByVal ds As DataSet, ByVal lConto As Integer, ByVal dDare As Decimal, ByVal dAvere As Decimal) As DataRow
    Dim dtr As DataRow = ds.Tables("PRINOT").NewRow
    ds.Tables("PRINOT").Rows.Add(dtr)
    If lConto <> 0 Then dtr("pn_conto") = lConto
    If dDare <> 0 Then dtr("pn_dare") = dDare
    If dAvere <> 0 Then dtr("pn_avere") = dAvere
    Return dtr
  End Function
End Module
