' Exposes the operations the user interface calls on CLECGPRIN. Most of them pass the current
' company code strDittaCorrente to the data-access object oCldPrin and return its result. The two
' checks work on state kept by the class: the registration date, number and IVA register fields,
' the causale row in dttTabcauc, and the opening copy of the IVA lines in dttMovivaApri, which is
' compared with the live MOVIVA table in dsShared. Every method handles errors the same way. An
' exception is either rethrown as NTSException or reported through ThrowRemoteEvent, and in the
' second case the Boolean function ends with its default value False.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD

Partial Public Class CLECGPRIN
    Inherits CLE__BASN

    'DataSet per contenere la bozza
    'Tabella apertura
    'flag per verificare se si stanno mettendo registrazioni Iva su variazione, nuovo anno ecc...	


#Region " Metodi esposti all'utente "

    ''' <summary>
    ''' Runs a filtered grid query through the data layer, which fills dsFilt. With no arguments it
    ''' asks for type "B", causale 0, account 0, empty dates and at most 100 rows.
    ''' </summary>
    Public Overridable Function GetDataGriFilt(Optional ByVal strTipo As String = "B", Optional ByVal nCausale As Integer = 0, _
                                     Optional ByVal lConto As Integer = 0, Optional ByVal strDatIni As String = "", _
                                     Optional ByVal strDatFin As String = "", Optional ByVal nMaxRow As Integer = 100, _
                                     Optional ByRef dsFilt As DataSet = Nothing) As Boolean
        Try
            GetDataGriFilt = oCldPrin.GetDataGriFilt(strDittaCorrente, strTipo, nCausale, lConto, strDatIni, _
                                                    strDatFin, nMaxRow, dsFilt)
        Catch Err As Exception
            ' GestErrorCallThrow decides whether the caller gets an exception or only a remote
            ' event. In the event case nothing is assigned, so the function returns False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me))
            Else
                Call ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Cancels the registration identified by the class fields strDatreg and lNumeroReg, so both
    ''' must be set first. It returns True only when the data-layer call completes without throwing.
    ''' </summary>
    Public Overridable Function AnnullaTabregb() As Boolean
        Try
            Call oCldPrin.AnnullaTabregb(strDittaCorrente, strDatreg, lNumeroReg)
            AnnullaTabregb = True
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me))
            Else
                Call ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Reads the whole TABTACQ table into dsOut through the generic single-table reader.
    ''' </summary>
    Public Overridable Function GetTipacq(ByRef dsOut As DataSet) As Boolean
        Try
            GetTipacq = oCldPrin.LeggiTabellaSemplice(strDittaCorrente, "TABTACQ", dsOut)
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me))
            Else
                Call ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Besides the arguments, this also passes the class field strPnint to the data layer, which
    ''' fills dttOut.
    ''' </summary>
    Public Overridable Function CheckAccontiNoteAccred(ByVal lConto As Integer, ByVal strDarave As String, ByRef dttOut As DataTable) As Boolean
        Try
            CheckAccontiNoteAccred = oCldPrin.CheckAccontiNoteAccred(strDittaCorrente, lConto, strDarave, strPnint, dttOut)
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me))
            Else
                Call ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Checks only new IVA registrations, when bNew and bRegistrazIva are both set. A mismatch
    ''' between the causale and the cash-accounting setting is raised as a warning event, not as a
    ''' failure, so the method still returns True.
    ''' </summary>
    Public Overridable Function CheckIvaDiCassa() As Boolean
        Dim dttTmp As New DataTable
        Try
            If bNew And bRegistrazIva Then

                ' Looks up the activity for the first register using the year of strDatreg. If the
                ' lookup fails, the method returns False and no warning is raised.
                If Not oCldPrin.GetTabduriTabatti(strDittaCorrente, strTregiva1, nRegiva1, _
                                        NTSCDate(strDatreg).Year, dttTmp) Then
                    Return False
                Else
                    Dim strTmp As String
                    strTmp = NTSCStr(dttTmp.Rows(0).Item("tb_subforn"))


                    ' A value of "S" marks an activity under cash accounting. In that case a
                    ' warning is raised when there is no second register (nRegiva2 = 0) and
                    ' tb_tipmov is none of C, O or P. For example, tipmov "P" gives no warning,
                    ' while tipmov "N" does.
                    If strTmp = "S" Then
                        If nRegiva2 = 0 Then
                            If dttTabcauc.Rows(0).Item("tb_tipmov").ToString <> "C" Then
                                If dttTabcauc.Rows(0).Item("tb_tipmov").ToString <> "O" And _
                                    dttTabcauc.Rows(0).Item("tb_tipmov").ToString <> "P" Then
                                    Call ThrowRemoteEvent(New NTSEventArgs("", _
                                    oApp.Tr(Me, 129971813668575639, _
                                    "Attenzione: si sta creando una nuova registrazione con causale NON di tipo 'Iva per cassa' mentre l'attività iva selezionata è 'Iva per cassa'")))
                                End If
                            End If
                        End If
                    Else
                        ' For an activity not under cash accounting, only a causale of type C
                        ' gives a warning.
                        If dttTabcauc.Rows(0).Item("tb_tipmov").ToString = "C" Then
                            Call ThrowRemoteEvent(New NTSEventArgs("", _
                            oApp.Tr(Me, 129971812838954340, _
                            "Attenzione: si sta creando una nuova registrazione con causale di tipo 'Iva per cassa' mentre l'attività iva selezionata NON è 'Iva per cassa'")))
                        End If
                    End If

                End If

            End If

            Return True
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me))
            Else
                Call ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me)))
            End If
        Finally
            ' The Finally block clears the temporary table on every exit path, including the early
            ' Return False.
            dttTmp.Clear()
        End Try
    End Function


    ''' <summary>
    ''' Reports whether the IVA lines differ from the copy taken when the registration was opened.
    ''' It checks the cheapest differences first.
    ''' </summary>
    Public Overridable Function CastellettoIvaCambiato() As Boolean
        Try
            Dim iRiga As Integer
            Dim clCur As DataColumn

            ' A different number of rows means a change without any column checks. For example, 2
            ' saved rows against 3 current rows returns True.
            If dttMovivaApri.Rows.Count <> dsShared.Tables("MOVIVA").Rows.Count Then

                Return True

            ElseIf dsShared.Tables("MOVIVA").Rows.Count > 0 Then
                ' The counterpart account is checked only on the first current row, against
                ' lContoCF.
                If NTSCInt(dsShared.Tables("MOVIVA").Rows(0).Item("mi_contocf")) <> lContoCF Then
                    Return True
                End If
            End If

            ' Rows are paired by position, so the same lines in a different order count as a
            ' change. Only the listed columns that exist in the saved table are compared. Each
            ' comparison uses Object.Equals on the stored values, so values of different types
            ' never match, even when they hold the same number.
            For iRiga = 0 To dttMovivaApri.Rows.Count - 1
                For Each clCur In dttMovivaApri.Columns
                    Select Case clCur.ColumnName
                        Case "mi_codiva", "mi_aliqiva", "mi_indetr", "mi_imponib", "mi_importo", "mi_conto", _
                            "mi_tregiva", "mi_nregiva", "mi_alfdoc3", "mi_numpro", "mi_datdoc", "mi_alfdoc", _
                            "mi_numdoc", "mi_darave", "mi_controp", "mi_tipacq", "mi_dtcomiva", "mi_flcee", _
                            "mi_flrsm1", "mi_flrsm2", "mi_rivend", "mi_mista", "mi_alfpro"
                            If Not dttMovivaApri.Rows(iRiga).Item(clCur.ColumnName).Equals(dsShared.Tables("MOVIVA").Rows(iRiga).Item(clCur.ColumnName)) Then
                                Return True
                            End If
                        Case Else
                    End Select
                Next
            Next

            Return False
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me))
            Else
                Call ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Forwards to the overload that takes two more flags, passing False for both.
    ''' </summary>
    Public Overridable Function SelezScadFase1(ByRef dtrCurr As DataRow, ByVal bDaDist As Boolean, _
                                               ByVal bDaPt As Boolean, ByVal bDaMav As Boolean, ByVal bDaPvr As Boolean, _
                                               ByRef lAbbAtt As Integer, ByRef lAbbPas As Integer, _
                                               ByRef nRigaAbbuono As Integer, ByRef dsTmp As DataSet, _
                                               ByRef strTipoCF As String, ByRef strErr As String) As Boolean
        Try
            Return SelezScadFase1(dtrCurr, bDaDist, bDaPt, bDaMav, bDaPvr, lAbbAtt, lAbbPas, nRigaAbbuono, dsTmp, _
                                  strTipoCF, strErr, False, False)
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me))
            Else
                Call ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Gives a custom class registered in CustomClass the first chance to run this method, using
    ''' the arguments packed in order into objHTbl.
    ''' </summary>
    Public Overridable Function SelezScadFase1(ByRef dtrCurr As DataRow, ByVal bDaDist As Boolean, _
                                               ByVal bDaPt As Boolean, ByVal bDaMav As Boolean, ByVal bDaPvr As Boolean, _
                                               ByRef lAbbAtt As Integer, ByRef lAbbPas As Integer, _
                                               ByRef nRigaAbbuono As Integer, ByRef dsTmp As DataSet, _
                                               ByRef strTipoCF As String, ByRef strErr As String, _
                                               ByVal bZoomAcconti As Boolean) As Boolean
        Try
            Dim FunzRet As Object = Nothing
            Dim objHTbl As New System.Collections.ArrayList(New Object() {dtrCurr, bDaDist, bDaPt, bDaMav, bDaPvr, _
                                                                          lAbbAtt, lAbbPas, nRigaAbbuono, dsTmp, _
                                                                          strTipoCF, strErr, bZoomAcconti})

            ' When the custom function handles the call, the ByRef values are copied back from the
            ' list at the same positions they were packed in (0, 5 to 10), and its return value is
            ' used. The input-only flags are not copied back.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodInfo.GetCurrentMethod, objHTbl, FunzRet) Then
                dtrCurr = CType(objHTbl.Item(0), DataRow)
                lAbbAtt = NTSCInt(objHTbl.Item(5))
                lAbbPas = NTSCInt(objHTbl.Item(6))
                nRigaAbbuono = NTSCInt(objHTbl.Item(7))
                dsTmp = CType(objHTbl.Item(8), DataSet)
                strTipoCF = NTSCStr(objHTbl.Item(9))
                strErr = NTSCStr(objHTbl.Item(10))
                Return CType(FunzRet, Boolean)
            End If

            ' When no custom function handles the call, this forwards to the longer overload,
            ' passing bZoomAcconti through and False for the last flag.
            Return SelezScadFase1(dtrCurr, bDaDist, bDaPt, bDaMav, bDaPvr, lAbbAtt, lAbbPas, nRigaAbbuono, dsTmp, _
                                  strTipoCF, strErr, bZoomAcconti, False)
        Catch Err As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me))
            Else
                Call ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me)))
            End If
        End Try

    End Function


#End Region

End Class
