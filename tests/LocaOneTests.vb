Public Class LocaOneTests
    Private ReadOnly mDocuments As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Documents")

    ''' <summary>
    ''' Starts the add-on as Main does, on a new company holding C1 (whose contract exists), C2 and
    ''' O'NEIL, lets the user type the lines, and returns the lines the client showed.
    ''' </summary>
    Private Function Client(ByVal ParamArray pLines() As String) As String()
        Dim oOutput As New IO.StringWriter
        Dim oConsole As IO.TextWriter = Console.Out
        Console.SetIn(New IO.StringReader(String.Join(vbLf, pLines)))
        Console.SetOut(oOutput)
        Try
            Demarrage.Demarrer("Data Source=" & IO.Path.GetTempFileName())
            Dim oRecordset As SAPbobsCOM.Recordset = IXVINOR_SBOClass.SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            oRecordset.DoQuery(IO.File.ReadAllText(AppDomain.CurrentDomain.BaseDirectory & "/../../../../stubs/company.sql") &
                "INSERT INTO OCRD VALUES ('C1', '', '" & IO.Path.GetTempFileName() & "'), ('C2', '', ''), ('O''NEIL', '', '');")
            System.Windows.Forms.Application.Run()
        Finally
            Console.SetOut(oConsole)
        End Try
        Return oOutput.ToString.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Function Boutons(ByVal pLines() As String) As String()
        Return pLines.Where(Function(l) l.StartsWith("IXVINOR_CtCd ")).ToArray
    End Function

    <Fact>
    Public Sub FicheClient_AddsTheButtonOnceAndCaptionsItFromTheContract()
        Dim sLines() As String = Client("open 134", "print", "type 5 C1", "click 1", "print", "open 134", "type 5 C2", "click 1", "print",
                                        "open 134", "type 5 O'NEIL", "click 1", "print")
        Assert.Equal({"IXVINOR_CtCd 160 400 100 19 Contrat Cadre", "IXVINOR_CtCd 160 400 100 19 Contrat Cadre",
                      "IXVINOR_CtCd 160 400 100 19 Créer contrat cadre", "IXVINOR_CtCd 160 400 100 19 Créer contrat cadre"}, Boutons(sLines))
        Assert.DoesNotContain(sLines, Function(l) l.StartsWith("[Status"))
    End Sub

    <Fact>
    Public Sub ContratCadre_NeedsTheCodeThenMakesTheContractFromTheChosenTemplate()
        If IO.Directory.Exists(mDocuments) Then IO.Directory.Delete(mDocuments, True)
        Dim sLines() As String = Client("open 134", "click IXVINOR_CtCd", "print", "type 5 C2", "click IXVINOR_CtCd", "print",
                                        "type cbModele Standard.txt", "click 1", "open 134", "type 5 C2", "click 1", "print")
        Assert.Equal("[Message] Vous devez renseigner le champ ""Code Client"" avant de pouvoir générer un contrat cadre.", sLines(0))
        Assert.StartsWith("F_1 134", sLines(1))
        Assert.Contains("F_2 IXVINOR_SelModele ""Sélection du modèle de contrat"" fm_OK_MODE", sLines)
        Assert.Contains("cbModele 10 10 250 14  [Standard.txt]", sLines)
        Assert.True(IO.File.Exists(IO.Path.Combine(mDocuments, "ContratCadre_C2.txt")))
        Assert.Equal("IXVINOR_CtCd 160 400 100 19 Contrat Cadre", sLines.Last())
        Assert.DoesNotContain(sLines, Function(l) l.StartsWith("[Status"))
    End Sub

    <Fact>
    Public Sub ContratCadre_WithNoTemplateChosenOrAnExistingDocument_ShowsTheErrorAndStaysOpen()
        IO.Directory.CreateDirectory(mDocuments)
        IO.File.WriteAllText(IO.Path.Combine(mDocuments, "ContratCadre_C1.txt"), "")
        Dim sLines() As String = Client("open 134", "type 5 C1", "click IXVINOR_CtCd", "click 1", "type cbModele Standard.txt", "click 1", "print")
        Assert.Equal(2, sLines.Count(Function(l) l.StartsWith("[Status smt_Error] LocaOne : frmSelectionModeleContrat : ")))
        Assert.StartsWith("F_2 IXVINOR_SelModele", sLines.Last(Function(l) l.StartsWith("F_")))
    End Sub

    <Fact>
    Public Sub FicheEquipement_AddsTheButtonOnceAndOpensTheTemplateWindow()
        Dim sLines() As String = Client("open 60150", "print", "click IXVINOR_CtCd", "type 48 C2", "click 1", "print", "click IXVINOR_CtCd", "print")
        Assert.Equal({"IXVINOR_CtCd 240 400 100 19 Contrat Cadre", "IXVINOR_CtCd 240 400 100 19 Créer contrat cadre"}, Boutons(sLines))
        Assert.Contains(sLines, Function(l) l.StartsWith("[Message] Vous devez renseigner"))
        Assert.Contains("F_2 IXVINOR_SelModele ""Sélection du modèle de contrat"" fm_OK_MODE", sLines)
    End Sub
End Class
