' Part of the host stand-in: reads the host's records (users, groups, entities, extensions and
' their rows, selection lists, folders, document types, rule sets, views) from an XML file into memory.
Imports System.Globalization
Imports Jade.Data
Imports ProspectDirector.Core
Imports ProspectDirector.Core.Explorer
Imports ProspectDirector.Core.Extensions
Imports ProspectDirector.Core.Rules
Imports ProspectDirector.Core.Security

Public Module RecordsFile

    ''' <summary>
    ''' Replaces the records held in memory by those of the file, and returns its root.
    ''' </summary>
    Public Function Load(path As String) As XElement
        Records.Clear()
        Dim root = XDocument.Load(path).Root
        For Each e In root.Descendants("group")
            Dim g As New Group With {.Id = Int(e.@id), .CustomId = e.@<custom-id>, .Name = e.@name}
            g.Persist()
        Next
        For Each e In root.Descendants("user")
            Dim u As New User With {.Id = Int(e.@id), .Login = e.@login, .DisplayName = e.@name}
            u.GroupIDs.AddRange(Ids(e.@groups))
            u.Persist()
        Next
        For Each e In root.Descendants("document-type")
            Dim d As New DocumentType With {.Id = Int(e.@id), .CustomId = e.@<custom-id>, .Name = e.@name, .IsDefault = e.@default = "true"}
            d.Persist()
        Next
        For Each e In root.Descendants("entity-type")
            Dim t As New EntityType With {.Id = Int(e.@id), .CustomId = e.@<custom-id>, .Name = e.@name}
            If e.@<doc-type> IsNot Nothing Then t.DefaultDocType = DocumentType.Load(e.@<doc-type>)
            t.Persist()
        Next
        For Each e In root.Descendants("entity")
            Dim ent As New EntityBase With {.Id = Int(e.@id), .Name = e.@name, .Type = EntityType.Load(e.@type)}
            If e.@parent IsNot Nothing Then ent.ParentId = Int(e.@parent)
            For Each g In e.Elements("grant")
                Dim bits = Perms(g.@perms)
                If g.@user IsNot Nothing Then ent.ACL.UserGrants(Int(g.@user)) = bits
                If g.@group IsNot Nothing Then ent.ACL.GroupGrants(Int(g.@group)) = bits
            Next
            ent.Persist()
        Next
        For Each e In root.Descendants("selection-list")
            Dim list As New SelectionList With {.Id = Int(e.@id), .CustomId = e.@<custom-id>}
            For Each i In e.Elements("item")
                Dim item As New SelectionListItem With {.Id = Int(i.@id), .Value = i.Value}
                item.Persist()
                list.Items.Add(item)
            Next
            list.Persist()
        Next
        For Each e In root.Descendants("extension")
            Dim ext As New Extension With {.Id = Int(e.@id), .CustomId = e.@<custom-id>, .Name = e.@name, .IsList = e.@list = "true"}
            For Each c In e.Elements("column")
                Dim col = CType(Activator.CreateInstance(GetType(ExtensionColumn).Assembly.GetType(GetType(ExtensionColumn).Namespace & "." & c.@class, True)), ExtensionColumn)
                col.Id = Int(c.@id)
                col.CustomId = c.@<custom-id>
                col.Name = If(c.@name, col.CustomId)
                If TypeOf col Is ListColumn Then CType(col, ListColumn).SelectionList = SelectionList.Load(c.@list)
                ext.Columns.Add(col)
            Next
            ext.Persist()
        Next
        For Each e In root.Descendants("row")
            Dim ext = Extension.Load(e.@ext)
            Dim row As New ExtensionRow With {.ExtensionId = ext.Id, .EntityId = Int(e.@entity)}
            For Each v In e.Elements("value")
                Dim col = ext.Columns.First(Function(x) String.Equals(x.CustomId, v.@col, StringComparison.OrdinalIgnoreCase))
                row.Values(col.Id) = col.ParseValue(v.Value)
            Next
            row.Persist()
        Next
        For Each e In root.Descendants("folder")
            Dim f As New ExplorerFolder With {.Id = Int(e.@id), .CustomId = e.@<custom-id>, .Name = e.@name,
                .EntityType = EntityType.Load(e.@<entity-type>), .Form = If(e.@files = "true", New FileFolderForm, Nothing)}
            f.Persist()
        Next
        For Each e In root.Descendants("rule-set")
            Dim r As New RuleSet With {.Id = Int(e.@id), .ScriptName = e.@name}
            r.Statements.AddRange(e.Elements())
            r.Persist()
        Next
        For Each e In root.Descendants("view")
            Dim v As New ProspectDirector.Services.Views.View With {.Name = e.@name, .StateId = e.@state}
            v.Persist()
        Next
        User.Current = User.Load(User.Find(root.@user).FirstOrDefault())
        Return root
    End Function

    Private Function Int(text As String) As Integer
        Return Integer.Parse(text, CultureInfo.InvariantCulture)
    End Function

    Private Function Ids(text As String) As IEnumerable(Of Integer)
        Return If(text, "").Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries).Select(AddressOf Int)
    End Function

    ''' <summary>
    ''' Permission and access level names, such as "View Edit Export", as one set of bits.
    ''' </summary>
    Private Function Perms(text As String) As Integer
        Dim bits = 0
        For Each name In If(text, "").Split({" "c, ","c}, StringSplitOptions.RemoveEmptyEntries)
            Dim p As Permission
            Dim a As AccessLevel
            If [Enum].TryParse(name, True, p) Then
                bits = bits Or p
            ElseIf [Enum].TryParse(name, True, a) Then
                bits = bits Or a
            Else
                Throw New FormatException("Unknown permission: " & name)
            End If
        Next
        Return bits
    End Function

End Module
