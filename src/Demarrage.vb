Imports IXVINOR_SBOClass

''' <summary>
''' The add-on's start: connects to the client, hands its events to the windows' handlers and runs
''' until the client shuts down.
''' </summary>
Public Module Demarrage
    ''' <summary>
    ''' Main expects the connection string as its first argument. Application.Run without a form
    ''' keeps this thread pumping messages until SBOapp_AppEvent calls Application.Exit on shutdown;
    ''' without it, Main would return right after connecting.
    ''' </summary>
    Public Sub Main(ByVal pArgs() As String)
        Demarrer(pArgs(0))
        System.Windows.Forms.Application.Run()
    End Sub

    ''' <summary>
    ''' Connect must run before the AddHandler lines because it is what sets SBOapp. The tests call
    ''' Demarrer directly and run their own message loop instead of going through Main.
    ''' </summary>
    Public Sub Demarrer(ByVal pConnectionString As String)
        Connect(pConnectionString)
        AddHandler SBOapp.ItemEvent, AddressOf SBOapp_ItemEvent
        AddHandler SBOapp.FormDataEvent, AddressOf SBOapp_FormDataEvent
        AddHandler SBOapp.AppEvent, AddressOf SBOapp_AppEvent
    End Sub

    ''' <summary>
    ''' Only after-action events reach the two card handlers and the template window, chosen by
    ''' FormTypeEx. Every event of every form, before or after, also goes to each open quote window,
    ''' which must filter for itself. BubbleEvent is passed by reference, so any handler can set it
    ''' to False.
    ''' </summary>
    Private Sub SBOapp_ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        If Not pVal.BeforeAction Then
            Select Case pVal.FormTypeEx
                Case "134"
                    FicheClient_ItemEvent(FormUID, pVal, BubbleEvent)
                Case "60150"
                    FicheEquipement_ItemEvent(FormUID, pVal, BubbleEvent)
                Case frmSelectionModeleContrat.FormType
                    frmSelectionModeleContrat_ItemEvent(FormUID, pVal, BubbleEvent)
            End Select
        End If
        For Each oDevis As frmDevis In frmDevis.colFormsDevis
            oDevis.frmDevis_ItemEvent(FormUID, pVal, BubbleEvent)
        Next
    End Sub

    ''' <summary>
    ''' Only the after-action data load refreshes the customer card ("134") or the equipment card
    ''' ("60150"). As with item events, all quote windows receive every data event.
    ''' </summary>
    Private Sub SBOapp_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        If Not BusinessObjectInfo.BeforeAction AndAlso BusinessObjectInfo.EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_LOAD Then
            Select Case BusinessObjectInfo.FormTypeEx
                Case "134"
                    FicheClient_RefreshData(BusinessObjectInfo.FormUID)
                Case "60150"
                    EquipementClient_RefreshData(BusinessObjectInfo.FormUID)
            End Select
        End If
        For Each oDevis As frmDevis In frmDevis.colFormsDevis
            oDevis.frmDevis_FormDataEvent(BusinessObjectInfo, BubbleEvent)
        Next
    End Sub

    ''' <summary>
    ''' Shutdown is the only application event handled. Exit ends the Run loop that started the
    ''' add-on.
    ''' </summary>
    Private Sub SBOapp_AppEvent(ByVal EventType As SAPbouiCOM.BoAppEventTypes)
        If EventType = SAPbouiCOM.BoAppEventTypes.aet_ShutDown Then
            System.Windows.Forms.Application.Exit()
        End If
    End Sub
End Module
