Imports IXVINOR_SBOClass

''' <summary>
''' The template window: lists the templates of TypeModele, and on OK makes the customer's document
''' from the chosen one and records its path in the customer's U_IXVINOR_ContratC.
''' </summary>
Module frmSelectionModeleContrat
    ''' <summary>
    ''' TypeModele.ToString names the subfolder of the template folder, so Contrat reads its
    ''' templates from DossierModeles\Contrat.
    ''' </summary>
    Public Enum EnumTypeModele
        Contrat
    End Enum

    Public Const FormType As String = "IXVINOR_SelModele"

    ''' <summary>
    ''' These module-level parameters are set by the caller before the window is loaded. They are
    ''' shared by every template window, so opening a second one changes the values the first one
    ''' uses on OK.
    ''' </summary>
    Public CardCode As String
    Public TypeModele As EnumTypeModele
    Public PrefixDoc As String
    Public TitreEcrans As String

    ''' <summary>
    ''' Nothing for an enum is 0, which is Contrat, so after a reset the Contrat folder is still the
    ''' one used.
    ''' </summary>
    Public Sub ResetParam()
        CardCode = ""
        TypeModele = Nothing
        PrefixDoc = ""
        TitreEcrans = ""
    End Sub

    ' A relative folder in the settings is taken from the add-on's folder.
    Private Function Dossier(ByVal pSetting As String) As String
        ' Path.Combine returns the second path alone when it is rooted, so an absolute setting is
        ' used as it stands. A relative setting such as "Modeles" becomes BaseDirectory\Modeles.
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, System.Configuration.ConfigurationManager.AppSettings(pSetting))
    End Function

    Public Sub frmSelectionModeleContrat_Load(ByVal pOption As Boolean)
        Dim oForm As SAPbouiCOM.Form = SBOapp.Forms.Add(FormType)
        oForm.Title = TitreEcrans

        With oForm.Items.Add("cbModele", SAPbouiCOM.BoFormItemTypes.it_COMBO_BOX)
            .Left = 10
            .Top = 10
            .Width = 250
            .Height = 14
            ' Each combo value is a bare file name. GetFiles throws if the folder is missing, and
            ' an empty folder leaves the combo with no choices.
            For Each sModele As String In IO.Directory.GetFiles(IO.Path.Combine(Dossier("DossierModeles"), TypeModele.ToString))
                DirectCast(.Specific, SAPbouiCOM.ComboBox).ValidValues.Add(IO.Path.GetFileName(sModele), "")
            Next
        End With
        ' UID "1" is the one frmSelectionModeleContrat_ItemEvent waits for on a click.
        With oForm.Items.Add("1", SAPbouiCOM.BoFormItemTypes.it_BUTTON)
            .Left = 10
            .Top = 40
            .Width = 65
            .Height = 19
            DirectCast(.Specific, SAPbouiCOM.Button).Caption = "OK"
        End With
    End Sub

    Public Sub frmSelectionModeleContrat_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_CLICK AndAlso pEvent.ItemUID = "1" Then
            Try
                Dim oForm As SAPbouiCOM.Form = SBOforms.Item(pFormUID)
                ' If no template is chosen, Selected is Nothing, so this line throws and the Catch
                ' below reports it in the status bar.
                Dim sModele As String = DirectCast(oForm.Items.Item("cbModele").Specific, SAPbouiCOM.ComboBox).Selected.Value
                ' For example, PrefixDoc "ContratCadre", CardCode "C2" and template "Standard.txt"
                ' give ContratCadre_C2.txt in the documents folder. CreateDirectory does nothing
                ' if that folder already exists.
                Dim sDocument As String = IO.Path.Combine(Dossier("DossierDocuments"), PrefixDoc & "_" & CardCode & IO.Path.GetExtension(sModele))
                IO.Directory.CreateDirectory(Dossier("DossierDocuments"))
                ' File.Copy is called without overwrite, so it throws an IOException when the
                ' customer's document already exists.
                IO.File.Copy(IO.Path.Combine(Dossier("DossierModeles"), TypeModele.ToString, sModele), sDocument)

                Dim oClient As SAPbobsCOM.BusinessPartners = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oBusinessPartners)
                oClient.GetByKey(CardCode)
                oClient.UserFields.Fields.Item("U_IXVINOR_ContratC").Value = IO.Path.GetFullPath(sDocument)
                ' On a DI error the window stays open with the error description shown; only a
                ' successful update closes it.
                If oClient.Update() <> 0 Then
                    SBOTools.SetStatusBarMessage("LocaOne : frmSelectionModeleContrat : " & SBOcomp.GetLastErrorDescription, SAPbouiCOM.BoMessageTime.bmt_Short, True)
                Else
                    oForm.Close()
                End If
            Catch ex As Exception
                SBOTools.SetStatusBarMessage("LocaOne : frmSelectionModeleContrat : " & ex.Message & " (Stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            End Try
        End If
    End Sub
End Module
