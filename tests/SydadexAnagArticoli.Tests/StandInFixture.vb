Imports System.Data.SqlClient
Imports Sydadex.DB.SqlServer
Imports SqlServerStandIn

''' <summary>
''' Starts the SQL Server stand-in (stubs/SqlServerStandIn) in-process on a free loopback port with a
''' fresh database built from src/Database, and gives the DBParams that point at it. Use it with
''' IClassFixture(Of StandInFixture): one database per test class.
''' </summary>
Public Class StandInFixture
    Implements IDisposable

    Public ReadOnly Server As StandInServer
    Public ReadOnly DBParams As MSSqlServer.DBParams

    Public Sub New()
        Server = New StandInServer(IO.Path.Combine(SolutionFolder(), "src", "Database"))
        If Server.LoadErrors.Count > 0 Then Throw New InvalidOperationException(String.Join(Environment.NewLine, Server.LoadErrors))
        Server.Start(0)
        DBParams = New MSSqlServer.DBParams With {.Server = "127.0.0.1," & Server.Port, .Database = "SydadexAnag",
                                                  .UserID = "sa", .Password = "standin"}
    End Sub

    ''' <summary>The folder holding the .sln, found by walking up from the test's base directory.</summary>
    Private Shared Function SolutionFolder() As String
        Dim Dir As New IO.DirectoryInfo(AppContext.BaseDirectory)
        While Dir IsNot Nothing AndAlso Dir.GetFiles("*.sln").Length = 0
            Dir = Dir.Parent
        End While
        If Dir Is Nothing Then Throw New IO.DirectoryNotFoundException("No .sln above " & AppContext.BaseDirectory)
        Return Dir.FullName
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
    End Sub

End Class

''' <summary>Raw SQL for the data of the wider system that the tests set up and read.</summary>
Friend Module SqlDiProva

    ''' <summary>
    ''' Runs Cmd (several statements separated by ";" allowed; String.Format with Args when given) and gives
    ''' the first value of the first result, or Nothing.
    ''' </summary>
    Friend Function Sql(P As MSSqlServer.DBParams, Cmd As String, ParamArray Args() As Object) As Object
        Dim DB As New MSSqlServer
        Using Conn As SqlConnection = DB.OpenDBConn(P, 400, 120)
            Return DB.ExecuteScalar(If(Args.Length = 0, Cmd, String.Format(Cmd, Args)), Conn)
        End Using
    End Function

End Module
