' Stand-in for the host platform's files (ProspectDirector.Core.Files, .Explorer and .Plugins):
' the file repository keeps its copies in a folder on disk, their records in memory; plug-ins are
' installed, and keep their own files, here too.
Imports System.IO
Imports System.Text
Imports Jade.Data
Imports ProspectDirector.Core.Security

Namespace ProspectDirector.Core.Files

    Public Class File : Inherits PersistableBase(Of File, Integer)

        Public Property Name As String
        Public Property EntityId As Integer
        Public Property FolderId As Integer
        Public Property DocType As DocumentType
        Public Property Status As EntityStatus
        ''' <summary>
        ''' Where the repository keeps the file's content.
        ''' </summary>
        Public Property Path As String

        Public Sub Rename(name As String)
            Me.Name = name
        End Sub

    End Class

    Public Class FileRepository

        ''' <summary>
        ''' The folder that holds the repository's copies.
        ''' </summary>
        Public Shared Property Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "ProspectDirector", "repository")

        Public Shared Function Load() As FileRepository
            Return New FileRepository
        End Function

        ''' <summary>
        ''' Copies the file into the repository as a new draft.
        ''' </summary>
        Public Function AddFile(name As String, entity As EntityBase, folder As Explorer.ExplorerFolder, docType As DocumentType, path As String) As File
            Dim f As New File With {.Name = name, .EntityId = entity.Id, .FolderId = folder.Id, .DocType = docType,
                .Status = EntityStatus.Draft, .Path = NewPath()}
            IO.File.Copy(path, f.Path)
            f.Persist()
            Return f
        End Function

        Public Shared Sub ReplaceFile(path As String, file As File)
            IO.File.Copy(path, file.Path, True)
        End Sub

        Friend Shared Function NewPath() As String
            Directory.CreateDirectory(Root)
            Return IO.Path.Combine(Root, Guid.NewGuid().ToString())
        End Function

    End Class

End Namespace

Namespace ProspectDirector.Core.Explorer

    Public Class ExplorerFolder : Inherits ElementWithCustomId(Of ExplorerFolder, Integer)

        Public Property Name As String
        Public Property EntityType As EntityType
        ''' <summary>
        ''' A FileFolderForm for a folder that holds files; Nothing for any other folder.
        ''' </summary>
        Public Property Form As Object

        Public Overloads Shared Function Load(typeCustomId As String, customId As String) As ExplorerFolder
            Return All().FirstOrDefault(Function(x) String.Equals(x.EntityType?.CustomId, typeCustomId, StringComparison.OrdinalIgnoreCase) _
                AndAlso String.Equals(x.CustomId, customId, StringComparison.OrdinalIgnoreCase))
        End Function

    End Class

    Public Class FileFolderForm
    End Class

End Namespace

