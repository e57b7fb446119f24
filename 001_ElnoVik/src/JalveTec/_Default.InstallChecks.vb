Imports System.Data.SqlClient
Imports System.security.cryptography
Imports System.Web.Mail

Namespace JalveTec
Partial Public Class _Default

	''' <summary>
	''' Any exception ends in "Status: 201", whether it comes from building the connection string,
	''' opening the connection, the CREATE or the DROP. Only a run where all of them succeed returns
	''' "Status: 200".
	''' </summary>
	Function Check_Database_Connection() As Object
		Try
			Dim strConn As String = "DATABASE=" & cComponent.fixword(context.Request("Database")) & ";SERVER=" & cComponent.fixword(context.Request("Server")) & ";user id=" & cComponent.fixword(context.Request("User")) & ";PASSWORD=" & cComponent.fixword(context.Request("Pass")) & ";"
			Using cnTest As New SqlConnection(strConn)
			cnTest.Open()
			'Database Connection Made...Now Be Sure We Have Create Table rights by Creating a bogus table....Then...Drop it
			Dim cdTest As New SqlCommand
			With cdTest
				.CommandType = CommandType.Text
				.Connection = cnTest
				' The CREATE fails if a table named TestTable already exists, so that case also
				' reports 201 even when the credentials are good.
				.CommandText = "CREATE TABLE TestTable (Field1 varchar(20), Field2 Int)"
			End With
			cdTest.ExecuteNonQuery()
			cdTest = New SqlCommand
			With cdTest
				.CommandType = CommandType.Text
				.Connection = cnTest
				.CommandText = "DROP TABLE TestTable"
			End With
			cdTest.ExecuteNonQuery()
			' Returning from inside the Using block still disposes cnTest, which closes the
			' connection before the caller reads the status.
			Return "Status: 200"
			End Using
		Catch ex As Exception
			'Database Connection Failed..Bad Setup/Credentials Error out with 201
			Return "Status: 201"
		End Try
	End Function

	Function Check_SerialNumber() As String
		Dim Results As Long
		Dim astrSN() As String
		'Function For AJAX SN Validation
		Dim crc As New clsRC4
		Dim tempResult As Long = 0
		Dim strResult As String

		astrSN = Nothing
		Results = 0
		strResult = ""
		Dim strCC As String = ""
		Dim strName As String = ""

		Try
			If Not context.Request("SerialNumber") = "" Then
				' The request value is Base64-decoded, passed through clsRC4 with a fixed key, and
				' split on "||%||". The first part must carry the email and the second the name. A
				' result with fewer than two parts makes astrSN(1) throw, and the Catch turns that
				' into 201.
				astrSN = Split(crc.RC4(clsEncoding.Base64Decode(context.Request("SerialNumber")), "YOUR_SERIAL_KEY"), "||%||")
				strCC = SerialConvert(astrSN(0))
				strName = SerialConvert(astrSN(1))

				' Both comparisons ignore case, and both must match for a 200.
				If LCase(strCC) = LCase(context.Request("EmailAddress")) And LCase(strName) = LCase(context.Request("FullName")) Then
					Return "Status: 200"
				Else
					Return "Status: 201"
				End If
			Else
				Return "Status: 201"
			End If
		Catch ex As Exception
			Return "Status: 201"
		End Try
	End Function

	''' <summary>
	''' With toSerial, each character goes through GetNumbers and the pieces are joined with "-".
	''' For example, "ab" gives GetNumbers("a") &amp; "-" &amp; GetNumbers("b"). Otherwise the input
	''' is split on "-" and the GetNumbers results are joined with nothing between them.
	''' </summary>
	Function SerialConvert(ByVal strNumber As String, Optional ByVal toSerial As Boolean = False) As String
		Dim x As Long = 0
		Dim strReturn As String = ""
		Dim strNumbers() As String = Nothing

		If toSerial Then
			For x = 0 To Len(strNumber) - 1
				strReturn = strReturn + (IIf(x > 0, "-", "") & GetNumbers(strNumber.Substring(x, 1), toSerial))
			Next
		Else
			strNumbers = Split(strNumber, "-")
			For x = 0 To UBound(strNumbers)
				strReturn = strReturn & GetNumbers(strNumbers(x), False)
			Next
		End If

		Return strReturn
	End Function

End Class
End Namespace
