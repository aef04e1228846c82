' Stand-in for the platform core's data model (ProspectDirector.Core and its Extensions.Objects,
' Notifications and Plugins namespaces), kept in the host's tables on PostgreSQL.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Reflection
Imports Jade.Data
Imports Jade.Data.Entities
Imports ProspectDirector.Core.Extensions.Objects

Namespace ProspectDirector.Core

    Public Class EntityBase
        Inherits PersistableBase(Of EntityBase, Integer)

        Public Property EntityTypeID As Integer
        Public Property ParentID As Integer?
        Public Property Name As String
        Public Property Description As String
        Public ReadOnly Property Components As New ComponentCollection(Me)

        Protected Overrides Function Read(id As Integer) As Boolean
            Dim row As Object() = CurrentSession.Query("SELECT ""EntityTypeID"", ""ParentID"", ""Name"", ""Description"" FROM dbo.""Entity"" WHERE ""EntityID"" = ?", id).List(Of Object())().FirstOrDefault()
            If row Is Nothing Then Return False
            Me.Id = id
            EntityTypeID = CInt(row(0))
            ParentID = CType(row(1), Integer?)
            Name = CStr(row(2))
            Description = CStr(row(3))
            Return True
        End Function

        Public Overrides Sub Persist()
            If Id = 0 Then
                Id = CurrentSession.Query("INSERT INTO dbo.""Entity"" (""EntityTypeID"", ""ParentID"", ""Name"", ""Description"") VALUES (?, CAST(? AS int), ?, ?) RETURNING ""EntityID""",
                                          EntityTypeID, ParentID, Name, Description).UniqueResult(Of Integer)()
            Else
                CurrentSession.Query("UPDATE dbo.""Entity"" SET ""ParentID"" = CAST(? AS int), ""Name"" = ?, ""Description"" = ? WHERE ""EntityID"" = ?",
                                     ParentID, Name, Description, Id).ExecuteUpdate()
            End If
        End Sub
    End Class

    ''' <summary>
    ''' The entities that belong to a parent: adding one makes the parent its owner.
    ''' </summary>
    Public Class ComponentCollection
        Inherits Collection(Of EntityBase)

        Private ReadOnly Owner As EntityBase

        Friend Sub New(owner As EntityBase)
            Me.Owner = owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As EntityBase)
            item.ParentID = Owner.Id
            MyBase.InsertItem(index, item)
        End Sub
    End Class

End Namespace

Namespace ProspectDirector.Core.Extensions.Objects

    <AttributeUsage(AttributeTargets.Property)>
    Public NotInheritable Class ColumnAttribute
        Inherits Attribute

        Public ReadOnly Property ObjectName As String
        Public ReadOnly Property Name As String

        Public Sub New(objectName As String, name As String)
            Me.ObjectName = objectName
            Me.Name = name
        End Sub
    End Class

    ''' <summary>
    ''' Saves and loads the [Column] properties of an object as values of an entity; Flush writes
    ''' what Save queued.
    ''' </summary>
    Public Class ObjectSession
        Private ReadOnly Pending As New List(Of Object())

        Public Function Load(Of T)(entityID As Integer, index As Integer) As T
            Dim values As New Dictionary(Of String, String)
            For Each row As Object() In CurrentSession.Query("SELECT ""Object"", ""Column"", ""Value"" FROM dbo.""Object_Value"" WHERE ""EntityID"" = ? AND ""Index"" = ?", entityID, index).List(Of Object())()
                values($"{row(0)}/{row(1)}") = CStr(row(2))
            Next

            Dim obj As T = DirectCast(Activator.CreateInstance(GetType(T), True), T)
            Dim found As Boolean = False
            For Each prop As PropertyInfo In Columns(GetType(T))
                Dim column As ColumnAttribute = prop.GetCustomAttribute(Of ColumnAttribute)()
                Dim text As String = Nothing
                If values.TryGetValue($"{column.ObjectName}/{column.Name}", text) Then
                    prop.SetValue(obj, FromText(text, prop.PropertyType))
                    found = True
                End If
            Next
            If Not found Then Return Nothing
            Return obj
        End Function

        Public Sub Save(obj As Object, entityID As Integer, index As Integer)
            For Each prop As PropertyInfo In Columns(obj.GetType())
                Dim column As ColumnAttribute = prop.GetCustomAttribute(Of ColumnAttribute)()
                Pending.Add({entityID, column.ObjectName, index, column.Name, ToText(prop.GetValue(obj))})
            Next
        End Sub

        Public Sub Flush()
            For Each values As Object() In Pending
                CurrentSession.Query("INSERT INTO dbo.""Object_Value"" (""EntityID"", ""Object"", ""Index"", ""Column"", ""Value"") VALUES (?, ?, ?, ?, ?)
ON CONFLICT (""EntityID"", ""Object"", ""Index"", ""Column"") DO UPDATE SET ""Value"" = EXCLUDED.""Value""", values).ExecuteUpdate()
            Next
            Pending.Clear()
        End Sub

        ''' <summary>
        ''' The properties of a type that carry a [Column].
        ''' </summary>
        Private Shared Function Columns(type As Type) As IEnumerable(Of PropertyInfo)
            Return type.GetProperties(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).Where(Function(p) p.IsDefined(GetType(ColumnAttribute)))
        End Function

        Private Shared Function ToText(value As Object) As String
            If TypeOf value Is Boolean Then Return If(CBool(value), "1", "0")
            If TypeOf value Is IEnumerable(Of Integer) Then Return String.Join(",", DirectCast(value, IEnumerable(Of Integer)))
            Return value?.ToString()
        End Function

        Private Shared Function FromText(text As String, type As Type) As Object
            If text Is Nothing Then Return Nothing
            If type Is GetType(String) Then Return text
            If type Is GetType(Boolean) Then Return text = "1"
            If type Is GetType(List(Of Integer)) Then Return text.Split(","c, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) CInt(s)).ToList()
            Return CInt(text)
        End Function
    End Class

