' Stand-in for the SAP Business One client (SAPbouiCOM), with the members the add-on calls. The user
' acts from standard input, one line an action (README.md) run on the add-on's UI thread.
Namespace SAPbouiCOM
    Public Enum BoEventTypes
        et_CLICK
        et_FORM_LOAD
        et_FORM_CLOSE
        et_FORM_DATA_LOAD
        et_FORM_DATA_UPDATE
    End Enum

    Public Enum BoFormMode
        fm_OK_MODE
        fm_UPDATE_MODE
        fm_FIND_MODE
    End Enum

    Public Enum BoFormItemTypes
        it_BUTTON
        it_EDIT
        it_COMBO_BOX
    End Enum

    Public Enum BoMessageTime
        bmt_Short
        bmt_Long
    End Enum

    Public Enum BoStatusBarMessageType
        smt_Warning
        smt_Error
    End Enum

    Public Enum BoAppEventTypes
        aet_ShutDown
    End Enum

    Public Class SboGuiApi
        Private mConnectionString As String

        Public Sub Connect(ByVal ConnectionString As String)
            mConnectionString = ConnectionString
        End Sub

        Public Function GetApplication() As Application
            Return New Application(mConnectionString)
        End Function
    End Class

    Public Class Company
        Friend DICompany As SAPbobsCOM.Company

        Public Function GetDICompany() As Object
            Return DICompany
        End Function
    End Class

    Public Class BusinessObjectInfo
        Public EventType As BoEventTypes
        Public BeforeAction, ActionSuccess As Boolean
        Public FormTypeEx, FormUID, ObjectKey As String
    End Class

    Public Class ItemEvent
        Inherits BusinessObjectInfo
        Public ItemUID As String
    End Class

    Public Class Application
        Public Event ItemEvent(ByVal FormUID As String, ByRef pVal As SAPbouiCOM.ItemEvent, ByRef BubbleEvent As Boolean)
        Public Event FormDataEvent(ByRef BusinessObjectInfo As BusinessObjectInfo, ByRef BubbleEvent As Boolean)
        Public Event AppEvent(ByVal EventType As BoAppEventTypes)
        Public ReadOnly Forms As New Forms(Me)
        Public ReadOnly StatusBar As New StatusBar
        Public ReadOnly Company As New Company

        ''' <summary>
        ''' In the real client the user acts in its windows. Here a background thread reads standard
        ''' input, one action per line, and runs each one on the UI thread through Send. The end of
        ''' input raises aet_ShutDown.
        ''' </summary>
        Friend Sub New(ByVal pConnectionString As String)
            Company.DICompany = New SAPbobsCOM.Company(pConnectionString)
            Dim oUI As New System.Windows.Forms.WindowsFormsSynchronizationContext
            Dim oInput As IO.TextReader = Console.In
            Dim oUser As New Threading.Thread(
                Sub()
                    Dim sLine As String = oInput.ReadLine()
                    Do While sLine IsNot Nothing
                        oUI.Send(AddressOf Execute, sLine.Split(New Char() {" "c}, 3))
                        sLine = oInput.ReadLine()
                    Loop
                    oUI.Send(Sub(o) RaiseEvent AppEvent(BoAppEventTypes.aet_ShutDown), Nothing)
                End Sub)
            oUser.IsBackground = True
            oUser.Start()
        End Sub

        Private Sub Execute(ByVal pWords As Object)
            Try
                Select Case pWords(0)
                    Case "open"
                        Forms.Open(pWords(1))
                    Case "type"
                        Forms.ActiveForm.Items.Item(pWords(1)).Type(If(pWords.Length > 2, pWords(2), ""))
                    Case "click"
                        Forms.ActiveForm.Items.Item(pWords(1)).Click()
                    Case "close"
                        Forms.ActiveForm.Close()
                    Case "print"
                        Forms.ActiveForm.Print()
                End Select
            Catch ex As Exception
                Console.WriteLine("Error: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' The real MessageBox is a modal dialog that returns the button pressed; this one only
        ''' writes the text to the console.
        ''' </summary>
        Public Sub MessageBox(ByVal Text As String)
            Console.WriteLine("[Message] " & Text)
        End Sub

        Public Sub ActivateMenuItem(ByVal MenuUID As String)
            ' Any other menu ID does nothing here, while the real client runs whatever menu it is
            ' given.
            If MenuUID = "2049" Then Forms.Open("149")
        End Sub

        ' Before, the action unless BubbleEvent was set to False, after. An object key makes a data event.
        Friend Sub Fire(ByVal pForm As Form, ByVal pType As BoEventTypes, ByVal pItemUID As String, ByVal pObjectKey As String, ByVal pAction As Action)
            Dim bBubble As Boolean = True
            For Each bBefore As Boolean In {True, False}
                Dim oEvent As New ItemEvent With {.EventType = pType, .BeforeAction = bBefore, .ActionSuccess = Not bBefore, .FormTypeEx = pForm.TypeEx,
                    .FormUID = pForm.UniqueID, .ObjectKey = pObjectKey, .ItemUID = pItemUID}
                If pObjectKey Is Nothing Then
                    RaiseEvent ItemEvent(pForm.UniqueID, oEvent, bBubble)
                Else
                    RaiseEvent FormDataEvent(oEvent, bBubble)
                End If
                If Not bBubble Then Return
                If bBefore AndAlso pAction IsNot Nothing Then pAction()
            Next
        End Sub
    End Class

    Public Class StatusBar
        ''' <summary>
        ''' Seconds is ignored here; the real status bar uses it to decide how long the message
        ''' stays shown.
        ''' </summary>
        Public Sub SetText(ByVal Text As String, ByVal Seconds As BoMessageTime, ByVal Type As BoStatusBarMessageType)
            Console.WriteLine("[Status " & Type.ToString & "] " & Text)
        End Sub
    End Class

    Public Class Forms
        Private ReadOnly mApp As Application
        Private ReadOnly mForms As New List(Of Form)
        ' Title, edits (the key first), the query that finds the key, the object key's root.
        Friend Shared ReadOnly Windows As New Dictionary(Of String, String()) From {
            {"134", {"Business Partner Master Data", "5", "SELECT CardCode FROM OCRD WHERE CardCode = @p0", "BusinessPartnerParams"}},
            {"60150", {"Customer Equipment Card", "48", "SELECT CardCode FROM OCRD WHERE CardCode = @p0", "BusinessPartnerParams"}},
            {"149", {"Sales Quotation", "8 16", "SELECT DocEntry FROM OQUT WHERE DocNum = @p0", "DocumentParams"}}}

        Friend Sub New(ByVal pApp As Application)
            mApp = pApp
        End Sub

        Public Function Item(ByVal Index As Object) As Form
            Return mForms.First(Function(f) f.UniqueID = Index)
        End Function

        Public ReadOnly Property ActiveForm As Form
            Get
                ' Here the last form added and not yet closed counts as active, not the one with
                ' focus as in the real client.
                Return mForms.Last()
            End Get
        End Property

        Public Function Add(ByVal FormType As String) As Form
            Static iCount As Integer
            iCount += 1
            mForms.Add(New Form(mApp, FormType, "F_" & iCount))
            Return ActiveForm
        End Function

        Friend Sub Remove(ByVal pForm As Form)
            mForms.Remove(pForm)
        End Sub

        Friend Sub Open(ByVal pType As String)
            Dim sWindow() As String = Windows(pType)
            Dim oForm As Form = Add(pType)
            oForm.Title = sWindow(0)
            oForm.Mode = BoFormMode.fm_FIND_MODE
            For Each sUID As String In {"1", "2"}
                With oForm.Items.Add(sUID, BoFormItemTypes.it_BUTTON)
                    .Left = 70 * sUID - 65
                    .Top = 400
                    .Width = 65
                    .Height = 19
                    .Specific.Caption = If(sUID = "1", "OK", "Cancel")
                End With
            Next
            For Each sUID As String In sWindow(1).Split(" "c)
                With oForm.Items.Add(sUID, BoFormItemTypes.it_EDIT)
                    .Left = 120
                    .Top = 20 * oForm.Items.List.Count - 30
                    .Width = 150
                    .Height = 14
                End With
            Next
            mApp.Fire(oForm, BoEventTypes.et_FORM_LOAD, "", Nothing, Nothing)
        End Sub
    End Class

    Public Class Form
        Public ReadOnly TypeEx, UniqueID As String
        Public Title As String = ""
        Public Mode As BoFormMode
        Public ReadOnly Items As New Items(Me)
        Friend ReadOnly App As Application
        Friend ObjectKey As String

        Friend Sub New(ByVal pApp As Application, ByVal pTypeEx As String, ByVal pUniqueID As String)
            App = pApp
            TypeEx = pTypeEx
            UniqueID = pUniqueID
        End Sub

        Public Sub Close()
            App.Fire(Me, BoEventTypes.et_FORM_CLOSE, "", Nothing, Sub() App.Forms.Remove(Me))
        End Sub

        ' Button 1 in find mode loads the record whose key is typed, in update mode saves it.
        Friend Sub Press()
            If Mode = BoFormMode.fm_FIND_MODE Then
                Dim sWindow() As String = Forms.Windows(TypeEx)
                Dim oFound As DataTable = App.Company.DICompany.Query(sWindow(2), Items.List(2).Specific.Value)
                Dim sKey As String = oFound.Columns(0).ColumnName
                ObjectKey = "<" & sWindow(3) & "><" & sKey & ">" & oFound.Rows(0)(0).ToString & "</" & sKey & "></" & sWindow(3) & ">"
                App.Fire(Me, BoEventTypes.et_FORM_DATA_LOAD, "", ObjectKey, Sub() Mode = BoFormMode.fm_OK_MODE)
            ElseIf Mode = BoFormMode.fm_UPDATE_MODE Then
                App.Fire(Me, BoEventTypes.et_FORM_DATA_UPDATE, "", ObjectKey, Sub() Mode = BoFormMode.fm_OK_MODE)
            End If
        End Sub

        Friend Sub Print()
            Console.WriteLine(UniqueID & " " & TypeEx & " """ & Title & """ " & Mode.ToString)
            For Each oItem As Item In Items.List
                Console.WriteLine(String.Join(" ", oItem.UniqueID, oItem.Left, oItem.Top, oItem.Width, oItem.Height, oItem.Specific))
            Next
        End Sub
    End Class

    Public Class Items
        Friend ReadOnly List As New List(Of Item)
        Private ReadOnly mForm As Form

        Friend Sub New(ByVal pForm As Form)
            mForm = pForm
        End Sub

        Public Function Item(ByVal Index As Object) As Item
            Return List.First(Function(i) i.UniqueID = Index)
        End Function

        Public Function Add(ByVal UniqueID As String, ByVal Type As BoFormItemTypes) As Item
            ' This stub accepts a UID that the form already has, whereas the real client refuses
            ' to add a second item with the same UID.
            List.Add(New Item With {.Form = mForm, .UniqueID = UniqueID, .Specific = {New Button, New EditText, New ComboBox}(Type)})
            Return List.Last()
        End Function
    End Class

    Public Class Item
        Public UniqueID As String
        Public Left, Top, Width, Height As Integer
        Public Specific As Object
        Friend Form As Form

        Public Sub Click()
            Form.App.Fire(Form, BoEventTypes.et_CLICK, UniqueID, Nothing, Sub() If UniqueID = "1" Then Form.Press())
        End Sub

        Friend Sub Type(ByVal pValue As String)
            If TypeOf Specific Is ComboBox Then
                Specific.Selected = DirectCast(Specific, ComboBox).ValidValues.First(Function(v) v.Value = pValue)
            Else
                Specific.Value = pValue
                If Form.Mode = BoFormMode.fm_OK_MODE Then Form.Mode = BoFormMode.fm_UPDATE_MODE
            End If
        End Sub
    End Class

    Public Class Button
        Public Caption As String = ""

        Public Overrides Function ToString() As String
            Return Caption
        End Function
    End Class

    Public Class EditText
        Public Value As String = ""

        Public Overrides Function ToString() As String
            Return Value
        End Function
    End Class

    Public Class ComboBox
        Public ReadOnly ValidValues As New ValidValues
        Public Selected As ValidValue

        Public Overrides Function ToString() As String
            Return If(Selected Is Nothing, "", Selected.Value) & " [" & String.Join(", ", ValidValues.Select(Function(v) v.Value)) & "]"
        End Function
    End Class

    Public Class ValidValues
        Inherits List(Of ValidValue)

        Public Overloads Sub Add(ByVal Value As String, ByVal Description As String)
            ' The description is dropped here; the real ValidValues keeps it.
            Add(New ValidValue With {.Value = Value})
        End Sub
    End Class

    Public Class ValidValue
        Public Value As String
    End Class
End Namespace
