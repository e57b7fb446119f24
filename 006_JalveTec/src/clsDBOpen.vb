' Runs one SQL text statement against the connection string from app settings, binding extra
' arguments by position as @p0, @p1 and so on. ExecuteSQL builds a new connection through
' InitialConnection on each call. It then either runs the statement inside a transaction (mode 0)
' or fills a DataSet from it (any other mode). Connection, command, adapter and transaction are
' instance fields, so every call on one instance reuses and overwrites them.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web
Public Class clsDBOpen

    Dim myConnection As SqlConnection
    Dim myCommand As SqlCommand
    Dim myDataReader As SqlDataReader
    Dim myDataAdapter As SqlDataAdapter
    Dim myTransaction As SqlTransaction

    Sub InitialConnection()

        Try
            ' If building the connection fails, for example on a malformed setting, the browser is
            ' sent to the error page.
            myConnection = New SqlClient.SqlConnection(ConfigurationManager.AppSettings("CONNECTION_STRING"))

        Catch ExcptError As Exception

            HttpContext.Current.Response.Redirect("/dberror.html")

        End Try

    End Sub

    Public Function ExecuteSQL(ByVal mode As Integer, ByVal SQLStatement As String, ByVal ParamArray objValues() As Object) As DataSet

        'mode = 0 Is used for insert and update records
        'mode = 1 Is used for getting records from database


        Try
            InitialConnection()
            myCommand = New SqlCommand(SQLStatement, myConnection)
            myCommand.CommandType = CommandType.Text
            ' Values of new statements go in as parameters @p0, @p1, ...
            For i As Integer = 0 To UBound(objValues)
                myCommand.Parameters.AddWithValue("@p" & i, objValues(i))
            Next
            myCommand.Connection.Open()
        Catch ExcptError As Exception
            HttpContext.Current.Response.Redirect("/dberror.html")


        End Try

        ' Any mode other than 0 takes the read path, not only 1.
        If mode = 0 Then
            Try
                myTransaction = myConnection.BeginTransaction()
                myCommand.Transaction = myTransaction

                myCommand.ExecuteNonQuery()

                myTransaction.Commit()

                myConnection.Close()

                ' Mode 0 returns Nothing when the statement succeeds.
                Return Nothing

            Catch ExcptError As Exception

                ' A transaction's Connection becomes Nothing once it has committed or rolled back,
                ' so a failure after Commit skips Rollback.
                If myTransaction IsNot Nothing AndAlso myTransaction.Connection IsNot Nothing Then myTransaction.Rollback()
                myConnection.Close()
                ' Write errors reach the caller, unlike the read path.
                Throw

            End Try
        Else

            Try
                Dim ds As DataSet
                ds = New DataSet
                myDataAdapter = New SqlDataAdapter(myCommand)
                myDataAdapter.Fill(ds)
                myConnection.Close()
                Return ds
            Catch ExcptError As Exception
                myConnection.Close()

                ' Read errors are swallowed, so callers get Nothing instead of an exception.
                Return Nothing

            End Try

        End If

    End Function

    Public Enum expSqlCommand
        Non = 0
        Text = 1
    End Enum

End Class