End Namespace

Namespace ProspectDirector.Core.Notifications

    ''' <summary>
    ''' The host's outgoing mail server, kept as "mail-server" values of the system (entity 0).
    ''' </summary>
    Public Class MailServerSettings
        <Column("mail-server", "server")> Public Property Server As String
        <Column("mail-server", "port")> Public Property Port As Integer = 25
        <Column("mail-server", "ssl")> Public Property UseSSL As Boolean
        <Column("mail-server", "timeout")> Public Property Timeout As Integer = 100
        <Column("mail-server", "username")> Public Property Username As String
        <Column("mail-server", "password")> Public Property Password As String
        <Column("mail-server", "from")> Public Property From As String
        <Column("mail-server", "reply-to")> Public Property ReplyTo As String

        Public Shared Function Load() As MailServerSettings
            Return If(New ObjectSession().Load(Of MailServerSettings)(0, 0), New MailServerSettings)
        End Function

        Public Sub Save()
            Dim session As New ObjectSession
            session.Save(Me, 0, 0)
            session.Flush()
        End Sub
    End Class

End Namespace

Namespace ProspectDirector.Core.Plugins

    ''' <summary>
    ''' A file attached to an entity by its owner, stored as a copy in the host's file repository.
    ''' </summary>
    Public Class EntityFile
        Public Property Id As Integer
        Public Property Name As String
        Public Property RepositoryPath As String

        Public Shared Function Load(entityID As Integer, type As String, ownerID As Integer) As EntityFile
            Dim row As Object() = CurrentSession.Query("SELECT ""FileID"", ""Name"", ""Path"" FROM dbo.""Entity_File"" WHERE ""EntityID"" = ? AND ""Type"" = ? AND ""OwnerID"" = ?",
                                                       entityID, type, ownerID).List(Of Object())().FirstOrDefault()
            Return If(row Is Nothing, Nothing, New EntityFile With {.Id = CInt(row(0)), .Name = CStr(row(1)), .RepositoryPath = CStr(row(2))})
        End Function

        Public Shared Function Create(filePath As String, name As String, type As String, entityID As Integer, ownerID As Integer) As EntityFile
            Dim file As New EntityFile With {.Name = name, .RepositoryPath = Path.Combine(Jade.Server.Host.RepositoryPath, Guid.NewGuid().ToString("N"))}
            IO.File.Copy(filePath, file.RepositoryPath)
            file.Id = CurrentSession.Query("INSERT INTO dbo.""Entity_File"" (""EntityID"", ""Type"", ""OwnerID"", ""Name"", ""Path"") VALUES (?, ?, ?, ?, ?) RETURNING ""FileID""",
                                           entityID, type, ownerID, name, file.RepositoryPath).UniqueResult(Of Integer)()
            Return file
        End Function

        Public Sub Replace(filePath As String, name As String, type As String)
            IO.File.Copy(filePath, RepositoryPath, True)
            Me.Name = name
            CurrentSession.Query("UPDATE dbo.""Entity_File"" SET ""Name"" = ?, ""Type"" = ? WHERE ""FileID"" = ?", name, type, Id).ExecuteUpdate()
        End Sub

        Public Sub Delete()
            CurrentSession.Query("DELETE FROM dbo.""Entity_File"" WHERE ""FileID"" = ?", Id).ExecuteUpdate()
        End Sub
    End Class

End Namespace
