Imports System.IO
Imports System.IO.Compression
Imports Bravadex.Services.Manage
Imports Jade.Services

Public Class ManageTests

    Private Const Good As String = "<mapping><workbook type=""MMRA"" schema=""S{0}""><version>MMRA {0}</version></workbook></mapping>"

    <Fact>
    Public Sub ImportMappings_StoresEachValidFileAndListsItsVersions()
        StartHost()
        Dim status = Wait(Manage.ImportMappings(New PackageDTO With {.FilePath = Sample("mappings.zip")}).Data)

        Assert.False(status.Failed, Texts(status))
        Dim row = Assert.Single(Manage.ListMappings().Data)
        ' The expected row is the one file of the sample package, with its version read as "1.0"
        ' and the creator the host records for it.
        Assert.Equal({"mapping.xml", "MMRA", "1.0", "Erin Editor"}, {row.Name, row.Type, row.Version, row.CreatedBy})
    End Sub

    <Fact>
    Public Sub ImportMappings_RefusesBadPackagesAndKeepsTheStoredOnes()
        StartHost()
        ' The sample mappings are stored first, without overrides, so the last assertion can tell
        ' whether any failed import replaced them.
        ImportSamples(False)
        Dim bad = "<mapping>" & vbLf & "<workbook type=""MMRA""/>" & vbLf & "<worksheet name=""P""><extension id=""E""><column id=""C"" on-error=""often""/></extension></worksheet></mapping>"
        Dim cases = {
            ({Entry("a.xml", bad)}, "Line 3"),
            ({Entry("a.xml", String.Format(Good, 1)), Entry("b.xml", String.Format(Good, 1).Replace("MMRA 1", "MMRA 2"))}, "S1"),
            ({Entry("a.xml", String.Format(Good, 1)), Entry("b.xml", String.Format(Good, 1).Replace("S1", "S2"))}, "MMRA 1"),
            ({Entry("readme.txt", "no mappings")}, "")}
        For Each c In cases
            ' A fresh name per package keeps the zips in the shared test folder apart.
            Dim status = Wait(Manage.ImportMappings(New PackageDTO With {.FilePath = Zip(Guid.NewGuid().ToString() & ".zip", c.Item1)}).Data)
            Assert.True(status.Failed)
            Assert.Contains(c.Item2, Texts(status))
        Next
        ' Only the first case stops before the stored mappings are replaced.
        Assert.Equal("a.xml", Assert.Single(Manage.ListMappings().Data).Name)
    End Sub

    <Fact>
    Public Sub ImportTemplates_ReadsEachWorkbookAndWarnsOfUnmappedOnes()
        StartHost()
        Dim template = File.ReadAllBytes(Sample("MMRA-template.xlsx"))
        Dim status = Wait(Manage.ImportTemplates(New PackageDTO With {.FilePath = Sample("templates.zip")}).Data)
        Assert.False(status.Failed)
        ' No mappings are stored yet, so the sample templates are expected to import with a
        ' warning rather than a failure.
        Assert.Contains("Warning", Texts(status))

        ' Writing "MMRA 2.0" into Project!D1, the cell the workbook reader takes the version from,
        ' makes a template of version 2.0.
        Dim other = Book("v2.xlsx", Sub(wb) wb.Worksheet("Project").Cell("D1").Value = "MMRA 2.0", "MMRA-template.xlsx")
        Wait(Manage.ImportMappings(New PackageDTO With {.FilePath = Sample("mappings.zip")}).Data)
        status = Wait(Manage.ImportTemplates(New PackageDTO With {.FilePath = Zip("t.zip", Entry("v2.xlsx", File.ReadAllBytes(other)))}).Data)
        Assert.Contains("MMRA 2.0", Texts(status))
        Dim row = Assert.Single(Manage.ListTemplates().Data)
        ' Only v2.xlsx is listed, so a successful import replaces the stored templates rather than
        ' adding to them.
        Assert.Equal({"v2.xlsx", "MMRA", "2.0"}, {row.Name, row.Type, row.Version})

        ' Both entries hold the same bytes, so the failure comes from the package holding the same
        ' workbook twice.
        status = Wait(Manage.ImportTemplates(New PackageDTO With {.FilePath = Zip("t2.zip", Entry("a.xlsx", template), Entry("b.xlsx", template))}).Data)
        Assert.True(status.Failed)
        ' The first file had passed, so it replaced the stored templates before the second failed.
        Assert.Equal("a.xlsx", Assert.Single(Manage.ListTemplates().Data).Name)
    End Sub

    <Fact>
    Public Sub ExportMappings_GivesOneFileItselfAndSeveralAsZip()
        StartHost()
        Wait(Manage.ImportMappings(New PackageDTO With {.FilePath = Zip("m.zip", Entry("a.xml", String.Format(Good, 1)), Entry("b.xml", String.Format(Good, 2)))}).Data)
        ' The test takes ids(1) to be b.xml, so it relies on the list keeping the package's entry
        ' order.
        Dim ids = Manage.ListMappings().Data.Select(Function(m) m.ID).ToList()

        ' One ID exports that file under its own name, not zipped.
        Dim one = Manage.ExportMappings(New ExportRequest With {.FileIDs = New HashSet(Of Guid)({ids(1)})}).Data
        Assert.Equal("b.xml", one.FileName)
        Assert.Contains("MMRA 2", File.ReadAllText(one.FilePath))

        ' A request with no IDs exports every mapping as one zip; entry names are sorted because
        ' their order in the zip is not asserted.
        Dim all = Manage.ExportMappings(New ExportRequest()).Data
        Assert.EndsWith(".zip", all.FileName)
        Using z = ZipFile.OpenRead(all.FilePath)
            Assert.Equal({"a.xml", "b.xml"}, z.Entries.Select(Function(e) e.Name).OrderBy(Function(n) n))
        End Using

        ' A mapping's ID matches no template, so the template export finds nothing and throws
        ' FilesNotFound.
        Dim ex = Assert.Throws(Of ServiceException)(Sub() Manage.ExportTemplates(New ExportRequest With {.FileIDs = New HashSet(Of Guid)({ids(0)})}))
        Assert.Equal(IManageService.Error.FilesNotFound, CType(ex.Code, IManageService.Error))
    End Sub

    <Fact>
    Public Sub SaveOverrides_StoresValidOrBlankContentAndRefusesInvalid()
        StartHost()
        Dim content = File.ReadAllText(Sample("overrides.xml"))
        Assert.False(Manage.SaveOverrides(New OverridesDTO With {.Content = content}).HasError)
        Assert.Equal(content, Manage.LoadOverrides().Data.Content)

        Dim ex = Assert.Throws(Of ServiceException)(Sub() Manage.SaveOverrides(New OverridesDTO With {.Content = "<overrides>" & vbLf & "<extension/></overrides>"}))
        Assert.Equal(3, ex.Code)
        Assert.Equal(2, ex.Tags("Line"))
        Assert.Equal(content, Manage.LoadOverrides().Data.Content)

        ' Blank content is stored as given, not validated.
        Manage.SaveOverrides(New OverridesDTO With {.Content = " "})
        Assert.Equal(" ", Manage.LoadOverrides().Data.Content)
    End Sub

    <Fact>
    Public Sub Install_OutsideThePlatformRangeLeavesThePluginMissing()
        ' The records are rewritten to a platform version the plug-in is expected not to install
        ' on, so both services throw code 1.
        StartHost("6.2.1.1")
        Dim ex = Assert.Throws(Of ServiceException)(Sub() Manage.ListMappings())
        Assert.Equal(1, ex.Code)
        Assert.Equal(1, Assert.Throws(Of ServiceException)(Sub() Workbooks.GetTemplate(Bravadex.Services.WorkbookType.MMRA)).Code)
    End Sub

End Class
