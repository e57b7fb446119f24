Imports Xunit
Public Class SmokeTests
    <Fact>
    Public Sub Starts()
        Using stub As New SqlServerStub()
            stub.UseAsAppSetting()
            Dim db As New clsDBOpen()
            db.ExecuteSQL(0, "CREATE TABLE T (a int)")
            Dim ds = db.ExecuteSQL(1, "SELECT COUNT(*) AS N FROM T")
            Assert.Equal(0, CInt(ds.Tables(0).Rows(0)("N")))
        End Using
    End Sub
End Class
