''' <summary>
''' Tests drive the add-on end to end: each test feeds user actions as lines of standard input,
''' starts the add-on with Demarrer on a fresh SQLite company seeded from company.sql plus three
''' customers and two quotes, and runs the message loop until input ends and the client raises
''' shutdown. The captured console lines are then checked: form and item print lines, message boxes,
''' status bar lines and errors. mAvant lets a test act after the data exist but before the first
''' user line runs. frmDevis.colFormsDevis persists from one test to the next, so the test that
''' counts on it being empty clears it first.
''' </summary>
Public Class LocaOneTests
    ''' <summary>
    ''' The default does nothing, so tests without setup need not assign it.
    ''' </summary>
    Private mAvant As Action = Sub()
                               End Sub

    ' Starts the add-on as Main does, on a new company, runs mAvant, lets the user type the lines
    ' and returns the lines the client showed.
    Private Function Client(ByVal ParamArray pLines() As String) As String()
        Dim oOutput As New IO.StringWriter
        Dim oConsole As IO.TextWriter = Console.Out
        ' When the reader runs out of lines, the client raises shutdown, and that is what ends the
        ' Run call below.
        Console.SetIn(New IO.StringReader(String.Join(vbLf, pLines)))
        Console.SetOut(oOutput)
        Try
            ' GetTempFileName creates a new empty file each call, so every test starts on an empty
            ' database.
            Demarrage.Demarrer("Data Source=" & IO.Path.GetTempFileName())
            Dim oRecordset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' C1's contract field points at an existing file, while C2 and O'NEIL have none.
            ' O'NEIL puts a quote inside a customer key.
            oRecordset.DoQuery(IO.File.ReadAllText(AppDomain.CurrentDomain.BaseDirectory & "/../../../../stubs/company.sql") &
                "INSERT INTO OCRD VALUES ('C1', '', '" & IO.Path.GetTempFileName() & "'), ('C2', '', ''), ('O''NEIL', '', ''); INSERT INTO OQUT (DocEntry, DocNum) VALUES (1, 101), (2, 102);")
            ' Windows opened here exist before the first user line runs, and the last one opened
            ' is the active one.
            mAvant()
            System.Windows.Forms.Application.Run()
        Finally
            ' Finally restores the console output even if the loop throws, so later test output is
            ' not swallowed.
            Console.SetOut(oConsole)
        End Try
        Return oOutput.ToString.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Function Boutons(ByVal pLines() As String) As String()
        ' Keeps only the item lines of the contract button, one for each print of a card that has
        ' it.
        Return pLines.Where(Function(l) l.StartsWith("IXVINOR_CtCd ")).ToArray
    End Function

    <Fact>
    Public Sub FicheClient_AddsTheButtonOnceAndCaptionsItFromTheContract()
        ' Each "open 134" makes a new form that becomes the active one, and print shows only the
        ' active form. The four expected lines are the card before loading, then C1, C2 and O'NEIL
        ' after loading; only C1 has a stored contract.
        Dim sLines() As String = Client("open 134", "print", "type 5 C1", "click 1", "print", "open 134", "type 5 C2", "click 1", "print",
                                        "open 134", "type 5 O'NEIL", "click 1", "print")
        Assert.Equal({"IXVINOR_CtCd 160 400 100 19 Contrat Cadre", "IXVINOR_CtCd 160 400 100 19 Contrat Cadre",
                      "IXVINOR_CtCd 160 400 100 19 Créer contrat cadre", "IXVINOR_CtCd 160 400 100 19 Créer contrat cadre"}, Boutons(sLines))
        ' The absence of any status line means no handler reported an error.
        Assert.DoesNotContain(sLines, Function(l) l.StartsWith("[Status"))
    End Sub

    <Fact>
    Public Sub ContratCadre_NeedsTheCodeThenMakesTheContractFromTheChosenTemplate()
        Dim sDocuments As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Documents")
        ' Deleting the folder keeps File.Copy from meeting an existing ContratCadre_C2.txt from an
        ' earlier run.
        If IO.Directory.Exists(sDocuments) Then IO.Directory.Delete(sDocuments, True)
        ' The first click, with an empty code, gives the message and leaves F_1 as it was. Typing
        ' C2 in edit 5 and clicking again opens F_2. Choosing Standard.txt and pressing OK copies
        ' the file and stores its path, so reloading C2 shows "Contrat Cadre".
        Dim sLines() As String = Client("open 134", "click IXVINOR_CtCd", "print", "type 5 C2", "click IXVINOR_CtCd", "print",
                                        "type cbModele Standard.txt", "click 1", "open 134", "type 5 C2", "click 1", "print")
        Assert.Equal("[Message] Vous devez renseigner le champ ""Code Client"" avant de pouvoir générer un contrat cadre.", sLines(0))
        Assert.StartsWith("F_1 134", sLines(1))
        Assert.Contains("F_2 IXVINOR_SelModele ""Sélection du modèle de contrat"" fm_OK_MODE", sLines)
        Assert.Contains("cbModele 10 10 250 14  [Standard.txt]", sLines)
        Assert.True(IO.File.Exists(IO.Path.Combine(sDocuments, "ContratCadre_C2.txt")))
        Assert.Equal("IXVINOR_CtCd 160 400 100 19 Contrat Cadre", sLines.Last())
        Assert.DoesNotContain(sLines, Function(l) l.StartsWith("[Status"))
    End Sub

    <Fact>
    Public Sub FicheEquipement_AddsTheButtonOnceAndOpensTheTemplateWindow()
        ' The equipment card takes the customer code in edit 48 instead of edit 5.
        Dim sLines() As String = Client("open 60150", "print", "click IXVINOR_CtCd", "type 48 C2", "click 1", "print", "click IXVINOR_CtCd", "print")
        Assert.Equal({"IXVINOR_CtCd 240 400 100 19 Contrat Cadre", "IXVINOR_CtCd 240 400 100 19 Créer contrat cadre"}, Boutons(sLines))
        Assert.Contains(sLines, Function(l) l.StartsWith("[Message] Vous devez renseigner"))
        Assert.Contains("F_2 IXVINOR_SelModele ""Sélection du modèle de contrat"" fm_OK_MODE", sLines)
    End Sub

    <Fact>
    Public Sub Devis_StaysOpenUntilUpdated_ThenTheTimerDropsItAndStops()
        ' The collection outlives each test, so leftovers from another test would break the final
        ' count.
        frmDevis.colFormsDevis.Clear()
        mAvant = Sub()
                     frmDevis.OpenDevisUpdate("101", "Loc A")
                     frmDevis.OpenDevisUpdateByDocEntry("2", "Loc B")
                     frmDevis.OpenDevisUpdate("abc")
                     ' This handler is added after the add-on's, so it runs last and its value
                     ' wins. A data event is cancelled while edit 16 of the active form is empty;
                     ' with no form open, the Items lookup throws.
                     AddHandler SBOapp.FormDataEvent, Sub(ByRef o, ByRef b) b = SBOforms.ActiveForm.Items.Item("16").Specific.Value > ""
                 End Sub
        ' The "abc" call fails first, writing the status line. Closes are refused three times: F_2
        ' before it is updated, F_1 before it is updated, and F_1 after the update with an empty
        ' edit 16 is cancelled. Each window closes after "type 16 x" and "click 1".
        Dim sLines() As String = Client("print", "close", "type 16 x", "click 1", "close", "print", "close", "print", "type 16", "click 1", "close", "type 16 x", "click 1", "close", "print")
        Assert.StartsWith("[Status smt_Error] LocaOne : OpenDevisUpdate :", sLines(0))
        Assert.Equal({"F_2 149 ""Devis Modèle Loc B"" fm_OK_MODE", "F_1 149 ""Devis Modèle Loc A"" fm_OK_MODE", "F_1 149 ""Devis Modèle Loc A"" fm_OK_MODE"},
                     sLines.Where(Function(l) l.StartsWith("F_")))
        Assert.Equal({"8 120 30 150 14 102", "8 120 30 150 14 101", "8 120 30 150 14 101"}, sLines.Where(Function(l) l.StartsWith("8 ")))
        Assert.Equal(3, sLines.Count(Function(l) l = "[Message] Vous devez modifier le devis avant de fermer la fenêtre"))
        ' The last print finds no form left, so ActiveForm's Last throws and the client writes the
        ' error.
        Assert.Equal("Error: Sequence contains no elements", sLines.Last())
        ' The message loop is pumped for up to 12 seconds so that frmDevis's timer gets the chance
        ' to empty the collection.
        Dim dFin As Date = Now.AddSeconds(12)
        Do While frmDevis.colFormsDevis.Count > 0 AndAlso Now < dFin
            System.Windows.Forms.Application.DoEvents()
        Loop
        Assert.Empty(frmDevis.colFormsDevis)
    End Sub

    <Fact>
    Public Sub CloseDevis_ClosesAnOpenQuoteOnce()
        ' With no lines, input ends at once and the loop returns, leaving the company connected
        ' for the direct calls below.
        Client()
        frmDevis.CloseDevis("101")
        frmDevis.CloseDevis("101")
        Dim oRecordset As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRecordset.DoQuery("SELECT group_concat(DocStatus) FROM OQUT")
        ' Quote 101 is closed and quote 102 is still open, so the second CloseDevis on 101 changed
        ' nothing.
        Assert.Equal("C,O", oRecordset.Fields.Item(0).Value)
    End Sub
End Class
