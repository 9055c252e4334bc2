' Adds a framework-contract button to a form whose item "48" holds a customer code, and handles
' that button. FicheEquipement_ItemEvent sends form loads to EquipementClient_Load, which creates
' the button if absent. It sends clicks on the button to EquipementClient_ContratCadre_Click,
' which fills the shared parameters of frmSelectionModeleContrat and opens that selection screen.
' EquipementClient_RefreshData sets the caption from the customer's stored contract path.
Imports IXVINOR_SBOClass

Module frmEquipementClient
    Public Sub FicheEquipement_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        Select Case pEvent.EventType
            Case SAPbouiCOM.BoEventTypes.et_FORM_LOAD     ' 16 : Evenement de chargement de la form
                EquipementClient_Load(pFormUID)
            Case SAPbouiCOM.BoEventTypes.et_CLICK   ' 6 : Evenement de click sur la form
                Select Case pEvent.ItemUID
                    Case "IXVINOR_CtCd"
                        EquipementClient_ContratCadre_Click(pFormUID)
                End Select
        End Select
    End Sub
    ''' <summary>
    ''' Safe to call again: fetching the button throws when it does not exist, and only then does
    ''' the Catch create it. The new button sits 100 units right of item "2", on the same row and
    ''' with the same height.
    ''' </summary>
    Public Sub EquipementClient_Load(ByVal pFormUID As String)
        Dim oButtonIXVINOR_CtCd As SAPbouiCOM.Button
        Dim oForm As SAPbouiCOM.Form = SBOapp.Forms.Item(pFormUID)
        Try
            oButtonIXVINOR_CtCd = DirectCast(SBOforms.Item(pFormUID).Items.Item("IXVINOR_CtCd").Specific, SAPbouiCOM.Button)
        Catch
            Dim oItemBtn As SAPbouiCOM.Item

            oItemBtn = oForm.Items.Add("IXVINOR_CtCd", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            oItemBtn.Left = oForm.Items.Item("2").Left + oForm.Items.Item("2").Width + 100
            oItemBtn.Top = oForm.Items.Item("2").Top
            oItemBtn.Width = 100
            oItemBtn.Height = oForm.Items.Item("2").Height

            oButtonIXVINOR_CtCd = DirectCast(oItemBtn.Specific, SAPbouiCOM.Button)
            oButtonIXVINOR_CtCd.Caption = "Contrat Cadre"
        End Try
    End Sub
    ''' <summary>
    ''' The caption depends on whether U_IXVINOR_ContratC names an existing file. An empty path or a
    ''' missing file gives "Créer contrat cadre".
    ''' </summary>
    Public Sub EquipementClient_RefreshData(ByVal pFormUID As String)
        ' Calling Load first makes sure the button exists before it is fetched.
        EquipementClient_Load(pFormUID)
        Dim oButtonIXVINOR_CtCd As SAPbouiCOM.Button = DirectCast(SBOforms.Item(pFormUID).Items.Item("IXVINOR_CtCd").Specific, SAPbouiCOM.Button)
        Dim oRecordSet As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        ' There is no Try here, so a missing item or a query error propagates to the caller.
        oRecordSet.DoQuery("SELECT U_IXVINOR_ContratC FROM OCRD WHERE CardCode='" & IXVINOR_ClassLib.Objets.StrClean(DirectCast(SBOforms.Item(pFormUID).Items.Item("48").Specific, SAPbouiCOM.EditText).Value.ToString) & "'")
        If System.IO.File.Exists(oRecordSet.Fields.Item("U_IXVINOR_ContratC").Value.ToString) Then
            oButtonIXVINOR_CtCd.Caption = "Contrat Cadre"
        Else
            oButtonIXVINOR_CtCd.Caption = "Créer contrat cadre"
        End If
    End Sub
    ''' <summary>
    ''' ResetParam runs first so that no value from an earlier selection carries over. The code is
    ''' read from the active form, not from pFormUID, and an empty code only shows a message.
    ''' </summary>
    Public Sub EquipementClient_ContratCadre_Click(ByVal pFormUID As String)
        Try
            frmSelectionModeleContrat.ResetParam()

            Dim txtCode As SAPbouiCOM.EditText = DirectCast(SBOforms.ActiveForm.Items.Item("48").Specific, SAPbouiCOM.EditText)
            If txtCode.Value.ToString = "" Then
                SBOapp.MessageBox("Vous devez renseigner le champ ""Code Client"" avant de pouvoir générer un contrat cadre.")
            Else
                frmSelectionModeleContrat.CardCode = txtCode.Value.ToString
                frmSelectionModeleContrat.TypeModele = frmSelectionModeleContrat.EnumTypeModele.Contrat
                frmSelectionModeleContrat.PrefixDoc = "ContratCadre"
                frmSelectionModeleContrat.TitreEcrans = "Sélection du modèle de contrat"
                frmSelectionModeleContrat.frmSelectionModeleContrat_Load(False)
            End If
        Catch ex As Exception
            SBOTools.StatusBarSetText("Loca-One : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, SAPbouiCOM.BoStatusBarMessageType.smt_Error)
        End Try
    End Sub
End Module
