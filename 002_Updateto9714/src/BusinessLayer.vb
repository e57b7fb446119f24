' Runs one SQL text statement per call against a SQL Server connection string and returns either a
' status string or a filled DataSet. ExecuteSQL calls connection to build a fresh SqlConnection
' into the shared field, then opens it, runs the statement and closes it before returning. The
' instance fields are overwritten on every call.
Option Strict Off
Imports System.Data.SqlClient

Public Class BusinessLayer
    Private myConnection As SqlConnection
    Private myCommand As SqlCommand
    Private myDataReader As SqlDataReader
    Private myDataAdapter As SqlDataAdapter
    Private myTransaction As SqlTransaction
    '''<summary>
    ''' covering the connection
    '''</summary>
    '''<returns></returns>
    '''
    Public Function connection(ByVal sConn As String) As Boolean

        Try
            myConnection = New SqlConnection(sConn)
            connection = True

        Catch ex As Exception
            MsgBox(ex.Message)
            connection = False
        End Try

    End Function

    '''<summary>
    ''' for Insert / Update / Delete, return true / false
    ''' for select return dataset 
    '''</summary>
    '''<returns></returns>
    '''

    Public Function ExecuteSQL(ByVal mode As Integer, ByVal SQLStatement As String, ByVal sConn As String) As Object
        If Not connection(sConn) Then
            Return "error"
        End If
        myCommand = New SqlCommand(SQLStatement, myConnection)
        myCommand.CommandType = CommandType.Text
        ' Open sits outside both Try blocks, so a failure to reach the server propagates to the
        ' caller instead of returning an error string.
        myCommand.Connection.Open()
        Dim ds As DataSet

        ' Mode 0 runs a non-query inside a transaction and returns "success"; any other value,
        ' such as 1, fills and returns a DataSet. Failures return a string starting with "error",
        ' so callers must test the returned type.
        If mode = 0 Then
            Try
                myTransaction = myConnection.BeginTransaction()
                myCommand.Transaction = myTransaction
                myCommand.ExecuteNonQuery()
                myTransaction.Commit()
                myConnection.Close()
                Return "success"

            Catch ex As Exception

                ' Close rolls back any pending transaction.
                myConnection.Close()
                MsgBox(ex.Message)
                Return "error" & ex.Message

            End Try
        Else

            Try

                ds = New DataSet
                myDataAdapter = New SqlDataAdapter(myCommand)
                myDataAdapter.Fill(ds)
                myConnection.Close()
                Return ds

            Catch ex As Exception

                myConnection.Close()
                MsgBox(ex.Message)
                Return "error" & ex.Message
            End Try
        End If

    End Function
End Class
