' Stand-in plumbing of the data API stand-in (not part of the real SAPbobsCOM library): the company
' database is a SQLite file. The data API objects and the UI API stand-in run their SQL through it.
' The client's SQL Server forms that the add-on's queries use are turned into SQLite here:
' "top N" becomes LIMIT N, N'...' a plain literal, and user tables "@NAME" are quoted.
Imports System.Data
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Class StubDatabase
    Private ReadOnly strFile As String

    Public Sub New(ByVal FileName As String)
        strFile = FileName
    End Sub

    ''' <summary>Runs a query; values are bound to the ? placeholders in order.</summary>
    Public Function Query(ByVal Sql As String, ParamArray Values() As Object) As DataTable
        Using con = Open(), cmd = MakeCommand(con, Sql, Values)
            ' Mono's reader marks the first column of a two-column key unique: constraints are off.
            Dim dt As New DataTable()
            Dim ds As New DataSet With {.EnforceConstraints = False}
            ds.Tables.Add(dt)
            Using rdr = cmd.ExecuteReader()
                dt.Load(rdr)
            End Using
            dt.PrimaryKey = Nothing
            dt.Constraints.Clear()
            ds.Tables.Remove(dt)
            Return dt
        End Using
    End Function

    ''' <summary>Runs a statement; values are bound to the ? placeholders in order.</summary>
    Public Function Execute(ByVal Sql As String, ParamArray Values() As Object) As Integer
        Using con = Open(), cmd = MakeCommand(con, Sql, Values)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function TableExists(ByVal Table As String) As Boolean
        Return Query("SELECT name FROM sqlite_master WHERE type = 'table' AND name = ?", Table).Rows.Count > 0
    End Function

    Public Function Columns(ByVal Table As String) As List(Of String)
        Dim lst As New List(Of String)
        For Each r As DataRow In Query("PRAGMA table_info(""" & Table.Replace("""", "") & """)").Rows
            lst.Add(CStr(r("name")))
        Next
        Return lst
    End Function

    Private Function Open() As SqliteConnection
        Dim con As New SqliteConnection("Data Source=" & strFile)
        con.Open()
        Return con
    End Function

    Private Shared Function MakeCommand(ByVal con As SqliteConnection, ByVal Sql As String, ByVal Values() As Object) As SqliteCommand
        Dim cmd As SqliteCommand = con.CreateCommand()
        cmd.CommandText = ToSqlite(Sql)
        If Values IsNot Nothing Then
            For Each v In Values
                cmd.Parameters.Add(New SqliteParameter With {.Value = If(v, DBNull.Value)})
            Next
        End If
        Return cmd
    End Function

    ''' <summary>Turns the client's SQL Server forms into SQLite, outside string literals.</summary>
    Public Shared Function ToSqlite(ByVal Sql As String) As String
        Dim parts() As String = Sql.Split("'"c)
        Dim intTop As Integer = 0
        For i As Integer = 0 To parts.Length - 1 Step 2
            Dim p As String = parts(i)
            p = Regex.Replace(p, "(?<![\w\]""])N$", "", RegexOptions.None)
            p = Regex.Replace(p, "(?<![\[\w""])@(\w+)", "[@$1]")
            p = Regex.Replace(p, "\b(select\s+)top\s+(\d+)\s", Function(m As Match)
                                                                    intTop = CInt(m.Groups(2).Value)
                                                                    Return m.Groups(1).Value
                                                                End Function, RegexOptions.IgnoreCase)
            parts(i) = p
        Next
        Dim res As String = String.Join("'", parts).TrimEnd().TrimEnd(";"c)
        If intTop > 0 Then res &= " LIMIT " & intTop
        Return res
    End Function
End Class
