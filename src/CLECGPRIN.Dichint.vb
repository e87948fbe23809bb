' Passes two lookups on to oCldPrin with strDittaCorrente as the first argument and returns its
' Boolean result. Any exception goes through GestError and is either rethrown as NTSException or
' raised as a remote event, as GestErrorCallThrow decides.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Imports SytaVan.CLN_SQL
Imports SytaVan.CLN__STR
Imports SytaVan.CLNContab

Partial Public Class CLECGPRIN
    Inherits CLE__BASN

    'classe DLL di collegamento a DB (dichiarazione della varibile)

#Region "Funzioni di servizio"

    Public Overridable Function GetDichint(ByRef dsHldi As DataSet, ByVal lConto As Integer, ByVal strDatval As String) As Boolean

        Try

            ' dsHldi is passed ByRef, so the caller gets whatever oCldPrin puts into it.
            GetDichint = oCldPrin.GetDichint(strDittaCorrente, lConto, "T", False, False, True, strDatval, dsHldi)

        Catch ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ' Nothing is rethrown here, so the function returns False because GetDichint was
                ' never assigned.
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Function

    Public Overridable Function GetIntrac(ByVal strDatreg As String, ByVal lNumreg As Integer, ByRef lProgr As Integer) As Boolean

        Try

            ' lProgr is passed ByRef, so any value oCldPrin sets reaches the caller.
            GetIntrac = oCldPrin.GetIntrac(strDittaCorrente, strDatreg, lNumreg, lProgr)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ' As in GetDichint, this returns False when the error is raised as an event.
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If


        End Try

    End Function

#End Region

End Class
