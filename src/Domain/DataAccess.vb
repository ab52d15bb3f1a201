Imports System.Configuration
Imports System.Text.RegularExpressions
Imports Npgsql

Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>Runs SQL against the lab database named in web.config; the values are bound as @p0, @p1, ...</summary>
    Friend Module DataAccess

        Public Function OpenConnection() As NpgsqlConnection
            Dim Connection As New NpgsqlConnection(ConfigurationManager.ConnectionStrings("LabPortal").ConnectionString)
            Connection.Open()
            Return Connection
        End Function

        Public Function NewCommand(ByVal Connection As NpgsqlConnection, ByVal Transaction As NpgsqlTransaction, ByVal Sql As String, ByVal Values() As Object) As NpgsqlCommand
            Dim Command As New NpgsqlCommand(Sql, Connection, Transaction)
            For Index As Integer = 0 To Values.Length - 1
                Command.Parameters.AddWithValue("p" & Index, If(Values(Index), DBNull.Value))
            Next
            Return Command
        End Function

        Public Function FillTable(ByVal Sql As String, ByVal ParamArray Values() As Object) As DataTable
            Dim Table As New DataTable
            Using Connection As NpgsqlConnection = OpenConnection()
                Using Adapter As New NpgsqlDataAdapter(NewCommand(Connection, Nothing, Sql, Values))
                    Adapter.Fill(Table)
                End Using
            End Using
            Return Table
        End Function

        ''' <summary>The first value of the first row as text, "" when there is none.</summary>
        Public Function GetScalar(ByVal Sql As String, ByVal ParamArray Values() As Object) As String
            Using Connection As NpgsqlConnection = OpenConnection()
                Return Convert.ToString(NewCommand(Connection, Nothing, Sql, Values).ExecuteScalar())
            End Using
        End Function

        ''' <summary>Splits a list the page builds, such as '12','13', back into its values.</summary>
        Public Function SplitQuotedList(ByVal List As String) As List(Of String)
            Return Regex.Matches(List, "'((?:[^']|'')*)'").Cast(Of Match)().Select(Function(m) Undouble(m.Groups(1).Value)).ToList()
        End Function

        ''' <summary>Undoes the page's doubling of quotes in filter text.</summary>
        Public Function Undouble(ByVal Text As String) As String
            Return Text.Replace("''", "'")
        End Function
    End Module
End Namespace
