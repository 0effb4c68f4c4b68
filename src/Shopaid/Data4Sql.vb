Namespace Global.Fennoren.Shopaid.Data4Sql

    ''' <summary>
    ''' Runs a query on the shop database; its values are bound as the parameters @p0, @p1, ...
    ''' </summary>
    Friend Module ShopQuery

        ''' <summary>
        ''' Builds a command on the caller's connection, runs it, and copies every returned row and
        ''' column into a new DataTable. Fill never opens or closes the connection, so it must
        ''' already be open. The command and its reader are disposed before the table is returned,
        ''' and the table stays usable after that.
        ''' </summary>
        Friend Function Fill(ByVal Con As Common.DbConnection, ByVal Sql As String, ByVal ParamArray Values() As Object) As DataTable
            Using Cmd As Common.DbCommand = Con.CreateCommand()
                Cmd.CommandText = Sql
                ' Values are bound by position: Fill(Con, "... @p0 ... @p1", "IS", 118) binds "IS"
                ' as @p0 and 118 as @p1. With no values the loop does not run, and the SQL is sent
                ' as it is.
                For i As Integer = 0 To Values.Length - 1
                    Dim Param As Common.DbParameter = Cmd.CreateParameter()
                    ' The SQL must use these exact names, so a placeholder with no value, or a
                    ' value with no placeholder, is not matched.
                    Param.ParameterName = "@p" & i
                    Param.Value = Values(i)
                    Cmd.Parameters.Add(Param)
                Next
                Dim Table As New DataTable
                Using Reader As Common.DbDataReader = Cmd.ExecuteReader()
                    Table.Load(Reader)
                End Using
                Return Table
            End Using
        End Function

        ''' <summary>
        ''' The first row of the table that fits the filter (a WHERE clause, used as given), or
        ''' NotFound thrown when no row fits.
        ''' </summary>
        Friend Function Row4Filter(ByVal TableName As String, ByVal Filter As String, ByVal Con As Common.DbConnection,
                                   Optional ByVal NotFound As Exception = Nothing) As DataRow
            ' The filter is pasted into the text and no values are passed, so it must be a
            ' complete condition with its literals written in, such as "StoreCode = 2".
            Dim Table As DataTable = Fill(Con, "SELECT * FROM " & TableName & " WHERE " & Filter)
            ' With several matches only the first is returned, and the query has no ORDER BY, so
            ' the database picks which row comes first.
            If Table.Rows.Count = 0 Then Throw If(NotFound, New DataException(TableName & " not found: " & Filter))
            Return Table.Rows(0)
        End Function

    End Module

    Public Class Store
        Public Property StoreBrandName As String
        Public Property Address1 As String
        Public Property Address2 As String
        Public Property Address3 As String
        ''' <summary>The city's code, 0 for none.</summary>
        Public Property City As Integer
        Public Property Pincode As String
        Public Property DLNumber As String
        Public Property TINNumber As String

        Public Sub New(ByVal Filter As String, ByVal Con As Common.DbConnection)
            ' A missing store raises the DataException from Row4Filter, and no property is set.
            Dim Row As DataRow = Row4Filter("Store", Filter, Con)
            ' A NULL column gives DBNull, whose ToString is "", so each text property is "" rather
            ' than Nothing.
            StoreBrandName = Row("StoreBrandName").ToString
            Address1 = Row("Address1").ToString
            Address2 = Row("Address2").ToString
            Address3 = Row("Address3").ToString
            ' Val reads the leading number of the text, so a NULL city ("") gives 0, and "12"
            ' gives 12.
            City = Val(Row("City").ToString)
            Pincode = Row("Pincode").ToString
            DLNumber = Row("DLNumber").ToString
            TINNumber = Row("TINNumber").ToString
        End Sub
    End Class

    Public Class City
        Public Property CityName As String

        Public Sub New(ByVal Filter As String, ByVal Con As Common.DbConnection)
            CityName = Row4Filter("City", Filter, Con)("CityName").ToString
        End Sub
    End Class

    Public Class Setup
        Public Shared Function GetClientName(ByVal Con As Common.DbConnection) As String
            ' The condition "1=1" matches every row, so this is the first row of Setup; an empty
            ' Setup table throws DataException.
            Return Row4Filter("Setup", "1=1", Con)("ClientName").ToString
        End Function
    End Class

    Public Class Option4Store
        Public Property StoreSpecificValue As String

        Public Sub New(ByVal Filter As String, ByVal Con As Common.DbConnection)
            ' The exception is built on every call, even when a row is found, and is thrown only
            ' on no match. This lets callers catch Option4StoreNotFoundException apart from other
            ' DataExceptions.
            StoreSpecificValue = Row4Filter("Option4Store", Filter, Con,
                                            New Option4StoreNotFoundException("No store option: " & Filter))("StoreSpecificValue").ToString
        End Sub
    End Class

    Public Class OptionParameter
        Public Property ParameterValue As String

        Public Sub New(ByVal Filter As String, ByVal Con As Common.DbConnection)
            ' Unlike Option4Store, a missing parameter raises the plain DataException from
            ' Row4Filter.
            ParameterValue = Row4Filter("OptionParameter", Filter, Con)("ParameterValue").ToString
        End Sub
    End Class

End Namespace
