' Keeps a registry of mapping adapter instances, keyed by their ID with case ignored, and returns
' them by ID. InitAdapters fills the registry by creating one instance of each type that
' GetTypes(Of MappingAdapter) returns from this assembly. It must run before GetAdapter, or every
' non-blank lookup throws. By default the base export and import conversions return the value
' unchanged.
Imports Jade.Core
Imports Jade.Core.Extensions
Imports Jade.Data
Imports Jade.Logging

Friend MustInherit Class MappingAdapter

    Private Shared ReadOnly Adapters As New Dictionary(Of String, MappingAdapter)(StringComparer.OrdinalIgnoreCase)

    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(GetType(MappingAdapter))

    Friend MustOverride ReadOnly Property ID As String

    Protected Sub New()
    End Sub

    Friend Overridable Function ExportValue(ByVal val As Decimal) As Decimal

        Return val
    End Function

    Friend Overridable Function ImportValue(ByVal val As Decimal) As Decimal

        Return val
    End Function

    Friend Shared Function GetAdapter(ByVal id As String) As MappingAdapter

        ' A blank or null id means no adapter and returns Nothing instead of throwing.
        If String.IsNullOrWhiteSpace(id) Then
            Return Nothing
        End If

        Dim adapter As MappingAdapter = Nothing
        ' An ID that was never registered is treated as a mapping error.
        If Not Adapters.TryGetValue(id, adapter) Then
            Throw New MappingException("Adapter not found: {0}", id)
        End If

        Return adapter
    End Function

    Friend Shared Sub InitAdapters()

        Dim assem = GetType(MappingAdapter).Assembly
        For Each t In assem.GetTypes(Of MappingAdapter)()
            Dim adapter = CType(Activator.CreateInstance(t), MappingAdapter)
            ' If two types report the same ID, the indexer assignment keeps the later instance
            ' without raising an error.
            Adapters(adapter.ID) = adapter
        Next
    End Sub

End Class

Public Class MappingException : Inherits CoreException

    Protected Sub New()
    End Sub

    Public Sub New(ByVal msg As String, ByVal ParamArray args() As Object)
        MyBase.New(msg, args)
    End Sub

    Public Sub New(ByVal innerEx As Exception, ByVal msg As String, ByVal ParamArray args() As Object)
        MyBase.New(innerEx, msg, args)
    End Sub

End Class
