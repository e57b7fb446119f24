' Runs an install SQL script from the attachments\sql folder under the application base directory.
' It reads the whole file, rewrites the bracketed column types, splits the text on the [[GO]]
' marker and passes each non-empty batch, in file order, to control.ExecuteSQL. A missing file
' does nothing.
Imports System
Imports System.Web
Imports System.Web.UI

Namespace JalveTec
Partial Public Class _Default

#Region "Create Webless Install"

    Public Sub Run_SQL_Script(ByVal sFile As String)

        Dim SQLfso As New FSOScript.FileSystemObject, oSQLDataSource As FSOScript.TextStream
        Dim sSQLscript As String = ""
        Dim Statements() As String = Nothing 'Declare the array
        Dim i As Int32, n As Int32
        Dim strNText As String = ""
        Dim strNVarChar As String = ""

        If SQLfso.FileExists(System.AppDomain.CurrentDomain.BaseDirectory & "attachments" & "\" & "sql" & "\" & sFile) Then
 
            ' Only "N" selects the Unicode types; any other or absent value keeps [text] and
            ' [varchar].
            If context.Request("db_unicode") = "N" Then
                strNText = "[ntext]"
                strNVarChar = "[nvarchar]"
            Else
                strNText = "[text]"
                strNVarChar = "[varchar]"
            End If

            oSQLDataSource = SQLfso.OpenTextFile(System.AppDomain.CurrentDomain.BaseDirectory & "attachments" & "\" & "sql" & "\" & sFile, FSOScript.IOMode.ForReading, False, TriState.[False])
            ' Only bracketed names match, so "[varchar](50)" becomes "[nvarchar](50)" while a bare
            ' varchar stays unchanged.
            sSQLscript = Replace(Replace(oSQLDataSource.ReadAll, "[text]", strNText), "[varchar]", strNVarChar)
            oSQLDataSource.Close()
            oSQLDataSource = Nothing

            ' "A[[GO]]B[[GO]]" yields "A", "B" and a trailing empty string, which the check below
            ' skips.
            Statements = Split(sSQLscript, "[[GO]]") 'Split the batch into individual statements
            'Loop through the statement array
            For n = 0 To UBound(Statements)
                ' A failing batch ends the install: ExecuteSQL sends the browser to the installer's
                ' database error page, and no later batch runs.
                Try
                    If Statements(n) <> "" And Statements(n) <> "[[GO]]" Then
                        control.ExecuteSQL(0, Statements(n))
                    End If
                Catch ex As Exception
                    Throw
                End Try
            Next n

        End If

    End Sub

#End Region

End Class
End Namespace
