' Validates the header fields of a journal entry (document series, number, date, currency,
' exchange rate and VAT register 1). Each method stores the entered value in class fields shared
' with the rest of the partial class. Problems and new field values go back to the caller as
' remote events: an event with an empty name carries a message, a name with a prefix such as
' NUMDOCNEW: or DATDOCNEW: carries a replacement value, and a MSG_YESNO event is read back through
' RetValue after it is raised. Lookups, duplicate-number checks, number sequences and conversions
' are delegated to oCldPrin. The register validator loads settings such as strMargine and the
' protocol series, which edCambio_Validated and the series checks read later. On an exception each
' method either rethrows it wrapped in NTSException or reports it, depending on
' GestErrorCallThrow.
Imports Microsoft.VisualBasic
Imports System

Imports SytaVan.CLN__STD
Imports SytaVan.CLN__STR
Imports SytaVan.CLDCGPRIN


Partial Public Class CLECGPRIN
    Inherits CLE__BASN


    '-----------------------------------------------------------CONTROLLI DEI CAMPI DELLA MASCHERA
    Public Overridable Function edAlfdoc_Validated(ByVal strAlfadoc As String, ByVal bChange As Boolean, ByRef nProt As Integer) As Boolean
        ' Stores the entered series in strAlfDoc and, only for VAT registrations, checks it and
        ' may draw a new document number. nProt returns the last number drawn and is left
        ' untouched when no number is drawn.
        Dim strMessErr As String = ""

        Try
            strAlfDoc = strAlfadoc '11/06/2011
            If bRegistrazIva Then
                ' The '|' series is not accepted: it is replaced by a single space, pushed back
                ' through ALFDOCNEW and a warning is shown, but validation then continues with the
                ' space.
                If strAlfDoc = "|" Then
                    strAlfDoc = " "
                    ThrowRemoteEvent(New NTSEventArgs("ALFDOCNEW:" & strAlfDoc, ""))
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129340322330469370, "Attenzione: Non è possibile utilizzare la serie ") & " '|'"))
                End If
                ' A single space counts as non-empty here, so a replaced '|' series also raises
                ' ALFPARNEW, but only for a new document with zero total and no PRINOT rows yet.
                If strAlfDoc <> "" And bNew And dTotDoc = 0.0 And dsShared.Tables("PRINOT").Rows.Count = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("ALFPARNEW:" & strAlfDoc, ""))
                End If

                'Controllo della serie documenti 16/09/2004
                If bTestSerieFatt Then
                    ControllaSeriedoc(0)
                End If

                ' On this path the duplicate-number check needs an account in lContoCF, a number,
                ' a new document and a non-blank document date. The number and date validators run
                ' the same check without the bNew and date conditions.
                If (bControllaNumdoc Or nVerDocIva <> 0) And lContoCF <> 0 And lNumdoc <> 0 And bNew _
                        And strDatdoc.Trim() <> "" Then
                    ' A False result shows the message in strMessErr, but the method still returns
                    ' True, so the series is kept.
                    If Not oCldPrin.ControllaNumdoc(strDittaCorrente, _
                                            strDatreg, lNumeroReg, _
                                            bControllaNumdoc, lContoCF, lNumdoc, _
                                            strAlfDoc, strDatdoc, _
                                            strAlfpro1, nNumpro1, nVerDocIva, strMessErr) Then
                        ThrowRemoteEvent(New NTSEventArgs("", strMessErr))
                    End If
                End If

                ' When register 1 or register 2 has type S or V, a number is drawn only if lNumdoc
                ' is 0 or bChange is set. If both registers qualify, the sequence is read twice
                ' and nProt keeps the second value.
                If strObbndoc = "S" Then
                    If (strTregiva1 = "S" Or strTregiva1 = "V") And (lNumdoc = 0 Or bChange) Then
                        ' The sequence is kind "A" for this series and the year of strDatreg, and
                        ' the result is pushed to the caller through NUMDOCNEW.
                        nProt = NTSCInt(oCldPrin.LegNuma(strDittaCorrente, "A", strAlfDoc, NTSCDate(strDatreg).Year, True))
                        ThrowRemoteEvent(New NTSEventArgs("NUMDOCNEW:" & nProt.ToString, ""))
                    End If
                    If (strTregiva2 = "S" Or strTregiva2 = "V") And (lNumdoc = 0 Or bChange) Then
                        nProt = NTSCInt(oCldPrin.LegNuma(strDittaCorrente, "A", strAlfDoc, NTSCDate(strDatreg).Year, True))
                        ThrowRemoteEvent(New NTSEventArgs("NUMDOCNEW:" & nProt.ToString, ""))
                    End If
                End If
            End If
            ' Changes made while bInApri is set do not mark the entry as modified.
            If Not bInApri Then bPrinHasChanges = True

            Return True
        Catch Exp As Exception
            ' When the error is only reported, execution leaves the Try without a Return, so the
            ' function returns False, the default for Boolean.
            If GestErrorCallThrow() Then '01/01/09
                Throw New NTSException(GestError(Exp, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Exp, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' Stores the entered number in lNumdoc and, for VAT registrations, runs the duplicate-number
    ''' check on new and existing documents alike. A failed check only shows its message and True is
    ''' still returned; bChange is not read.
    ''' </summary>
    Public Overridable Function edNumdoc_Validated(ByVal nNumdoc As Integer, ByVal bChange As Boolean) As Boolean
        Dim strMessErr As String = ""

        Try

            lNumdoc = nNumdoc

            If bRegistrazIva Then
                ' Uses the same empty-new-document condition as the series validator: a nonzero
                ' number, bNew, zero dTotDoc and no PRINOT rows.
                If lNumdoc <> 0 And bNew And dTotDoc = 0.0 And dsShared.Tables("PRINOT").Rows.Count = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("NUMPARNEW:" & lNumdoc.ToString, ""))
                End If
                ' No document date is required here, so the check can run while strDatdoc is still
                ' blank.
                If (bControllaNumdoc Or nVerDocIva <> 0) And lContoCF <> 0 And lNumdoc <> 0 Then
                    If Not oCldPrin.ControllaNumdoc(strDittaCorrente, _
                                            strDatreg, lNumeroReg, _
                                            bControllaNumdoc, lContoCF, lNumdoc, _
                                            strAlfDoc, strDatdoc, _
                                            strAlfpro1, nNumpro1, nVerDocIva, strMessErr) Then
                        ThrowRemoteEvent(New NTSEventArgs("", strMessErr))
                    End If
                End If
            End If

            If Not bInApri Then bPrinHasChanges = True

            Return True
        Catch Exp As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Exp, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Exp, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' Stores the document date, requires it when strObbddoc is "S", and rejects a date later than
    ''' the registration date. That rejection is the only non-exception path that returns False.
    ''' </summary>
    Public Overridable Function edDatdoc_Validated(ByVal strDatadoc As String, ByVal bChange As Boolean) As Boolean
        Dim strMessErr As String = ""

        Try
            strDatdoc = strDatadoc

            ' A missing mandatory date is reported and the caller is offered strDatreg through
            ' DATDOCNEW, but strDatdoc itself is not changed here and validation continues.
            If strObbddoc = "S" And strDatdoc.Trim() = "" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127984812978281250, "Data documento obbligatoria")))
                ThrowRemoteEvent(New NTSEventArgs("DATDOCNEW:" & strDatreg.ToString, ""))
            End If

            If strDatdoc.Length > 0 Then
                ' Both sides go through NTSCDate, so dates are compared as dates, not as text. A
                ' document dated the same day as the registration passes.
                If NTSCDate(strDatdoc) > NTSCDate(strDatreg) Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127984816548281250, "La data del documento non può essere superiore a quella di registrazione!")))
                    ThrowRemoteEvent(New NTSEventArgs("DATDOCNEW:" & strDatreg.ToString, ""))
                    Return False
                End If
            End If


            ' The duplicate check is rerun because the document date is one of its inputs.
            If bRegistrazIva Then
                If (bControllaNumdoc Or nVerDocIva <> 0) And lContoCF <> 0 And lNumdoc <> 0 Then
                    If Not oCldPrin.ControllaNumdoc(strDittaCorrente, _
                                            strDatreg, lNumeroReg, _
                                            bControllaNumdoc, lContoCF, lNumdoc, _
                                            strAlfDoc, strDatdoc, _
                                            strAlfpro1, nNumpro1, nVerDocIva, strMessErr) Then
                        ThrowRemoteEvent(New NTSEventArgs("", strMessErr))
                    End If
                End If
            End If

            If Not bInApri Then bPrinHasChanges = True

            Return True
        Catch Exp As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Exp, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Exp, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' Code 0 means no currency: the description is cleared and True is returned without a lookup.
    ''' Any other code is looked up in TABVALU with strDesvaluta passed along, and nValuta is
    ''' updated only when the lookup succeeds.
    ''' </summary>
    Public Overridable Function edValuta_Validated(ByVal nCodvalu As Integer, ByRef strDesvaluta As String) As Boolean
        Dim bValTrovato As Boolean = False
        Try

            If nCodvalu = 0 Then
                strDesvaluta = ""
                nValuta = nCodvalu
                Return True
            End If

            'Effettua il controllo di esistenza della valuta
            bValTrovato = oCldPrin.ValCodiceDb(nCodvalu.ToString, strDittaCorrente, _
                                               "TABVALU", "N", strDesvaluta, Nothing, "", "", "")
            ' An unknown code shows a message and returns False, leaving nValuta at its previous
            ' value.
            If Not bValTrovato Then
                'Descrizione a cliente sintetica
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129040466014325780, "Codice valuta |'" & nCodvalu.ToString & "'| inesistente")))
                Return False
            End If

            nValuta = nCodvalu

            Return True
        Catch Exp As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Exp, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Exp, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' Applies an exchange rate to a foreign-currency entry and recalculates the domestic amounts
    ''' from the foreign ones. With nCodvalu 0 or less nothing is done and True is returned. A zero
    ''' rate asks the user to enter one and returns False.
    ''' </summary>
    Public Overridable Function edCambio_Validated(ByVal nCodvalu As Integer, ByRef dCambioIn As Decimal, ByVal strDatDoc As String, ByRef dTotDoc As Decimal, ByVal dTotDocv As Decimal) As Boolean
        Dim dImportoDa As Decimal = 0
        Dim i As Integer = 0
        Dim oEvent As NTSEventArgs
        Try
            If nCodvalu > 0 Then
                If dCambioIn <> 0 Then
                    oEvent = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 127979714866757936, "Inserire il cambio indicato nella tabella dei CAMBI per la valuta '|" & _
                    nCodvalu.ToString & "|'"))
                    ThrowRemoteEvent(oEvent)
                    ' The rate is saved to the exchange table only on a YES reply. Either way it
                    ' becomes dCambio and drives the recalculation below.
                    If oEvent.RetValue = "YES" Then
                        oCldPrin.AggiornaCambio(nCodvalu, strDatDoc, dCambioIn, True)
                    End If

                    dCambio = dCambioIn

                    'aggiornamento prima nota
                    For i = 0 To dsShared.Tables("PRINOT").Rows.Count - 1
                        'Aggiorno gli importi della prima nota
                        If NTSCInt(dsShared.Tables("PRINOT").Rows(i).Item("pn_riga")) > nMaxRiga Then
                            With dsShared.Tables("PRINOT").Rows(i)
                                dImportoDa = NTSCDec(.Item("xx_importoda"))
                                .Item("pn_cambio") = dCambio
                                ' Each side is converted from its foreign amount. If both sides
                                ' are positive, the credit side runs last, so pn_darave ends as
                                ' "A" and xx_importoda holds the credit amount. If neither side is
                                ' positive, xx_importoda is written back unchanged.
                                If NTSCDec(.Item("pn_dareval")) > 0 Then
                                    dImportoDa = oCldPrin.ConvImpValuta(strDittaCorrente, False, _
                                                NTSCDec(.Item("pn_dareval")), nCodvalu, _
                                                NTSCDate(strDatDoc), dCambio, False)
                                    .Item("pn_dare") = dImportoDa
                                    .Item("pn_darave") = "D"
                                End If
                                If NTSCDec(.Item("pn_avereval")) > 0 Then
                                    dImportoDa = oCldPrin.ConvImpValuta(strDittaCorrente, False, _
                                                NTSCDec(.Item("pn_avereval")), nCodvalu, _
                                                NTSCDate(strDatDoc), dCambio, False)
                                    .Item("pn_avere") = dImportoDa
                                    .Item("pn_darave") = "A"
                                End If
                                .Item("xx_importoda") = dImportoDa
                            End With
                        End If
                    Next

                    'aggiorna documento e iva
                    If bRegistrazIva Then
                        ' dTotDoc here is the ByRef parameter, which hides the class field of the
                        ' same name. The converted total therefore goes back to the caller, not
                        ' into the field.
                        dTotDoc = oCldPrin.ConvImpValuta(strDittaCorrente, False, _
                            dTotDocv, nCodvalu, NTSCDate(strDatDoc), dCambio, False)
                        For i = 0 To dsShared.Tables("MOVIVA").Rows.Count - 1
                            With dsShared.Tables("MOVIVA").Rows(i)
                                ' A line with a zero foreign taxable amount keeps its domestic
                                ' taxable amount as it is.
                                If NTSCDec(.Item("mi_IMPONIBVAL")) <> 0 Then
                                    .Item("mi_IMPONIB") = oCldPrin.ConvImpValuta(strDittaCorrente, False, _
                                                            NTSCDec(.Item("mi_IMPONIBVAL")), nCodvalu, NTSCDate(strDatDoc), _
                                                            dCambio, False)
                                End If
                                ' Only "N" recalculates the VAT from the foreign taxable amount.
                                ' Any other value (margin scheme) zeroes the VAT in both currencies.
                                If strMargine = "N" Then
                                    ' VAT is computed on the foreign taxable amount with the
                                    ' line's VAT code, rounded to the currency decimals from
                                    ' TrovaNdec, and then converted with the new rate. strMargine
                                    ' comes from the register loaded by edRegiva1_Validated.
                                    .Item("mi_IMPVAL") = oCldPrin.CalcolaIva(NTSCDec(.Item("mi_IMPONIBVAL")), NTSCInt(.Item("mi_CODIVA")), oCldPrin.TrovaNdec(nCodvalu))
                                    If dCambio <> 0 Then
                                        .Item("mi_IMPORTO") = oCldPrin.ConvImpValuta(strDittaCorrente, False, _
                                                                NTSCDec(.Item("mi_IMPVAL")), nCodvalu, NTSCDate(strDatDoc), _
                                                                dCambio, False)
                                    End If
                                Else
                                    .Item("mi_IMPVAL") = 0
                                    .Item("mi_IMPORTO") = 0
                                End If
                            End With
                        Next
                    End If
                Else
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127979722607588704, "Digitare il valore del cambio")))
                    Return False
                End If
            End If
            Return True
        Catch Exp As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Exp, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Exp, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' Validates VAT register 1 for year nAnno and copies its register and activity settings from
    ''' the row GetTabduriTabatti returns into class fields. bBloccaNumregiva comes back True when
    ''' GetnRegIvaPerAnno returns 1. bBloccaNumpro comes back True when the protocol relation type
    ''' is 1. strDesatti receives the activity description.
    ''' </summary>
    Public Overridable Function edRegiva1_Validated(ByVal nRegiva As Integer, _
                       ByVal nAnno As Integer, _
                       ByRef strDesatti As String, _
                       ByRef bBloccaNumpro As Boolean, _
                       ByRef bBloccaNumregiva As Boolean) As Boolean

        Dim dtTabduri As New DataTable
        Dim bRefreshauz As Boolean = False
        Dim drReg As DataRow
        Dim oEvent As NTSEventArgs

        Try

            ' bBloccaNumregiva is reset on every call, while bBloccaNumpro is written only when a
            ' usable register row is found.
            bBloccaNumregiva = False
            ' With no register 1 type, or outside a VAT registration, True is returned at once,
            ' before the series check and the change flag.
            If strTregiva1.Trim() = "" Then Return True
            If Not bRegistrazIva Then Return True

            If nRegiva = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127982120810312500, "Attenzione: numero reg. IVA 1 obbligatorio")))
                Return False
            Else
                If oCldPrin.GetnRegIvaPerAnno(strDittaCorrente, strTregiva1, nAnno) = 1 Then bBloccaNumregiva = True

                ' A False from GetTabduriTabatti ends validation with False and no message from
                ' this method.
                If Not oCldPrin.GetTabduriTabatti(strDittaCorrente, strTregiva1, nRegiva, nAnno, dtTabduri) Then
                    Return False
                Else

                    If dtTabduri.Rows.Count > 0 Then
                        ' A register flagged tb_ftfig "S" is rejected. The reset below clears
                        ' register 1, its protocol number and all series and numbering fields, so
                        ' no values from a previously chosen register survive.
                        If NTSCStr(dtTabduri.Rows(0).Item("tb_ftfig")) = "S" Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130580295726042764, "Attenzione: il registro IVA impostato, per l'anno |" & nAnno & "|, è impostato come 'fattura figurativa' e non può essere utilizzato con questo programma")))
                            'Azzera la regiva1 impostata
                            nRegiva1 = 0
                            nNumpro1 = 0
                            bTestSerieFatt = False
                            nTipoTestProt = 0
                            dTiporelProtNum = 0
                            strSerieProt1 = " "
                            strSerieProt2 = " "
                            strSerieProt3 = " "
                            bIvaAgricola = False
                            Return False
                        Else
                            drReg = dtTabduri.Rows(0)
                            ' Any tb_regautotr value other than "N", including empty, sets
                            ' bAutotrasp.
                            bAutotrasp = IIf(drReg.Item("tb_regautotr").ToString = "N", False, True)
                            strTipoLiqui = drReg.Item("tb_atmentri").ToString
                            ' Settings are reloaded in every case except when an activity is
                            ' already set, differs from this register's, register 2 is set, and
                            ' the user answers NO. A different activity with nRegiva2 at 0 is
                            ' reloaded without asking.
                            If nCodatti <> 0 Then
                                If nCodatti <> NTSCInt(drReg.Item("tb_ucodatti")) And nRegiva2 <> 0 Then
                                    oEvent = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 127982228568437500, "Attenzione: il registro IVA impostato, per l'anno |" & nAnno & "|, è associato ad una attività diversa da quello del registro IVA 2: proseguo?"))
                                    ThrowRemoteEvent(oEvent)

                                    ' Only an explicit NO cancels; any other reply keeps the
                                    ' register and reloads its settings.
                                    If oEvent.RetValue = "NO" Then
                                        'Azzera la regiva1 impostata
                                        nRegiva1 = 0
                                        nNumpro1 = 0
                                        bTestSerieFatt = False
                                        nTipoTestProt = 0
                                        dTiporelProtNum = 0
                                        strSerieProt1 = " "
                                        strSerieProt2 = " "
                                        strSerieProt3 = " "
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


                            If bRefreshauz Then
                                nCodatti = NTSCInt(drReg.Item("tb_ucodatti"))
                                strProrata = drReg.Item("tb_prorata").ToString
                                dPerProrata = NTSCDec(drReg.Item("tb_aliqesen"))
                                strMargine = drReg.Item("tb_beniusat").ToString
                                nCodusatdef = NTSCInt(drReg.Item("tb_codusatdef"))
                                strDesatti = drReg.Item("tb_desatti").ToString
                                bVentilcorr = IIf(drReg.Item("tb_ventilcorr").ToString = "S", True, False)
                                'Controllo della serie documenti 16/09/2004
                                bTestSerieFatt = IIf(drReg.Item("tb_flvenesd").ToString = "S" And strTregiva1 = "V", True, False)
                                nTipoTestProt = NTSCInt(drReg.Item("tb_tiponume"))
                                ' The protocol relation type is read only for V and C registers.
                                ' Other types get 0, which leaves the protocol number unlocked
                                ' below.
                                dTiporelProtNum = NTSCInt(IIf(strTregiva1 = "V" Or strTregiva1 = "C", drReg.Item("tb_tipoprot"), 0))
                                strSerieProt1 = drReg.Item("tb_serfatt").ToString 'vendita
                                strSerieProt2 = drReg.Item("tb_sernoac").ToString 'note di accredito
                                strSerieProt3 = drReg.Item("tb_sernoad").ToString 'note di addebito
                            End If
                            bIvaAgricola = IIf(drReg.Item("tb_agricsem").ToString = "S", True, False)

                            ' Type 1 locks the protocol number and skips series selection.
                            ' Otherwise a "§" placeholder in strAlfpro1 takes the series for
                            ' strTipoDocIva (for example "2" takes strSerieProt2), and unknown
                            ' types fall back to strSerieProt1.
                            If dTiporelProtNum = 1 Then
                                bBloccaNumpro = True
                            Else
                                bBloccaNumpro = False

                                If strAlfpro1 = "§" Then
                                    Select Case strTipoDocIva
                                        Case "1" ' vendita
                                            strAlfpro1 = strSerieProt1
                                        Case "2" ' note di accredito
                                            strAlfpro1 = strSerieProt2
                                        Case "3" ' note di addebito
                                            strAlfpro1 = strSerieProt3
                                        Case Else
                                            strAlfpro1 = strSerieProt1
                                    End Select
                                End If
                                nRegiva1 = nRegiva
                                ControllaSerieProt(1)
                            End If
                            '04/05/2018
                            ThrowRemoteEvent(New NTSEventArgs("ALFPROT_1:" & strAlfpro1, ""))
                            drReg = Nothing
                            nRegiva1 = nRegiva
                        End If
                    Else
                        ' An empty result leaves the same cleared state as a rejection, but there
                        ' is no Return here, so execution falls through and the method returns
                        ' True.
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128046254673030041, "Attenzione: il registro IVA impostato, per l'anno |" & nAnno.ToString() & "|, non è associato a nessuna attività IVA!")))
                        'Azzera la regiva1 impostata
                        nRegiva1 = 0
                        nNumpro1 = 0
                        bTestSerieFatt = False
                        nTipoTestProt = 0
                        dTiporelProtNum = 0
                        strSerieProt1 = " "
                        strSerieProt2 = " "
                        strSerieProt3 = " "
                        bIvaAgricola = False
                    End If
                End If
            End If
            'Controllo della serie documenti 16/09/2004
            If bTestSerieFatt Then
                ' Runs with argument 1 here, whereas the series validator calls it with 0.
                ControllaSeriedoc(1)
            End If

            If Not bInApri Then bPrinHasChanges = True
            Return True
        Catch Exp As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Exp, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Exp, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function
    '-----------------------------------------------------------CONTROLLI DEI CAMPI DELLA MASCHERA
End Class
