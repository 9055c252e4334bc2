Namespace Global.IXVINOR_SBOClass
    ''' <summary>
    ''' The client, its windows and its DI company, shared by every window of the add-on.
    ''' </summary>
    Public Module SBOConnexion
        Public SBOapp As SAPbouiCOM.Application
        Public SBOforms As SAPbouiCOM.Forms
        Public SBOcomp As SAPbobsCOM.Company

        ''' <summary>
        ''' Connects to the client with the connection string it passed to the add-on, then to its
        ''' company through the DI API.
        ''' </summary>
        Public Sub Connect(ByVal pConnectionString As String)
            Dim oGuiApi As New SAPbouiCOM.SboGuiApi
            oGuiApi.Connect(pConnectionString)
            SBOapp = oGuiApi.GetApplication()
            SBOforms = SBOapp.Forms
            SBOcomp = SBOapp.Company.GetDICompany()
        End Sub
    End Module

    Public Module SBOTools
        Public Sub SetStatusBarMessage(ByVal pText As String, ByVal pTime As SAPbouiCOM.BoMessageTime, ByVal pIsError As Boolean)
            SBOapp.StatusBar.SetText(pText, pTime, If(pIsError, SAPbouiCOM.BoStatusBarMessageType.smt_Error, SAPbouiCOM.BoStatusBarMessageType.smt_Warning))
        End Sub

        Public Sub StatusBarSetText(ByVal pText As String, ByVal pTime As SAPbouiCOM.BoMessageTime, ByVal pType As SAPbouiCOM.BoStatusBarMessageType)
            SBOapp.StatusBar.SetText(pText, pTime, pType)
        End Sub
    End Module
End Namespace
