' The SQL Server stand-in (stubs/sqlserver) through the program's own database classes:
' 006 clsDBOpen (linked), 002 BusinessLayer (linked) and 001 clsDBOpen (SqlServer.Tests.ElnoVik).
Public Class StubFixture
    Implements IDisposable
    ''' <summary>
    ''' xUnit makes this once for all tests of SqlServerTests and shares it; the SqlServerStub
    ''' constructor starts the server and waits for READY, so a server that never starts fails here,
    ''' before any table exists.
    ''' </summary>
    Public ReadOnly Server As New SqlServerStub()

    Public Sub New()
        ' This has to come before the first clsDBOpen call below, because every table and row here
        ' is made through clsDBOpen.
        Server.UseAsAppSetting()
        Dim db As New clsDBOpen()
        ' UserID is bigint, so mode 1 returns it as a Long; BirthDate and LastActive are datetime,
        ' so the date tests compare them as dates and not as text.
        db.ExecuteSQL(0, "CREATE TABLE [dbo].[Members] ([UserID] [bigint] NOT NULL, [Username] [varchar] (50) COLLATE SQL_Latin1_General_CP1_CI_AS NULL, " &
                      "[BirthDate] [datetime] NULL, [LastActive] [datetime] NULL, [UserPoints] [int] NULL, [Deleted] [bit] NULL, [AccessKeys] [text] NULL, " &
                      "CONSTRAINT [PK_Members] PRIMARY KEY CLUSTERED ([UserID]) WITH (PAD_INDEX = OFF) ON [PRIMARY]) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]")
        ' InvoiceID is an identity column, so the two inserts below get IDs 1 and 2 in that order;
        ' the tests rely on those numbers.
        db.ExecuteSQL(0, "CREATE TABLE [dbo].[Invoices] ([InvoiceID] [bigint] IDENTITY (1, 1) NOT NULL, [UserID] [bigint] NULL, [RecurringPrice] [varchar] (20) NULL, [EndDate] [datetime] NULL)")
        ' Admin has keys |1|3|, 10 points and LastActive 12/31/2024; alice has 0 points and was
        ' born in June 2015; Bob[x] is deleted, has no LastActive and has brackets in his name for
        ' the LIKE test; all dates are US month/day strings.
        For Each row In {"'1','Admin','5/20/1980 10:00:00 AM','12/31/2024 3:04:05 PM','10','0','|1|3|'",
                         "'2','alice','6/1/2015 12:00:00 AM','1/2/2025 9:00:00 AM','0','0','|2|'",
                         "'3','Bob[x]','5/2/2000 11:30:00 PM',NULL,'5','1','|3|'"}
            db.ExecuteSQL(0, "INSERT INTO Members (UserID,Username,BirthDate,LastActive,UserPoints,Deleted,AccessKeys) VALUES (" & row & ")")
        Next
        ' This insert leaves out INTO. Invoice 1 ends in 2099 and invoice 2 ended in 2000, both
        ' for user 1, with prices 12.50 + 7.25 = 19.75.
        db.ExecuteSQL(0, "INSERT Invoices (UserID,RecurringPrice,EndDate) VALUES ('1','12.50','1/1/2099')")
        db.ExecuteSQL(0, "INSERT INTO Invoices (UserID,RecurringPrice,EndDate) VALUES ('1','7.25','1/1/2000')")
    End Sub

    ''' <summary>
    ''' Stops the server and removes its data folder once the class's tests are done.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
    End Sub
End Class

Public Class SqlServerTests
    Implements IClassFixture(Of StubFixture)
    Private ReadOnly fx As StubFixture

    ''' <summary>
    ''' The AppSettings key is set again for each test, because SetAppSetting is shared and another
    ''' class in the same process may have pointed it elsewhere.
    ''' </summary>
    Public Sub New(f As StubFixture)
        fx = f
        f.Server.UseAsAppSetting()
    End Sub

    ''' <summary>
    ''' Runs sql in mode 1 and returns the rows of the first table; a Nothing result, as a failing
    ''' query gives in the NoSuchTable test, fails with the server's stderr attached.
    ''' </summary>
    Private Function Rows(sql As String) As DataRowCollection
        Dim ds = New clsDBOpen().ExecuteSQL(1, sql)
        Assert.True(ds IsNot Nothing, "query failed: " & sql & fx.Server.ErrorOutput)
        Return ds.Tables(0).Rows
    End Function

    ''' <summary>
    ''' Joins the first column of every row with commas, e.g. UserIDs 3 and 2 give "3,2"; DBNull
    ''' becomes an empty string.
    ''' </summary>
    Private Function Column(sql As String) As String
        Return String.Join(",", Rows(sql).Cast(Of DataRow).Select(Function(r) Convert.ToString(r(0))))
    End Function

    <Fact>
    Public Sub Mode0CommitsInsertUpdateDeleteAndMode1ReturnsTypedRows()
        Dim db As New clsDBOpen()
        ' A mode 0 insert returns Nothing. The update below matches 'TEMP' against 'Temp', so
        ' UserPoints reaches 2 only if the comparison ignores case.
        Assert.Null(db.ExecuteSQL(0, "INSERT INTO Members (UserID,Username,UserPoints) VALUES ('40','Temp','1')"))
        db.ExecuteSQL(0, "UPDATE Members SET UserPoints=UserPoints+1,LastActive=getDate() WHERE Username='TEMP'")
        Dim row = Rows("SELECT * FROM Members WHERE UserID='40'")(0)
        Assert.Equal(2, row("UserPoints"))
        Assert.IsType(Of Long)(row("UserID"))
        ' LastActive came from getDate(), so it must be within one minute of the local clock.
        Assert.True(Math.Abs((CDate(row("LastActive")) - Now).TotalMinutes) < 1)
        Assert.Equal(DBNull.Value, row("BirthDate"))
        db.ExecuteSQL(0, "DELETE FROM Members WHERE UserID='40'")
        Assert.Equal(0, Rows("SELECT UserID FROM Members WHERE UserID='40'").Count)
        ' Several result sets give several tables; Deleted comes back as a bit.
        Dim ds = db.ExecuteSQL(1, "SELECT Deleted FROM Members WHERE UserID='3'; SELECT Count(*) FROM Members")
        ' Bob's Deleted bit 1 reads as True, and the count is 3 because row 40 was deleted above.
        Assert.Equal({True, 3}, {ds.Tables(0).Rows(0)(0), ds.Tables(1).Rows(0)(0)})
    End Sub

    <Fact>
    Public Sub FailingMode0StatementLeavesNextWriterUnblocked()
        Dim db As New clsDBOpen()
        Dim started = Now
        ' UserID 1 already exists, so the primary key makes this mode 0 insert throw; the mode 1
        ' query on a missing table returns Nothing instead.
        Assert.ThrowsAny(Of Exception)(Sub() db.ExecuteSQL(0, "INSERT INTO Members (UserID,Username) VALUES ('1','Duplicate')"))
        Assert.Null(db.ExecuteSQL(1, "SELECT * FROM NoSuchTable"))
        ' A new clsDBOpen must still be able to write after the failure, and the whole sequence
        ' must finish within 4 seconds, so nothing may be left waiting for a lock timeout.
        Call New clsDBOpen().ExecuteSQL(0, "INSERT INTO Members (UserID,Username) VALUES ('41','Next')")
        Assert.Equal("Next", Column("SELECT Username FROM Members WHERE UserID='41'"))
        Assert.True((Now - started).TotalSeconds < 4)
        Call New clsDBOpen().ExecuteSQL(0, "DELETE FROM Members WHERE UserID='41'")
        ' The error reaches SqlClient as SQL Server's.
        Using c As New SqlClient.SqlConnection(fx.Server.ConnectionString())
            c.Open()
            ' Going straight through SqlClient, the missing table must raise SqlException number
            ' 208 with SQL Server's own message text.
            Dim ex = Assert.Throws(Of SqlClient.SqlException)(Sub() Call New SqlClient.SqlCommand("SELECT * FROM NoSuchTable", c).ExecuteReader())
            Assert.Equal({"208", "Invalid object name 'NoSuchTable'."}, {CStr(ex.Number), ex.Errors(0).Message})
        End Using
    End Sub

    <Fact>
    Public Sub TopSubqueriesJoinsAndGrouping()
        ' TOP is applied after ORDER BY, so the result is the two highest IDs, 3 then 2.
        Assert.Equal("3,2", Column("SELECT TOP 2 UserID FROM Members ORDER BY UserID DESC"))
        Assert.Equal("1", Column("SELECT M.UserID FROM Members AS M WHERE M.UserID IN (SELECT TOP 1 UserID FROM Invoices WHERE UserID=M.UserID) ORDER BY M.UserID"))
        ' Row (1) is invoice 2; its scalar subquery looks up user 1 and returns Admin.
        Assert.Equal("Admin", Rows("SELECT *,(SELECT TOP 1 Username FROM Members WHERE UserID=I.UserID) AS Username FROM Invoices AS I ORDER BY InvoiceID")(1)("Username"))
        ' 'admin' matches Admin regardless of case, and user 1 owns both invoices.
        Assert.Equal("1,2", Column("SELECT InvoiceID FROM Invoices AS I, Members AS M WHERE I.UserID=M.UserID AND M.Username='admin' ORDER BY InvoiceID"))
        ' Only user 1 has more than one invoice.
        Assert.Equal("1", Column("SELECT DISTINCT UserID FROM Invoices GROUP BY UserID HAVING Count(*) > 1"))
    End Sub

    <Fact>
    Public Sub DatesCompareAndSortAsDates()
        ' 1/2/2025 sorts above 12/31/2024, which a text sort would put first; Bob's NULL comes
        ' last in DESC order.
        Assert.Equal("2,1,3", Column("SELECT UserID FROM Members ORDER BY LastActive DESC"))
        ' Admin's 12/31/2024 3:04:05 PM is the only value in the range.
        Assert.Equal("1", Column("SELECT UserID FROM Members WHERE LastActive BETWEEN '12/1/2024' AND '12/31/2024 11:59:59 PM'"))
        Assert.Equal("1", Column("SELECT InvoiceID FROM Invoices WHERE EndDate > getDate()"))
        ' Admin (May 1980) and Bob (May 2000) were born in May before 2001; alice was born in
        ' June, and the quoted numbers are compared as numbers.
        Assert.Equal("1,3", Column("SELECT UserID FROM Members WHERE Month(BirthDate)='5' AND Year(BirthDate) < '2001' ORDER BY UserID"))
        ' alice, born in 2015, is the one left out.
        Assert.Equal("1,3", Column("SELECT UserID FROM Members WHERE DateDiff(year, BirthDate, getDate()) >= '18' ORDER BY UserID"))
        ' The value must come back as a DateTime equal to 3:04:05 PM, not as a string.
        Assert.Equal(New DateTime(2024, 12, 31, 15, 4, 5), Rows("SELECT LastActive FROM Members WHERE Day(LastActive)='31'")(0)(0))
    End Sub

    <Fact>
    Public Sub StringFormsFollowSqlServer()
        ' Left = 'A' takes Admin and alice; <> 'ADMIN' also ignores case, so it drops Admin and
        ' leaves 2.
        Assert.Equal("2", Column("SELECT UserID FROM Members WHERE Left(Username,1) = 'A' AND Username <> 'ADMIN'"))
        ' Admin and Bob both have |3| in their keys and more than 0 points.
        Assert.Equal("1,3", Column("SELECT UserID FROM Members WHERE AccessKeys LIKE '%|3|%' AND UserPoints > '0' ORDER BY UserID"))
        ' Only Bob[x] may match: it is the only name with brackets, and [b-c] takes its leading B
        ' when case is ignored.
        Assert.Equal("3", Column("SELECT UserID FROM Members WHERE Username LIKE '%[%' OR Username LIKE '%]%' OR Username LIKE '[b-c]%'"))
        ' Each UserID is cast to varchar and wrapped in pipes, so '|1|3|' contains |1| and |3| but
        ' not |2|.
        Assert.Equal("1,3", Column("SELECT UserID FROM Members AS M WHERE '|1|3|' LIKE '%|'+Cast(M.UserID AS varchar)+'|%' ORDER BY UserID"))
        Assert.Equal("19.75", Column("SELECT SUM(cast(RecurringPrice as money)) FROM Invoices"))
        ' Double is not a SQL Server type, so the query fails and clsDBOpen returns Nothing.
        Assert.Null(New clsDBOpen().ExecuteSQL(1, "SELECT Cast(RecurringPrice As Double) FROM Invoices"))
        Assert.Equal("3", Column("SELECT UserID FROM Members WHERE LastActive IS NULL"))
    End Sub

    <Fact>
    Public Sub UpgradeToolBusinessLayer()
        Dim bl As New BusinessLayer()
        ' BusinessLayer takes the connection string on each call; here it names a second database,
        ' upgrade, on the same server.
        Dim conn = fx.Server.ConnectionString("upgrade")
        ' BusinessLayer's mode 0 returns the string "success" rather than Nothing.
        Assert.Equal("success", bl.ExecuteSQL(0, "CREATE TABLE Categories (CatID bigint, CategoryName varchar(50), AccessKeys text, WriteKeys text, ManageKeys text)", conn))
        bl.ExecuteSQL(0, "INSERT INTO Categories (CatID,CategoryName,AccessKeys,WriteKeys,ManageKeys) VALUES ('7','News','1','|1|','|1|')", conn)
        ' Row 7's AccessKeys value '1' has no pipe, so NOT LIKE selects it; mode 1 returns an
        ' Object that is cast to a DataSet, and bigint CatID comes back as Long.
        Dim ds = CType(bl.ExecuteSQL(1, "SELECT CatID,AccessKeys,WriteKeys,ManageKeys FROM Categories WHERE AccessKeys NOT LIKE '%|%' OR WriteKeys NOT LIKE '%|%' OR ManageKeys NOT LIKE '%|%' ORDER BY CategoryName", conn), DataSet)
        Assert.Equal(7L, ds.Tables(0).Rows(0)("CatID"))
        Assert.Equal("success", bl.ExecuteSQL(0, "UPDATE Categories SET AccessKeys='|1|' WHERE CatID='7'", conn))
        ' After the update every key column has a pipe, so the filter finds no row.
        Assert.Equal(0, CType(bl.ExecuteSQL(1, "SELECT CatID FROM Categories WHERE AccessKeys NOT LIKE '%|%'", conn), DataSet).Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub InstallerRunsBracketedScriptOnPostedDatabase()
        HttpContext.Current = New HttpContext(New HttpRequest("install.aspx", "http://localhost/install.aspx",
            "db_address=" & HttpUtility.UrlEncode(fx.Server.Address) & "&db_name=newsite&db_username=sa&db_password=pw"), New HttpResponse(New StringWriter()))
        Try
            Dim db As New ElnoVik.clsDBOpen()
            ' newsite has no Members table yet, so the query fails and returns Nothing.
            Assert.Null(db.ExecuteSQL(1, "SELECT UserID FROM Members"))
            Dim script = "CREATE TABLE [dbo].[Members] ( [UserID] [bigint] IDENTITY (1, 1) NOT NULL , [Username] [nvarchar] (50) NULL , [Signature] [ntext] NULL , [DateJoined] [datetime] NULL ) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]" &
                         "[[GO]]CREATE INDEX [IX_Members] ON [dbo].[Members]([Username]) ON [PRIMARY][[GO]] "
            ' Split gives three chunks: the CREATE TABLE, the CREATE INDEX and a single space.
            ' Only an exactly empty chunk is skipped, so the space is sent as a statement too.
            For Each chunk In Split(script, "[[GO]]")
                If chunk <> "" Then db.ExecuteSQL(0, chunk)
            Next
            Assert.Equal(0, db.ExecuteSQL(1, "SELECT UserID FROM Members").Tables(0).Rows.Count)
            ' Signature is a 5000-character ntext value, and the date is written in en-US form as
            ' 3/4/2026 5:05:06 PM, whatever the test culture is.
            db.ExecuteSQL(0, "INSERT INTO Members (Username,Signature,DateJoined) VALUES ('admin','" & New String("x"c, 5000) & "','" & New DateTime(2026, 3, 4, 17, 5, 6).ToString("M/d/yyyy h:mm:ss tt", System.Globalization.CultureInfo.GetCultureInfo("en-US")) & "')")
            Dim row = db.ExecuteSQL(1, "SELECT * FROM Members").Tables(0).Rows(0)
            ' The identity starts at 1, the text comes back whole, and the date reads back as
            ' 17:05:06 on 4 March, so month/day order and PM were kept.
            Assert.Equal({"1", "5000", "2026-03-04 17:05:06"}, {CStr(row("UserID")), CStr(Len(row("Signature"))), CDate(row("DateJoined")).ToString("yyyy-MM-dd HH:mm:ss")})
        Finally
            ' Clears the fake context so that later tests in the process do not see it.
            HttpContext.Current = Nothing
        End Try
    End Sub
End Class
