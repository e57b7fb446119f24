' Builds the admin statistics dashboard: small per-module tables of counts, laid out in a grid of
' up to thirty slots that an administrator chooses. Slot choices are stored as FIELD1 to FIELD30
' tags in a Scripts row of type ADMMAIN, and ADM_Default_XML stands in when no such row exists.
' ADM_Module_Stats reads the tokens and passes each one to ADM_Get_Main_Totals, which dispatches
' to an ADM_Totals_* builder; the builders call counting helpers that query through control and
' read from the shared RS field. ADM_Customize_Totals edits and saves the slots, and its Change
' buttons open ADM_Customize_Dropdown as a popup that writes a chosen token back.
Imports System.Web.HttpContext
Imports JalveTec.FSOScript
''' <summary>
''' Every public function returns either HTML as a string or a numeric figure. Nothing here writes
''' to the response itself, so the calling page decides where the markup goes. The only state shared
''' between calls is the RS field.
''' </summary>
Public Class clsModuleStats
    ''' <summary>
    ''' Database helper. Every query in the class goes through its ExecuteSQL with a first argument
    ''' of 1, and the result is always read from the first table of the returned DataSet.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Shared helper that provides HTML building (tables, rows, columns, forms, buttons, links),
    ''' translated labels through LangText, request values, setup flags, XML tag parsing and script
    ''' storage.
    ''' </summary>
    Dim component As New clsFunctions
    ''' <summary>
    ''' Holds the result of whichever query ran last. Each counting method assigns it and reads its
    ''' value before returning. That order matters because the ADM_Totals_* builders call several
    ''' counters in a row, and each call replaces RS. Code that read RS after calling another method
    ''' of this class would see that method's result instead of its own.
    ''' </summary>
    Dim RS As New DataSet
    ''' <summary>
    ''' Passed as the first argument of every startTable2 call in the class, so all tables drawn
    ''' here, inner and outer, share this same value.
    ''' </summary>
    Const GetModuleID As Long = 0

    ' ------------------
    ' adm_get_module_totals(strTableName,strDistinct)
    ' ------------------
    Function ADM_Get_Module_Totals(ByVal strTableName As String, Optional ByVal strDistinct As String = "") As Long
        ' Counts the rows of strTableName, or, when strDistinct is given, the number of distinct
        ' values in that column. The table name goes straight after FROM, so this case turns it
        ' into a filtered source, such as SELECT Count(*) AS Counter FROM Members WHERE
        ' Deleted='0'. Soft-deleted members are therefore left out of both the plain count and the
        ' distinct count, for example the DISTINCT UserID form.
        If strTableName = "Members" Then
            strTableName = "Members WHERE Deleted='0'"
        End If
        ' Distinct path: the database returns one row per distinct value, and those rows are
        ' counted here rather than read. Example: Articles rows with UserID 5, 5 and 9 return two
        ' rows, so Unique Users shows 2. Under standard SQL, NULLs in the column group into a
        ' single distinct row.
        If strDistinct <> "" Then
            RS = control.ExecuteSQL(1, "SELECT DISTINCT " & strDistinct & " FROM " & strTableName)
            ' An empty result, meaning the table had no rows, returns 0 before any row is touched.
            If RS.Tables(0).Rows.Count = 0 Then
                Return 0
            Else
                ' The figure is the number of returned rows itself, not a column value. It passes
                ' through openNull and Val before being converted to the Long return type.
                Return Val(component.openNull(RS.Tables(0).Rows.Count))
            End If
        Else
            ' Count path: an aggregate without GROUP BY gives one row even for an empty table,
            ' with Counter holding 0. The zero-row check below is therefore only a guard.
            RS = control.ExecuteSQL(1, "SELECT Count(*) AS Counter FROM " & strTableName)
            If RS.Tables(0).Rows.Count = 0 Then
                Return 0
            Else
                ' Counter is read from that single row, turned into a number by Val, and converted
                ' to Long on return.
                Return Val(component.openNull(RS.Tables(0).Rows(0)("Counter")))
            End If
        End If
    End Function

    ' ------------------
    ' adm_personal_space_used()
    ' ------------------
    Function ADM_Personal_Space_Used() As Long
        ' Adds the Size of each immediate subfolder and each file directly inside the folder named
        ' by the MembersDir setting, then expresses the total in megabytes. If that folder does
        ' not exist, the result stays 0.
        Dim fso As FSOScript.FileSystemObject
        Dim subFolder As Folder
        Dim memberFile As File
        fso = New FSOScript.FileSystemObject
        Dim i As Long = 0
        ' The MembersDir setting is looked up twice, once for the existence test and once to open
        ' the folder. Both lookups read the same setting.
        If FSOScript.FileSystemObject.FolderExists(component.GetDirValue("MembersDir")) Then
            Dim folder As Folder = FSOScript.FileSystemObject.GetFolder(component.GetDirValue("MembersDir"))
            ' Only the top level is walked here. Content below a subfolder counts only as far as
            ' that subfolder's Size includes it.
            For Each subFolder In folder.SubFolders
                i = i + subFolder.Size
            Next
            ' Files lying directly in the members folder are added on top of the subfolder totals.
            For Each memberFile In folder.Files
                i = i + memberFile.Size
            Next
            ' The two divisions convert bytes to megabytes, and the Double result goes back into
            ' the Long, so it is rounded to a whole number. Example: 1,572,864 bytes / 1024 / 1024
            ' = 1.5, which becomes 2. A total under 512 KB shows as 0.
            i = i / 1024 / 1024
        End If
        Return i
    End Function

    ' ------------------
    ' adm_advertising_expired()
    ' ------------------
    Function ADM_Advertising_Expired() As Long
        ' Counts ads that have reached either limit, clicks or exposures. Example: MaxClicks 100,
        ' TotalClicks 100, MaxExposures 5000, TotalExposures 20 is counted because 100 <= 100. An
        ' ad with MaxExposures 0 is counted as soon as TotalExposures is 0. A row where both
        ' comparisons involve NULL is not counted.
        RS = control.ExecuteSQL(1, "SELECT Count(AdID) AS Counter FROM Advertisements WHERE MaxClicks <= TotalClicks OR MaxExposures <= TotalExposures")
        ' A Count query without GROUP BY always returns one row, so Counter is read directly with
        ' no emptiness check.
        Return component.openNull(RS.Tables(0).Rows(0)("Counter"))
    End Function

    ' ------------------
    ' adm_forums_replies()
    ' ------------------
    Function ADM_Forums_Replies() As Long
        ' Only messages with ReplyID > 0 are counted here. ADM_Totals_Forums shows the other
        ' messages, the topics, in the row above.
        RS = control.ExecuteSQL(1, "SELECT Count(TopicID) AS Counter FROM ForumsMessages WHERE ReplyID > 0")
        ' Count(TopicID) skips rows whose TopicID is NULL. ADM_Totals_Forums calls this twice per
        ' render, once for the subtraction and once for its own row, and each call reruns the
        ' query.
        Return component.openNull(RS.Tables(0).Rows(0)("Counter"))
    End Function

    ' ------------------
    ' adm_members_acitve()
    ' ------------------
    Function ADM_Members_Active() As Long
        ' Counts members that are active and not soft-deleted. Active and Deleted are compared as
        ' the strings '1' and '0', and Count(UserID) ignores rows whose UserID is NULL.
        RS = control.ExecuteSQL(1, "SELECT Count(UserID) AS Counter FROM Members WHERE Active='1' AND Deleted='0'")
        Return component.openNull(RS.Tables(0).Rows(0)("Counter"))
    End Function

    ' ------------------
    ' adm_members_not_active()
    ' ------------------
    Function ADM_Members_Not_Active() As Long
        ' Counterpart for Active='0'. Members with any other Active value fall into neither count,
        ' so active plus not active can be smaller than the total that
        ' ADM_Get_Module_Totals("Members") reports.
        RS = control.ExecuteSQL(1, "SELECT Count(UserID) AS Counter FROM Members WHERE Active='0' AND Deleted='0'")
        Return component.openNull(RS.Tables(0).Rows(0)("Counter"))
    End Function

    ' ------------------
    ' adm_shopping_sale_products()
    ' ------------------
    Function ADM_Shopping_Sale_Products() As Long
        ' SalePrice is compared as text against '0' and '0.00', so only those two spellings count
        ' as not on sale. A NULL SalePrice fails both tests and is not counted either. Example:
        ' prices '0', '0.00' and '12.50' give a count of 1.
        RS = control.ExecuteSQL(1, "SELECT Count(ProductID) AS Counter FROM ShopProducts WHERE SalePrice <> '0' AND SalePrice <> '0.00'")
        Return component.openNull(RS.Tables(0).Rows(0)("Counter"))
    End Function

    ' ------------------
    ' adm_referral_visits()
    ' ------------------
    Function ADM_Referral_Visits() As Long
        ' Sums Visitors over every ReferralStats row with a positive value. Example: rows holding
        ' 3, 0 and 7 return only 3 and 7, giving 10. No matching rows gives 0. The ORDER BY does
        ' not change the sum.
        Dim i As Integer
        Dim lngVisits As Long = 0
        RS = control.ExecuteSQL(1, "SELECT Visitors FROM ReferralStats WHERE Visitors > 0 ORDER BY ID")
        For i = 0 To RS.Tables(0).Rows.Count - 1
            ' Each value passes through openNull before being added to the Long running total.
            lngVisits = lngVisits + component.openNull(RS.Tables(0).Rows(i)("Visitors"))
        Next
        Return lngVisits
    End Function

    ' ------------------
    ' adm_polls_running()
    ' ------------------
    Function ADM_Polls_Running() As Long
        ' Counts polls whose EndDate is later than the current time, formatted by
        ' Format_Date(Now(), 6) and quoted as a literal. The comparison is meaningful only when
        ' that format matches how EndDate is stored and compared by the database.
        RS = control.ExecuteSQL(1, "SELECT Count(PollID) AS Counter FROM PNQQuestions WHERE EndDate > '" & component.Format_Date(Now(), 6) & "'")
        Return component.openNull(RS.Tables(0).Rows(0)("Counter"))
    End Function

    ' ------------------
    ' adm_polls_expired()
    ' ------------------
    Function ADM_Polls_Expired() As Long
        ' Uses strict less-than, just as the running count uses strict greater-than. A poll whose
        ' EndDate equals the formatted current value therefore counts as neither running nor
        ' expired, so the two figures together can be smaller than Total Polls.
        RS = control.ExecuteSQL(1, "SELECT Count(PollID) AS Counter FROM PNQQuestions WHERE EndDate < '" & component.Format_Date(Now(), 6) & "'")
        Return component.openNull(RS.Tables(0).Rows(0)("Counter"))
    End Function

    ' #################################
    ' # ADM_Totals_Alumni()
    ' #################################
    Function ADM_Totals_Alumni() As String
        ' All ADM_Totals_* builders share this shape: a 150-wide centered table, a title bar, then
        ' one row per figure with a translated label in column 1 and the number in column 2. The
        ' Long from a counter becomes text implicitly when passed to drawColumn. This builder
        ' shows one figure, the plain row count of the Alumni table.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        ' The second argument matches the column count: 2 here for label plus value, and 5 in the
        ' five-column customize table. The title text is passed as given, while row labels go
        ' through LangText.
        strReturn = strReturn & component.drawTitleBar("Alumni", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Entries"), False)
        ' A plain table name, so the count covers every Alumni row with no filter.
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("Alumni"))
        ' Rows and the table are closed in the reverse order of opening. Each startRow here is
        ' paired with one endRow before endTable.
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_FAQs()
    ' #################################
    Function ADM_Totals_FAQs() As String
        ' One row: the number of FAQ rows. The title "FAQ's" is passed without LangText, unlike
        ' the label.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("FAQ's", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total FAQ's"), False)
        ' Counts the FAQ table in full.
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("FAQ"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Guestbook()
    ' #################################
    Function ADM_Totals_Guestbook() As String
        ' One row: the total number of Guestbook rows.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("Guestbook", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Entries"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("Guestbook"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Articles()
    ' #################################
    Function ADM_Totals_Articles() As String
        ' Two rows from the Articles table. The second call passes "UserID", so it reports
        ' distinct authors rather than posts. Example: 10 articles written by 3 users show 10 and
        ' 3.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("Articles", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Posts"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("Articles"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Unique Users"), False)
        ' Distinct UserID values among Articles rows, counted on the returned rows as
        ' ADM_Get_Module_Totals does.
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("Articles", "UserID"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Auctions()
    ' #################################
    Function ADM_Totals_Auctions() As String
        ' Two rows from AuctionAds. The first figure counts every AuctionAds row, since no
        ' condition is added to the table name. The second counts distinct UserIDs.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("Auctions", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Running Posts"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("AuctionAds"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Unique Users"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("AuctionAds", "UserID"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Links()
    ' #################################
    Function ADM_Totals_Links() As String
        ' Two rows from LinksWebsites: all rows and distinct UserIDs.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("Links", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Posts"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("LinksWebsites"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Unique Users"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("LinksWebsites", "UserID"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Personal()
    ' #################################
    Function ADM_Totals_Personal() As String
        ' Two rows: the count of UPagesSites rows, and disk space in whole megabytes. The second
        ' figure comes from the file system rather than the database, so it reads 0 when the
        ' MembersDir folder is absent.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("Personal Pages", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Sites"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("UPagesSites"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Space Used (MB)"), False)
        ' Walks the members folder on every render of this table.
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Personal_Space_Used())
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Advertising()
    ' #################################
    Function ADM_Totals_Advertising() As String
        ' Three rows: all ads, ads at a click or exposure limit, and distinct advertisers. Expired
        ' Ads are a subset of the rows behind Total Ads, both coming from the Advertisements
        ' table.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("Advertising", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Ads"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("Advertisements"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Expired Ads"), False)
        ' The expiry test comes from ADM_Advertising_Expired: clicks at or past MaxClicks, or
        ' exposures at or past MaxExposures.
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Advertising_Expired())
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Unique Users"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("Advertisements", "UserID"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Blogger()
    ' #################################
    Function ADM_Totals_Blogger() As String
        ' Two rows from the Blog table: all rows and distinct UserIDs. The title reads "Blogs".
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("Blogs", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Blogs"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("Blog"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Unique Users"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("Blog", "UserID"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Albums()
    ' #################################
    Function ADM_Totals_Albums() As String
        ' Two rows from PhotoAlbums. The second row's distinct-UserID figure is labelled "Total
        ' Users" rather than "Unique Users", so a different LangText entry is looked up.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("Photo Albums", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Albums"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("PhotoAlbums"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Users"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("PhotoAlbums", "UserID"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Forums()
    ' #################################
    Function ADM_Totals_Forums() As String
        ' Three rows from ForumsMessages: topics, replies and distinct posters. Each render issues
        ' four queries: the full count, replies twice, and the distinct count.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("Forums", "2", "", True)
        strReturn = strReturn & component.startRow
        ' Worked example for the topic figure: 50 ForumsMessages rows of which 35 have ReplyID > 0
        ' give 15 topics and 35 replies. The subtraction's operands run left to right, and each
        ' reads its own result from RS before the next query replaces it.
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Topics"), False)
        ' This counts every ForumsMessages row that ADM_Forums_Replies does not count as a reply.
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("ForumsMessages") - ADM_Forums_Replies())
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Replies"), False)
        ' Runs the reply query again rather than reusing the value from the subtraction above.
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Forums_Replies())
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Unique Users"), False)
        ' Distinct UserID over all messages, topics and replies alike.
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("ForumsMessages", "UserID"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Businesses()
    ' #################################
    Function ADM_Totals_Businesses() As String
        ' Two rows from BusinessListings: all rows and distinct UserIDs.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("Business Directory", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Posts"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("BusinessListings"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Unique Users"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("BusinessListings", "UserID"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Classifieds()
    ' #################################
    Function ADM_Totals_Classifieds() As String
        ' Two rows from ClassifiedsAds. "Running Ads" is a plain row count with no condition
        ' added. The second row is distinct UserIDs.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("Classified Ads", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Running Ads"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("ClassifiedsAds"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Unique Users"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("ClassifiedsAds", "UserID"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Reviews()
    ' #################################
    Function ADM_Totals_Reviews() As String
        ' One row: the count of UserReviewAnswers rows, labelled Total Posts.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("User Reviews", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Posts"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("UserReviewAnswers"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Shopping()
    ' #################################
    Function ADM_Totals_Shopping() As String
        ' Two rows: all ShopProducts rows, and those whose SalePrice is neither '0' nor '0.00'.
        ' The second is a subset of the first.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("Shopping Mall", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Products"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("ShopProducts"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total On Sale"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Shopping_Sale_Products())
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Discounts()
    ' #################################
    Function ADM_Totals_Discounts() As String
        ' Two rows from DiscountSystem: all rows and distinct UserIDs.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("Discount System", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Discounts"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("DiscountSystem"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Unique Users"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("DiscountSystem", "UserID"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Events()
    ' #################################
    Function ADM_Totals_Events() As String
        ' Two rows from EventCalendar: all rows and distinct UserIDs.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("Event Calendar", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Events"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("EventCalendar"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Unique Users"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("EventCalendar", "UserID"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Profiles()
    ' #################################
    Function ADM_Totals_Profiles() As String
        ' One row: the count of Profiles rows.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("User Profiles", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Profiles"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("Profiles"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Referral()
    ' #################################
    Function ADM_Totals_Referral() As String
        ' Two rows: the count of ReferralAddresses rows, and the sum of positive Visitors values
        ' from ReferralStats.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("Refer a Friend", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Referrals"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("ReferralAddresses"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Visits"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Referral_Visits())
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Libraries()
    ' #################################
    Function ADM_Totals_Libraries() As String
        ' Two rows from LibrariesFiles: all files and distinct UserIDs.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("File Libraries", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Files"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("LibrariesFiles"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Unique Users"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("LibrariesFiles", "UserID"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Gallery()
    ' #################################
    Function ADM_Totals_Gallery() As String
        ' Two rows from GalleryPhotos: all photos and distinct UserIDs.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("Photo Gallery", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Photos"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("GalleryPhotos"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Unique Users"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("GalleryPhotos", "UserID"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Polls()
    ' #################################
    Function ADM_Totals_Polls() As String
        ' Three rows from PNQQuestions: all polls, running and expired. Each date query formats
        ' Now() separately when it runs, so the two comparisons can use slightly different current
        ' values.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("Polls", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Polls"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("PNQQuestions"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Running Polls"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Polls_Running())
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Expired Polls"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Polls_Expired())
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Jobs()
    ' #################################
    Function ADM_Totals_Jobs() As String
        ' Three rows, each a full count of a different table: JobListCompanies, JobListings and
        ' JobListResumes. No per-user figure is shown.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("Job Listings", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Companies"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("JobListCompanies"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Jobs"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("JobListings"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Resumes"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("JobListResumes"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Speakers()
    ' #################################
    Function ADM_Totals_Speakers() As String
        ' Three rows, each a full count of its own table: Speakers, SpeakSpeeches and SpeakTopics.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("Speaker's Bureau", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Speakers"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("Speakers"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Speeches"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("SpeakSpeeches"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Topics"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("SpeakTopics"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Vouchers()
    ' #################################
    Function ADM_Totals_Vouchers() As String
        ' Three rows: all Vouchers rows, distinct UserIDs in Vouchers, and the count of
        ' VouchersPurchased rows shown as Total Bought.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("Vouchers", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Vouchers"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("Vouchers"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Unique Users"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("Vouchers", "UserID"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Bought"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("VouchersPurchased"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Members()
    ' #################################
    Function ADM_Totals_Members() As String
        ' Three rows. All three figures leave out rows whose Deleted is not '0': the total through
        ' the Members case in ADM_Get_Module_Totals, and the other two through their own WHERE
        ' clauses.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("Members", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Users"), False)
        ' Passing the exact string "Members" is what triggers the Deleted filter. Any other
        ' spelling would count deleted members too.
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("Members"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Active"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Members_Active())
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Not Active"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Members_Not_Active())
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Totals_Elearning()
    ' #################################
    Function ADM_Totals_Elearning() As String
        ' Four rows, each a full count of its own table: ELearnCourses, ELearnExams,
        ' ELearnStudents and ELearnHomework.
        Dim strReturn As String = ""
        strReturn = strReturn & component.startTable2(GetModuleID, "Table", "150", "center", "", "", "idTable")
        strReturn = strReturn & component.drawTitleBar("E-Learning", "2", "", True)
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Classes"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("ELearnCourses"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Exams"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("ELearnExams"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Students"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("ELearnStudents"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.startRow
        strReturn = strReturn & component.drawColumn(1, 1, component.LangText("Total Assignments"), False)
        strReturn = strReturn & component.drawColumn(2, 1, ADM_Get_Module_Totals("ELearnHomework"))
        strReturn = strReturn & component.endRow
        strReturn = strReturn & component.endTable
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Get_Main_Totals()
    ' #################################
    Function ADM_Get_Main_Totals(ByVal strText As String) As String
        ' Maps a slot token to its builder and returns that builder's HTML. A value that matches
        ' no Case, including an empty slot, returns "", which ADM_Module_Stats takes to mean that
        ' the cell is left out. Nothing is cached, so each call rebuilds the table and reruns its
        ' queries.
        Dim strReturn As String = ""
        ' Only the case is normalized, so "[[Forums]]" selects the forums table, but surrounding
        ' spaces are not trimmed and " [[forums]]" matches nothing. The tokens must stay in step
        ' with those that ADM_Customize_Dropdown offers and ADM_Default_XML lists.
        Select Case LCase(strText)
            Case "[[blogs]]" : strReturn = ADM_Totals_Blogger()
            Case "[[advertising]]" : strReturn = ADM_Totals_Advertising()
            Case "[[albums]]" : strReturn = ADM_Totals_Albums()
            Case "[[alumni]]" : strReturn = ADM_Totals_Alumni()
            Case "[[articles]]" : strReturn = ADM_Totals_Articles()
            Case "[[auctions]]" : strReturn = ADM_Totals_Auctions()
            Case "[[businesses]]" : strReturn = ADM_Totals_Businesses()
            Case "[[classifieds]]" : strReturn = ADM_Totals_Classifieds()
            Case "[[discounts]]" : strReturn = ADM_Totals_Discounts()
            Case "[[elearning]]" : strReturn = ADM_Totals_Elearning()
            Case "[[events]]" : strReturn = ADM_Totals_Events()
            Case "[[faqs]]" : strReturn = ADM_Totals_FAQs()
            Case "[[forums]]" : strReturn = ADM_Totals_Forums()
            Case "[[gallery]]" : strReturn = ADM_Totals_Gallery()
            Case "[[guestbook]]" : strReturn = ADM_Totals_Guestbook()
            Case "[[personal]]" : strReturn = ADM_Totals_Personal()
            Case "[[jobs]]" : strReturn = ADM_Totals_Jobs()
            Case "[[libraries]]" : strReturn = ADM_Totals_Libraries()
            Case "[[links]]" : strReturn = ADM_Totals_Links()
            Case "[[members]]" : strReturn = ADM_Totals_Members()
            Case "[[polls]]" : strReturn = ADM_Totals_Polls()
            Case "[[profiles]]" : strReturn = ADM_Totals_Profiles()
            Case "[[referral]]" : strReturn = ADM_Totals_Referral()
            Case "[[reviews]]" : strReturn = ADM_Totals_Reviews()
            Case "[[shopping]]" : strReturn = ADM_Totals_Shopping()
            Case "[[speakers]]" : strReturn = ADM_Totals_Speakers()
            Case "[[vouchers]]" : strReturn = ADM_Totals_Vouchers()
        End Select
        Return strReturn
    End Function

    ' #################################
    ' # ADM_Customize_Totals()
    ' #################################
    Function ADM_Customize_Totals() As String
        ' Handles both saving and displaying the slot editor in one call. On a save request the
        ' posted slots are stored first, so the query below reads back what was just written, and
        ' the form shows the new values under the success message.
        Dim StrBlock As New StringBlock
        Dim strReturn As String = ""
        ' Indexes 0 to 30 exist. Slot numbers 1 to 30 are used directly as indexes, and index 0
        ' stays empty.
        Dim strArray(30) As String
        ' Save
        If component.Request("DoAction") = "SaveCustomTotals" Then
            Dim i As Integer
            For i = 1 To 30
                ' Builds the stored format by wrapping each slot in its own numbered tags.
                ' Example: slot 4 holding [[forums]] becomes <FIELD4>[[forums]]</FIELD4>. All
                ' thirty tags are written even when slots are empty, so a save always replaces the
                ' whole grid.
                strReturn = strReturn & "<FIELD" & i & ">" & component.Request("FIELD" & i) & "</FIELD" & i & ">"
            Next
            ' Stored under script type ADMMAIN, the same type that the query below and
            ' ADM_Module_Stats read back.
            component.Scripts_Save("ADMMAIN", strReturn, "Custom Totals")
            ' Queued before the script and the form, so the message appears above the editor.
            StrBlock.Send("<p class=""successMsg"">" & component.LangText("Settings successfully saved") & "</p>")
        End If
        ' Layout
        RS = control.ExecuteSQL(1, "SELECT * FROM Scripts WHERE ScriptType='ADMMAIN' AND UserID='0'")
        ' Only the site-wide row with UserID '0' is read. With no row, the defaults fill the
        ' slots. With more than one matching row, only the first row's ScriptText is used.
        If RS.Tables(0).Rows.Count = 0 Then
            Dim i As Integer
            For i = 1 To 30
                ' ADM_Default_XML is rebuilt on each of the thirty calls. It contains tags only
                ' for slots 1 to 8.
                strArray(i) = component.ParseXML("FIELD" & i, ADM_Default_XML)
            Next
        Else
            Dim i As Integer
            For i = 1 To 30
                ' Each slot is pulled out of the stored ScriptText by its FIELD tag name, the same
                ' names that the save loop writes.
                strArray(i) = component.ParseXML("FIELD" & i, component.openNull(RS.Tables(0).Rows(0)("ScriptText")))
            Next
        End If
        ' RS is disposed once the slots are copied out. Later queries assign a new DataSet to RS,
        ' so the disposal does not affect them.
        RS.Dispose()
        ' The DropDown function opens the picker popup and passes it the name of the slot's
        ' textbox, so the popup knows which field to fill.
        StrBlock.Send("<script type=""text/javascript"" language=""JavaScript"">")
        StrBlock.Send("function DropDown(arg)")
        StrBlock.Send("{")
        ' The popup loads the same admin page with DoAction=Dropdown. ADM_Customize_Dropdown reads
        ' the Field parameter from this URL to target the textbox in this window.
        StrBlock.Send("window.open('/cwadmin/admmodulestats.aspx?DoAction=Dropdown&TopMenu=False&Field='+arg+'','Custom','top=0,left=0,scrollbars=yes,menubar=no,height=400,width=180,resizable=no,toolbar=no,location=no,status=no');")
        StrBlock.Send("}")
        StrBlock.Send("</script>")
        ' The form posts back to the same page with DoAction=SaveCustomTotals in its URL, which is
        ' the condition tested at the top of this method.
        StrBlock.Send(component.startForm("/cwadmin/admmodulestats.aspx?DoAction=SaveCustomTotals", "frmCustom"))
        ' A 500-wide table with five columns per row, matching the title bar span of 5.
        StrBlock.Send(component.startTable2(GetModuleID, "Table", "500", "center", "", "", "idTable"))
        StrBlock.Send(component.drawTitleBar(component.LangText("Customize"), "5", "", True))
        StrBlock.Send(component.startRow)
        ' Six bands of two rows each: a row of five textboxes holding slot tokens, then a row of
        ' five Change buttons for the same slots. Textbox N sits directly above its button, and
        ' column indexes 1 to 5 repeat in every band.
        StrBlock.Send(component.drawColumn(1, 2, component.insTextbox("Field1", "100", "100", strArray(1), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.drawColumn(2, 2, component.insTextbox("Field2", "100", "100", strArray(2), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.drawColumn(3, 2, component.insTextbox("Field3", "100", "100", strArray(3), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.drawColumn(4, 2, component.insTextbox("Field4", "100", "100", strArray(4), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.drawColumn(5, 2, component.insTextbox("Field5", "100", "100", strArray(5), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.endRow)
        StrBlock.Send(component.startRow)
        ' Each button calls DropDown with its own slot's field name and then returns false, so a
        ' click opens the popup instead of submitting the form.
        StrBlock.Send(component.drawColumn(1, 2, component.InsButton("Change", "javascript:DropDown('Field1');return false;")))
        StrBlock.Send(component.drawColumn(2, 2, component.InsButton("Change", "javascript:DropDown('Field2');return false;")))
        StrBlock.Send(component.drawColumn(3, 2, component.InsButton("Change", "javascript:DropDown('Field3');return false;")))
        StrBlock.Send(component.drawColumn(4, 2, component.InsButton("Change", "javascript:DropDown('Field4');return false;")))
        StrBlock.Send(component.drawColumn(5, 2, component.InsButton("Change", "javascript:DropDown('Field5');return false;")))
        StrBlock.Send(component.endRow)
        StrBlock.Send(component.startRow)
        ' Second band: slots 6 to 10, laid out the same way.
        StrBlock.Send(component.drawColumn(1, 2, component.insTextbox("Field6", "100", "100", strArray(6), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.drawColumn(2, 2, component.insTextbox("Field7", "100", "100", strArray(7), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.drawColumn(3, 2, component.insTextbox("Field8", "100", "100", strArray(8), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.drawColumn(4, 2, component.insTextbox("Field9", "100", "100", strArray(9), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.drawColumn(5, 2, component.insTextbox("Field10", "100", "100", strArray(10), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.endRow)
        StrBlock.Send(component.startRow)
        StrBlock.Send(component.drawColumn(1, 2, component.InsButton("Change", "javascript:DropDown('Field6');return false;")))
        StrBlock.Send(component.drawColumn(2, 2, component.InsButton("Change", "javascript:DropDown('Field7');return false;")))
        StrBlock.Send(component.drawColumn(3, 2, component.InsButton("Change", "javascript:DropDown('Field8');return false;")))
        StrBlock.Send(component.drawColumn(4, 2, component.InsButton("Change", "javascript:DropDown('Field9');return false;")))
        StrBlock.Send(component.drawColumn(5, 2, component.InsButton("Change", "javascript:DropDown('Field10');return false;")))
        StrBlock.Send(component.endRow)
        StrBlock.Send(component.startRow)
        ' Third band: slots 11 to 15.
        StrBlock.Send(component.drawColumn(1, 2, component.insTextbox("Field11", "100", "100", strArray(11), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.drawColumn(2, 2, component.insTextbox("Field12", "100", "100", strArray(12), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.drawColumn(3, 2, component.insTextbox("Field13", "100", "100", strArray(13), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.drawColumn(4, 2, component.insTextbox("Field14", "100", "100", strArray(14), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.drawColumn(5, 2, component.insTextbox("Field15", "100", "100", strArray(15), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.endRow)
        StrBlock.Send(component.startRow)
        StrBlock.Send(component.drawColumn(1, 2, component.InsButton("Change", "javascript:DropDown('Field11');return false;")))
        StrBlock.Send(component.drawColumn(2, 2, component.InsButton("Change", "javascript:DropDown('Field12');return false;")))
        StrBlock.Send(component.drawColumn(3, 2, component.InsButton("Change", "javascript:DropDown('Field13');return false;")))
        StrBlock.Send(component.drawColumn(4, 2, component.InsButton("Change", "javascript:DropDown('Field14');return false;")))
        StrBlock.Send(component.drawColumn(5, 2, component.InsButton("Change", "javascript:DropDown('Field15');return false;")))
        StrBlock.Send(component.endRow)
        StrBlock.Send(component.startRow)
        ' Fourth band: slots 16 to 20.
        StrBlock.Send(component.drawColumn(1, 2, component.insTextbox("Field16", "100", "100", strArray(16), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.drawColumn(2, 2, component.insTextbox("Field17", "100", "100", strArray(17), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.drawColumn(3, 2, component.insTextbox("Field18", "100", "100", strArray(18), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.drawColumn(4, 2, component.insTextbox("Field19", "100", "100", strArray(19), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.drawColumn(5, 2, component.insTextbox("Field20", "100", "100", strArray(20), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.endRow)
        StrBlock.Send(component.startRow)
        StrBlock.Send(component.drawColumn(1, 2, component.InsButton("Change", "javascript:DropDown('Field16');return false;")))
        StrBlock.Send(component.drawColumn(2, 2, component.InsButton("Change", "javascript:DropDown('Field17');return false;")))
        StrBlock.Send(component.drawColumn(3, 2, component.InsButton("Change", "javascript:DropDown('Field18');return false;")))
        StrBlock.Send(component.drawColumn(4, 2, component.InsButton("Change", "javascript:DropDown('Field19');return false;")))
        StrBlock.Send(component.drawColumn(5, 2, component.InsButton("Change", "javascript:DropDown('Field20');return false;")))
        StrBlock.Send(component.endRow)
        StrBlock.Send(component.startRow)
        ' Fifth band: slots 21 to 25.
        StrBlock.Send(component.drawColumn(1, 2, component.insTextbox("Field21", "100", "100", strArray(21), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.drawColumn(2, 2, component.insTextbox("Field22", "100", "100", strArray(22), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.drawColumn(3, 2, component.insTextbox("Field23", "100", "100", strArray(23), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.drawColumn(4, 2, component.insTextbox("Field24", "100", "100", strArray(24), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.drawColumn(5, 2, component.insTextbox("Field25", "100", "100", strArray(25), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.endRow)
        StrBlock.Send(component.startRow)
        StrBlock.Send(component.drawColumn(1, 2, component.InsButton("Change", "javascript:DropDown('Field21');return false;")))
        StrBlock.Send(component.drawColumn(2, 2, component.InsButton("Change", "javascript:DropDown('Field22');return false;")))
        StrBlock.Send(component.drawColumn(3, 2, component.InsButton("Change", "javascript:DropDown('Field23');return false;")))
        StrBlock.Send(component.drawColumn(4, 2, component.InsButton("Change", "javascript:DropDown('Field24');return false;")))
        StrBlock.Send(component.drawColumn(5, 2, component.InsButton("Change", "javascript:DropDown('Field25');return false;")))
        StrBlock.Send(component.endRow)
        StrBlock.Send(component.startRow)
        ' Sixth band: slots 26 to 30, the last ones the save loop and ADM_Module_Stats read.
        StrBlock.Send(component.drawColumn(1, 2, component.insTextbox("Field26", "100", "100", strArray(26), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.drawColumn(2, 2, component.insTextbox("Field27", "100", "100", strArray(27), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.drawColumn(3, 2, component.insTextbox("Field28", "100", "100", strArray(28), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.drawColumn(4, 2, component.insTextbox("Field29", "100", "100", strArray(29), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.drawColumn(5, 2, component.insTextbox("Field30", "100", "100", strArray(30), "Textbox", "", "", "", "", "")))
        StrBlock.Send(component.endRow)
        StrBlock.Send(component.startRow)
        StrBlock.Send(component.drawColumn(1, 2, component.InsButton("Change", "javascript:DropDown('Field26');return false;")))
        StrBlock.Send(component.drawColumn(2, 2, component.InsButton("Change", "javascript:DropDown('Field27');return false;")))
        StrBlock.Send(component.drawColumn(3, 2, component.InsButton("Change", "javascript:DropDown('Field28');return false;")))
        StrBlock.Send(component.drawColumn(4, 2, component.InsButton("Change", "javascript:DropDown('Field29');return false;")))
        StrBlock.Send(component.drawColumn(5, 2, component.InsButton("Change", "javascript:DropDown('Field30');return false;")))
        StrBlock.Send(component.endRow)
        StrBlock.Send(component.endTable)
        ' The Save button submits the form through script, posting all thirty textboxes, including
        ' unchanged ones.
        StrBlock.Send("<p align=""center"">" & component.InsButton("Save", "javascript:document.frmCustom.submit()") & "</p>")
        StrBlock.Send(component.endForm)
        ' Returns everything queued, beginning with the success message when a save happened.
        Return StrBlock.HTMLsource
    End Function

    ' #################################
    ' # ADM_Customize_Dropdown()
    ' #################################
    Function ADM_Customize_Dropdown() As String
        ' Builds the popup picker. Access is checked before any output is produced. The assign
        ' function puts the chosen token into the opener window's element whose id arrived in the
        ' Field parameter, then closes the popup.
        Dim StrBlock As New StringBlock
        ' Verify access
        component.RequireLogin(component.Security("AdminAccess"))
        ' Both the login check and the key comparison receive the AdminAccess security value, and
        ' both run before any HTML is built.
        component.CompareKeys(component.Security("AdminAccess"), True)
        StrBlock.Send("<script type=""text/javascript"" language=""JavaScript"">")
        StrBlock.Send("function assign(arg)")
        StrBlock.Send("{")
        ' The Field value is encoded with JavaScriptStringEncode before being placed inside the
        ' quoted getElementById argument, so quotes or backslashes in it stay within the string
        ' literal.
        StrBlock.Send("opener.document.getElementById('" & System.Web.HttpUtility.JavaScriptStringEncode(component.Request("Field")) & "').value = arg;")
        StrBlock.Send("window.close();")
        StrBlock.Send("}")
        StrBlock.Send("</script>")
        StrBlock.Send(component.startTable)
        ' Each module link is offered only when Setup returns exactly "Enable" for that module's
        ' flag. Each module passes its own number along with the flag name.
        If component.Setup(2, "AdsEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            ' The link runs assign with the module's token, which is the same token that
            ' ADM_Get_Main_Totals matches.
            StrBlock.Send(component.drawColumn(0, 1, component.insHref("javascript:assign('[[advertising]]')", "Advertising")))
            StrBlock.Send(component.endRow)
        End If
        If component.Setup(49, "AlumniEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 2, component.insHref("javascript:assign('[[alumni]]')", "Alumni Relations")))
            StrBlock.Send(component.endRow)
        End If
        If component.Setup(35, "ArticlesEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 3, component.insHref("javascript:assign('[[articles]]')", "Articles")))
            StrBlock.Send(component.endRow)
        End If
        If component.Setup(31, "AuctionEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 4, component.insHref("javascript:assign('[[auctions]]')", "Auctions")))
            StrBlock.Send(component.endRow)
        End If
        ' The Blogs link uses the [[blogs]] token, which ADM_Get_Main_Totals sends to
        ' ADM_Totals_Blogger.
        If component.Setup(61, "BlogsEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 5, component.insHref("javascript:assign('[[blogs]]')", "Blogs")))
            StrBlock.Send(component.endRow)
        End If
        If component.Setup(20, "BusinessEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 6, component.insHref("javascript:assign('[[businesses]]')", "Business Directory")))
            StrBlock.Send(component.endRow)
        End If
        If component.Setup(44, "ClassifiedEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 7, component.insHref("javascript:assign('[[classifieds]]')", "Classified Ads")))
            StrBlock.Send(component.endRow)
        End If
        If component.Setup(5, "DiscountsEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 8, component.insHref("javascript:assign('[[discounts]]')", "Discount System")))
            StrBlock.Send(component.endRow)
        End If
        If component.Setup(37, "ELearningEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 9, component.insHref("javascript:assign('[[elearning]]')", "E-Learning")))
            StrBlock.Send(component.endRow)
        End If
        If component.Setup(46, "EventsEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 10, component.insHref("javascript:assign('[[events]]')", "Event Calendar")))
            StrBlock.Send(component.endRow)
        End If
        If component.Setup(9, "FAQEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 11, component.insHref("javascript:assign('[[faqs]]')", "FAQ's")))
            StrBlock.Send(component.endRow)
        End If
        If component.Setup(10, "LibraryEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 12, component.insHref("javascript:assign('[[libraries]]')", "File Libraries")))
            StrBlock.Send(component.endRow)
        End If
        ' Forums uses the [[forums]] token, whose table runs four queries per render.
        If component.Setup(12, "ForumsEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 13, component.insHref("javascript:assign('[[forums]]')", "Forums")))
            StrBlock.Send(component.endRow)
        End If
        If component.Setup(14, "GuestbookEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 14, component.insHref("javascript:assign('[[guestbook]]')", "Guestbook")))
            StrBlock.Send(component.endRow)
        End If
        If component.Setup(48, "JobListEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 15, component.insHref("javascript:assign('[[jobs]]')", "Job Listings")))
            StrBlock.Send(component.endRow)
        End If
        If component.Setup(19, "LinksEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 16, component.insHref("javascript:assign('[[links]]')", "Links")))
            StrBlock.Send(component.endRow)
        End If
        ' Members is listed without any Setup check, so it is always offered.
        StrBlock.Send(component.startRow)
        StrBlock.Send(component.drawColumn(0, 17, component.insHref("javascript:assign('[[members]]')", "Members")))
        StrBlock.Send(component.endRow)
        ' Photo Albums maps to [[albums]], the PhotoAlbums counts.
        If component.Setup(28, "PhotosEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 18, component.insHref("javascript:assign('[[albums]]')", "Photo Albums")))
            StrBlock.Send(component.endRow)
        End If
        If component.Setup(52, "GalleryEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 19, component.insHref("javascript:assign('[[gallery]]')", "Photo Gallery")))
            StrBlock.Send(component.endRow)
        End If
        If component.Setup(25, "PollsEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 20, component.insHref("javascript:assign('[[polls]]')", "Polls")))
            StrBlock.Send(component.endRow)
        End If
        If component.Setup(43, "ReferEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 21, component.insHref("javascript:assign('[[referral]]')", "Refer a Friend")))
            StrBlock.Send(component.endRow)
        End If
        If component.Setup(41, "ShopMallEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 22, component.insHref("javascript:assign('[[shopping]]')", "Shopping Mall")))
            StrBlock.Send(component.endRow)
        End If
        If component.Setup(50, "SpeakerEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 23, component.insHref("javascript:assign('[[speakers]]')", "Speaker's Bureau")))
            StrBlock.Send(component.endRow)
        End If
        If component.Setup(63, "ProfilesEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 24, component.insHref("javascript:assign('[[profiles]]')", "User Profiles")))
            StrBlock.Send(component.endRow)
        End If
        If component.Setup(36, "ReviewsEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 25, component.insHref("javascript:assign('[[reviews]]')", "User Reviews")))
            StrBlock.Send(component.endRow)
        End If
        ' Personal Pages is gated by UPagesEnable and uses the [[personal]] token, which includes
        ' the disk-space figure.
        If component.Setup(7, "UPagesEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 26, component.insHref("javascript:assign('[[personal]]')", "Personal Pages")))
            StrBlock.Send(component.endRow)
        End If
        If component.Setup(65, "VoucherEnable") = "Enable" Then
            StrBlock.Send(component.startRow)
            StrBlock.Send(component.drawColumn(0, 27, component.insHref("javascript:assign('[[vouchers]]')", "Vouchers")))
            StrBlock.Send(component.endRow)
        End If
        ' Closes the single-column link list. Only enabled modules, plus Members, appear in it.
        StrBlock.Send(component.endTable)
        Return StrBlock.HTMLsource
    End Function

    ' --------------------------------------------------
    ' adm_Module_Stats()
    ' --------------------------------------------------
    Function ADM_Module_Stats() As String
        ' Renders the dashboard. It loads the slot tokens just as ADM_Customize_Totals does, then
        ' lays out up to six rows of five cells. A row is written only when at least one of its
        ' five slots yields HTML. Within a row, an empty slot's cell is skipped, while the others
        ' keep their fixed column numbers 1 to 5.
        Dim StrBlock As New StringBlock
        ' Indexes 1 to 30 hold slot tokens. Index 0 is unused.
        Dim strArray(30) As String
        Dim i As Integer
        ' Same site-wide ADMMAIN row as the editor, so the dashboard shows exactly what was last
        ' saved.
        RS = control.ExecuteSQL(1, "SELECT * FROM Scripts WHERE ScriptType='ADMMAIN' AND UserID='0'")
        ' Falls back to the defaults when no row is saved.
        If RS.Tables(0).Rows.Count = 0 Then
            For i = 1 To 30
                strArray(i) = component.ParseXML("FIELD" & i, ADM_Default_XML)
            Next
        Else
            For i = 1 To 30
                strArray(i) = component.ParseXML("FIELD" & i, component.openNull(RS.Tables(0).Rows(0)("ScriptText")))
            Next
        End If
        ' RS is disposed before any builder runs. Each builder's query assigns RS again.
        RS.Dispose()
        ' No width is given for the outer table, unlike the 150-wide inner tables it contains.
        StrBlock.Send(component.startTable2(GetModuleID, "Table", "", "center", "", "", "idTable"))
        ' VB's Or evaluates all five operands, so every slot in the band is built once just for
        ' this test, then again in the If and again inside drawColumn. That is up to three builds
        ' and three rounds of queries per filled slot; for example, a [[forums]] slot runs its
        ' four queries three times.
        If ADM_Get_Main_Totals(strArray(1)) <> "" Or ADM_Get_Main_Totals(strArray(2)) <> "" Or ADM_Get_Main_Totals(strArray(3)) <> "" Or ADM_Get_Main_Totals(strArray(4)) <> "" Or ADM_Get_Main_Totals(strArray(5)) <> "" Then
            StrBlock.Send(component.startRow)
            ' Slot N goes to column ((N - 1) Mod 5) + 1. Example: slot 1 is column 1, slot 7 is
            ' column 2.
            If ADM_Get_Main_Totals(strArray(1)) <> "" Then StrBlock.Send(component.drawColumn(1, 2, ADM_Get_Main_Totals(strArray(1))))
            If ADM_Get_Main_Totals(strArray(2)) <> "" Then StrBlock.Send(component.drawColumn(2, 2, ADM_Get_Main_Totals(strArray(2))))
            If ADM_Get_Main_Totals(strArray(3)) <> "" Then StrBlock.Send(component.drawColumn(3, 2, ADM_Get_Main_Totals(strArray(3))))
            If ADM_Get_Main_Totals(strArray(4)) <> "" Then StrBlock.Send(component.drawColumn(4, 2, ADM_Get_Main_Totals(strArray(4))))
            If ADM_Get_Main_Totals(strArray(5)) <> "" Then StrBlock.Send(component.drawColumn(5, 2, ADM_Get_Main_Totals(strArray(5))))
            StrBlock.Send(component.endRow)
        End If
        ' Second band, slots 6 to 10. With the defaults, slots 6 to 8 hold polls, shopping and
        ' profiles, and slots 9 and 10 come from tags absent from the default string.
        If ADM_Get_Main_Totals(strArray(6)) <> "" Or ADM_Get_Main_Totals(strArray(7)) <> "" Or ADM_Get_Main_Totals(strArray(8)) <> "" Or ADM_Get_Main_Totals(strArray(9)) <> "" Or ADM_Get_Main_Totals(strArray(10)) <> "" Then
            StrBlock.Send(component.startRow)
            If ADM_Get_Main_Totals(strArray(6)) <> "" Then StrBlock.Send(component.drawColumn(1, 2, ADM_Get_Main_Totals(strArray(6))))
            If ADM_Get_Main_Totals(strArray(7)) <> "" Then StrBlock.Send(component.drawColumn(2, 2, ADM_Get_Main_Totals(strArray(7))))
            If ADM_Get_Main_Totals(strArray(8)) <> "" Then StrBlock.Send(component.drawColumn(3, 2, ADM_Get_Main_Totals(strArray(8))))
            If ADM_Get_Main_Totals(strArray(9)) <> "" Then StrBlock.Send(component.drawColumn(4, 2, ADM_Get_Main_Totals(strArray(9))))
            If ADM_Get_Main_Totals(strArray(10)) <> "" Then StrBlock.Send(component.drawColumn(5, 2, ADM_Get_Main_Totals(strArray(10))))
            StrBlock.Send(component.endRow)
        End If
        ' Third band, slots 11 to 15, emitted only if one of them resolves to a known token.
        If ADM_Get_Main_Totals(strArray(11)) <> "" Or ADM_Get_Main_Totals(strArray(12)) <> "" Or ADM_Get_Main_Totals(strArray(13)) <> "" Or ADM_Get_Main_Totals(strArray(14)) <> "" Or ADM_Get_Main_Totals(strArray(15)) <> "" Then
            StrBlock.Send(component.startRow)
            If ADM_Get_Main_Totals(strArray(11)) <> "" Then StrBlock.Send(component.drawColumn(1, 2, ADM_Get_Main_Totals(strArray(11))))
            If ADM_Get_Main_Totals(strArray(12)) <> "" Then StrBlock.Send(component.drawColumn(2, 2, ADM_Get_Main_Totals(strArray(12))))
            If ADM_Get_Main_Totals(strArray(13)) <> "" Then StrBlock.Send(component.drawColumn(3, 2, ADM_Get_Main_Totals(strArray(13))))
            If ADM_Get_Main_Totals(strArray(14)) <> "" Then StrBlock.Send(component.drawColumn(4, 2, ADM_Get_Main_Totals(strArray(14))))
            If ADM_Get_Main_Totals(strArray(15)) <> "" Then StrBlock.Send(component.drawColumn(5, 2, ADM_Get_Main_Totals(strArray(15))))
            StrBlock.Send(component.endRow)
        End If
        ' Fourth band, slots 16 to 20.
        If ADM_Get_Main_Totals(strArray(16)) <> "" Or ADM_Get_Main_Totals(strArray(17)) <> "" Or ADM_Get_Main_Totals(strArray(18)) <> "" Or ADM_Get_Main_Totals(strArray(19)) <> "" Or ADM_Get_Main_Totals(strArray(20)) <> "" Then
            StrBlock.Send(component.startRow)
            If ADM_Get_Main_Totals(strArray(16)) <> "" Then StrBlock.Send(component.drawColumn(1, 2, ADM_Get_Main_Totals(strArray(16))))
            If ADM_Get_Main_Totals(strArray(17)) <> "" Then StrBlock.Send(component.drawColumn(2, 2, ADM_Get_Main_Totals(strArray(17))))
            If ADM_Get_Main_Totals(strArray(18)) <> "" Then StrBlock.Send(component.drawColumn(3, 2, ADM_Get_Main_Totals(strArray(18))))
            If ADM_Get_Main_Totals(strArray(19)) <> "" Then StrBlock.Send(component.drawColumn(4, 2, ADM_Get_Main_Totals(strArray(19))))
            If ADM_Get_Main_Totals(strArray(20)) <> "" Then StrBlock.Send(component.drawColumn(5, 2, ADM_Get_Main_Totals(strArray(20))))
            StrBlock.Send(component.endRow)
        End If
        ' Fifth band, slots 21 to 25.
        If ADM_Get_Main_Totals(strArray(21)) <> "" Or ADM_Get_Main_Totals(strArray(22)) <> "" Or ADM_Get_Main_Totals(strArray(23)) <> "" Or ADM_Get_Main_Totals(strArray(24)) <> "" Or ADM_Get_Main_Totals(strArray(25)) <> "" Then
            StrBlock.Send(component.startRow)
            If ADM_Get_Main_Totals(strArray(21)) <> "" Then StrBlock.Send(component.drawColumn(1, 2, ADM_Get_Main_Totals(strArray(21))))
            If ADM_Get_Main_Totals(strArray(22)) <> "" Then StrBlock.Send(component.drawColumn(2, 2, ADM_Get_Main_Totals(strArray(22))))
            If ADM_Get_Main_Totals(strArray(23)) <> "" Then StrBlock.Send(component.drawColumn(3, 2, ADM_Get_Main_Totals(strArray(23))))
            If ADM_Get_Main_Totals(strArray(24)) <> "" Then StrBlock.Send(component.drawColumn(4, 2, ADM_Get_Main_Totals(strArray(24))))
            If ADM_Get_Main_Totals(strArray(25)) <> "" Then StrBlock.Send(component.drawColumn(5, 2, ADM_Get_Main_Totals(strArray(25))))
            StrBlock.Send(component.endRow)
        End If
        ' Sixth and last band, slots 26 to 30.
        If ADM_Get_Main_Totals(strArray(26)) <> "" Or ADM_Get_Main_Totals(strArray(27)) <> "" Or ADM_Get_Main_Totals(strArray(28)) <> "" Or ADM_Get_Main_Totals(strArray(29)) <> "" Or ADM_Get_Main_Totals(strArray(30)) <> "" Then
            StrBlock.Send(component.startRow)
            If ADM_Get_Main_Totals(strArray(26)) <> "" Then StrBlock.Send(component.drawColumn(1, 2, ADM_Get_Main_Totals(strArray(26))))
            If ADM_Get_Main_Totals(strArray(27)) <> "" Then StrBlock.Send(component.drawColumn(2, 2, ADM_Get_Main_Totals(strArray(27))))
            If ADM_Get_Main_Totals(strArray(28)) <> "" Then StrBlock.Send(component.drawColumn(3, 2, ADM_Get_Main_Totals(strArray(28))))
            If ADM_Get_Main_Totals(strArray(29)) <> "" Then StrBlock.Send(component.drawColumn(4, 2, ADM_Get_Main_Totals(strArray(29))))
            If ADM_Get_Main_Totals(strArray(30)) <> "" Then StrBlock.Send(component.drawColumn(5, 2, ADM_Get_Main_Totals(strArray(30))))
            StrBlock.Send(component.endRow)
        End If
        ' Closes the outer grid opened before the first band.
        StrBlock.Send(component.endTable())
        Return StrBlock.HTMLsource
    End Function

    ' --------------------------------------------------
    ' adm_Default_XML()
    ' --------------------------------------------------
    Function ADM_Default_XML() As String
        ' Default layout, used whenever no ADMMAIN row with UserID '0' exists. Advertising,
        ' discounts, libraries, forums and members fill the first row, and polls, shopping and
        ' profiles fill the first three cells of the second. It uses the same tag form that
        ' ADM_Customize_Totals saves, so ParseXML reads both alike. No Setup flag is checked here,
        ' so these tables appear even for disabled modules.
        Dim strReturn As String = ""
        strReturn = strReturn & "<FIELD1>[[advertising]]</FIELD1>"
        strReturn = strReturn & "<FIELD2>[[discounts]]</FIELD2>"
        strReturn = strReturn & "<FIELD3>[[libraries]]</FIELD3>"
        strReturn = strReturn & "<FIELD4>[[forums]]</FIELD4>"
        strReturn = strReturn & "<FIELD5>[[members]]</FIELD5>"
        strReturn = strReturn & "<FIELD6>[[polls]]</FIELD6>"
        strReturn = strReturn & "<FIELD7>[[shopping]]</FIELD7>"
        strReturn = strReturn & "<FIELD8>[[profiles]]</FIELD8>"
        Return strReturn
    End Function

End Class
