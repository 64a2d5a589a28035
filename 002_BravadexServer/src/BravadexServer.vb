Imports Bravadex.Server.Plugins
Imports Bravadex.Services
Imports Jade.Services
Imports ProspectDirector.Core.Plugins

''' <summary>
''' What the services and tasks share: the installed plugin and the work folder.
''' </summary>
Friend NotInheritable Class BravadexServer

    ''' <summary>
    ''' The host setting (a runtime configuration property) that names the work folder; a relative
    ''' path is taken from the current folder.
    ''' </summary>
    Friend Const WorkDirectorySetting As String = "Bravadex.WorkDirectory"

    Shared Sub New()
        ' The server starts with its first call, so the adapters are ready before any task runs.
        MappingAdapter.InitAdapters()
    End Sub

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The installed plugin. Both services' Error enums agree on codes 1 and 2.
    ''' </summary>
    Friend Shared Function GetPlugin(requireEnabled As Boolean) As BravadexPlugin
        Dim plugin = TryCast(PluginBase.Load("bravadex"), BravadexPlugin)
        If plugin Is Nothing Then
            Throw New ServiceException(IWorkbookService.Error.PluginNotFound, "The Bravadex plugin is not installed.")
        ElseIf requireEnabled AndAlso Not plugin.IsEnabled Then
            Throw New ServiceException(IWorkbookService.Error.PluginNotEnabled, "The Bravadex plugin is not enabled.")
        End If
        Return plugin
    End Function

    ''' <summary>
    ''' The work folder; when the setting is missing the caller's error code is raised.
    ''' </summary>
    Friend Shared Function GetWorkDirectory(errorCode As Integer) As String
        Dim dir = TryCast(AppContext.GetData(WorkDirectorySetting), String)
        If String.IsNullOrWhiteSpace(dir) Then
            Throw New ServiceException(errorCode, "The work directory setting {0} is not set.", New Object() {WorkDirectorySetting})
        End If
        Return IO.Path.GetFullPath(dir)
    End Function

End Class
