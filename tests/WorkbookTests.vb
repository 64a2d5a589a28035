Imports System.IO
Imports Bravadex.Services
Imports OverridesDTO = Bravadex.Services.Manage.OverridesDTO
Imports PackageDTO = Bravadex.Services.Manage.PackageDTO
Imports ClosedXML.Excel
Imports Jade.Services
Imports RepositoryFile = ProspectDirector.Core.Files.File
Imports ProspectDirector.Core.Security

Public Class WorkbookTests

    <Fact>
    Public Sub ImportWorkbook_WritesEveryColumnClassKeepsTheFileAndRunsTheRules()
        StartHost()
        ImportSamples()
        ' The folder is passed as "docs", but the assertions below expect the kept copy to show
        ' FolderId 1, so the import accepts a folder by name.
        Dim status = Import(2, Sample("Well-A.xlsx"), folder:="docs", script:=1)

        ' Texts(status) is given as the assertion message, so a failing test shows the task's own
        ' messages.
        Assert.False(status.Failed, Texts(status))
        Dim info = Assert.Single(Rows(2, "PROJECT_INFO"))
        ' The expected values line up by position with the column list selected from the single
        ' PROJECT_INFO row. If either array is edited, the other must keep the same order.
        Assert.Equal(New Object() {"Well A", True, #5/4/2026#, 1250.5D, 3, 12000000000L, 2, 4, 2},
                     {"NAME", "ACTIVE", "START", "BUDGET", "WELLS", "LITRES", "STATUS", "CONTRACTOR", "MANAGER"}.Select(Function(c) info(c)))
        Assert.Equal(New Object() {"Drilling", "Casing", "Pump"}, Rows(2, "COSTS").Select(Function(r) r("ITEM")))
        ' The third cost row is still written, but with a Nothing amount, because cell B4 holds
        ' n/a. That cell produces only a warning, which is asserted two lines below.
        Assert.Equal(New Object() {1000D, 200.25D, Nothing}, Rows(2, "COSTS").Select(Function(r) r("AMOUNT")))
        Assert.Equal(New Object() {5, 8}, Rows(2, "QUARTERS").Select(Function(r) r("TARGET")))
        Assert.Contains("Warning: Invalid decimal value: n/a. Worksheet: Costs, Cell: B4", Texts(status))
        Assert.Contains("""ScriptAlerts"":[""Project marked active.""]", status.Tags("response"))

        ' Exactly one repository file is expected, with its name, doc type and folder checked
        ' together.
        Dim copy = Assert.Single(RepositoryFile.All())
        Assert.Equal({"Well-A", "Budget", "1"}, {copy.Name, copy.DocType.Name, CStr(copy.FolderId)})
        Dim kept = Workbooks.GetWorkbook(2).Data
        Assert.Equal("Well-A.xlsx", kept.FileName)
        ' Comparing the bytes shows that the workbook kept for record 2 is an unchanged copy of
        ' the imported file.
        Assert.Equal(File.ReadAllBytes(Sample("Well-A.xlsx")), File.ReadAllBytes(kept.FilePath))
    End Sub

    <Fact>
    Public Sub ImportWorkbook_ReusesListRowsRemovesSurplusOnesAndReplacesTheDraftCopy()
        StartHost()
        ImportSamples()
        ' Book builds an edited copy of the sample. Clearing Costs A3:B4 leaves Drilling as the
        ' only cost, and B11 is set to North.
        Dim book1 = Book("b.xlsx", Sub(wb)
                                       wb.Worksheet("Costs").Range("A3:B4").Clear()
                                       wb.Worksheet("Project").Cell("B11").Value = "North"
                                   End Sub)
        Import(3, book1, folder:="docs")
        ' Another schema: the mapping is found by the version instead.
        Dim status = Import(3, Book("c.xlsx", Sub(wb)
                                                  wb.Worksheet("Costs").Range("A3:B4").Clear()
                                                  wb.Worksheet("Project").Cell("D2").Value = "S-other"
                                              End Sub), folder:="1")

        Assert.False(status.Failed, Texts(status))
        ' The second import into record 3 cuts the cost list down to one row and leaves the two
        ' quarter rows in place.
        Assert.Equal(New Object() {"Drilling"}, Rows(3, "COSTS").Select(Function(r) r("ITEM")))
        Assert.Equal(New Object() {"Q1", "Q2"}, Rows(3, "QUARTERS").Select(Function(r) r("QUARTER")))
        ' Two imports into record 3 leave a single repository file, named after the second
        ' workbook, so the draft copy is replaced rather than added.
        Assert.Equal("c.xlsx", Assert.Single(RepositoryFile.All()).Name)
    End Sub

    <Fact>
    Public Sub ImportWorkbook_AppliesNullValuesAndEachErrorMode()
        StartHost()
        ImportSamples()
        ' Four Project cells get values that cannot be converted. None of them fails the task, and
        ' each of the four columns is stored as Nothing.
        Dim status = Import(2, Book("a.xlsx", Sub(wb)
                                                  With wb.Worksheet("Project")
                                                      .Cell("B3").Value = "maybe"
                                                      .Cell("B5").Value = "N/A"
                                                      .Cell("B7").Value = "lots"
                                                      .Cell("B8").Value = "Unknown"
                                                  End With
                                              End Sub))
        Assert.False(status.Failed, Texts(status))
        Dim info = Assert.Single(Rows(2, "PROJECT_INFO"))
        Assert.Equal(New Object() {Nothing, Nothing, Nothing, Nothing}, {info("ACTIVE"), info("BUDGET"), info("LITRES"), info("STATUS")})
        Assert.Contains("Warning: Invalid boolean value: maybe. Worksheet: Project, Cell: B3 Label: Active Field: Active", Texts(status))
        Assert.Contains("'Unknown' is not an item of the selection list status.", Texts(status))
        ' The invalid value in B7 leaves no message at all, so that column drops bad input
        ' silently, unlike B3 and B8, which warn.
        Assert.DoesNotContain("lots", Texts(status))

        User.Current = User.Load(1)
        ' Under user 1, an invalid integer in B6 fails the whole task. The error names the field,
        ' the column and the extension.
        status = Import(2, Book("b.xlsx", Sub(wb) wb.Worksheet("Project").Cell("B6").Value = "many"))
        Assert.True(status.Failed)
        Assert.Contains("Error: Invalid integer value: many. Worksheet: Project, Cell: B6 Field: Wells Column: WELLS Extension: PROJECT_INFO", Texts(status))
    End Sub

    <Fact>
    Public Sub ImportWorkbook_ComparesDepthColumnsWithTheAncestor()
        StartHost()
        ImportSamples()
        ' B11 is compared with REGION stored on record 1. The mismatch is only a warning, and the
        ' stored North value is left unchanged.
        Dim status = Import(2, Book("a.xlsx", Sub(wb) wb.Worksheet("Project").Cell("B11").Value = "South"))
        Assert.Contains("Warning: Value South does not match the stored value North.", Texts(status))
        Assert.Equal("North", CStr(Assert.Single(Rows(1, "PROGRAM_INFO"))("REGION")))

        ' Raising depth from 1 to 3 in the overrides makes the import look for an ancestor that
        ' record 2 does not have, so the task fails.
        Manage.SaveOverrides(New OverridesDTO With {.Content = File.ReadAllText(Sample("overrides.xml")).Replace("depth=""1""", "depth=""3""")})
        status = Import(2, Sample("Well-A.xlsx"))
        Assert.True(status.Failed)
        Assert.Contains("Error: No ancestor found at depth 3.", Texts(status))
    End Sub

    <Fact>
    Public Sub ImportWorkbook_FailsWithItsReason()
        StartHost()
        ImportSamples()
        ' Each tuple pairs a failed import with text expected in its messages. The four cases are:
        ' an MMRA workbook declared as MZM, a version cell (D1:D2 set to MMRA 9) that has no
        ' mapping, and rule scripts 2 and 3.
        Dim failures = {
            (Import(2, Sample("Well-A.xlsx"), WorkbookType.MZM), "does not match the declared type"),
            (Import(2, Book("v.xlsx", Sub(wb) wb.Worksheet("Project").Range("D1:D2").Value = "MMRA 9")), "No mapping file"),
            (Import(2, Sample("Well-A.xlsx"), script:=2), "Imports are closed."),
            (Import(2, Sample("Well-A.xlsx"), script:=3), "rollback")}
        For Each f In failures
            Assert.True(f.Item1.Failed)
            Assert.Contains(f.Item2, Texts(f.Item1))
        Next

        User.Current = User.Load(3)
        Assert.Contains("permission", Texts(Import(2, Sample("Well-A.xlsx"))))

        User.Current = User.Load(2)
        ' The mapping package is re-imported with BUDGET naming an adapter, percent, that has no
        ' match. The next import is expected to report that the adapter was not found.
        Dim mapping = File.ReadAllText(Sample("mapping.xml")).Replace("<column id=""BUDGET"">", "<column id=""BUDGET"" adapter=""percent"">")
        Wait(Manage.ImportMappings(New PackageDTO With {.FilePath = Zip("m.zip", Entry("m.xml", mapping))}).Data)
        Assert.Contains("Adapter not found: percent", Texts(Import(2, Sample("Well-A.xlsx"))))
    End Sub

    <Fact>
    Public Sub ExportWorkbook_FillsTheTemplateFromTheRecords()
        StartHost()
        ImportSamples()
        ' The template carries formulas in Costs B3 and Project B7. It is zipped under the name
        ' MMRA-template.xlsx so that Manage.ImportTemplates stores it as the MMRA template.
        Dim template = Book("t.xlsx", Sub(wb)
                                          wb.Worksheet("Costs").Cell("B3").FormulaA1 = "1+1"
                                          wb.Worksheet("Project").Cell("B7").FormulaA1 = "6*2000000000"
                                      End Sub, "MMRA-template.xlsx")
        Wait(Manage.ImportTemplates(New PackageDTO With {.FilePath = Zip("t.zip", Entry("t.xlsx", File.ReadAllBytes(template)))}).Data)
        Import(2, Sample("Well-A.xlsx"))
        ' With debug logging a single-cell formula is reported by its column's error mode and kept.
        Jade.Logging.LogManager.DebugEnabled = True
        Dim status As Jade.Services.Tasks.TaskStatusDTO
        Try
            status = Wait(Workbooks.ExportWorkbook(New ExportRequest With {.EntityID = 2, .FileType = WorkbookType.MMRA}).Data)
        Finally
            Jade.Logging.LogManager.DebugEnabled = False
        End Try

        Assert.False(status.Failed, Texts(status))
        Assert.Equal("MMRA - Well A.xlsx", status.Tags("name"))
        Assert.Equal(".xlsx", Path.GetExtension(status.Tags("path")))
        Using wb As New XLWorkbook(File.OpenRead(status.Tags("path")))
            Dim p = wb.Worksheet("Project")
            Assert.True(p.Cell("B7").HasFormula)
            ' Column B, rows 2 to 11, is read with the invariant culture so that the date and
            ' decimal text does not depend on the machine. B7 keeps its formula, and its value
            ' 6*2000000000 = 12000000000 matches the stored LITRES.
            Assert.Equal({"Well A", "TRUE", "05/04/2026 00:00:00", "1250.5", "3", "12000000000", "Planned", "Acme Drilling", "Erin Editor", ""},
                         Enumerable.Range(2, 10).Select(Function(r) p.Cell(r, 2).Value.ToString(Globalization.CultureInfo.InvariantCulture)))
            Dim costs = wb.Worksheet("Costs")
            ' A5 is empty because only three cost rows exist. B3 keeps its formula, and B4 stays
            ' empty because the stored amount for Pump is Nothing.
            Assert.Equal({"Drilling", "Casing", "Pump", ""}, {"A2", "A3", "A4", "A5"}.Select(Function(c) costs.Cell(c).GetString()))
            Assert.True(costs.Cell("B3").HasFormula)
            Assert.True(costs.Cell("B4").IsEmpty())
            Assert.Equal("Q2", wb.Worksheet("Quarters").Cell("C1").GetString())
            Assert.True(wb.Worksheets.Contains("Evaluation Warning"))
        End Using
    End Sub

    <Fact>
    Public Sub ExportWorkbook_WritesDefaultAndNullValuesOrIsDenied()
        StartHost()
        ImportSamples()
        ' Nothing has been imported for record 2 here. The export therefore shows B2 empty, B5
        ' written as n/a and B8 written as the default Planned.
        Dim status = Wait(Workbooks.ExportWorkbook(New ExportRequest With {.EntityID = 2, .FileType = WorkbookType.MMRA}).Data)
        Using wb As New XLWorkbook(File.OpenRead(status.Tags("path")))
            Assert.Equal({"", "n/a", "Planned"}, {"B2", "B5", "B8"}.Select(Function(c) wb.Worksheet("Project").Cell(c).GetString()))
        End Using

        ' The export for record 3 is denied. The task fails with a permission message and its Tags
        ' are empty, so no file name or path is handed back.
        status = Wait(Workbooks.ExportWorkbook(New ExportRequest With {.EntityID = 3, .FileType = WorkbookType.MMRA}).Data)
        Assert.True(status.Failed)
        Assert.Contains("permission", Texts(status))
        Assert.Empty(status.Tags)
    End Sub

    <Fact>
    Public Sub GetTemplateAndGetWorkbook_GiveTheStoredFilesOrTheirFault()
        StartHost()
        ' Before ImportSamples, no template and no workbook is stored, so each call throws its own
        ' fault code.
        Assert.Equal(CInt(ServiceFaultCode.PluginFileNotFound), Assert.Throws(Of ServiceException)(Sub() Workbooks.GetTemplate(WorkbookType.MMRA)).Code)
        Assert.Equal(CInt(ServiceFaultCode.EntityDataNotFound), Assert.Throws(Of ServiceException)(Sub() Workbooks.GetWorkbook(2)).Code)

        ImportSamples()
        Dim template = Workbooks.GetTemplate(WorkbookType.MMRA).Data
        Assert.Equal("MMRA-template.xlsx", template.FileName)
        Assert.Equal(File.ReadAllBytes(Sample("MMRA-template.xlsx")), File.ReadAllBytes(template.FilePath))

        ' Without the work folder setting each service answers its own InvalidWorkDirectory code.
        AppContext.SetData("Bravadex.WorkDirectory", Nothing)
        ' The two services give different numeric codes for the same missing setting: 5 for
        ' GetTemplate and 4 for ExportTemplates.
        Assert.Equal(5, Assert.Throws(Of ServiceException)(Sub() Workbooks.GetTemplate(WorkbookType.MMRA)).Code)
        Assert.Equal(4, Assert.Throws(Of ServiceException)(Sub() Manage.ExportTemplates(New Bravadex.Services.Manage.ExportRequest())).Code)
    End Sub

End Class
