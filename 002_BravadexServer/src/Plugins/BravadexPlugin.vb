Imports ProspectDirector.Core.Plugins

Namespace Plugins

  ''' <summary>
  ''' Installs the Bravadex plugin
  ''' </summary>
  Friend NotInheritable Class BravadexPlugin
    Inherits PluginBase

    Public Sub New()
      MyBase.New("bravadex", "Bravadex", Nothing)

      MinPlatform = New System.Version("6.2.0.72")
      MaxPlatform = New System.Version("6.2.1.0")
    End Sub

    Protected Overrides Sub InitPlugin()
      'this automatically enables the plugin
      IsEnabled = True

      Using New Jade.Data.CoreSession()
        Using New Jade.Data.CoreTransaction()
          'copy the necessary resources to the database as (xml) files
          InitPluginData()
        End Using
      End Using

    End Sub

  End Class

End Namespace
