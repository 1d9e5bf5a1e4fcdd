' Stand-in for SQL Server's statement dispatch: the extension points through which each area
' (logins, backup, tables, ...) adds statements, procedures, functions, rewrites and catalog views.
' Members of any Module in this assembly marked with the attributes below are found at start.
Imports System.Reflection

' Sub X(s As Session, m As Match): one statement matching Pattern (IgnoreCase, Singleline; trimmed, no ";").
<AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
Public Class StatementAttribute : Inherits Attribute
    Public ReadOnly Pattern As String
    Public Sub New(pattern As String)
        Me.Pattern = pattern
    End Sub
End Class

Public MustInherit Class NamedAttribute : Inherits Attribute
    Public ReadOnly Name As String
    Public Sub New(name As String)
        Me.Name = name
    End Sub
End Class

' Sub X(s As Session, p As Dictionary(Of String, Object)): procedure called by name (RPC); keys without "@",
' positional arguments "1", "2", ...
<AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
Public Class ProcedureAttribute : Inherits NamedAttribute
    Public Sub New(name As String)
        MyBase.New(name)
    End Sub
End Class

' Function X(s As Session, a As Object()) As Object: SQL function ("OBJECT_ID", "@@SERVERNAME").
<AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
Public Class SqlFunctionAttribute : Inherits NamedAttribute
    Public Sub New(name As String)
        MyBase.New(name)
    End Sub
End Class

' Function X(s As Session, sql As String) As String: T-SQL text rewrite before the core rewrite (lower Order first).
<AttributeUsage(AttributeTargets.Method)>
Public Class RewriteAttribute : Inherits Attribute
    Public Order As Integer
End Class

' Function X() As String: SQLite SELECT of a catalog view with {db} {dbname} {master} {msdb}; parts of one
' name are joined with UNION ALL (the core's part first, it names the columns).
<AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
Public Class CatalogViewAttribute : Inherits NamedAttribute
    Public Sub New(name As String)
        MyBase.New(name)
    End Sub
End Class

' Sub X(c As SqliteConnection, dbName As String): run on each database file when it is made and at start.
<AttributeUsage(AttributeTargets.Method)>
Public Class DatabaseSetupAttribute : Inherits Attribute
End Class

' A SQL Server error: becomes an ERROR token (class 16 unless given).
Public Class SqlError : Inherits Exception
    Public ReadOnly Number As Integer, Cls As Integer
    Public Sub New(number As Integer, message As String, Optional cls As Integer = 16)
        MyBase.New(message)
        Me.Number = number : Me.Cls = cls
    End Sub
End Class

Public Module Registry
    Public ReadOnly Statements As New List(Of (Rx As Regex, Handler As Action(Of Session, Match)))
    Public ReadOnly Procedures As New Dictionary(Of String, Action(Of Session, Dictionary(Of String, Object)))(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Functions As New Dictionary(Of String, Func(Of Session, Object(), Object))(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly Rewrites As New List(Of (Order As Integer, F As Func(Of Session, String, String)))
    Public ReadOnly Views As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
    Public ReadOnly DatabaseSetups As New List(Of Action(Of SqliteConnection, String))

    Private Function D(Of T As Class)(m As MethodInfo) As T
        Return TryCast([Delegate].CreateDelegate(GetType(T), m), T)
    End Function

    ' Finds all attributed methods of this assembly.
    Public Sub Load()
        For Each t In GetType(Registry).Assembly.GetTypes()
            For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
                For Each a In m.GetCustomAttributes(Of StatementAttribute)()
                    Statements.Add((New Regex(a.Pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline), D(Of Action(Of Session, Match))(m)))
                Next
                For Each a In m.GetCustomAttributes(Of ProcedureAttribute)()
                    Procedures(a.Name) = D(Of Action(Of Session, Dictionary(Of String, Object)))(m)
                Next
                For Each a In m.GetCustomAttributes(Of SqlFunctionAttribute)()
                    Functions(a.Name) = D(Of Func(Of Session, Object(), Object))(m)
                Next
                For Each a In m.GetCustomAttributes(Of RewriteAttribute)()
                    Rewrites.Add((a.Order, D(Of Func(Of Session, String, String))(m)))
                Next
                For Each a In m.GetCustomAttributes(Of CatalogViewAttribute)()
                    If Not Views.ContainsKey(a.Name) Then Views(a.Name) = New List(Of String)
                    Views(a.Name).Insert(If(t Is GetType(Core), 0, Views(a.Name).Count), CStr(m.Invoke(Nothing, Nothing)))
                Next
                If m.IsDefined(GetType(DatabaseSetupAttribute)) Then DatabaseSetups.Add(D(Of Action(Of SqliteConnection, String))(m))
            Next
        Next
        Rewrites.Sort(Function(x, y) x.Order - y.Order)
    End Sub
End Module
