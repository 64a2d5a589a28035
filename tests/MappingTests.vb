Imports System.IO
Imports Bravadex.Server

Public Class MappingTests

    ''' <summary>
    ''' Overrides are applied only when given, to a mapping named "m.xml".
    ''' </summary>
    Private Shared Function Parse(xml As String, Optional overridesXml As String = Nothing) As Mapping
        Dim m As New Mapping(XDocument.Parse(xml), "m.xml")
        If overridesXml IsNot Nothing Then m.InitOverrides(XDocument.Parse(overridesXml))
        Return m
    End Function

    ''' <summary>
    ''' The format value is padded with spaces and still accepted; B1 is not exported, B2 not
    ''' imported, and the range R lists two null values.
    ''' </summary>
    Private Const Xml As String =
        "<mapping format=' 1 '><workbook type='MMRA'/><worksheet name='P'>" &
        "<extension id='A' max-rows='2' max-cols='3'><column id='X' on-error='ignore'><cell name='B1' export='false'/><range name='R' null=' n/a ,-'/></column>" &
        "<column id='Y'><cell name='B2' import='false'/></column></extension>" &
        "<extension id='B'><column id='Z'><cell name='B3'/></column></extension></worksheet></mapping>"

    <Fact>
    Public Sub InitImport_KeepsImportedCellsAndOverridesMoveColumns()
        Dim m = Parse(Xml)
        m.InitImport()
        Dim a = m.Worksheets.Single().Extensions(0)
        ' B2 is dropped because it does not import, leaving B1 and R of extension A.
        Assert.Equal({"B1", "R"}, a.Cells.Select(Function(c) c.Name))
        Assert.Equal((2, 3), (a.MaxRows.Value, a.MaxCols.Value))
        ' " n/a ,-" splits on the comma into trimmed values; sorting by length makes the check
        ' independent of their order.
        Assert.Equal({"n/a", "-"}, a.Cells(1).NullValues.OrderBy(Function(v) v.Length).Reverse())
        Assert.Equal(Mapping.ErrorMode.Ignore, a.Cells(0).Column.ErrorMode)
        Assert.Equal(2, m.CountExtensions())

        ' The overrides name extension b and column z in lower case, so they must match B and Z
        ' ignoring case; Z moves to extension A as column W with depth 2.
        m = Parse(Xml, "<overrides><extension id='b'><column id='z' ext-id='A' col-id='W' depth='2' on-error='Fail'/></extension></overrides>")
        m.InitExport()
        Dim ext = m.Worksheets.Single().Extensions.Single()
        ' For export B1 is dropped, B2 kept, and B3 moved into A, so B has no column left and only
        ' one extension remains.
        Assert.Equal({"R", "B2", "B3"}, ext.Cells.Select(Function(c) c.Name))
        Dim moved = ext.Cells(2).Column
        Assert.Equal(("W", 2, Mapping.ErrorMode.Fail), (moved.ID, moved.Depth.Value, moved.ErrorMode))
    End Sub

    <Fact>
    Public Sub Mapping_RefusesOtherFormats()
        ' Only format 1 is accepted; each refusal names the value it got.
        Assert.Contains("2", Assert.Throws(Of MappingException)(Function() Parse(Xml.Replace("' 1 '", "'2'"))).Message)
        Assert.Contains("v1", Assert.Throws(Of MappingException)(Function() Parse(Xml.Replace("' 1 '", "'v1'"))).Message)
    End Sub

    <Fact>
    Public Sub WorkbookReader_ReadsTypeVersionAndSchemaOrRefusesTheFile()
        StartHost()
        Dim reader As New WorkbookReader(Sample("Well-A.xlsx"))
        Assert.Equal(("Well-A.xlsx", Bravadex.Services.WorkbookType.MMRA, "MMRA 1.0", "MMRA-S1"), (reader.Name, reader.Type, reader.Version, reader.Schema))

        ' Each bad file is paired with text its refusal must contain: a wrong extension, no
        ' Version_Text name, an unknown type, a version with no number, and a missing file.
        Dim refused = {
            ("a.txt", ".txt"),
            (Book("b.xlsx", Sub(wb) wb.DefinedNames.Delete("Version_Text")), "version not found"),
            (Book("c.xlsx", Sub(wb) wb.Worksheet("Project").Cell("D1").Value = "XYZ 1.0"), "XYZ"),
            (Book("d.xlsx", Sub(wb) wb.Worksheet("Project").Cell("D1").Value = "MMRA"), "MMRA"),
            (Path.Combine(Dir, "missing.xlsx"), "not found")}
        For Each r In refused
            Assert.Contains(r.Item2, Assert.Throws(Of MappingException)(Function() New WorkbookReader(r.Item1)).Message)
        Next
    End Sub

    <Fact>
    Public Sub SchemaValidator_LogsEachErrorWithItsLine()
        StartHost()
        Dim bad = Path.Combine(Dir, "bad.xml")
        File.WriteAllText(bad, "<mapping>" & vbLf & "<workbook/>" & vbLf & "<worksheet name='P'><extension id='E' max-rows='x'/></worksheet></mapping>")
        Dim log As New StringWriter
        Dim out = Console.Out
        ' The validators log to the console, so its output is captured here and restored in
        ' Finally even when a call throws.
        Console.SetOut(log)
        Try
            SchemaValidator.ValidateMapping(bad)
            SchemaValidator.ValidateOverrides(Sample("overrides.xml"))
        Finally
            Console.SetOut(out)
        End Try
        Dim lines = log.ToString().Split(vbLf.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
        ' Exactly two lines means each error in the bad mapping is logged once, the sample
        ' overrides log nothing, and neither call throws.
        Assert.Equal(2, lines.Length)
        Assert.StartsWith("ERROR SchemaValidator: Line 2,", lines(0))
        Assert.StartsWith("ERROR SchemaValidator: Line 3,", lines(1))
    End Sub

End Class
