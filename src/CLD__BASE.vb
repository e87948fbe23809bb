Option Strict Off
Option Explicit On

Imports Npgsql

''' <summary>
''' Base data layer: the connection to the database of oApp (one of the pool for each statement,
''' the transaction's own between BeginTrans and its end), parameterised query helpers (the
''' values of a statement are @p0, @p1 … in the order given), a generic writer of DataTable
''' changes, code lookups, settings and column defaults.
''' </summary>
Public Class CLD__BASE

  ''' <summary>
  ''' Supplies the connection string used by every query and by the column cache key; Init must set
  ''' it before any other member is called.
  ''' </summary>
  Public oApp As CLE__APP
  ''' <summary>
  ''' Holds a connection only between BeginTrans and CommitTrans or RollbackTrans. Otherwise it is
  ''' Nothing, and Esegui opens a connection of its own for each statement.
  ''' </summary>
  Protected oConn As NpgsqlConnection
  ''' <summary>
  ''' While this is set, every helper call runs inside the same transaction on oConn.
  ''' </summary>
  Protected oTrans As NpgsqlTransaction
  ''' <summary>
  ''' Shared by all instances and keyed by connection string. Each entry holds the column list of
  ''' every table in the public schema. It is loaded once and never refreshed, so schema changes
  ''' made later in the process are not seen.
  ''' </summary>
  Private Shared dicColonne As New Dictionary(Of String, DataTable)

  Public Overridable Sub Init(ByRef App As CLE__APP)
    oApp = App
  End Sub

