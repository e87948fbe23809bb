Option Strict Off
Option Explicit On

Imports System.Globalization

''' <summary>
''' Helpers shared by every entity: value conversions that never fail, rounding, literals for the
''' DataTable.Select filters, grid-cell checks and the error handling of the Catch blocks.
''' Dates are text in the culture that the host sets (it-IT: dd/MM/yyyy).
''' </summary>
Public Module CLN__STD

  Public Enum TipoMovr
    Fattura = 0
    ContabilSenzaDoc = 1
  End Enum

  ''' <summary>Longest document, match or protocol series.</summary>
  Public ReadOnly SerieMaxLen As Integer = 10

  Private ReadOnly dtVuota As Date = New Date(1900, 1, 1)

  Public Function NTSCDec(ByVal oValue As Object) As Decimal
    Dim dRet As Decimal = 0
    If oValue Is Nothing OrElse TypeOf oValue Is DBNull Then Return 0
    If TypeOf oValue Is Boolean Then Return CDec(oValue)
    If TypeOf oValue Is String Then
      If Decimal.TryParse(CStr(oValue).Trim, NumberStyles.Any, CultureInfo.CurrentCulture, dRet) Then Return dRet
      Return 0
    End If
    Try
      Return Convert.ToDecimal(oValue, CultureInfo.CurrentCulture)
    Catch
      Return 0
    End Try
  End Function

  Public Function NTSCInt(ByVal oValue As Object) As Integer
    Return CInt(NTSCDec(oValue))
  End Function

  Public Function NTSCLng(ByVal oValue As Object) As Long
    Return CLng(NTSCDec(oValue))
  End Function

  Public Function NTSCStr(ByVal oValue As Object) As String
    If oValue Is Nothing OrElse TypeOf oValue Is DBNull Then Return ""
    Return oValue.ToString
  End Function

  Public Function NTSCDate(ByVal oValue As Object) As Date
    Dim dtRet As Date
    If oValue Is Nothing OrElse TypeOf oValue Is DBNull Then Return dtVuota
    If TypeOf oValue Is Date Then Return CDate(oValue)
    If Date.TryParse(oValue.ToString.Trim, CultureInfo.CurrentCulture, DateTimeStyles.None, dtRet) Then Return dtRet
    Return dtVuota
  End Function

  ''' <summary>The date as the host shows it (short date of the current culture).</summary>
  Public Function IntSetDate(ByVal strData As String) As String
    Return NTSCDate(strData).ToShortDateString
  End Function

  ''' <summary>A number written with a comma for decimals, as text of the current culture.</summary>
  Public Function IntSetNum(ByVal strNum As String) As String
    Dim dRet As Decimal = 0
    Decimal.TryParse(strNum.Trim.Replace(".", "").Replace(",", "."), NumberStyles.Any, CultureInfo.InvariantCulture, dRet)
    Return dRet.ToString(CultureInfo.CurrentCulture)
  End Function

  ''' <summary>Rounds half away from zero to nDec decimals.</summary>
  Public Function ArrDbl(ByVal dValue As Decimal, ByVal nDec As Integer) As Decimal
    Return Math.Round(dValue, nDec, MidpointRounding.AwayFromZero)
  End Function

  ''' <summary>Rounds up (away from zero) to nDec decimals.</summary>
  Public Function ArrDblEcc(ByVal dValue As Decimal, ByVal nDec As Integer) As Decimal
    Dim dScale As Decimal = CDec(Math.Pow(10, nDec))
    Return Math.Sign(dValue) * Math.Ceiling(Math.Abs(dValue) * dScale) / dScale
  End Function

  ''' <summary>Last day of the month of the date, as text.</summary>
  Public Function FineMese(ByVal strData As String) As String
    Dim dtData As Date = NTSCDate(strData)
    Return New Date(dtData.Year, dtData.Month, Date.DaysInMonth(dtData.Year, dtData.Month)).ToShortDateString
  End Function

  Public Function CStrSQL(ByVal oValue As Object) As String
    Return "'" & NTSCStr(oValue).Replace("'", "''") & "'"
  End Function

  Public Function CDataSQL(ByVal oValue As Object) As String
    Return "#" & NTSCDate(oValue).ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) & "#"
  End Function

  Public Function CDblSQL(ByVal oValue As Object) As String
    Return NTSCDec(oValue).ToString(CultureInfo.InvariantCulture)
  End Function

  Public Function ValoriUguali(ByVal strValue1 As String, ByVal strValue2 As String) As Boolean
    Return strValue1 = strValue2
  End Function

  ''' <summary>True when the proposed value fits the column's type and length; else strErr tells why.</summary>
  Public Function CheckCellaShort(ByVal e As DataColumnChangeEventArgs, ByRef strErr As String) As Boolean
    Dim oValue As Object = e.ProposedValue
    strErr = ""
    If oValue Is Nothing OrElse TypeOf oValue Is DBNull Then Return True
    If e.Column.DataType Is GetType(String) Then
      If e.Column.MaxLength > 0 AndAlso oValue.ToString.Length > e.Column.MaxLength Then
        strErr = "Il valore '" & oValue.ToString & "' supera la lunghezza massima (" & e.Column.MaxLength & ") della colonna " & e.Column.ColumnName
        Return False
      End If
      Return True
    End If
    Try
      Convert.ChangeType(oValue, e.Column.DataType, CultureInfo.CurrentCulture)
      Return True
    Catch
      strErr = "Il valore '" & oValue.ToString & "' non è valido per la colonna " & e.Column.ColumnName
      Return False
    End Try
  End Function

  ''' <summary>The series trimmed to SerieMaxLen; an empty series becomes a blank.</summary>
  Public Function TestSerieMaxLen(ByVal strSerie As String, ByVal bMessaggio As Boolean) As String
    If strSerie = "" Then Return " "
    If strSerie.Length > SerieMaxLen Then Return strSerie.Substring(0, SerieMaxLen)
    Return strSerie
  End Function

  ''' <summary>The reduced edition: this library is the full one.</summary>
  Public Function IsBis() As Boolean
    Return False
  End Function

  ''' <summary>Errors go back to the caller as an NTSException rather than as a message event.</summary>
  Public Function GestErrorCallThrow() As Boolean
    Return True
  End Function

  ''' <summary>The text of an error for the user: an NTSException keeps its own message.</summary>
  Public Function GestError(ByVal oErr As Object, ByVal oSender As Object, Optional ByVal strNote As String = "", _
                            Optional ByVal strInfoError As String = "", Optional ByVal strExtra As String = "", _
                            Optional ByVal bLog As Boolean = True) As String
    If TypeOf oErr Is NTSException Then Return CType(oErr, NTSException).Message
    Dim strMsg As String = If(TypeOf oErr Is Exception, CType(oErr, Exception).ToString, NTSCStr(oErr.Description))
    If oSender IsNot Nothing Then strMsg = oSender.GetType.Name & ": " & strMsg
    If strNote <> "" Then strMsg &= vbCrLf & strNote
    If strInfoError <> "" Then strMsg &= vbCrLf & strInfoError
    Return strMsg
  End Function

End Module
