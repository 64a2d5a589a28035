' Stand-in for the host platform's web layer (ProspectDirector.Web.Plugins.Editors): the attributes
' that pick an editor for a property of an action's editor, and the lists of list editors. The
' host shows the properties by order and category; it lays out no editors, so the others keep
' nothing.
Namespace ProspectDirector.Web.Plugins.Editors

    Public Class EditorList : Inherits List(Of EditorListItem)
    End Class

    Public Class EditorListItem

        Public Sub New(text As String, value As String)
            Me.Text = text
            Me.Value = value
        End Sub

        Public ReadOnly Property Text As String
        Public ReadOnly Property Value As String

    End Class

    Public Class StringEditorAttribute : Inherits Attribute
    End Class

    Public Class BooleanEditorAttribute : Inherits Attribute
    End Class

    ''' <summary>
    ''' Offers the initialization data's list of that name.
    ''' </summary>
    Public Class ListEditorAttribute : Inherits Attribute

        Public Sub New(name As String)
        End Sub

    End Class

    ''' <summary>
    ''' Picks a rule script from the view whose state the first property holds, and writes its name
    ''' to the second.
    ''' </summary>
    Public Class RuleScriptSelectorEditorAttribute : Inherits Attribute

        Public Sub New(viewStateProperty As String, nameProperty As String)
        End Sub

    End Class

End Namespace

Namespace ProspectDirector.Web.Plugins.Editors.Modifiers

    Public Class OrderAttribute : Inherits Attribute

        Public Sub New(value As Integer)
            Me.Value = value
        End Sub

        Public ReadOnly Property Value As Integer

    End Class

    Public Class CategoryAttribute : Inherits Attribute

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String

    End Class

    Public Class LabelAttribute : Inherits Attribute

        Public Sub New(text As String, description As String)
        End Sub

    End Class

    Public Class RequiredAttribute : Inherits Attribute
    End Class

End Namespace
