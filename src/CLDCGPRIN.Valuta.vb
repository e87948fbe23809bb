Option Strict Off
Option Explicit On

Partial Public Class CLDCGPRIN

#Region " Currency "

  ''' <summary>Stores exchange rate dCambio for currency nCodValu at date strData (an existing rate of that day is replaced when bSovrascrivi).</summary>
  Public Overridable Function AggiornaCambio(ByVal nCodValu As Integer, ByVal strData As String, ByVal dCambio As Decimal, _
                                             ByVal bSovrascrivi As Boolean) As Boolean
    Execute("INSERT INTO cambi (cb_codvalu, cb_datcamb, cb_cambio) VALUES (@p0, @p1, @p2) ON CONFLICT (cb_codvalu, cb_datcamb) DO " & _
            If(bSovrascrivi, "UPDATE SET cb_cambio = excluded.cb_cambio", "NOTHING"), nCodValu, NTSCDate(strData), dCambio)
    Return True
  End Function

  ''' <summary>Returns the exchange rate of currency nCodValu valid at date strData (the latest rate on or before it; 0 when none).</summary>
  Public Overridable Function CercaCambioDiOggi(ByVal nCodValu As Integer, ByVal strData As String) As Decimal
    Return NTSCDec(GetValue("SELECT cb_cambio FROM cambi WHERE cb_codvalu = @p0 AND cb_datcamb <= @p1 ORDER BY cb_datcamb DESC LIMIT 1", _
                            nCodValu, NTSCDate(strData)))
  End Function

  ''' <summary>
  ''' Converts foreign amount dImpval of currency nCodValu into the base currency at rate dCambio
  ''' (the rate at dtData when dCambio is 0), multiplying or dividing as the currency says
  ''' (tb_divmol), rounded to the base currency's decimals; bCancel is set when no rate is found.
  ''' </summary>
  Public Overridable Function ConvImpValuta(ByVal strDitta As String, ByVal bInversa As Boolean, ByVal dImpval As Decimal, _
                                            ByVal nCodValu As Integer, ByVal dtData As Date, ByVal dCambio As Decimal, _
                                            Optional ByRef bCancel As Boolean = False) As Decimal
    If nCodValu = 0 Then Return dImpval
    If dCambio = 0 Then dCambio = CercaCambioDiOggi(nCodValu, dtData.ToShortDateString)
    If dCambio = 0 Then
      bCancel = True
      Return 0
    End If
    If NTSCStr(GetValue("SELECT tb_divmol FROM tabvalu WHERE tb_codvalu = @p0", nCodValu)) = "D" Then
      Return ArrDbl(dImpval / dCambio, TrovaNdec(0))
    End If
    Return ArrDbl(dImpval * dCambio, TrovaNdec(0))
  End Function

  ''' <summary>Returns the number of decimals of currency nCodValu (0 = base currency).</summary>
  Public Overridable Function TrovaNdec(ByVal nCodValu As Integer) As Integer
    If nCodValu = 0 Then Return oApp.NDecImporti
    Return NTSCInt(GetValue("SELECT tb_ndec FROM tabvalu WHERE tb_codvalu = @p0", nCodValu))
  End Function

#End Region

End Class
