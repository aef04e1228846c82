' An abstract class deriving from DalrenorTask that adds no members of its own.
Imports System.IO.Compression
Imports Jade.Data
Imports Jade.Data.Entities
Imports Jade.Server.Services
Imports Dalrenor.Services.Instances
Imports ProspectDirector.Core.Extensions

Namespace Services.Platforms
Friend MustInherit Class PlatformTask : Inherits DalrenorTask
End Class
End Namespace
