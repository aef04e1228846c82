#Region " Imports "


#End Region

Namespace Services.Plugins

    ''' <summary>
    ''' Declares no members; derived classes get all behaviour from DalrenorTask.
    ''' </summary>
    Friend MustInherit Class PluginTask : Inherits DalrenorTask
    End Class

End Namespace
