Option Strict Off
Option Explicit On

''' <summary>Groups and sums the rows of a DataTable, as a SELECT … GROUP BY would.</summary>
Public Class CLEGROUPBY

  ''' <summary>
  ''' Fills dtOut with one row a group of the rows of dtIn that match strFilter. strSelect lists
  ''' columns and aggregates "sum|max|min|count|avg(column) as NAME"; strGroupBy the key columns
  ''' ("" makes one group of all the rows). No matching row gives no row.
  ''' </summary>
  Public Function NTSGroupBy(ByVal dtIn As DataTable, ByRef dtOut As DataTable, ByVal strSelect As String, _
                             ByVal strFilter As String, ByVal strGroupBy As String) As Boolean
    Dim strCampi() As String = strSelect.Split(","c)
    Dim strFunz(strCampi.Length - 1) As String
    Dim strColIn(strCampi.Length - 1) As String
    Dim strKey() As String = strGroupBy.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
    Dim dicGruppi As New Dictionary(Of String, List(Of DataRow))
    Dim i As Integer

    dtOut = New DataTable
    For i = 0 To strCampi.Length - 1
      Dim strCampo As String = strCampi(i).Trim
      Dim nPar As Integer = strCampo.IndexOf("("c)
      Dim strNome As String = strCampo
      If nPar > 0 Then
        strFunz(i) = strCampo.Substring(0, nPar).Trim.ToLower
        strColIn(i) = strCampo.Substring(nPar + 1, strCampo.IndexOf(")"c) - nPar - 1).Trim
        strNome = strCampo.Substring(strCampo.ToLower.LastIndexOf(" as ") + 4).Trim
      Else
        strFunz(i) = ""
        strColIn(i) = strCampo
      End If
      Select Case strFunz(i)
        Case "count" : dtOut.Columns.Add(strNome, GetType(Integer))
        Case "sum", "avg" : dtOut.Columns.Add(strNome, GetType(Decimal))
        Case Else : dtOut.Columns.Add(strNome, dtIn.Columns(strColIn(i)).DataType)
      End Select
    Next

    For Each dtrIn As DataRow In dtIn.Select(strFilter)
      Dim strChiave As String = ""
      For Each strCol As String In strKey
        strChiave &= dtrIn(strCol.Trim).ToString & ChrW(1)
      Next
      If Not dicGruppi.ContainsKey(strChiave) Then dicGruppi.Add(strChiave, New List(Of DataRow))
      dicGruppi(strChiave).Add(dtrIn)
    Next

    For Each lstRighe As List(Of DataRow) In dicGruppi.Values
      Dim dtrOut As DataRow = dtOut.NewRow
      For i = 0 To strCampi.Length - 1
        Dim nCol As Integer = i
        Dim valori = lstRighe.Select(Function(r) r(strColIn(nCol))).Where(Function(v) Not TypeOf v Is DBNull)
        Select Case strFunz(i)
          Case "" : dtrOut(i) = lstRighe(0)(strColIn(i))
          Case "count" : dtrOut(i) = valori.Count
          Case "sum" : dtrOut(i) = valori.Sum(Function(v) NTSCDec(v))
          Case "avg" : If valori.Any Then dtrOut(i) = valori.Average(Function(v) NTSCDec(v))
          Case "max" : If valori.Any Then dtrOut(i) = valori.Max
          Case "min" : If valori.Any Then dtrOut(i) = valori.Min
        End Select
      Next
      dtOut.Rows.Add(dtrOut)
    Next
    Return True
  End Function

End Class