#Region "Query helpers"
  ''' <summary>Runs fEsegui on the statement with its values, on the transaction's connection or on one of the pool.</summary>
  Protected Function Esegui(Of T)(ByVal strSQL As String, ByVal aParams() As Object, ByVal fEsegui As Func(Of NpgsqlCommand, T)) As T
    ' With no transaction, oConn and oTrans are both Nothing and the connection is replaced below.
    Using cmd As New NpgsqlCommand(strSQL, oConn, oTrans)
      For i As Integer = 0 To aParams.Length - 1
        ' Parameter i is named p{i}, so it binds to @p{i} in the SQL. A Nothing value is sent as
        ' DBNull.
        cmd.Parameters.AddWithValue("p" & i, If(aParams(i), DBNull.Value))
      Next
      ' fEsegui must finish all its work on cmd before returning, because the command is disposed
      ' as soon as this call ends.
      If oTrans IsNot Nothing Then Return fEsegui(cmd)
      ' A fresh connection is opened and disposed for each statement outside a transaction, so
      ' there is no session state between calls.
      Using conn As New NpgsqlConnection(oApp.strConnectionString)
        conn.Open()
        cmd.Connection = conn
        Return fEsegui(cmd)
      End Using
    End Using
  End Function

  ''' <summary>The rows of a query, with the string columns' lengths of the database.</summary>
  Public Function OpenRecordset(ByVal strSQL As String, ByVal ParamArray aParams() As Object) As DataTable
    Return OpenRecordsetIn(New DataTable, strSQL, aParams)
  End Function

  ''' <summary>As OpenRecordset, into the table given (its rows emptied first).</summary>
  Public Function OpenRecordsetIn(ByVal dtt As DataTable, ByVal strSQL As String, ByVal ParamArray aParams() As Object) As DataTable
    dtt.Clear()
    ' Fill returns a row count here, which is ignored; the filled table is what matters.
    Esegui(strSQL, aParams, Function(cmd) New NpgsqlDataAdapter(cmd).Fill(dtt))
    For Each dtc As DataColumn In dtt.Columns
      If dtc.DataType Is GetType(String) Then
        ' Matches by column name alone, across all tables, and takes the largest length. For
        ' example, a name that is varchar(30) in one table and varchar(50) in another gets
        ' MaxLength 50.
        Dim dtrCol() As DataRow = ColonneTabella("").Select("column_name = " & CStrSQL(dtc.ColumnName) & " AND character_maximum_length > 0", "character_maximum_length DESC")
        ' String columns with no length in the catalogue, such as text, keep the MaxLength the
        ' adapter gave them.
        If dtrCol.Length > 0 Then dtc.MaxLength = NTSCInt(dtrCol(0)("character_maximum_length"))
      End If
    Next
    Return dtt
  End Function

  Public Function Execute(ByVal strSQL As String, ByVal ParamArray aParams() As Object) As Integer
    ' Returns the number of rows the statement affected.
    Return Esegui(strSQL, aParams, Function(cmd) cmd.ExecuteNonQuery())
  End Function

  Public Function GetValue(ByVal strSQL As String, ByVal ParamArray aParams() As Object) As Object
    ' ExecuteScalar gives Nothing when there are no rows and DBNull when the value is null.
    Dim oRet As Object = Esegui(strSQL, aParams, Function(cmd) cmd.ExecuteScalar())
    ' Both cases become DBNull, so callers such as GetSettingBusDitt test for DBNull only.
    Return If(oRet Is Nothing, DBNull.Value, oRet)
  End Function

  Public Sub BeginTrans()
    ' Opens a dedicated connection that stays open until CommitTrans or RollbackTrans.
    oConn = New NpgsqlConnection(oApp.strConnectionString)
    oConn.Open()
    oTrans = oConn.BeginTransaction()
  End Sub

  Public Sub CommitTrans()
    ' Needs a preceding BeginTrans. If Commit throws, ChiudiTrans is skipped, so the caller has to
    ' call RollbackTrans to release the connection.
    oTrans.Commit()
    ChiudiTrans()
  End Sub

  Public Sub RollbackTrans()
    ' Accepts the case of no open transaction, so it can be called unconditionally from error
    ' handlers.
    If oTrans IsNot Nothing Then oTrans.Rollback()
    ChiudiTrans()
  End Sub

  Private Sub ChiudiTrans()
    ' Clearing oTrans sends later Esegui calls back to one connection per statement.
    oTrans = Nothing
    If oConn IsNot Nothing Then oConn.Dispose()
    oConn = Nothing
  End Sub

  ''' <summary>
  ''' The columns of the database's tables (table_name, column_name, data_type,
  ''' character_maximum_length, column_default, is_key); strTabella "" gives those of every table.
  ''' </summary>
  Protected Function ColonneTabella(ByVal strTabella As String) As DataTable
    Dim dttTutte As DataTable = Nothing
    SyncLock dicColonne
      ' The first call for a connection string runs the catalogue query. Later calls, from any
      ' instance, reuse the cached table.
      If Not dicColonne.TryGetValue(oApp.strConnectionString, dttTutte) Then
        dttTutte = New DataTable
        Esegui( _
          "SELECT c.table_name::text AS table_name, c.column_name::text AS column_name, c.data_type::text AS data_type, " & _
          "c.character_maximum_length, c.column_default::text AS column_default, " & _
          "EXISTS (SELECT 1 FROM information_schema.key_column_usage k JOIN information_schema.table_constraints t " & _
          "ON t.constraint_name = k.constraint_name AND t.table_name = k.table_name AND t.constraint_type = 'PRIMARY KEY' " & _
          "WHERE k.table_name = c.table_name AND k.column_name = c.column_name) AS is_key " & _
          "FROM information_schema.columns c WHERE c.table_schema = 'public' ORDER BY c.table_name, c.ordinal_position", New Object() {}, _
          Function(cmd) New NpgsqlDataAdapter(cmd).Fill(dttTutte))
        ' The table is cached while the lock is still held, so concurrent first callers load it
        ' only once.
        dicColonne(oApp.strConnectionString) = dttTutte
      End If
    End SyncLock
    ' Returns the cached shared table itself, not a copy, so callers must not change it.
    If strTabella = "" Then Return dttTutte
    ' Clone copies only the structure. The matching rows are imported into it one by one.
    Dim dtt As DataTable = dttTutte.Clone
    ' The name is lowercased because PostgreSQL stores unquoted identifiers in lowercase in
    ' information_schema.
    For Each dtr As DataRow In dttTutte.Select("table_name = " & CStrSQL(strTabella.ToLower))
      dtt.ImportRow(dtr)
    Next
    Return dtt
  End Function

  ''' <summary>
  ''' Writes the changes of dtt to the database table strTabella: added rows are inserted,
  ''' modified rows updated and deleted rows removed by the table's primary key; columns that the
  ''' table lacks (xx_ helpers) are left out.
  ''' </summary>
  Public Sub ScriviTabella(ByVal dtt As DataTable, ByVal strTabella As String)
    ' The column list comes from the cache, so the schema is not queried again for each write.
    Dim dttCol As DataTable = ColonneTabella(strTabella)
    Dim lstCol As New List(Of String)
    Dim lstKey As New List(Of String)
    For Each dtrCol As DataRow In dttCol.Rows
      ' Only columns present both in the database table and in dtt are written. Extra DataTable
      ' columns are ignored.
      If dtt.Columns.Contains(dtrCol("column_name").ToString) Then
        lstCol.Add(dtrCol("column_name").ToString)
        If CBool(dtrCol("is_key")) Then lstKey.Add(dtrCol("column_name").ToString)
      End If
    Next
    ' Each changed row is sent as its own statement. Atomicity across rows depends on the caller
    ' having called BeginTrans first.
    For Each dtr As DataRow In dtt.Rows
      Dim lstPar As New List(Of Object)
      Dim strSQL As String = ""
      Select Case dtr.RowState
        Case DataRowState.Added
          For Each strCol As String In lstCol
            lstPar.Add(ValoreDb(dtr(strCol)))
          Next
          strSQL = "INSERT INTO " & strTabella & " (" & String.Join(", ", lstCol) & ") VALUES (" & _
                   String.Join(", ", lstCol.Select(Function(c, i) "@p" & i)) & ")"
        Case DataRowState.Modified
          For Each strCol As String In lstCol
            lstPar.Add(ValoreDb(dtr(strCol)))
          Next
          ' Every matched column is set, keys included. The WHERE placeholders continue the
          ' numbering: with three columns and the keys codditt and pn_numreg, the SET uses @p0 to
          ' @p2 and the WHERE uses codditt = @p3 AND pn_numreg = @p4.
          strSQL = "UPDATE " & strTabella & " SET " & String.Join(", ", lstCol.Select(Function(c, i) c & " = @p" & i)) & _
                   " WHERE " & CondizioneChiave(dtr, lstKey, lstPar)
        Case DataRowState.Deleted
          ' A deleted row exposes only its Original version. lstPar is empty here, so the key
          ' placeholders start at @p0.
          strSQL = "DELETE FROM " & strTabella & " WHERE " & CondizioneChiave(dtr, lstKey, lstPar)
        Case Else
          ' Unchanged and detached rows produce no statement.
          Continue For
      End Select
      ' AcceptChanges is not called here, so dtt keeps its row states after writing.
      Execute(strSQL, lstPar.ToArray)
    Next
  End Sub

  Private Function CondizioneChiave(ByVal dtr As DataRow, ByVal lstKey As List(Of String), ByVal lstPar As List(Of Object)) As String
    Dim lstCond As New List(Of String)
    For Each strCol As String In lstKey
      ' Numbering from lstPar.Count keeps each placeholder aligned with the value appended on the
      ' next line.
      lstCond.Add(strCol & " = @p" & lstPar.Count)
      ' The Original version is used so that a row whose key was edited is still found under its
      ' stored key.
      lstPar.Add(ValoreDb(dtr(strCol, DataRowVersion.Original)))
    Next
    Return String.Join(" AND ", lstCond)
  End Function

  Private Function ValoreDb(ByVal oValue As Object) As Object
    Return If(oValue Is Nothing, DBNull.Value, oValue)
  End Function
