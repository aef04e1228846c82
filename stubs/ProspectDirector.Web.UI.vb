' Stand-in for the platform web UI's feature sets (ProspectDirector.Web.UI.FeatureSets): a plug-in
' registers one feature set per action type; the host assembles a group's compact editor for an
' action, fills its fields through the features and submits it.
Namespace ProspectDirector.Web.UI.FeatureSets

    Public MustInherit Class FeatureSetRegistrar
        Public MustOverride Sub Register()
    End Class

    ''' <summary>
    ''' An admin action on the selected entity; Execute starts it and gives its task id.
    ''' </summary>
    Public MustInherit Class ActionBase
        Public Property EntityID As Integer

        Public MustOverride Function Execute() As Guid?
    End Class

    ''' <summary>
    ''' A part of an editor: the fields a user fills for the action (its properties of those names),
    ''' and, for a field chosen from a list, the values it offers with their labels.
    ''' </summary>
    Public MustInherit Class Feature
        Public Property Action As ActionBase
        Public ReadOnly Property Fields As String()

        Protected Sub New(ParamArray fields() As String)
            Me.Fields = fields
        End Sub

        Public Overridable Function Options(field As String) As IDictionary(Of String, String)
            Return Nothing
        End Function

        Public Sub SetValue(field As String, value As String)
            Dim choices As IDictionary(Of String, String) = Options(field)
            If choices IsNot Nothing AndAlso Not choices.ContainsKey(value) Then Throw New ArgumentException($"'{value}' is not a choice of {field}.")
            CallByName(Action, field, CallType.Let, value)
        End Sub
    End Class

    Public Class Configuration
        Public Shared ReadOnly Property Current As New Configuration

        Private ReadOnly Sets As New Dictionary(Of Type, FeatureSet)

        Public Function RegisterFeatureSet(Of T As ActionBase)(parent As FeatureSet) As FeatureSet
            Dim featureSet As New FeatureSet With {.ActionType = GetType(T), .Parent = parent}
            Sets(GetType(T)) = featureSet
            Return featureSet
        End Function

        Public Function FindFeatureSet(actionType As Type) As FeatureSet
            Dim featureSet As FeatureSet = Nothing
            Sets.TryGetValue(actionType, featureSet)
            Return featureSet
        End Function
    End Class

    Public Class FeatureSet
        Public Property ActionType As Type
        Public Property Parent As FeatureSet
        Public ReadOnly Property Groups As New List(Of FeatureGroup)

        Public Function RegisterGroup(id As String, title As String, assembler As MicroEditorAssembler) As FeatureGroup
            Dim group As New FeatureGroup With {.Id = id, .Title = title, .Assembler = assembler}
            Groups.Add(group)
            Return group
        End Function
    End Class

    Public Class FeatureGroup
        Public Property Id As String
        Public Property Title As String
        Public Property Assembler As MicroEditorAssembler
        Public ReadOnly Property Features As New List(Of Type)

        Public Function RegisterFeature(Of T As {Feature, New})() As FeatureGroup
            Features.Add(GetType(T))
            Return Me
        End Function
    End Class

    Public Class MicroEditorAssembler
        Public Function Assemble(group As FeatureGroup, action As ActionBase) As MicroEditor
            Dim editor As New MicroEditor With {.Action = action}
            For Each type As Type In group.Features
                Dim part As Feature = DirectCast(Activator.CreateInstance(type), Feature)
                part.Action = action
                editor.Features.Add(part)
            Next
            Return editor
        End Function
    End Class

    ''' <summary>
    ''' The compact editor of one group: its fields are those of its features.
    ''' </summary>
    Public Class MicroEditor
        Public Property Action As ActionBase
        Public ReadOnly Property Features As New List(Of Feature)

        Public Sub SetValue(field As String, value As String)
            Dim part As Feature = Features.FirstOrDefault(Function(f) f.Fields.Contains(field))
            If part Is Nothing Then Throw New ArgumentException($"No field {field}.")
            part.SetValue(field, value)
        End Sub

        Public Function Submit() As Guid?
            Return Action.Execute()
        End Function
    End Class

End Namespace
