Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.configuration

Public Class clsDBOpen

    ''' <summary>
    ''' Fields 8 to 12 are used by ExecuteSQL with connection settings taken from the request, and
    ''' fields 13 to 17 are used by TestSQL with the configured connection string.
    ''' </summary>
    Private myConnection As SqlConnection
    Private myCommand As SqlCommand
    Private myDataReader As SqlDataReader
    Private myDataAdapter As SqlDataAdapter
    Private myTransaction As SqlTransaction
    Private myConnection2 As SqlConnection
    Private myCommand2 As SqlCommand
    Private myDataReader2 As SqlDataReader
    Private myDataAdapter2 As SqlDataAdapter
    Private myTransaction2 As SqlTransaction
    ''' <summary>
    ''' This is captured when the instance is created, so the object works only with the request
    ''' that was current at construction, and creating it outside a request leaves it Nothing.
    ''' </summary>
    Private context As System.Web.HttpContext = System.Web.HttpContext.Current

    ''' <summary>
    ''' Fills myConnection from a built connection string when both server and database are given;
    ''' otherwise it fills myConnection2 from the CONNECTION_STRING app setting. It only creates the
    ''' connection, and callers open it.
    ''' </summary>
    Sub OpenConnection(Optional ByVal strDomain As String = "", Optional ByVal strDatabase As String = "", Optional ByVal strUser As String = "", Optional ByVal strPass As String = "")
        Dim e As Exception

        ' In VB a Nothing string compares equal to "", so a missing request value counts as empty
        ' and sends control to the configured-string branch.
        If strDomain <> "" And strDatabase <> "" Then
            Try
                Dim builder As New SqlConnectionStringBuilder()
                builder.InitialCatalog = strDatabase
                builder.DataSource = strDomain
                ' Request values are Nothing when absent, and If(x, "") turns them into empty
                ' strings for the builder.
                builder.UserID = If(strUser, "")
                builder.Password = If(strPass, "")
                myConnection = New SqlConnection(builder.ConnectionString)
            Catch ex As Exception
                e = ex
            End Try
        Else
            Try
                myConnection2 = New SqlConnection(System.Configuration.ConfigurationManager.AppSettings("CONNECTION_STRING"))
            Catch ex As Exception
                e = ex
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Mode 0 runs the statement as a non-query inside a transaction and returns Nothing, while any
    ''' other mode fills and returns a DataSet. The connection is opened and closed within this
    ''' call.
    ''' </summary>
    Public Function ExecuteSQL(ByVal mode As Integer, ByVal SQLStatement As String, ParamArray ByVal Params() As SqlParameter) As DataSet

        Dim myDataSet As DataSet

        Try
            ' ExecuteSQL uses only myConnection, so the request must carry both db_address and
            ' db_name for OpenConnection to fill it.
            Me.OpenConnection(context.Request("db_address"), context.Request("db_name"), context.Request("db_username"), context.Request("db_password"))

            myCommand = New SqlCommand(SQLStatement, myConnection)

            myCommand.CommandType = CommandType.Text
            ' An empty ParamArray adds no parameters.
            myCommand.Parameters.AddRange(Params)

            myCommand.Connection.Open()

            If mode = 0 Then

                Try

                    myTransaction = myConnection.BeginTransaction()

                    myCommand.Transaction = myTransaction

                    myCommand.ExecuteNonQuery()

                    ' Commit is reached only after ExecuteNonQuery succeeds.
                    myTransaction.Commit()
                    myConnection.Close()

                    ExecuteSQL = Nothing
                Catch ex As Exception
                    myConnection.Close()
                    ' Rethrowing lets the outer handler redirect to the install page's database
                    ' error action.
                    Throw
                End Try

            Else

                Try
                    myDataSet = New DataSet

                    myDataAdapter = New SqlDataAdapter(myCommand)

                    myDataAdapter.Fill(myDataSet)

                    myConnection.Close()

                    ExecuteSQL = myDataSet

                Catch ex As Exception
                    ' A failed fill closes the connection and returns Nothing without reaching the
                    ' redirect.
                    myConnection.Close()
                    ExecuteSQL = Nothing
                End Try

            End If

        Catch ex As Exception
            ' Sends the activation code, the serial and the submitted database, user and SMTP
            ' values back to install.aspx as URL-encoded query parameters p1 to p10, with
            ' doaction=dberror.
            context.Response.Redirect("install.aspx?doaction=dberror&act_code=" & context.Server.UrlEncode(context.Request("act_code")) & "&act_serial=" & context.Server.UrlEncode(context.Request("act_serial")) & "&p1=" & context.Server.UrlEncode(context.Request("db_address")) & "&p2=" & context.Server.UrlEncode(context.Request("db_name")) & "&p3=" & context.Server.UrlEncode(context.Request("db_username")) & "&p4=" & context.Server.UrlEncode(context.Request("db_password")) & "&p5=" & context.Server.UrlEncode(context.Request("usr_username")) & "&p6=" & context.Server.UrlEncode(context.Request("usr_password")) & "&p7=" & context.Server.UrlEncode(context.Request("usr_emailaddress")) & "&p8=" & context.Server.UrlEncode(context.Request("usr_firstname")) & "&p9=" & context.Server.UrlEncode(context.Request("usr_lastname")) & "&p10=" & context.Server.UrlEncode(context.Request("smtp_server")))
            ExecuteSQL = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Calling OpenConnection with no arguments selects the configured connection string, and
    ''' Nothing is returned if that connection cannot be created or opened.
    ''' </summary>
    Public Function TestSQL(ByVal mode As Integer, ByVal SQLStatement As String) As DataSet

        Dim myDataSet As DataSet

        Try
            Me.OpenConnection()

            myCommand2 = New SqlCommand(SQLStatement, myConnection2)

            myCommand2.CommandType = CommandType.Text

            myCommand2.Connection.Open()

            ' This is reached only once the configured connection has opened, and the request then
            ' moves to default.aspx.
            context.Response.Redirect("default.aspx")

        Catch ex As Exception
            TestSQL = Nothing
            Exit Function
        End Try

        ' Same mode rule as ExecuteSQL, but failures here return Nothing and nothing is rethrown.
        If mode = 0 Then

            Try

                myTransaction2 = myConnection2.BeginTransaction()

                myCommand2.Transaction = myTransaction2

                myCommand2.ExecuteNonQuery()

                myTransaction2.Commit()
                myConnection2.Close()

                TestSQL = Nothing

            Catch ex As Exception
                TestSQL = Nothing
            End Try

        Else

            Try
                myDataSet = New DataSet

                myDataAdapter2 = New SqlDataAdapter(myCommand2)

                myDataAdapter2.Fill(myDataSet)

                myConnection2.Close()

                TestSQL = myDataSet

            Catch ex As Exception
                TestSQL = Nothing
            End Try

        End If

    End Function

End Class
