' Checks the asset movements held in the MOVCESP table of dsCemo, and the movement causal that
' governs them, before they are committed or the window is closed. edCausaleCESPITI_Validated
' stores the causal code in nCemoCodcamc and its movement type in strCemoTipmov, and that type
' decides which checks frmCemoTestPreSalva and frmCemoTestPreUnload apply, so the causal must be
' validated first. frmCemoSalva runs the pre-save test unless deleting, then accepts the dataset
' changes. Blocking errors and yes/no questions both go out through ThrowRemoteEvent, and a "NO"
' reply makes the calling method return False.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD


Partial Public Class CLECGPRIN
    Inherits CLE__BASN

    ''' <summary>
    ''' Checks every added or modified movement row and returns False at the first blocking error or
    ''' "NO" reply. bFiscali selects the fiscal columns (me_valore, me_valvend, me_foamm); otherwise
    ''' the civil "civ" columns are checked. Some checks use both sets of columns whatever bFiscali
    ''' says.
    ''' </summary>
    Overridable Function frmCemoTestPreSalva(ByVal bFiscali As Boolean) As Boolean
        Dim evnt As NTSEventArgs

        ' The registration date must be on or after tb_dtulcalamm and strictly after tb_dtulcontce
        ' and tb_dtulregce in the first company row. For example, a strDatreg equal to
        ' tb_dtulregce is refused, while one equal to tb_dtulcalamm passes.
        Try
            '------------------------------------------------------------------------------------
            'Test preliminari alla registrazione dei movimenti di variazione/acquisto/cessione
            '------------------------------------------------------------------------------------

            If Not (NTSCDate(strDatreg) >= NTSCDate(dttDitta.Rows(0).Item("tb_dtulcalamm")) _
                    And NTSCDate(strDatreg) > NTSCDate(dttDitta.Rows(0).Item("tb_dtulcontce")) _
                    And NTSCDate(strDatreg) > NTSCDate(dttDitta.Rows(0).Item("tb_dtulregce"))) Then
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128455784391142000, "movimento non inseribile/modificabile : anteriore ad una delle ultime elaborazioni definitive  cespiti (vedi anagrafica ditta) ")))
                Return False
            End If

            ' The condition is the constant True, so the row loop always runs.
            If True Then

                ' Only rows in the Added or ModifiedCurrent state are checked, so unchanged rows
                ' already in the set are not validated again.
                For Each row As DataRow In dsCemo.Tables("MOVCESP").Select(Nothing, Nothing, DataViewRowState.Added Or _
                                                                                            DataViewRowState.ModifiedCurrent)
                    If NTSCInt(row.Item("me_codcesp")) = 0 Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128457301407620000, "Il codice cespite non può essere 0.")))
                        Return False
                    End If
                    ' Checks run only for movement types A, I, P, T and D; any other strCemoTipmov
                    ' passes every row without checks.
                    Select Case strCemoTipmov
                        Case "A", "I", "P", "T", "D"
                            ' For types T, P and D with strRilevplus = "V", a row whose value,
                            ' sale, ceded-cost and depreciation-fund columns are all zero, both
                            ' fiscal and civil, skips the rest of its checks and is accepted.
                            If (strCemoTipmov = "T" Or strCemoTipmov = "P" _
                                Or strCemoTipmov = "D") _
                               And strRilevplus = "V" And NTSCDec(row.Item("me_valore")) = 0 And NTSCDec(row.Item("me_civvalore")) = 0 _
                               And NTSCDec(row.Item("me_valvend")) = 0 And NTSCDec(row.Item("me_civvalvend")) = 0 _
                               And NTSCDec(row.Item("me_valvend")) = 0 And NTSCDec(row.Item("me_civvalvend")) = 0 _
                               And NTSCDec(row.Item("me_valcesced")) = 0 And NTSCDec(row.Item("me_civvalcesced")) = 0 _
                               And NTSCDec(row.Item("me_foamm")) = 0 And NTSCDec(row.Item("me_civfoamm")) = 0 Then
                                Exit Select
                            End If
                            ' A zero value blocks the save only for types P, T and D, and only
                            ' when strRilevplus is not "F". For example, a type "A" row with
                            ' me_valore 0 passes this check.
                            If bFiscali Then
                                If NTSCDec(row.Item("me_valore")) = 0 AndAlso _
                                   (strRilevplus <> "F" And (strCemoTipmov = "P" Or strCemoTipmov = "T" Or strCemoTipmov = "D")) Then

                                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759032264512000, "Il valore cespite non può essere 0.")))
                                    Return False
                                End If
                            Else
                                If NTSCDec(row.Item("me_civvalore")) = 0 _
                                    AndAlso (strRilevplus <> "F" And (strCemoTipmov = "P" Or strCemoTipmov = "T" Or strCemoTipmov = "D")) Then

                                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128455806374320000, "Il valore cespite non può essere 0.")))
                                    Return False
                                End If
                            End If
                            ' Only types P, T and D reach these questions. Each one asks for
                            ' confirmation, and any reply other than "NO" lets the check go on.
                            If (strCemoTipmov <> "A" _
                            And strCemoTipmov <> "I") Then

                                If bFiscali Then

                                    If NTSCDec(row.Item("me_valvend")) = 0 Then
                                        evnt = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 128759032154012000, "Si conferma la vendita del cespite a valore 0?"))
                                        ThrowRemoteEvent(evnt)
                                        If evnt.RetValue = "NO" Then
                                            Return False
                                        End If

                                    End If
                                Else
                                    If NTSCDec(row.Item("me_civvalvend")) = 0 Then
                                        evnt = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 128759032176788000, "Si conferma la vendita del cespite a valore 0?"))
                                        ThrowRemoteEvent(evnt)
                                        If evnt.RetValue = "NO" Then
                                            Return False
                                        End If

                                    End If
                                End If
                                ' This check and the two after it use both the fiscal and the
                                ' civil ceded-cost columns whatever bFiscali is. A single row can
                                ' therefore raise up to four questions in a row.
                                If NTSCDec(row.Item("me_valcesced")) = 0 Then
                                    evnt = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 128455805128192000, "Per questo tipo di movimento normalmente deve essere indicato nel campo 'costo storico del cespite ceduto' diverso da 0 (a meno che il costo di acquisto non sia uguale a 0): proseguo?"))
                                    ThrowRemoteEvent(evnt)
                                    If evnt.RetValue = "NO" Then
                                        Return False
                                    End If

                                End If
                                If NTSCDec(row.Item("me_civvalcesced")) = 0 Then
                                    evnt = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 128455805128192001, "Per questo tipo di movimento normalmente deve essere indicato nel campo 'costo storico del cespite ceduto civilistico' diverso da 0 (a meno che il costo di acquisto non sia uguale a 0): proseguo?"))
                                    ThrowRemoteEvent(evnt)
                                    If evnt.RetValue = "NO" Then
                                        Return False
                                    End If
                                End If
                                ' The question appears when the two ceded costs differ, for
                                ' example 1000 against 900. Zero on both sides raises no question
                                ' here.
                                If NTSCDec(row.Item("me_valcesced")) <> NTSCDec(row.Item("me_civvalcesced")) Then
                                    evnt = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 128455805128192002, "Il valore del 'costo storico del cespite ceduto' è diverso da 'costo storico del cespite ceduto civilistico': proseguo?"))
                                    ThrowRemoteEvent(evnt)
                                    If evnt.RetValue = "NO" Then
                                        Return False
                                    End If
                                End If
                            End If
                        Case "P", "T", "D"
                            If bFiscali Then

                                If NTSCDec(row.Item("me_foamm")) = 0 Then
                                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128759032030616000, "Il fondo ammortamento non può essere 0.")))
                                    Return False
                                End If

                                If NTSCDec(row.Item("me_valvend")) = 0 Then
                                    evnt = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 128759032114388000, "Si conferma la vendita del cespite a valore 0?"))
                                    ThrowRemoteEvent(evnt)
                                    If evnt.RetValue = "NO" Then
                                        Return False
                                    End If
                                End If
                            Else
                                If NTSCDec(row.Item("me_civfoamm")) = 0 Then
                                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128455803229382000, "Il fondo ammortamento non può essere 0.")))
                                    Return False
                                End If

                                If NTSCDec(row.Item("me_civvalvend")) = 0 Then
                                    evnt = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 128759032138256000, "Si conferma la vendita del cespite a valore 0?"))
                                    ThrowRemoteEvent(evnt)
                                    If evnt.RetValue = "NO" Then
                                        Return False
                                    End If

                                End If
                            End If
                    End Select


                Next


            End If
            ' Reached only when every checked row passed or the user confirmed each question.
            Return True

        Catch objExc As Exception
            ' When GestErrorCallThrow is true the error is rethrown as an NTSException. Otherwise
            ' it is reported as an event and the function falls through, returning the Boolean
            ' default, False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(objExc, Me, "", oApp.InfoError))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(objExc, Me, "", oApp.InfoError)))
        End Try
        Exit Function

    End Function
    ''' <summary>
    ''' Saves the movement window. Deleting skips the pre-save test, while inserting or editing must
    ''' pass frmCemoTestPreSalva with the same bFiscali.
    ''' </summary>
    Overridable Function frmCemoSalva(ByVal bDelete As Boolean, ByVal bFiscali As Boolean) As Boolean

        Try
            '------------------------------------------------------------------------------------
            If Not bDelete Then
                If Not frmCemoTestPreSalva(bFiscali) Then
                    Return False
                End If
            End If

            ' AcceptChanges marks all remaining rows as Unchanged and removes rows marked for
            ' deletion. After this, frmCemoTestPreSalva finds no Added or Modified rows to check.
            dsCemo.AcceptChanges()
            Return True

        Catch objExc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(objExc, Me, "", oApp.InfoError))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(objExc, Me, "", oApp.InfoError)))
        End Try
        Exit Function

    End Function

    ''' <summary>
    ''' Before the window closes, adds up the fiscal and civil amounts over every MOVCESP row and
    ''' asks for confirmation when a fiscal total differs from its civil twin. Unlike the pre-save
    ''' test, it looks at all rows regardless of their state and compares totals, not single rows.
    ''' </summary>
    Overridable Function frmCemoTestPreUnload() As Boolean
        Dim dTotValore As Decimal
        Dim dTotCivvalore As Decimal
        Dim dTotValvend As Decimal
        Dim dTotCivvalvend As Decimal
        Dim dTotPlusval As Decimal
        Dim dTotCivplusval As Decimal
        Dim dTotMinusval As Decimal
        Dim dTotCivminusval As Decimal
        Dim evnt As NTSEventArgs
        Try

            ' An empty table allows unloading at once without any question.
            If dsCemo.Tables("MOVCESP").Rows.Count = 0 Then
                Return True
            End If

            ' Only types A, I, P, T and D are compared; for any other type the method returns
            ' True.
            If strCemoTipmov = "A" Or strCemoTipmov = "I" Or strCemoTipmov = "P" Or strCemoTipmov = "T" Or strCemoTipmov = "D" Then
                For nInd As Integer = 0 To dsCemo.Tables("MOVCESP").Rows.Count - 1
                    dTotValore = dTotValore + NTSCDec(dsCemo.Tables("MOVCESP").Rows(nInd).Item("me_valore"))
                    dTotCivvalore = dTotCivvalore + NTSCDec(dsCemo.Tables("MOVCESP").Rows(nInd).Item("me_civvalore"))
                    dTotValvend = dTotValvend + NTSCDec(dsCemo.Tables("MOVCESP").Rows(nInd).Item("me_valvend"))
                    dTotCivvalvend = dTotCivvalvend + NTSCDec(dsCemo.Tables("MOVCESP").Rows(nInd).Item("me_civvalvend"))
                    dTotPlusval = dTotPlusval + NTSCDec(dsCemo.Tables("MOVCESP").Rows(nInd).Item("me_plusval"))
                    dTotCivplusval = dTotCivplusval + NTSCDec(dsCemo.Tables("MOVCESP").Rows(nInd).Item("me_civplusval"))
                    dTotMinusval = dTotMinusval + NTSCDec(dsCemo.Tables("MOVCESP").Rows(nInd).Item("me_minusval"))
                    dTotCivminusval = dTotCivminusval + NTSCDec(dsCemo.Tables("MOVCESP").Rows(nInd).Item("me_civminusval"))
                Next nInd
                ' Both totals go through ArrDbl with the same oCldPrin.TrovaNdec(0) argument
                ' before the comparison. A question appears only when the two processed values
                ' still differ.
                If ArrDbl(dTotValore, oCldPrin.TrovaNdec(0)) <> ArrDbl(dTotCivvalore, oCldPrin.TrovaNdec(0)) Then
                    evnt = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 128455793405902000, "Il valore FISCALE è diverso da quello CIVILISTICO: proseguo?"))
                    ThrowRemoteEvent(evnt)
                    If evnt.RetValue = "NO" Then
                        Return False
                    End If
                End If
                ' Sale totals are compared the same way, followed by capital gains and then
                ' capital losses. Each question can stop the unload with a "NO".
                If ArrDbl(dTotValvend, oCldPrin.TrovaNdec(0)) <> ArrDbl(dTotCivvalvend, oCldPrin.TrovaNdec(0)) Then
                    evnt = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 128455793708698000, "Il valore FISCALE di vendita è diverso da quello CIVILISTICO: proseguo?"))
                    ThrowRemoteEvent(evnt)
                    If evnt.RetValue = "NO" Then
                        Return False
                    End If
                End If
                If ArrDbl(dTotPlusval, oCldPrin.TrovaNdec(0)) <> ArrDbl(dTotCivplusval, oCldPrin.TrovaNdec(0)) Then
                    evnt = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 128455793901202000, "Il valore FISCALE della plusvalenza è diverso da quello CIVILISTICO: proseguo?"))
                    ThrowRemoteEvent(evnt)
                    If evnt.RetValue = "NO" Then
                        Return False
                    End If
                End If
                If ArrDbl(dTotMinusval, oCldPrin.TrovaNdec(0)) <> ArrDbl(dTotCivminusval, oCldPrin.TrovaNdec(0)) Then
                    evnt = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 128455794067186000, "Il valore FISCALE della minusvalenza è diverso da quello CIVILISTICO: proseguo?"))
                    ThrowRemoteEvent(evnt)
                    If evnt.RetValue = "NO" Then
                        Return False
                    End If
                End If

            End If
            Return True
        Catch objExc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(objExc, Me, "", oApp.InfoError))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(objExc, Me, "", oApp.InfoError)))
        End Try
        Exit Function

    End Function


    ''' <summary>
    ''' Validates the causal code typed by the user against the TABCAMC table of the current
    ''' company. ValCodiceDb fills the ByRef description and the dttCamc row used below. On success
    ''' it records the code and its movement type for the later checks.
    ''' </summary>
    Overridable Function edCausaleCESPITI_Validated(ByVal nCausale As Integer, ByRef strDesCausale As String) As Boolean

        Try
            '-------------------------------------------------------------------

            Dim dttCamc As New DataTable

            ' A zero code clears nCemoCodcamc and returns Nothing, which in a Boolean function
            ' means False. strCemoTipmov keeps its previous value.
            If nCausale = 0 Then
                nCemoCodcamc = 0
                Return Nothing
            End If

            If Not oCldPrin.ValCodiceDb(nCausale.ToString, _
                                        strDittaCorrente, "TABCAMC", "N", strDesCausale, dttCamc) Then
                ' When the lookup fails, nCemoCodcamc and strCemoTipmov keep their previous
                ' values.
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128455517802882000, "Causale inesistente")))
                dttCamc.Clear()
                Return False
            Else
                ' In IVA registrations, movement types M, D, R, S, N, Q, Z and X are refused and
                ' the stored code is reset to 0. Any other type is accepted.
                If bRegistrazIva Then
                    If dttCamc.Rows(0).Item("tb_tipomov").ToString = "M" _
                       Or dttCamc.Rows(0).Item("tb_tipomov").ToString = "D" _
                       Or dttCamc.Rows(0).Item("tb_tipomov").ToString = "R" _
                       Or dttCamc.Rows(0).Item("tb_tipomov").ToString = "S" _
                       Or dttCamc.Rows(0).Item("tb_tipomov").ToString = "N" _
                       Or dttCamc.Rows(0).Item("tb_tipomov").ToString = "Q" _
                       Or dttCamc.Rows(0).Item("tb_tipomov").ToString = "Z" _
                       Or dttCamc.Rows(0).Item("tb_tipomov").ToString = "X" Then


                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128455541924666000, "Nelle registrazioni IVA è possible selezionare solo causali di tipo 'ACQUISTO', 'INCREMENTO', 'CESSIONE PARZIALE' o 'CESSIONE TOTALE'")))
                        dttCamc.Clear()
                        nCemoCodcamc = 0
                        Return False
                    End If
                Else
                    ' Outside IVA registrations, only type M is refused. Types A, I, P and T only
                    ' raise a warning and are still accepted.
                    If dttCamc.Rows(0).Item("tb_tipomov").ToString = "M" Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128455542390170000, "Non è possibile selezionare causali di tipo 'Ammortamento'.")))
                        dttCamc.Clear()
                        nCemoCodcamc = 0
                        Return False
                    ElseIf dttCamc.Rows(0).Item("tb_tipomov").ToString = "A" Or dttCamc.Rows(0).Item("tb_tipomov").ToString = "I" Or dttCamc.Rows(0).Item("tb_tipomov").ToString = "P" Or dttCamc.Rows(0).Item("tb_tipomov").ToString = "T" Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128455542832274000, "ATTENZIONE: si sta eseguendo una registrazione non IVA con causale di tipo 'ACQUISTO', 'INCREMENTO', 'CESSIONE PARZIALE' o 'CESSIONE TOTALE'")))
                    End If
                End If
                ' Both fields are updated only after the checks above pass. strCemoTipmov then
                ' drives frmCemoTestPreSalva and frmCemoTestPreUnload.
                nCemoCodcamc = nCausale
                strCemoTipmov = dttCamc.Rows(0).Item("tb_tipomov").ToString
            End If
            Return True

        Catch objExc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(objExc, Me, "", oApp.InfoError))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(objExc, Me, "", oApp.InfoError)))
        End Try
        Exit Function

    End Function

   ''' <summary>
   ''' Passes the account number to oCldPrin together with the current company code. When an
   ''' exception is handled without being rethrown, it returns False.
   ''' </summary>
   Public Overridable Function IsSoggettoconDichiarazioni(ByVal lConto As Int32) As Boolean

        Try
            Return oCldPrin.IsSoggettoconDichiarazioni(strDittaCorrente, lConto)
        Catch objExc As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(objExc, Me, "", oApp.InfoError))
            End If
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(objExc, Me, "", oApp.InfoError)))
            Return False
        End Try
    End Function
End Class
