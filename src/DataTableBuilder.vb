Imports System.Text.RegularExpressions
Imports DevExpress.Xpo

''' <summary>
''' Runs report SQL on the connection that XpoDefault.DataLayer holds. MariaDB calls a procedure
''' as CALL name(args), so the "EXEC name args" form is turned into that one; other SQL runs as
''' it is.
''' </summary>
Public Class DataTableBuilder

    Public Function GetDataTableReport(SQL As String) As ReportTable
        Dim connection = XpoDefault.DataLayer.Connection
        If connection.State <> ConnectionState.Open Then connection.Open()
        Using command = connection.CreateCommand()
            command.CommandText = Regex.Replace(SQL, "^\s*EXEC\s+(\w+)\s*(.*?)\s*$", "CALL $1($2)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Using reader = command.ExecuteReader()
                Dim table As New ReportTable
                table.Load(reader)
                Return table
            End Using
        End Using
    End Function

    ''' <summary>A report's rows, indexed by row number as the callers read them.</summary>
    Public Class ReportTable
        Inherits DataTable

        Default Public ReadOnly Property Row(index As Integer) As DataRow
            Get
                Return Rows(index)
            End Get
        End Property
    End Class

End Class
