Option Strict Off
Option Explicit On

Partial Public Class CLDCGPRIN

#Region " Fixed assets "

  ''' <summary>Returns the highest movement line number (me_riga) recorded for asset lCodcesp.</summary>
  Public Overridable Function GetMaxRigaMovcesp(ByVal strDitta As String, ByVal lCodcesp As Integer) As Integer
    Throw New NotImplementedException("fixed assets")
  End Function

  ''' <summary>Tells whether asset lCodcesp has secondary assets linked to it.</summary>
  Public Overridable Function MovcespHasCespitiCollegati(ByVal strDitta As String, ByVal lCodcesp As Integer) As Boolean
    Throw New NotImplementedException("fixed assets")
  End Function

  ''' <summary>Tells whether asset lCodcesp is linked to a main asset.</summary>
  Public Overridable Function MovcespIsCespiteCollegato(ByVal strDitta As String, ByVal lCodcesp As Integer) As Boolean
    Throw New NotImplementedException("fixed assets")
  End Function

#End Region

#Region " Used goods "

  ''' <summary>Fills dttOut with the movements (mu_tipmov, mu_datregr …) of used-goods code nCodusat.</summary>
  Public Overridable Function GetMovusat(ByVal strDitta As String, ByVal nCodusat As Integer, ByRef dttOut As DataTable) As Boolean
    Throw New NotImplementedException("used goods")
  End Function

  ''' <summary>Tells whether used-goods code nCodusat has been sold in a registration other than this one.</summary>
  Public Overridable Function IsUsatCedutoInAltraReg(ByVal strDitta As String, ByVal strDatreg As String, ByVal lNumreg As Integer, _
                                                     ByVal nRiga As Integer, ByVal nCodusat As Integer) As Boolean
    Throw New NotImplementedException("used goods")
  End Function

#End Region

End Class
