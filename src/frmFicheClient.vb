' Gives a form whose item "5" holds a customer code a framework-contract button.
' FicheClient_ItemEvent creates the button on form load. A click on it passes the code to
' frmSelectionModeleContrat and opens its selection screen. FicheClient_RefreshData sets the
' caption from the customer's U_IXVINOR_ContratC path: "Contrat Cadre" when that file exists,
' "Créer contrat cadre" otherwise.
Imports IXVINOR_SBOClass

'frmFicheClient
Module frmFicheClient
    Public Sub FicheClient_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD     ' 16 : Evenement de chargement de la form
                FicheClient_Load(pFormUID)
            Case SAPbouiCOM.BoEventTypes.et_CLICK   ' 6 : Evenement de click sur la form
                Select Case pEvent.ItemUID
                    Case "IXVINOR_CtCd"
                        FicheClient_ContratCadre_Click(pFormUID)
                End Select
        End Select
    End Sub
    ''' <summary>
    ''' Creates the button only when fetching it throws, so repeated loads add nothing. It is placed
    ''' 20 units right of item "2", on the same row and with the same height.
    ''' </summary>
    Public Sub FicheClient_Load(ByVal pFormUID As String)
        Dim oButtonIXVINOR_CtCd As SAPbouiCOM.Button
        Dim oForm As SAPbouiCOM.Form = SBOapp.Forms.Item(pFormUID)
        Try
            oButtonIXVINOR_CtCd = DirectCast(SBOforms.Item(pFormUID).Items.Item("IXVINOR_CtCd").Specific, SAPbouiCOM.Button)
        Catch ex As Exception
            Dim oItemBtn As SAPbouiCOM.Item

            oItemBtn = oForm.Items.Add("IXVINOR_CtCd", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItemBtn.Left = oForm.Items.Item("2").Left + oForm.Items.Item("2").Width + 20
            oItemBtn.Top = oForm.Items.Item("2").Top
            oItemBtn.Width = 100
            oItemBtn.Height = oForm.Items.Item("2").Height

            oButtonIXVINOR_CtCd = DirectCast(oItemBtn.Specific, SAPbouiCOM.Button)
            oButtonIXVINOR_CtCd.Caption = "Contrat Cadre"
        End Try
    End Sub
    ''' <summary>
    ''' Fetches the button and, if that fails, runs FicheClient_Load and fetches it again. Any later
    ''' error, including a query failure, goes to the status bar with long display instead of
    ''' reaching the caller.
    ''' </summary>
    Public Sub FicheClient_RefreshData(ByVal pFormUID As String)
        Try
            Dim oButtonIXVINOR_CtCd As SAPbouiCOM.Button
            Try
                oButtonIXVINOR_CtCd = DirectCast(SBOforms.Item(pFormUID).Items.Item("IXVINOR_CtCd").Specific, SAPbouiCOM.Button)
            Catch ex As Exception
                FicheClient_Load(pFormUID)
                oButtonIXVINOR_CtCd = DirectCast(SBOforms.Item(pFormUID).Items.Item("IXVINOR_CtCd").Specific, SAPbouiCOM.Button)
            End Try
            Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecordSet.DoQuery("SELECT U_IXVINOR_ContratC FROM OCRD WHERE CardCode='" & IXVINOR_ClassLib.Objets.StrClean(DirectCast(SBOforms.Item(pFormUID).Items.Item("5").Specific, SAPbouiCOM.EditText).Value.ToString) & "'")
            ' Example: a stored path whose file has since been deleted makes File.Exists return
            ' False, so the caption becomes "Créer contrat cadre".
            If System.IO.File.Exists(oRecordSet.Fields.Item("U_IXVINOR_ContratC").Value.ToString) Then
                oButtonIXVINOR_CtCd.Caption = "Contrat Cadre"
            Else
                oButtonIXVINOR_CtCd.Caption = "Créer contrat cadre"
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : FicheClient_RefreshData : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Long, True)
        End Try
    End Sub
    ''' <summary>
    ''' Clears the previous selection parameters, then reads the code from the active form's item
    ''' "5", not from pFormUID. An empty code only shows a message; otherwise the parameters are
    ''' filled and the selection screen opens.
    ''' </summary>
    Public Sub FicheClient_ContratCadre_Click(ByVal pFormUID As String)
        Try
            frmSelectionModeleContrat.ResetParam()

            Dim txtCode As SAPbouiCOM.EditText = DirectCast(SBOforms.ActiveForm.Items.Item("5").Specific, SAPbouiCOM.EditText)
            If txtCode.Value.ToString = "" Then
                SBOapp.MessageBox("Vous devez renseigner le champ ""Code Client"" avant de pouvoir générer un contrat cadre.")
            Else
                frmSelectionModeleContrat.CardCode = txtCode.Value.ToString
                frmSelectionModeleContrat.PrefixDoc = "ContratCadre"
                frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Contrat
                frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle de contrat"
                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
            End If
        Catch ex As Exception
            SBOTools.StatusBarSetText("Loca-One : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub
End Module
