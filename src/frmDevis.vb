' Opens quotation forms in the SAP Business One client and blocks closing each one until the user
' has saved a change to it. The shared open methods build a frmDevis, add it to the shared
' colFormsDevis and start the shared timer. The constructor loads the requested quotation in a new
' window. The per-instance item handler cancels the close of its window while Updated is False,
' and the data handler sets Updated after a successful update of the matching DocEntry. Every five
' seconds the timer drops updated instances and stops once none remain.
Imports IXVINOR_SBOClass

Public Class frmDevis
    ''' <summary>
    ''' UniqueID of the quotation window this instance drives. It stays unset when the active form
    ''' after the menu call is not of type "149", and then neither handler matches any window.
    ''' </summary>
    Private FormUID As String
    ''' <summary>
    ''' Set only by frmDevis_FormDataEvent. The close check reads it, and timer_Tick reads it to
    ''' decide when the instance can leave colFormsDevis.
    ''' </summary>
    Public Updated As Boolean = False
    ''' <summary>
    ''' Kept as text because frmDevis_FormDataEvent compares it as a string with the DocEntry node
    ''' of the event's ObjectKey XML.
    ''' </summary>
    Private DocEntry As String

    ''' <summary>
    ''' Shared list of the instances still waiting for a saved update; it keeps them referenced
    ''' while timer_Tick polls them.
    ''' </summary>
    Public Shared colFormsDevis As New Collection

    ''' <summary>
    ''' One Windows Forms timer for all instances. The open methods start it, and timer_Tick stops
    ''' it when the collection empties.
    ''' </summary>
    Private Shared WithEvents timer As New System.Windows.Forms.Timer
    ''' <summary>
    ''' CloseDevis resets this to False when it returns normally, whether or not it found a
    ''' quotation.
    ''' </summary>
    Public Shared DevisClosing As Boolean = False

    ''' <summary>
    ''' Turns a document number into its DocEntry, opens that quotation and makes sure polling runs.
    ''' CLng makes a non-numeric DocNum throw into the Catch, which reports it on the status bar. An
    ''' unknown number opens nothing but still starts the timer.
    ''' </summary>
    Public Shared Sub OpenDevisUpdate(ByVal DocNum As String, Optional ByVal titre As String = "")
        Try
            Dim docEntryRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            docEntryRS.DoQuery("select docentry from OQUT where docnum=" & CLng(DocNum))

            'On ouvre le devis créé
            If Not docEntryRS.EoF Then
                colFormsDevis.Add(New frmDevis(docEntryRS.Fields.Item("DocEntry").Value, titre))
            End If

            ' A running timer already covers the new instance, so only a call made while it is
            ' stopped restarts it.
            If timer.Enabled Then
                Exit Sub 'Débordement du timer si appel concurrent ?
            End If
            ' 5000 ms, so the collection is checked every five seconds.
            timer.Interval = 5000
            timer.Start()
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : OpenDevisUpdate : " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub

    ''' <summary>
    ''' Same as OpenDevisUpdate without the number lookup; the DocEntry is only converted later, by
    ''' CLng in the constructor.
    ''' </summary>
    Public Shared Sub OpenDevisUpdateByDocEntry(ByVal DocEntry As String, Optional ByVal titre As String = "")
        Try
            colFormsDevis.Add(New frmDevis(DocEntry, titre))
            If timer.Enabled Then
                Exit Sub 'Débordement du timer si appel concurrent ?
            End If
            timer.Interval = 5000
            timer.Start()
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : OpenDevisUpdate : " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub

    ''' <summary>
    ''' Closes an open quotation through the DI API. Numbers that are unknown or already closed
    ''' (docStatus 'C') are skipped. A failed Close throws with the company's last error text; with
    ''' no Try here, the exception reaches the caller and DevisClosing is not reset.
    ''' </summary>
    Public Shared Sub CloseDevis(ByVal DocNum As String)
        Dim odoc As SAPbobsCOM.Documents = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oQuotations)
        Dim rsDevis As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)


        rsDevis.DoQuery("Select Docentry from OQUT where docNum=" & CLng(DocNum) & " and docStatus<>'C'")

        If Not rsDevis.EoF Then
            ' If GetByKey returns False, nothing is closed.
            If odoc.GetByKey(rsDevis.Fields.Item(0).Value) Then
                If odoc.Close() <> 0 Then
                    Throw New Exception(SBOcomp.GetLastErrorDescription)
                End If
            End If
        End If
        DevisClosing = False
    End Sub


    ''' <summary>
    ''' Private, so instances come only from the shared open methods and each one goes into
    ''' colFormsDevis. Menu "2049" opens a new window, which is switched to find mode; item "8" gets
    ''' the document number and item "1" is clicked. Errors, including a non-numeric DocEntry,
    ''' appear only on the status bar, and the instance is still returned and added.
    ''' </summary>
    Private Sub New(ByVal DocEntry As String, Optional ByVal titre As String = "")
        Try

            Me.DocEntry = DocEntry

            SBOapp.ActivateMenuItem("2049") 'Devis
            ' If another form type is active after the menu call, FormUID stays unset and this
            ' instance never sees its events.
            If SBOforms.ActiveForm.TypeEx = "149" Then 'Si l'active form est un devis
                FormUID = SBOforms.ActiveForm.UniqueID

                SBOforms.ActiveForm.Mode = SAPbouiCOM.BoFormMode.fm_FIND_MODE

                'On prépare le docnum à afficher et on clique OK pour afficher le bon devis
                Dim docNumRS As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                docNumRS.DoQuery("select docNum from OQUT where docEntry=" & CLng(Me.DocEntry))

                If Not docNumRS.EoF Then
                    DirectCast(SBOforms.ActiveForm.Items.Item("8").Specific, SAPbouiCOM.EditText).Value = docNumRS.Fields.Item(0).Value.ToString
                    SBOforms.ActiveForm.Items.Item("1").Click()
                End If

                ' The title is set whether or not the lookup found a number.
                SBOforms.ActiveForm.Title = "Devis Modèle " & titre
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("Ouverture du devis " & DocEntry & " : " & ex.Message, SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub

    ''' <summary>
    ''' Sets Updated only for a saved data update on this window and this DocEntry. Events from other
    ''' forms sharing the handler are ignored.
    ''' </summary>
    Public Sub frmDevis_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Try
            Dim oProcessedXml As New System.Xml.XmlDocument
            ' The key is parsed before the form checks. Malformed XML or a missing DocEntry node
            ' therefore ends in the Catch, even for events from other forms.
            oProcessedXml.InnerXml = BusinessObjectInfo.ObjectKey
            If BusinessObjectInfo.FormTypeEx = "149" AndAlso BusinessObjectInfo.FormUID = FormUID Then
                If oProcessedXml.SelectSingleNode("//DocumentParams//DocEntry").InnerText = DocEntry Then
                    ' Failed saves and other data events, such as loads, leave Updated False.
                    If BusinessObjectInfo.EventType = SAPbouiCOM.BoEventTypes.et_FORM_DATA_UPDATE AndAlso BusinessObjectInfo.ActionSuccess Then
                        Updated = True
                    End If
                End If
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : sboappDevis_FormDataEvent : " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs in the before-action phase of this window's close. Setting BubbleEvent to False there
    ''' stops the client from closing it while no successful update has been recorded.
    ''' </summary>
    Public Sub frmDevis_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Try
            If pFormUID = FormUID AndAlso pEvent.EventType = SAPbouiCOM.BoEventTypes.et_FORM_CLOSE And pEvent.BeforeAction Then
                'test si le devis a été mis à jour avant la fermeture du devis
                If Updated = False Then
                    'Si non on empêche la fermeture du devis
                    SBOapp.MessageBox("Vous devez modifier le devis avant de fermer la fenêtre")
                    BubbleEvent = False
                End If
            End If
        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : sboappDevis_ItemEvent : " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds colFormsDevis from the instances not yet updated and restarts the timer if any
    ''' remain. Example: with three open quotations, one of them saved since the last tick, two
    ''' remain and the timer runs again. The timer is disabled first, so an exception leaves it off.
    ''' </summary>
    Private Shared Sub timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timer.Tick
        Try
            Dim colFormsRestants As New Collection

            timer.Enabled = False

            For Each item As frmDevis In colFormsDevis
                If item.Updated = False Then
                    colFormsRestants.Add(item)
                End If
            Next

            ' Swapping in a new collection avoids removing items from colFormsDevis while For Each
            ' walks it.
            colFormsDevis = colFormsRestants

            If colFormsDevis.Count > 0 Then timer.Enabled = True

        Catch ex As Exception
            SBOTools.SetStatusBarMessage("LocaOne : Une erreur s'est produite dans l'évènement Tick du Timer associé au devis. Le timer a été désactivé. " & ex.Message & " (stacktrace=" & ex.StackTrace & ")", SAPbouiCOM.BoMessageTime.bmt_Short, True)
        End Try
    End Sub
End Class
