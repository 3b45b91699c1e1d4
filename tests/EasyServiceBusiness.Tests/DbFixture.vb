Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.CompilerServices

''' <summary>
''' Starts the SQL Server stand-in in-process on a free loopback port with a fresh database built
''' from db/*.sql, and points the library at it. Shared by every test class in the "Db" collection.
''' </summary>
Public Class DbFixture
    Implements IDisposable

    Private ReadOnly server As SqlServerStandIn.TdsServer

    Public Sub New()
        server = New SqlServerStandIn.TdsServer(DbFolder(), 0)
        server.Start()
        DatabaseCore.EasyServiceConn = $"Data Source=127.0.0.1,{server.Port};Initial Catalog=EasyService;User ID=sa;Password=sa;Encrypt=False"
    End Sub

    ''' <summary>
    ''' The repository's db folder, found from this source file's path (tests/EasyServiceBusiness.Tests/).
    ''' </summary>
    Private Shared Function DbFolder(<CallerFilePath> Optional sourceFile As String = "") As String
        Return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(sourceFile), "..", "..", "db"))
    End Function

    ''' <summary>
    ''' Runs SQL text with @p0, @p1, ... bound to the values, and returns the rows affected.
    ''' </summary>
    Public Shared Function Exec(sql As String, ParamArray values() As Object) As Integer
        Using cn As New SqlConnection(DatabaseCore.EasyServiceConn), cm As New SqlCommand(sql, cn)
            AddValues(cm, values)
            cn.Open()
            Return cm.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' The first column of the first row, or Nothing.
    ''' </summary>
    Public Shared Function Scalar(sql As String, ParamArray values() As Object) As Object
        Using cn As New SqlConnection(DatabaseCore.EasyServiceConn), cm As New SqlCommand(sql, cn)
            AddValues(cm, values)
            cn.Open()
            Dim v = cm.ExecuteScalar()
            Return If(TypeOf v Is DBNull, Nothing, v)
        End Using
    End Function

    Public Shared Function Table(sql As String, ParamArray values() As Object) As DataTable
        Dim dt As New DataTable
        Using cn As New SqlConnection(DatabaseCore.EasyServiceConn), cm As New SqlCommand(sql, cn), da As New SqlDataAdapter(cm)
            AddValues(cm, values)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Inserts a row and returns its new ID.
    ''' </summary>
    Public Shared Function Insert(sql As String, ParamArray values() As Object) As Integer
        Return CInt(Scalar(sql & "; SELECT last_insert_rowid()", values))
    End Function

    Private Shared Sub AddValues(cm As SqlCommand, values() As Object)
        For i = 0 To values.Length - 1
            cm.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SqlConnection.ClearAllPools()
        server.Stop()
    End Sub
End Class

<CollectionDefinition("Db")>
Public Class DbCollection
    Implements ICollectionFixture(Of DbFixture)
End Class
