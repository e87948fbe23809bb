Option Strict Off
Option Explicit On

Partial Public Class CLDCGPRIN

#Region " Currency "

  ''' <summary>Stores exchange rate dCambio for currency nCodValu at date strData.</summary>
  Public Overridable Function AggiornaCambio(ByVal nCodValu As Integer, ByVal strData As String, ByVal dCambio As Decimal, _
                                             ByVal bSovrascrivi As Boolean) As Boolean
    Throw New NotImplementedException("currency")
  End Function

  ''' <summary>Returns the exchange rate of currency nCodValu valid at date strData.</summary>
  Public Overridable Function CercaCambioDiOggi(ByVal nCodValu As Integer, ByVal strData As String) As Decimal
    Throw New NotImplementedException("currency")
  End Function

  ''' <summary>Converts foreign amount dImpval of currency nCodValu into the base currency at rate dCambio (or the rate at dtData); bCancel is set when the conversion is refused.</summary>
  Public Overridable Function ConvImpValuta(ByVal strDitta As String, ByVal bInversa As Boolean, ByVal dImpval As Decimal, _
                                            ByVal nCodValu As Integer, ByVal dtData As Date, ByVal dCambio As Decimal, _
                                            Optional ByRef bCancel As Boolean = False) As Decimal
    Throw New NotImplementedException("currency")
  End Function

  ''' <summary>Returns the number of decimals of currency nCodValu (0 = base currency).</summary>
  Public Overridable Function TrovaNdec(ByVal nCodValu As Integer) As Integer
    If nCodValu = 0 Then Return oApp.NDecImporti
    Return NTSCInt(GetValue("SELECT tb_ndec FROM tabvalu WHERE tb_codvalu = @p0", nCodValu))
  End Function

#End Region

End Class