Namespace ProspectDirector.Core.Plugins

    Public MustInherit Class PluginBase

        Private Shared ReadOnly Installed As New Dictionary(Of String, PluginBase)(StringComparer.OrdinalIgnoreCase)

        Protected Sub New(id As String, name As String, data As Object)
            Me.Name = id
            Me.DisplayName = name
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property DisplayName As String
        Public Property MinPlatform As Version
        Public Property MaxPlatform As Version
        Public Property IsEnabled As Boolean
        Public Property PluginID As Guid?

        ''' <summary>
        ''' Installs the plug-in on a platform of that version, when the version lies within
        ''' MinPlatform and MaxPlatform; InitPlugin runs once.
        ''' </summary>
        Public Function Install(platform As Version) As Boolean
            If (MinPlatform IsNot Nothing AndAlso platform < MinPlatform) OrElse (MaxPlatform IsNot Nothing AndAlso platform > MaxPlatform) Then
                Return False
            End If
            PluginID = Guid.NewGuid()
            InitPlugin()
            Return True
        End Function

        Protected Overridable Sub InitPlugin()
            InitPluginData()
        End Sub

        ''' <summary>
        ''' Stores the plug-in's record, with its enabled state, among the installed ones.
        ''' </summary>
        Protected Sub InitPluginData()
            SyncLock Installed
                Installed(Name) = Me
            End SyncLock
        End Sub

        ''' <summary>
        ''' The installed plug-in of that name, or Nothing.
        ''' </summary>
        Public Shared Function Load(name As String) As PluginBase
            Dim plugin As PluginBase = Nothing
            SyncLock Installed
                Installed.TryGetValue(name, plugin)
            End SyncLock
            Return plugin
        End Function

        Public Shared Sub Uninstall(name As String)
            SyncLock Installed
                Installed.Remove(name)
            End SyncLock
        End Sub

    End Class

    ''' <summary>
    ''' A file a plug-in keeps for itself, of a type and sub-type, with XML metadata.
    ''' </summary>
    Public Class PluginFile : Inherits PersistableBase(Of PluginFile, Guid)

        Private Content As Byte()
        Private Metadata As XElement

        Public Sub New(pluginID As Guid, name As String, type As String, subType As String)
            Me.PluginID = pluginID
            FileName = name
            Me.Type = type
            Me.SubType = subType
        End Sub

        Public ReadOnly Property PluginID As Guid
        Public ReadOnly Property FileName As String
        Public ReadOnly Property Type As String
        Public ReadOnly Property SubType As String
        Public Property CreatedBy As String
        Public Property CreatedDate As Date?

        Public Function GetMetadataXML() As XDocument
            Return If(Metadata Is Nothing, Nothing, New XDocument(Metadata))
        End Function

        Public Sub SetMetadataXML(metadata As XElement)
            Me.Metadata = New XElement(metadata)
        End Sub

        Public Function GetContent() As Byte()
            Return Content
        End Function

        Public Sub SetContent(content As Byte())
            Me.Content = content
        End Sub

        Public Function GetStringContent() As String
            Return If(Content Is Nothing, Nothing, Encoding.UTF8.GetString(Content))
        End Function

        Public Sub SetStringContent(text As String)
            Content = If(text Is Nothing, Nothing, Encoding.UTF8.GetBytes(text))
        End Sub

        ''' <summary>
        ''' The content as XML; Nothing when it is blank.
        ''' </summary>
        Public Function GetDocument() As XDocument
            Dim text = GetStringContent()
            Return If(String.IsNullOrWhiteSpace(text), Nothing, XDocument.Parse(text))
        End Function

        Public Overrides Sub Persist()
            If CreatedDate Is Nothing Then
                CreatedBy = User.GetCurrentUser()?.DisplayName
                CreatedDate = Date.Now
            End If
            MyBase.Persist()
        End Sub

        Public Overloads Shared Function Load(pluginID As Guid, type As String, Optional subType As String = Nothing) As PluginFile
            Return List(pluginID, type, subType).FirstOrDefault()
        End Function

        ''' <summary>
        ''' The plug-in's files of the type (and sub-type, when given), types ignoring case.
        ''' </summary>
        Public Shared Function List(pluginID As Guid, type As String, Optional subType As String = Nothing) As List(Of PluginFile)
            Return All().Where(Function(x) x.PluginID = pluginID AndAlso String.Equals(x.Type, type, StringComparison.OrdinalIgnoreCase) _
                AndAlso (subType Is Nothing OrElse String.Equals(x.SubType, subType, StringComparison.OrdinalIgnoreCase))).ToList()
        End Function

        ''' <summary>
        ''' The files of the type with those IDs; all of them when the set is empty.
        ''' </summary>
        Public Shared Function LoadFiles(pluginID As Guid, type As String, ids As ISet(Of Guid)) As List(Of PluginFile)
            Return List(pluginID, type).Where(Function(x) ids.Count = 0 OrElse ids.Contains(x.Id)).ToList()
        End Function

        Public Shared Sub DeleteFiles(pluginID As Guid, type As String)
            For Each f In List(pluginID, type)
                f.Delete()
            Next
        End Sub

    End Class

    ''' <summary>
    ''' The file a plug-in keeps for an entity, copied into the repository.
    ''' </summary>
    Public Class EntityFile : Inherits PersistableBase(Of EntityFile, Integer)

        Private Metadata As XDocument

        Public Property EntityId As Integer
        Public Property PluginID As Guid
        Public Property FileName As String
        Public Property Type As String
        Public Property RepositoryPath As String

        Public Overloads Shared Function Load(entID As Integer, pluginID As Guid) As EntityFile
            Return All().FirstOrDefault(Function(x) x.EntityId = entID AndAlso x.PluginID = pluginID)
        End Function

        Public Shared Function Create(path As String, name As String, type As String, entID As Integer, pluginID As Guid) As EntityFile
            Dim f As New EntityFile With {.EntityId = entID, .PluginID = pluginID, .RepositoryPath = Files.FileRepository.NewPath()}
            f.Replace(path, name, type)
            f.Persist()
            Return f
        End Function

        Public Sub Replace(path As String, name As String, type As String)
            IO.File.Copy(path, RepositoryPath, True)
            FileName = name
            Me.Type = type
        End Sub

        Public Function GetMetadataXML() As XDocument
            Return If(Metadata Is Nothing, Nothing, New XDocument(Metadata))
        End Function

        Public Sub SetMetadataXML(metadata As XDocument)
            Me.Metadata = New XDocument(metadata)
        End Sub

    End Class

End Namespace
