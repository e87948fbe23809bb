' Validation handlers for the header of a VAT registration: the second VAT register, the protocol
' series and numbers of both registers, and the customer/supplier account. Each handler copies the
' entered value into the class's shared fields and runs checks through oCldPrin. It reports
' warnings, questions and values for the form through ThrowRemoteEvent; prefixed event codes such
' as "ALFPROT_2:" and "CONTO__CF:" carry a value back. edRegiva2_Validated fills the register-2
' activity and series fields that edAlfpro2_Validated, edNumpro2_Validated and
' ControllaSerieProt(2) then read. On an exception a handler either rethrows it as NTSException or
' raises the error text as an event and returns the default False.
Imports SytaVan.CLN__STD
Imports System.Windows.Forms
Partial Public Class CLECGPRIN
	Inherits CLE__BASN

#Region " Dichiarazioni "

  '-- Tab. causali

	'-- Tab. registri IVA

	'Campi collegati ai registri per il passaggio della validazione


#End Region

#Region " Event Handlers "
	''' <summary>
	''' Loads the activity row of register 2 for the year and copies its settings into the shared
	''' fields. It returns True without touching them when the register type is blank or
	''' bRegistrazIva is False. A False result means the register was refused; the three ByRef
	''' values tell the caller the activity description and which fields to lock.
	''' </summary>
	Public Overridable Function edRegiva2_Validated(ByVal nRegiva As Integer, ByVal nAnno As Integer, _
	ByRef strDesatti As String, ByRef bBloccaNumpro As Boolean, ByRef bBloccaNumregiva As Boolean) As Boolean

		Dim dtTabduri As New DataTable
    Dim bRefreshauz As Boolean

    Try


      ' Reset first, so every early return leaves the register-number field unlocked;
      ' bBloccaNumpro, by contrast, is assigned only once a row is found.
      bBloccaNumregiva = False
      If strTregiva2.Trim = "" Then
        Return True
      End If

      If bRegistrazIva = False Then
        Return True
      End If

      ' A zero register number is refused only for a new entry; on an existing entry it goes on to
      ' the lookup.
      If nRegiva = 0 And strTregiva2.Trim <> "" And bNew Then
			  ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127982285750781250, _
			  "Attenzione: numero reg. IVA 2 obbligatorio")))
			  Return False
		  End If

		  ' When the year has exactly one register of this type, the caller is told to lock the
		  ' register-number field.
		  If oCldPrin.GetnRegIvaPerAnno(strDittaCorrente, strTregiva2, nAnno) = 1 Then
			  bBloccaNumregiva = True
		  End If

      ' A failed lookup returns False without a message and leaves all register-2 fields as they
      ' were.
      If oCldPrin.GetTabduriTabatti(strDittaCorrente, strTregiva2, nRegiva, nAnno, dtTabduri) = False Then Return False

      If dtTabduri.Rows.Count > 0 Then
        ' A register flagged as figurative invoice is refused, and the same register-2 reset block
        ' used below clears the state before returning False.
        If NTSCStr(dtTabduri.Rows(0)("tb_ftfig")) = "S" Then
          ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130580295726042765, _
          "Attenzione: il registro IVA impostato, per l'anno |" & nAnno & "|, è impostato come 'fattura figurativa' e non può essere utilizzato con questo programma")))
          nRegiva2 = 0
          nNumpro2 = 0
          bTestSerieFatt = False
          nTipoTestProt2 = 0
          dTiporelProtNum2 = 0
          strSerieProt21 = " "
          strSerieProt22 = " "
          strSerieProt23 = " "
          bIvaAgricola = False
          Return False
        End If
        With dtTabduri.Rows(0)
          ' These two values are taken from the row whatever the activity comparison below
          ' decides.
          bAutotrasp = IIf(.Item("tb_regautotr").ToString = "N", False, True)
          strTipoLiqui = .Item("tb_atmentri").ToString

          ' Decides whether the activity fields from this row may overwrite the ones already set.
          ' Example: nCodatti is 3, the row has tb_ucodatti 5 and nRegiva2 is non-zero, so the
          ' user is asked; answering yes makes nCodatti 5. If nRegiva2 is still 0, no question is
          ' asked and the row wins.
          If nCodatti <> 0 Then
            If nCodatti <> NTSCInt(.Item("tb_ucodatti")) And nRegiva2 <> 0 Then
              Dim evnt As New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 127982285774218750, _
                "Attenzione: il registro IVA impostato, per l'anno |" & nAnno & "|, è associato ad una attività diversa da quello del registro IVA 1: proseguo?"))
              ThrowRemoteEvent(evnt)
              ' If the user answers NO, the second-register fields are cleared, the activity
              ' data is left as it was and the register is refused.
              If evnt.RetValue = "NO" Then
                nRegiva2 = 0
                nNumpro2 = 0
                bTestSerieFatt = False
                nTipoTestProt2 = 0
                dTiporelProtNum2 = 0
                strSerieProt21 = " "
                strSerieProt22 = " "
                strSerieProt23 = " "
                bIvaAgricola = False
                Return False
              Else
                bRefreshauz = True
              End If
            Else
              bRefreshauz = True
            End If
          Else
            bRefreshauz = True
          End If
          If bRefreshauz = True Then
            nCodatti = NTSCInt(.Item("tb_ucodatti"))
            strProrata = .Item("tb_prorata").ToString
            dPerProrata = NTSCDec(.Item("tb_aliqesen"))
            strMargine = .Item("tb_beniusat").ToString
            nCodusatdef = NTSCInt(.Item("tb_codusatdef"))
            strDesatti = .Item("tb_desatti").ToString
            bVentilcorr = IIf(.Item("tb_ventilcorr").ToString = "S", True, False)

            ' The series test is enabled only for register type "V" whose row has tb_flvenesd "S".
            bTestSerieFatt = IIf(.Item("tb_flvenesd").ToString = "S" And strTregiva2 = "V", True, False)
            nTipoTestProt2 = NTSCInt(.Item("tb_tiponume"))
            ' The protocol relation type is kept only for register types "V" and "C"; any other
            ' type gets 0.
            dTiporelProtNum2 = NTSCInt(IIf(strTregiva2 = "V" Or strTregiva2 = "C", .Item("tb_tipoprot"), 0))
            strSerieProt21 = .Item("tb_serfatt").ToString
            strSerieProt22 = .Item("tb_sernoac").ToString
            strSerieProt23 = .Item("tb_sernoad").ToString
          End If

          ' Set from the row on every accepted path, unlike the reset blocks, which clear it.
          bIvaAgricola = IIf(.Item("tb_agricsem").ToString = "S", True, False)

          ' Relation type 1 locks the protocol number and skips the series default and the series
          ' check.
          If dTiporelProtNum2 = 1 Then
            bBloccaNumpro = True
          Else
            bBloccaNumpro = False
            ' The "§" placeholder is swapped for the series matching strTipoDocIva: "2" takes
            ' strSerieProt22, "3" takes strSerieProt23, and "1" or anything else takes
            ' strSerieProt21.
            If strAlfpro2 = "§" Then
              Select Case strTipoDocIva
                Case "1"
                  strAlfpro2 = strSerieProt21
                Case "2"
                  strAlfpro2 = strSerieProt22
                Case "3"
                  strAlfpro2 = strSerieProt23
                Case Else
                  strAlfpro2 = strSerieProt21
              End Select
            End If
            ' Stored before ControllaSerieProt(2) so that the check works on the register just
            ' validated.
            nRegiva2 = nRegiva
            ControllaSerieProt(2)
          End If

          ' The series is passed to the form inside the event code after the "ALFPROT_2:" prefix.
          ' The message text is empty.
          ThrowRemoteEvent(New NTSEventArgs("ALFPROT_2:" & strAlfpro2, ""))

        End With

        nRegiva2 = nRegiva
      Else
        ' With no activity row, the user is warned and register 2 is reset, yet the function still
        ' returns True; bTestSerieFatt is now False, so the document-series check below is
        ' skipped.
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128046255222364612, _
          "Attenzione: il registro IVA impostato, per l'anno |" & nAnno.ToString & "|, non è associato a nessuna attività IVA!")))
        nRegiva2 = 0
        nNumpro2 = 0
        bTestSerieFatt = False
        nTipoTestProt2 = 0
        dTiporelProtNum2 = 0
        strSerieProt21 = " "
        strSerieProt22 = " "
        strSerieProt23 = " "
        bIvaAgricola = False
      End If

      ' The document-series check for register 2 runs only when the activity enabled the series
      ' test.
      If bTestSerieFatt Then ControllaSeriedoc(2)


      ' Values loaded while bInApri is set do not count as user changes.
      If bInApri = False Then
        bPrinHasChanges = True
      End If
      Return True
    Catch ex As Exception
      ' When GestErrorCallThrow is False the error is only raised as an event, and the function
      ' falls through to return False.
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try

	End Function

	''' <summary>
	''' Stores the register-1 series and re-runs the series check for register 1; any outcome other
	''' than an exception returns True.
	''' </summary>
	Public Overridable Function edAlfpro1_Validated(ByVal strAlfpro As String) As Boolean
    Try
      strAlfpro1 = strAlfpro
      Call ControllaSerieProt(1)
      If bInApri = False Then
        bPrinHasChanges = True
      End If
      Return True
    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try
  End Function

  ''' <summary>
  ''' Register-2 counterpart of edAlfpro1_Validated, feeding ControllaSerieProt(2).
  ''' </summary>
  Public Overridable Function edAlfpro2_Validated(ByVal strAlfpro As String) As Boolean
    Try
      strAlfpro2 = strAlfpro
      Call ControllaSerieProt(2)
      If bInApri = False Then
        bPrinHasChanges = True
      End If
      Return True
    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try
  End Function

  ''' <summary>
  ''' Checks a register-1 protocol number on a new entry: whether it is already used in the year,
  ''' whether it follows the last one used, whether the document number fits, and whether the date
  ''' goes backwards. Each finding is only a message, so the function returns True unless an
  ''' exception occurs.
  ''' </summary>
  Public Overridable Function edNumpro1_Validated(ByVal nNumprot As Integer, ByVal nOldValue As Integer) As Boolean
    Dim nAnno As Integer = 0
    Dim lNumRegUsato As Integer
    Dim nRegnumco As Integer = 0
    Dim strAux1 As String = ""

    Dim strDatregUsato As String = ""
    lNumRegUsato = 0

    Try
      nNumpro1 = nNumprot

      If nOldValue = 0 Then nOldValue = nNumprot

      ' All the protocol lookups below are scoped to the year of the registration date.
      nAnno = NTSCDate(strDatreg).Year

      If nNumpro1 <> 0 And bNew Then
        ' When the number is already used, the lookup fills in the registration number and date
        ' shown in the message, and the progression check is skipped.
        If oCldPrin.ProtocolloUsatoNellAnno(strDittaCorrente, strTregiva1, nRegiva1, _
        nAnno, nNumpro1, strAlfpro1, strDatregUsato, lNumRegUsato) Then
          ' The warning is raised only while the 33554432 bit of lModuliAbilitatiDitt is clear.
          If (lModuliAbilitatiDitt And 33554432) = 0 Then
            ThrowRemoteEvent(New NTSEventArgs("", _
              oApp.Tr(Me, 128759031466824000, "Attenzione: il numero di protocollo |" & _
              nNumpro1.ToString & IIf(strAlfpro1 <> " ", "/", "").ToString & strAlfpro1 & "| (registro tipo |'" & strTregiva1 & _
              "'|) è già stato utilizzato nella registrazione: " & vbCrLf & _
              "Numero |" & _
              lNumRegUsato & "| in data |" & NTSCDate(strDatregUsato).ToShortDateString & "|")))
          End If
        Else
          ' Progression is checked only when dTiporelProtNum is 0. Example: last used number 41;
          ' entering 42 passes, while entering 43 or 40 gives a warning because 41 + 1 differs.
          If dTiporelProtNum = 0 Then
            nRegnumco = 0
            oCldPrin.ProtocolloInProgressione(strDittaCorrente, strTregiva1, nRegiva1, _
            nAnno, strAlfpro1, nRegnumco)

            If nRegnumco + 1 <> nNumpro1 Then
              If (lModuliAbilitatiDitt And 33554432) = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", _
                  oApp.Tr(Me, 128759031561204000, "Attenzione: il numero di protocollo |" & _
                  nNumpro1.ToString & IIf(strAlfpro1 <> " ", "/", "").ToString & strAlfpro1 & "| per il registro IVA tipo |" & _
                      "'" & strTregiva1 & "'| non è in progressione con quello attuale: " & _
                      "l'ultimo numero protocollo usato è: |" & nRegnumco & "|")))
              End If
            End If
          End If
        End If

        ' The document-number check runs only when nVerDocIva is non-zero; a failure shows the
        ' text returned in strAux1 and does not stop the function.
        If nVerDocIva <> 0 Then
          If oCldPrin.ControllaNumdoc(strDittaCorrente, strDatreg, lNumeroReg, bControllaNumdoc, _
          lContoCF, lNumdoc, strAlfDoc, strDatdoc, strAlfpro1, nNumpro1, nVerDocIva, strAux1) = False Then
            ThrowRemoteEvent(New NTSEventArgs("", strAux1))
          End If
        End If

        ' strDatregUsato is reset to the registration date before the call, and the message shows the
        ' value it holds afterwards.
        strDatregUsato = strDatreg
        ' A True result means an entry with the same register and series already has a later date;
        ' the message shows that date.
        If oCldPrin.ProtEDatregInProgressione(strDittaCorrente, strTregiva1, nRegiva1, nAnno, strAlfpro1, strDatregUsato) Then
          If (lModuliAbilitatiDitt And 33554432) = 0 Then
            ThrowRemoteEvent(New NTSEventArgs("", _
              oApp.Tr(Me, 127984868795937500, "Attenzione: si sta inserendo una registrazione con data precedente a quella utilizzata per registrare un documento con stesso numero di registro IVA e serie protocollo (|" & _
                NTSCDate(strDatregUsato).ToShortDateString() & "|)")))
          End If
        End If
      End If

      If bInApri = False Then
        bPrinHasChanges = True
      End If


      Return True

    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try


  End Function

  ''' <summary>
  ''' Same checks as edNumpro1_Validated, applied to the register-2 type, number and series.
  ''' </summary>
  Public Overridable Function edNumpro2_Validated(ByVal nNumprot As Integer, ByVal nOldValue As Integer) As Boolean
    Dim nAnno As Integer = 0
    Dim lNumRegUsato As Integer
    Dim nRegnumco As Integer = 0
    Dim strAux1 As String = ""

    Dim strDatregUsato As String = ""
    lNumRegUsato = 0

    Try
      nNumpro2 = nNumprot

      If nOldValue = 0 Then nOldValue = nNumprot

      nAnno = NTSCDate(strDatreg).Year

      ' These checks run only for new entries with a non-zero protocol on this register.
      If nNumpro2 <> 0 And bNew Then
        If oCldPrin.ProtocolloUsatoNellAnno(strDittaCorrente, strTregiva2, nRegiva2, _
        nAnno, nNumpro2, strAlfpro2, strDatregUsato, lNumRegUsato) Then
          If (lModuliAbilitatiDitt And 33554432) = 0 Then
            ThrowRemoteEvent(New NTSEventArgs("", _
              oApp.Tr(Me, 127984863669687500, "Attenzione: il numero di protocollo |" & _
              nNumpro2.ToString & IIf(strAlfpro2 <> " ", "/", "").ToString & strAlfpro2 & "| (registro tipo |'" & strTregiva2 & _
              "'|) è già stato utilizzato nella registrazione: " & vbCrLf & _
              "Numero |" & _
              lNumRegUsato & "| in data |" & NTSCDate(strDatregUsato).ToShortDateString & "|")))
          End If
        Else
          ' Gated by dTiporelProtNum, the same flag used for register 1.
          If dTiporelProtNum = 0 Then
            nRegnumco = 0
            oCldPrin.ProtocolloInProgressione(strDittaCorrente, strTregiva2, nRegiva2, _
            nAnno, strAlfpro2, nRegnumco)

            ' Unlike register 1, the progression warning is also skipped when register 2 has
            ' relation type 1, the case where edRegiva2_Validated locked the number.
            If nRegnumco + 1 <> nNumpro2 And dTiporelProtNum2 <> 1 Then
              If (lModuliAbilitatiDitt And 33554432) = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", _
                  oApp.Tr(Me, 128759031915548000, "Attenzione: il numero di protocollo |" & _
                  nNumpro2.ToString & IIf(strAlfpro2 <> " ", "/", "").ToString & strAlfpro2 & "| per il registro IVA tipo |" & _
                      "'" & strTregiva2 & "'| non è in progressione con quello attuale: " & _
                      "l'ultimo numero protocollo usato è: |" & nRegnumco & "|")))
              End If
            End If
          End If
        End If

        If nVerDocIva <> 0 Then
          If oCldPrin.ControllaNumdoc(strDittaCorrente, strDatreg, lNumeroReg, bControllaNumdoc, _
          lContoCF, lNumdoc, strAlfDoc, strDatdoc, strAlfpro2, nNumpro2, nVerDocIva, strAux1) = False Then
            ThrowRemoteEvent(New NTSEventArgs("", strAux1))
          End If
        End If

        strDatregUsato = strDatreg
        If oCldPrin.ProtEDatregInProgressione(strDittaCorrente, strTregiva2, nRegiva2, nAnno, strAlfpro2, strDatregUsato) Then
          If (lModuliAbilitatiDitt And 33554432) = 0 Then
            ThrowRemoteEvent(New NTSEventArgs("", _
              oApp.Tr(Me, 128759031547320000, "Attenzione: si sta inserendo una registrazione con data precedente a quella utilizzata per registrare un documento con stesso numero di registro IVA e serie protocollo (|" & _
                NTSCDate(strDatregUsato).ToShortDateString() & "|)")))
          End If
        End If
      End If

      If bInApri = False Then
        bPrinHasChanges = True
      End If


      Return True

    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try
  End Function

  ''' <summary>
  ''' Replaces a VAT number (11 characters, numeric and positive) or a fiscal code (16 characters)
  ''' with the matching account code. The fiscal-code case applies only when the causal row's cs_tcd
  ''' is "C" or "F". VB's And/Or evaluate every operand, so row nCsrigaCF of CAUCSET is read
  ''' whatever the length, and it must exist.
  ''' </summary>
  Public Overridable Function edConto_Leave(ByVal strConto As String) As Boolean
    Dim lPiCf As Integer = 0
    Dim nNumconti As Integer = 0
    Try
      If (strConto.Length = 11 And NTSCLng(strConto) > 0) Or _
        (strConto.Length = 16 And (dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_tcd").ToString = "C" Or _
        dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_tcd").ToString = "F")) Then
        ' A 16-character value goes in the fourth argument and an 11-character one in the third;
        ' nNumconti comes back with the number of matching accounts.
        If strConto.Length = 16 Then
          lPiCf = oCldPrin.GetContoFromPiCf(strDittaCorrente, dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_tcd").ToString, _
            "", strConto, nNumconti)
        Else
          lPiCf = oCldPrin.GetContoFromPiCf(strDittaCorrente, dsShared.Tables("CAUCSET").Rows(nCsrigaCF).Item("cs_tcd").ToString, _
            strConto, "", nNumconti)
        End If
        ' A zero account means no match; the user is told, and False keeps the focus issue with
        ' the caller.
        If lPiCf = 0 Then
          ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127985508937343750, _
          "Non è stato trovato nessun cliente/fornitore con P.IVA/Cod.Fisc uguale a quello impostato")))
          Return False
        Else
          ' The account found is sent to the form after the "CONTO__CF:" prefix; the extra notice
          ' appears only when more than one account matched.
          ThrowRemoteEvent(New NTSEventArgs("CONTO__CF:" & lPiCf.ToString, ""))
          If nNumconti > 1 Then
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127985508937343751, _
            "Sono stati trovati più clienti/fornitori con P.IVA/Cod.Fisc uguale a quello impostato. Verrà preso quello con codice conto più basso")))
          End If
          Return True
        End If
      End If
      ' Any other input, for example a 5-character account code, passes without a lookup.
      Return True
    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try
  End Function
  ''' <summary>
  ''' Forwards to the five-argument overload with 0 for its last two arguments and returns its
  ''' result.
  ''' </summary>
  Public Overridable Function edConto_Validated(ByVal strConto As String, ByRef strDesconto As String, ByRef strNoteConto As String) As Boolean
    Try

      Return edConto_Validated(strConto, strDesconto, strNoteConto, 0, 0)

    Catch ex As Exception
      If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
    End Try
  End Function
#End Region

End Class