#End Region

  ''' <summary>The version of the database's schema.</summary>
  Public Overridable Sub GetDbVersion(ByRef nMajor As Integer, ByRef nMinor As Integer)
    Dim dtt As DataTable = OpenRecordset("SELECT dv_major, dv_minor FROM dbversion")
    ' With no row, nMajor and nMinor keep the values the caller passed in.
    If dtt.Rows.Count = 0 Then Return
    nMajor = NTSCInt(dtt.Rows(0)("dv_major"))
    nMinor = NTSCInt(dtt.Rows(0)("dv_minor"))
  End Sub

  ''' <summary>A setting of the program (settings rows of no company); strDefault when absent.</summary>
  Public Overridable Function GetSettingBus(ByVal strProg As String, ByVal strSezione As String, ByVal strSottosez As String, _
                                            ByVal strChiave As String, ByVal strDefault As String, ByVal strTipo As String, _
                                            ByVal strDefaultUtente As String) As String
    ' An empty company code selects the settings rows stored with an empty codditt.
    Return GetSettingBusDitt("", strProg, strSezione, strSottosez, strChiave, strDefault, strTipo, strDefaultUtente)
  End Function

  ''' <summary>A setting of the company; strDefault when absent.</summary>
  Public Overridable Function GetSettingBusDitt(ByVal strDitta As String, ByVal strProg As String, ByVal strSezione As String, _
                                                ByVal strSottosez As String, ByVal strChiave As String, ByVal strDefault As String, _
                                                ByVal strTipo As String, ByVal strDefaultUtente As String) As String
    ' The program, section, subsection and key are compared case-insensitively, but the company is
    ' compared exactly.
    Dim oValue As Object = GetValue("SELECT st_valore FROM settings WHERE codditt = @p0 AND upper(st_prog) = upper(@p1) AND " & _
                                    "upper(st_sezione) = upper(@p2) AND upper(st_sottosez) = upper(@p3) AND upper(st_chiave) = upper(@p4)", _
                                    strDitta, strProg, strSezione, strSottosez, strChiave)
    ' Both a missing row and a null st_valore fall back to strDefault.
    If TypeOf oValue Is DBNull Then Return strDefault
    Return oValue.ToString
  End Function

  ''' <summary>Gives the columns of ds.Tables(strTabella) the defaults of the database table.</summary>
  Public Overridable Sub SetTableDefaultValueFromDB(ByVal strTabella As String, ByRef ds As DataSet)
    Dim dtt As DataTable = ds.Tables(strTabella)
    For Each dtrCol As DataRow In ColonneTabella(strTabella).Rows
      Dim strDefault As String = NTSCStr(dtrCol("column_default"))
      If strDefault = "" OrElse Not dtt.Columns.Contains(dtrCol("column_name").ToString) Then Continue For
      ' Removes a trailing type cast; for example, 'N'::bpchar becomes 'N'.
      If strDefault.Contains("::") Then strDefault = strDefault.Substring(0, strDefault.LastIndexOf("::"))
      ' Removes surrounding parentheses; for example, (0) becomes 0.
      strDefault = strDefault.Trim("("c, ")"c)
      ' Removes the outer quotes and turns doubled quotes back into one; for example, 'it''s'
      ' becomes it's.
      If strDefault.StartsWith("'") Then strDefault = strDefault.Substring(1, strDefault.Length - 2).Replace("''", "'")
      With dtt.Columns(dtrCol("column_name").ToString)
        If .DataType Is GetType(Date) Then
          ' Dates are parsed with the invariant culture so that the result does not depend on the
          ' machine's regional settings.
          .DefaultValue = Date.Parse(strDefault, Globalization.CultureInfo.InvariantCulture)
        Else
          ' For example, "0" on a Decimal column becomes the default 0D.
          .DefaultValue = Convert.ChangeType(strDefault, .DataType, Globalization.CultureInfo.InvariantCulture)
        End If
      End With
    Next
  End Sub

  ''' <summary>
  ''' Looks a code up in the table of kind strTipo (ANAGRA accounts, TABCAUC causals, CIVA VAT
  ''' codes …) for the company; strTipoCod "N" a numeric code, "S" a text one. True when found:
  ''' strDescr gets its description and dttOut its row.
  ''' </summary>
  Public Overridable Function ValCodiceDb(ByVal strCodice As String, ByVal strDitta As String, ByVal strTipo As String, ByVal strTipoCod As String, _
                                          Optional ByRef strDescr As String = "", Optional ByRef dttOut As DataTable = Nothing, _
                                          Optional ByVal strP1 As String = "", Optional ByVal strP2 As String = "", Optional ByVal strP3 As String = "") As Boolean
    Dim strTabella As String = ""
    Dim strChiave As String = ""
    Dim strDescrCol As String = ""
    Dim strFiltro As String = ""
    ' The company is always @p0, and the code will be @p1.
    Dim lstPar As New List(Of Object) From {strDitta}
    Dim nCodice As Integer = 0

    Select Case strTipo.ToUpper
      Case "ANAGRA" : strTabella = "anagra" : strChiave = "an_conto" : strDescrCol = "an_descr1"
      Case "ANAGRAS" : strTabella = "anagra" : strChiave = "an_conto" : strDescrCol = "an_descr1" : strFiltro = " AND an_tipo = 'S'"
      Case "ANAGRACF" : strTabella = "anagra" : strChiave = "an_conto" : strDescrCol = "an_descr1" : strFiltro = " AND an_tipo IN ('C', 'F')"
      Case "CIVA", "TABCIVA" : strTabella = "tabciva" : strChiave = "tb_codciva" : strDescrCol = "tb_desciva"
      Case "TABCAUC" : strTabella = "tabcauc" : strChiave = "tb_codcauc" : strDescrCol = "tb_descauc"
      Case "TABESCO" : strTabella = "tabesco" : strChiave = "tb_codesco" : strDescrCol = "tb_desesco"
      Case "TABPECG" : strTabella = "tabpecg" : strChiave = "tb_codpecg" : strDescrCol = ""
      Case "TABPECE" : strTabella = "tabpece" : strChiave = "tb_codpece" : strDescrCol = ""
      Case "TABANAZ" : strTabella = "tabanaz" : strChiave = "codditt" : strDescrCol = "tb_azragsoc"
      Case "ANADITAC" : strTabella = "anaditac" : strChiave = "codditt" : strDescrCol = ""
      Case "ANADITACS" : strTabella = "anaditacs" : strChiave = "codditt" : strDescrCol = ""
      ' Forces a numeric code, whatever the caller passed as strTipoCod.
      Case "ANADITACE" : strTabella = "anaditace" : strChiave = "ae_escomp" : strDescrCol = "" : strTipoCod = "N"
      Case "ANADITASD" : strTabella = "anaditasd" : strChiave = "asd_codstsa" : strDescrCol = "asd_descr" : strFiltro = " AND asd_escomp = @p2"
      Case "ANAZIVA" : strTabella = "anaziva" : strChiave = "ai_anno" : strDescrCol = ""
      Case "TABVALU" : strTabella = "tabvalu" : strChiave = "tb_codvalu" : strDescrCol = "tb_desvalu"
      Case "TABCAMC" : strTabella = "tabcamc" : strChiave = "tb_codcamc" : strDescrCol = "tb_descamc"
      Case "TABUSAT" : strTabella = "tabusat" : strChiave = "tb_codusat" : strDescrCol = "tb_desusat"
      Case "TABRTAC" : strTabella = "tabrtac" : strChiave = "tb_codrtac" : strDescrCol = "tb_desrtac"
      Case "TABTRIB" : strTabella = "tabtrib" : strChiave = "tb_codtrib" : strDescrCol = "tb_destrib"
      Case "TABCAUS" : strTabella = "tabcaus" : strChiave = "tb_codcaus" : strDescrCol = "tb_descaus" : strFiltro = " AND tb_anno = @p2"
      Case "TABPAGA" : strTabella = "tabpaga" : strChiave = "tb_codpaga" : strDescrCol = "tb_despaga"
      Case "ANACESP" : strTabella = "anacesp" : strChiave = "ae_codcesp" : strDescrCol = "ae_descr1"
      Case Else
        Throw New NTSException("ValCodiceDb: tipo di codice sconosciuto " & strTipo)
    End Select

    If strTipoCod = "N" Then
      ' A non-numeric code returns False without querying, and strDescr and dttOut are left
      ' unchanged.
      If Not Integer.TryParse(strCodice.Trim, nCodice) Then Return False
      lstPar.Add(nCodice)
    Else
      lstPar.Add(strCodice)
    End If
    ' Only strP1 is used. It becomes the integer @p2 needed by the ANADITASD and TABCAUS filters.
    If strFiltro.Contains("@p2") Then lstPar.Add(NTSCInt(strP1))
    ' tabvalu has no company column, so a condition on @p0 alone replaces the company filter and
    ' keeps parameter 0 in use. When the caller passes dttOut, it is reused and its rows are
    ' cleared first.
    dttOut = OpenRecordsetIn(If(dttOut, New DataTable), "SELECT * FROM " & strTabella & " WHERE " & _
                             If(strTabella = "tabvalu", "@p0 = @p0", "codditt = @p0") & " AND " & strChiave & " = @p1" & strFiltro, lstPar.ToArray)
    If dttOut.Rows.Count = 0 Then
      strDescr = ""
      Return False
    End If
    ' Kinds with no description column give an empty description even when the code is found.
    strDescr = If(strDescrCol = "", "", NTSCStr(dttOut.Rows(0)(strDescrCol)))
    Return True
  End Function

  ''' <summary>
  ''' The intent declaration nAnnDic/lNumDic with the documents that use its ceiling: DICHINT its
  ''' row, PRINOT the customer/supplier line (pn_riga 1) of each registration linked to it with
  ''' pn_imponib the signed taxable amount (debit +, credit -) of its VAT rows whose code is of
  ''' type 3 (exempt, art. 8), TESTMAG (when bCollegaMG) the warehouse documents linked to it.
  ''' bErr is set when the declaration does not exist.
  ''' </summary>
  Public Overridable Function LeggiDatiPlafondDich(ByVal strDitta As String, ByVal strTipoAnagr As String, ByVal nAnnDic As Integer, ByVal lNumDic As Integer, _
                                                   ByVal bCollegaMG As Boolean, ByRef bErr As Boolean, ByRef dsOut As DataSet) As Boolean
    Dim dtt As DataTable
    If dsOut Is Nothing Then dsOut = New DataSet
    For Each strTab As String In New String() {"DICHINT", "PRINOT", "TESTMAG"}
      ' Removes tables left from an earlier call, so that reusing the same DataSet does not fail
      ' on a duplicate name.
      If dsOut.Tables.Contains(strTab) Then dsOut.Tables.Remove(strTab)
    Next
    dtt = OpenRecordset("SELECT * FROM dichint WHERE codditt = @p0 AND di_tipo = @p1 AND di_anno = @p2 AND di_numero = @p3", _
                        strDitta, strTipoAnagr, nAnnDic, lNumDic)
    dtt.TableName = "DICHINT"
    dsOut.Tables.Add(dtt)
    bErr = dtt.Rows.Count = 0
    ' A missing declaration still returns True, with bErr set and only the empty DICHINT table
    ' added.
    If bErr Then Return True
    ' For example, VAT rows of type 3 with D 1000 and A 200 give pn_imponib 800. A registration
    ' with no such rows gives 0 through coalesce.
    dtt = OpenRecordset("SELECT p.pn_datreg, p.pn_numreg, p.pn_conto, coalesce((SELECT sum(CASE WHEN m.mi_darave = 'D' THEN m.mi_imponib " & _
                        "ELSE -m.mi_imponib END) FROM moviva m JOIN tabciva c ON c.codditt = m.codditt AND c.tb_codciva = m.mi_codiva " & _
                        "WHERE m.codditt = p.codditt AND m.mi_datreg = p.pn_datreg AND m.mi_numreg = p.pn_numreg AND c.tb_tipiva = 3), 0) AS pn_imponib " & _
                        "FROM prinot p JOIN anagra a ON a.codditt = p.codditt AND a.an_conto = p.pn_conto " & _
                        "WHERE p.codditt = @p0 AND p.pn_riga = 1 AND p.pn_dianno = @p1 AND p.pn_dinumero = @p2 AND a.an_tipo = @p3 " & _
                        "ORDER BY p.pn_datreg, p.pn_numreg", strDitta, nAnnDic, lNumDic, strTipoAnagr)
    dtt.TableName = "PRINOT"
    dsOut.Tables.Add(dtt)
    ' When bCollegaMG is False, there is no TESTMAG table in dsOut at all.
    If bCollegaMG Then
      dtt = OpenRecordset("SELECT t.* FROM testmag t JOIN anagra a ON a.codditt = t.codditt AND a.an_conto = t.tm_conto " & _
                          "WHERE t.codditt = @p0 AND t.tm_dianno = @p1 AND t.tm_dinumero = @p2 AND a.an_tipo = @p3 " & _
                          "ORDER BY t.tm_anno, t.tm_serie, t.tm_numdoc", strDitta, nAnnDic, lNumDic, strTipoAnagr)
      dtt.TableName = "TESTMAG"
      dsOut.Tables.Add(dtt)
    End If
    Return True
  End Function

  ''' <summary>Whether the warehouse documents count on the intent declarations' ceilings (anaditac.ac_collmgdi = 'S').</summary>
  Public Overridable Function CollegaMGDI(ByVal strDitta As String) As Boolean
    ' A missing row or any value other than "S" gives False.
    Return NTSCStr(GetValue("SELECT ac_collmgdi FROM anaditac WHERE codditt = @p0", strDitta)) = "S"
  End Function

End Class
