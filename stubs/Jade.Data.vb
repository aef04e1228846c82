' Stand-in for the Jade server host's data layer (Jade.Data, Jade.Data.Entities) and its start
' (Jade.Server.Host): NHibernate sessions over PostgreSQL (Npgsql) in place of SQL Server. The SQL
' Server queries handed to CreateSQLQuery are adapted for PostgreSQL.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports Microsoft.Web.Administration
Imports NHibernate
Imports Npgsql
Imports ProspectDirector.Core

Namespace Jade.Server

    ''' <summary>
    ''' Starts the host on the PostgreSQL server named by the PGHOST, PGPORT, PGUSER, PGPASSWORD and
    ''' PGDATABASE settings (defaults: localhost, 5432, dalrenor, dalrenor, dalrenor), with its
    ''' file repository and web server configuration under dataRoot.
    ''' </summary>
    Public NotInheritable Class Host
        Friend Shared Factory As ISessionFactory
        Friend Shared RepositoryPath As String

        Private Const SCHEMA As String = "
CREATE SCHEMA IF NOT EXISTS dbo;
CREATE TABLE IF NOT EXISTS dbo.""Entity_Type"" (""EntityTypeID"" serial PRIMARY KEY, ""CustomID"" text NOT NULL UNIQUE);
CREATE TABLE IF NOT EXISTS dbo.""Entity"" (""EntityID"" serial PRIMARY KEY, ""EntityTypeID"" int NOT NULL REFERENCES dbo.""Entity_Type"",
    ""ParentID"" int REFERENCES dbo.""Entity"", ""Name"" text NOT NULL, ""Description"" text);
CREATE TABLE IF NOT EXISTS dbo.""Selection_List_Item"" (""ListItemID"" serial PRIMARY KEY, ""Label"" text NOT NULL, ""CustomID"" text);
CREATE TABLE IF NOT EXISTS dbo.""Object_Value"" (""EntityID"" int NOT NULL, ""Object"" text NOT NULL, ""Index"" int NOT NULL,
    ""Column"" text NOT NULL, ""Value"" text, PRIMARY KEY (""EntityID"", ""Object"", ""Index"", ""Column""));
CREATE TABLE IF NOT EXISTS dbo.""Entity_File"" (""FileID"" serial PRIMARY KEY, ""EntityID"" int NOT NULL, ""Type"" text NOT NULL,
    ""OwnerID"" int NOT NULL, ""Name"" text NOT NULL, ""Path"" text NOT NULL);
CREATE TABLE IF NOT EXISTS dbo.""Plugin"" (""PluginID"" serial PRIMARY KEY, ""Name"" text NOT NULL UNIQUE);"

        Public Shared Sub Start(dataRoot As String)
            For Each setting As String In {"PGHOST=localhost", "PGPORT=5432", "PGUSER=dalrenor", "PGPASSWORD=dalrenor", "PGDATABASE=dalrenor"}
                Dim pair As String() = setting.Split("="c)
                If String.IsNullOrEmpty(Environment.GetEnvironmentVariable(pair(0))) Then Environment.SetEnvironmentVariable(pair(0), pair(1))
            Next
            Dim builder As New NpgsqlConnectionStringBuilder With {
                .Host = Environment.GetEnvironmentVariable("PGHOST"), .Port = CInt(Environment.GetEnvironmentVariable("PGPORT")),
                .Username = Environment.GetEnvironmentVariable("PGUSER"), .Password = Environment.GetEnvironmentVariable("PGPASSWORD"),
                .Database = Environment.GetEnvironmentVariable("PGDATABASE")}

            Using conn As New NpgsqlConnection(builder.ConnectionString)
                conn.Open()
                Using cmd As New NpgsqlCommand(SCHEMA, conn)
                    cmd.ExecuteNonQuery()
                End Using
            End Using

            Dim cfg As New NHibernate.Cfg.Configuration()
            cfg.SetProperty(NHibernate.Cfg.Environment.Dialect, GetType(NHibernate.Dialect.PostgreSQL83Dialect).AssemblyQualifiedName)
            cfg.SetProperty(NHibernate.Cfg.Environment.ConnectionDriver, GetType(NHibernate.Driver.NpgsqlDriver).AssemblyQualifiedName)
            cfg.SetProperty(NHibernate.Cfg.Environment.ConnectionString, builder.ConnectionString)
            Factory = cfg.BuildSessionFactory()

            RepositoryPath = Directory.CreateDirectory(Path.Combine(dataRoot, "repository")).FullName
            ServerManager.ConfigPath = Path.Combine(dataRoot, "applicationHost.config")
        End Sub
    End Class

End Namespace

Namespace Jade.Data

    ''' <summary>
    ''' The thread's current database session; a nested session stands alone until it is disposed.
    ''' </summary>
    Public NotInheritable Class CoreSession
        Implements IDisposable

        <ThreadStatic> Private Shared Current As CoreSession

        Private ReadOnly Outer As CoreSession
        Friend ReadOnly Session As ISession

        Public Sub New()
            Outer = Current
            Session = Jade.Server.Host.Factory.OpenSession()
            Current = Me
        End Sub

        Friend Shared ReadOnly Property Active As ISession
            Get
                If Current Is Nothing Then Throw New InvalidOperationException("No current session.")
                Return Current.Session
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Session.Dispose()
            Current = Outer
        End Sub
    End Class

    ''' <summary>
    ''' A transaction on the current session, committed when it is disposed, or rolled back when it is
    ''' disposed by an exception leaving its block.
    ''' </summary>
    Public NotInheritable Class CoreTransaction
        Implements IDisposable

        Private ReadOnly Transaction As ITransaction

        Public Sub New()
            Transaction = CoreSession.Active.BeginTransaction()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                If Not Transaction.IsActive Then Return
                If Marshal.GetExceptionPointers() = IntPtr.Zero Then Transaction.Commit() Else Transaction.Rollback()
            Finally
                Transaction.Dispose()
            End Try
        End Sub
    End Class

    Public NotInheritable Class CurrentSession

        ''' <summary>
        ''' A native query on the current session. SQL Server's [name] quoting and TOP n are
        ''' rewritten for PostgreSQL; flush writes the session's pending changes first.
        ''' </summary>
        Public Shared Function CreateSQLQuery(sql As String, flush As Boolean) As ISQLQuery
            If flush Then CoreSession.Active.Flush()
            sql = Regex.Replace(sql, "\[([^\]]+)\]", """$1""")
            Dim top As Match = Regex.Match(sql, "\bTOP\s+(\d+)\s+", RegexOptions.IgnoreCase)
            If top.Success Then sql = $"{sql.Remove(top.Index, top.Length).Trim().TrimEnd(";"c)} LIMIT {top.Groups(1).Value}"
            Return CoreSession.Active.CreateSQLQuery(sql)
        End Function

        ''' <summary>
        ''' A native query whose ? placeholders take the given values in order.
        ''' </summary>
        Friend Shared Function Query(sql As String, ParamArray values() As Object) As ISQLQuery
            Dim q As ISQLQuery = CreateSQLQuery(sql, True)
            For i As Integer = 0 To values.Length - 1
                q.SetParameter(i, values(i), If(values(i) Is Nothing, NHibernateUtil.String, NHibernateUtil.GuessType(values(i))))
            Next
            Return q
        End Function
    End Class

End Namespace

Namespace Jade.Data.Entities

    Public MustInherit Class PersistableBase(Of T As PersistableBase(Of T, TKey), TKey)
        Public Property Id As TKey

        ''' <summary>
        ''' The persisted item with that id, or Nothing.
        ''' </summary>
        Public Shared Function Load(id As TKey) As T
            Dim item As T = DirectCast(Activator.CreateInstance(GetType(T), True), T)
            Return If(item.Read(id), item, Nothing)
        End Function

        Protected MustOverride Function Read(id As TKey) As Boolean

        Public MustOverride Sub Persist()
    End Class

    Public Class EntityType
        Public Property Id As Integer
        Public Property CustomID As String

        Public Shared Function Load(customID As String) As EntityType
            Dim id As Integer? = CurrentSession.Query("SELECT ""EntityTypeID"" FROM dbo.""Entity_Type"" WHERE ""CustomID"" = ?", customID).UniqueResult(Of Integer?)()
            Return If(id.HasValue, New EntityType With {.Id = id.Value, .CustomID = customID}, Nothing)
        End Function

        ''' <summary>
        ''' A new entity of this type, not yet persisted.
        ''' </summary>
        Public Function CreateEntity(name As String) As EntityBase
            Return New EntityBase With {.EntityTypeID = Id, .Name = name}
        End Function
    End Class

    Public Class SelectionListItem
        Public Property Id As Integer
        Public Property Label As String
        Public Property CustomId As String

        Public Shared Function Load(id As Integer) As SelectionListItem
            Dim row As Object() = CurrentSession.Query("SELECT ""Label"", ""CustomID"" FROM dbo.""Selection_List_Item"" WHERE ""ListItemID"" = ?", id).List(Of Object())().FirstOrDefault()
            Return If(row Is Nothing, Nothing, New SelectionListItem With {.Id = id, .Label = CStr(row(0)), .CustomId = CStr(row(1))})
        End Function
    End Class

End Namespace
