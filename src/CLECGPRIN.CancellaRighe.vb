' Handles the side effects of removing rows from the registration grids, working on the shared
' dataset dsShared and raising bPrinHasChanges after each change. A pre-check refuses to delete an
' account row when it has dual-accounting analytic movements and the registration date is not
' after the company's last analytic update date. The cascade then deletes that row's linked
' records in every module-specific table whose flag is on. The check must run before the cascade,
' because the cascade removes the PRIANA2 rows it inspects. Errors are rethrown or sent as remote
' events, depending on GestErrorCallThrow.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports SytaVan.CLE__STD

Imports System.Math
Imports System.Data.SqlTypes


Partial Public Class CLECGPRIN
	Inherits CLE__BASN
	
	'-----------------------------------------------------------------------
	'grvIvaCancellaRiga
	'-----------------------------------------------------------------------
	
	Public Overridable Sub grvIvaCancellaRiga(ByVal nRiga As Integer)
		
		Try
			' AcceptChanges finalises rows already marked Deleted in every table, so they leave
			' the dataset rather than stay pending.
			dsShared.AcceptChanges()
			bPrinHasChanges = True
		Catch ex As Exception
			
			If GestErrorCallThrow() Then
				Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
			End If
			
		End Try
	End Sub
	
	'-----------------------------------------------------------------------
	'TestPreGrvContrCancellaRigheCollegate
	'-----------------------------------------------------------------------
	
	Public Overridable Function TestPreGrvContrCancellaRigheCollegate(ByRef dtrContr As DataRow) As Boolean
		
		
		Try
			
			If bCa2 Then
				If dsShared.Tables("PRIANA2").Select("pa2_riga = " & dtrContr("pn_riga").ToString).Length > 0 Then
					' Uses the company's first row and the first PRIANA2 row of the table; equal
					' dates also block, e.g. last update and registration both on 31/03 gives
					' rejection.
					If CLN__STD.NTSCDate(dttDitta.Rows(0).Item("tb_dtulaca")) >= CLN__STD.NTSCDate(dsShared.Tables("PRIANA2").Rows(0).Item("pa2_datreg")) Then
						ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129235686104062500, "Riga non cancellabile: alla riga sono agganciati dei movimenti di Contabilità analitica 'Duplice contabile' e la data di registrazione non è successiva alla data ultimo aggiornamento contabilità analitica indicata in anagrafica ditta (|" & CLN__STD.NTSCDate(dttDitta.Rows(0).Item("tb_dtulaca")).ToShortDateString & "|)")))
						Return False
					End If
				End If
			End If
			
			' Reached when the module is off, no analytic rows match, or the registration is
			' later.
			Return True
			
		Catch ex As Exception
			
			If CLN__STD.GestErrorCallThrow() Then
				Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				' After this remote event the function ends without a Return, so it yields the
				' Boolean default False.
				ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
			End If
			
		End Try
	End Function
	
	'-----------------------------------------------------------------------
	'grvContrCancellaRigheCollegate
	'-----------------------------------------------------------------------
	Public Overridable Sub grvContrCancellaRigheCollegate(ByVal nPnriga As Integer)
		
		Dim vRows As DataRow() = Nothing
		Dim IndR As Integer = 0
		
		Try
			If bProfessionista Then
				' Professional-fee rows are matched on the registration's date, number and row,
				' with the date formatted by CDataSQL for the filter expression.
				vRows = dsShared.Tables("PRINCPAG").Select("rxp_datreg = " & CLN__STD.CDataSQL(strDatreg) & " AND rxp_numreg = " & lNumeroReg.ToString & " AND rxp_rigareg = " & nPnriga.ToString)
				For IndR = 0 To vRows.Length - 1
					vRows(IndR).Delete()
				Next
				
				vRows = dsShared.Tables("PRFATT").Select("rx_datreg = " & CLN__STD.CDataSQL(strDatreg) & " AND rx_numreg = " & lNumeroReg.ToString & " AND rx_rigareg = " & nPnriga.ToString)
				For IndR = 0 To vRows.Length - 1
					vRows(IndR).Delete()
				Next
			End If
			
			If bRitenute Then
				vRows = dsShared.Tables("PAGCOMP").Select("rtp_datreg = " & CLN__STD.CDataSQL(strDatreg) & " AND rtp_numreg = " & lNumeroReg.ToString & " AND rtp_rigareg = " & nPnriga.ToString)
				For IndR = 0 To vRows.Length - 1
					vRows(IndR).Delete()
				Next
				
				vRows = dsShared.Tables("RITENUT").Select("rt_datreg = " & CLN__STD.CDataSQL(strDatreg) & " AND rt_numreg = " & lNumeroReg.ToString & " AND rt_rigareg = " & nPnriga.ToString)
				For IndR = 0 To vRows.Length - 1
					vRows(IndR).Delete()
				Next
			End If
			
			If bCespiti Then
				vRows = dsShared.Tables("MOVCESP").Select("me_datregpn = " & CLN__STD.CDataSQL(strDatreg) & " AND me_numregpn = " & lNumeroReg.ToString & " AND me_rigaregpn = " & nPnriga.ToString)
				For IndR = 0 To vRows.Length - 1
					vRows(IndR).Delete()
				Next
			End If
			
			' The dual-accounting table takes precedence, so only one analytic table is cleared,
			' matched by row number alone.
			If bCa2 Then
				vRows = dsShared.Tables("PRIANA2").Select("pa2_riga = " & nPnriga.ToString)
				For IndR = 0 To vRows.Length - 1
					vRows(IndR).Delete()
				Next
			ElseIf bModCI Then 
				
				vRows = dsShared.Tables("PRIANA").Select("pa_riga = " & nPnriga.ToString)
				For IndR = 0 To vRows.Length - 1
					vRows(IndR).Delete()
				Next
				
			End If
			
			' Commits the deletions at once, so the removed linked rows no longer appear in later
			' Select calls.
			dsShared.AcceptChanges()
			bPrinHasChanges = True
			
		Catch ex As Exception
			
			If CLN__STD.GestErrorCallThrow() Then
				Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
			Else
				ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
			End If
			
		End Try
	End Sub
End Class
