#Region " Imports "


#End Region

Namespace Services.Plugins

    Friend MustInherit Class PluginTask : Inherits DalrenorTask

        Protected Sub New()
            MyBase.New()
        End Sub

    End Class

End Namespace
