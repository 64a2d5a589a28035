Imports System.IO
Imports Bravadex.Web.Actions
Imports Jade.Services
Imports ProspectDirector.Web.Plugins.Actions

''' <summary>
''' The web jobs through the host's commands, as a user types them.
''' </summary>
Public Class WebTests

    ''' <summary>
    ''' Runs each line through Host.Program.Run in the order given and returns everything written to
    ''' the console as one string. Console.Out is swapped for a StringWriter, and the Finally puts
    ''' the previous writer back even if a command throws, so later tests do not write into this
    ''' buffer.
    ''' </summary>
    Private Function Run(ParamArray lines() As String) As String
        Dim out As New StringWriter
        Dim old = Console.Out
        Console.SetOut(out)
        Try
            For Each line In lines
                Host.Program.Run(line)
            Next
        Finally
            Console.SetOut(old)
        End Try
        Return out.ToString()
    End Function

    ''' <summary>
    ''' Copies the sample into Dir under the same name and returns the copy's path. The True
    ''' argument overwrites a copy left by an earlier call, so a command can be given a file path
    ''' while the sample itself is never touched.
    ''' </summary>
    Private Function Workbook() As String
        Dim copy = Path.Combine(Dir, "Well-A.xlsx")
        File.Copy(Sample("Well-A.xlsx"), copy, True)
        Return copy
    End Function

    <Fact>
    Public Sub FeatureSets_OneSetPerActionWithItsEditor()
        StartHost()
        ' Carriage returns are stripped so that the expected text below can join its lines with
        ' vbLf alone, whatever line ending the host writes.
        Dim out = Run("FeatureSets").Replace(vbCr, "")
        ' Each of these three actions is expected to list categories Data and Behavior, plus a
        ' general group holding the feature named after it. ImportAction is checked on its own
        ' because it also has Storage.
        For Each name In {"DownloadTemplate", "DownloadWorkbook", "Export"}
            Assert.Contains(name & "Action: categories Data, Behavior" & vbLf & "  group general (General): " & name & "Feature", out)
        Next
        Assert.Contains("ImportAction: categories Data, Storage, Behavior" & vbLf & "  group general (General): ImportFeature", out)
    End Sub

    <Fact>
    Public Sub EditImportAction_SavesParametersAndLoadsThemBack()
        StartHost()
        ' The expected output keeps parameter 0 as the [[~/id]] placeholder. Parameters 1, 4 and 5
        ' come from FileType, RuleScript and Refresh, and RuleScriptName is shown in parentheses
        ' after the script id.
        Dim out = Run("EditAction ImportAction FileType=MZM RuleScript=1 RuleScriptName=Mark Refresh=True")
        Assert.Contains("data fileTypes: MMRA=MMRA, MZM=MZM, URA=URA", out)
        Assert.Contains("RuleScriptViewStateId = rule-scripts-state-1", out)
        For Each p In {"0 = [[~/id]]", "1 = MZM", "4 = 1 (Mark)", "5 = True"}
            Assert.Contains("parameter " & p, out)
        Next
        Assert.DoesNotContain("error:", out)
        ' The second EditAction reads back the values the first one saved. Given EntityId=3,
        ' parameter 0 holds that id instead of the placeholder.
        out = Run("EditAction ImportAction EntityId=3")
        Assert.Contains("[Data] FileType = MZM", out)
        Assert.Contains("RuleScriptName = Mark", out)
        Assert.Contains("parameter 0 = 3", out)
    End Sub

    <Fact>
    Public Sub EditImportAction_RecordsAViewStateError()
        StartHost()
        Dim records = XDocument.Load(Path.Combine(Dir, "records.xml"))
        ' The view element is removed and the host is restarted from the edited file, so the
        ' RuleScripts view is missing. EditAction is expected to report this as an error line in
        ' its output rather than throw.
        records.Root.Element("view").Remove()
        records.Save(Path.Combine(Dir, "records.xml"))
        Host.Program.Start(Path.Combine(Dir, "records.xml"))
        Assert.Contains("error: View not found: RuleScripts", Run("EditAction ImportAction"))
    End Sub

    <Fact>
    Public Sub RunImportAction_ImportsTheFileForTheRecord()
        StartHost()
        ImportSamples()
        Dim out = Run("EditAction ImportAction FileType=MMRA RuleScript=1 Refresh=True FolderId=docs",
                      "RunAction ImportAction 2 " & Workbook(), "Record 2")
        Assert.Contains("Task completed", out)
        Assert.Contains("Project marked active.", out)
        Assert.Contains("Refresh: True", out)
        Assert.Contains("file Well-A (Budget, Draft) in folder 1", out)
    End Sub

    <Fact>
    Public Sub RunExportAndDownloadActions_HandBackTheirFiles()
        StartHost()
        ImportSamples()
        ' Record 2 needs an imported workbook before the export and download actions have a file
        ' to hand back.
        Assert.False(Import(2, Workbook()).Failed)
        Dim out = Run("EditAction ExportAction FileType=MMRA", "RunAction ExportAction 2",
                      "RunAction DownloadWorkbookAction 2",
                      "EditAction DownloadTemplateAction FileType=MMRA", "RunAction DownloadTemplateAction 2")
        Assert.Contains("parameter 0 = [[~/id]]", out)
        Assert.Contains("Task completed", out)
        Assert.Contains("tag name = MMRA - Well A.xlsx", out)
        Assert.Contains("FileName: Well-A.xlsx", out)
        Assert.Contains("FileName: MMRA-template.xlsx", out)
    End Sub

    <Fact>
    Public Sub RunActions_HandBackFaultsAndFailedTasks()
        StartHost()
        ' The action is called directly rather than through Run so that its ServiceException
        ' surfaces. Nothing was imported for record 3, so the expected code is EntityDataNotFound.
        Dim ex = Assert.Throws(Of ServiceException)(Function() New DownloadWorkbookAction().Execute(New ActionContext(3)))
        Assert.Equal(ServiceFaultCode.EntityDataNotFound, CType(ex.Code, ServiceFaultCode))
        ' Two failures are expected here. No URA template is stored, which gives fault 1002.
        ' Importing the Well-A workbook declared as MZM fails the task, and because Refresh was
        ' not set in this edit, it is reported as False.
        Dim out = Run("EditAction DownloadTemplateAction FileType=URA", "RunAction DownloadTemplateAction 2",
                      "EditAction ImportAction FileType=MZM", "RunAction ImportAction 2 " & Workbook())
        Assert.Contains("Fault 1002: Template not found.", out)
        Assert.Contains("Task failed", out)
        Assert.Contains("Refresh: False", out)
    End Sub

End Class
