' Deletes one or more portals chosen by an administrator, together with their folder, their rows
' across many tables, their category links, their members' personal page sites and their members.
' The comma separated PortalID list from the request is handled one ID at a time, and an ID does
' anything only if a Portals row exists for it. All SQL goes through control.ExecuteSQL, and
' almost every value is passed through component.FixWord before it is built into the statement
' text. Because of On Error Resume Next, a failing step is skipped and the remaining steps and IDs
' still run.
Imports System.Web
Imports System.Net.Mail
Imports Facebook.Web
Imports System.Web.Script.Serialization

Partial Public Class clsPortals

    ''' <summary>
    ''' Module number passed to component.ISAPI_Delete_Record with each deleted portal's ID, so
    ''' every call uses the same value.
    ''' </summary>
    Private Const GetModuleID As Long = 60
	
	'********************************************************************************
    '************************ Delete Selected PortalID ***********************
    '********************************************************************************
    Sub ADM_Portals_Delete()
        ' Any failing query, lookup or folder delete is skipped, and execution resumes at the next
        ' statement, so one bad step stops neither the rest of that portal nor the remaining IDs;
        ' nothing records which steps failed.
        On Error Resume Next
        Dim IDCNTArr() As String = Nothing
        Dim IDCNT As Integer
        ' A single file system object serves both the portal folder and members' personal folders,
        ' and it is released once at the end.
        Dim objFs As New FSOScript.FileSystemObject
        ' Holds the current member's UserID while that member's personal page rows are removed.
        Dim TmpUserID As String = ""

        ' Only a caller whose AdminAccess security key compares true gets past this point; anyone
        ' else leaves before any ID is read.
        If Not component.CompareKeys(component.Security("AdminAccess"), True, "") Then Exit Sub

        ' The request value is split on commas, so "3,7" yields two elements and the loop runs for
        ' indexes 0 and 1. Elements are not trimmed, so "3, 7" yields " 7" as the second ID. An
        ' empty value still yields one empty element, which is looked up like any other ID.
        IDCNTArr = Split(component.Request("PortalID", True), ",")
        Dim dsTmp As New DataSet
        Dim dsTmp2 As New DataSet
        Dim dsTmp3 As New DataSet
        For IDCNT = 0 To UBound(IDCNTArr)

            ' Only the row count matters here: an ID with no Portals row skips every delete below,
            ' so unknown IDs change nothing. The selected CatID is never read.
            dsTmp = control.ExecuteSQL(clsDBOpen.expSqlCommand.Text, "SELECT CatID FROM Portals WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")

            If dsTmp.Tables(0).Rows.Count > 0 Then
                'Delete Portal Folder
                If objFs.FolderExists(component.GetDirValue("PortalsDir", False) & IDCNTArr(IDCNT)) Then
                    ' The folder path is the portals directory with the raw ID appended, whereas
                    ' the SQL statements pass the same ID through FixWord.
                    objFs.DeleteFolder(component.GetDirValue("PortalsDir", False) & IDCNTArr(IDCNT))
                End If

                'Delete From Portals Table
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM Portals WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")

                'Delete From PortalPages Table
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM PortalPages WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")

                'Delete From PortalScripts Table
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM PortalScripts WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")

                'Delete the PortalID from ISAPI
                component.ISAPI_Delete_Record(GetModuleID, IDCNTArr(IDCNT))

                'Delete From Cached ISAPI Tables
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM Alumni WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                ' Each module table is cleared by the same PortalID. None of these tables is read
                ' again later in the loop, so their order among themselves does not affect the
                ' category, personal page or member steps.
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM Articles WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM Associations WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM AuctionAds WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM Blog WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM BusinessListings WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM ClassifiedsAds WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM CustomFieldUsers WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM DiscountSystem WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM ELearnCourses WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM EmailTemplates WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM EventTypes WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM EventCalendar WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM FAQ WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM Forms WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM ForumsMessages WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM GalleryPhotos WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM Guestbook WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                ' Clears ISAPI table rows by PortalID, in addition to the ISAPI_Delete_Record call
                ' above, which works from module 60 and the ID.
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM ISAPI WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM JobListCompanies WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM JobListings WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM JobListTitles WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM JobListResumes WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM LibrariesFiles WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM LinksWebSites WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM MatchMaker WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM News WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM PhotoAlbums WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM PageStats WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM PostCards WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM PostCardsCat WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM Profiles WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM RStateBrokers WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM RStateAgents WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM RStateProperty WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM ShopProducts WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM Invoices WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM Invoices_Products WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM SpeakSpeeches WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM SpeakTopics WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM Speakers WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM SportsCoaches WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM SportsGames WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM SportsPlayers WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM Sports WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM Uploads WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM UserReviewAnswers WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM UserReviewQuestions WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM Vouchers WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM VouchersPurchased WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                'Categories Delete from Categories Table
                dsTmp2 = control.ExecuteSQL(clsDBOpen.expSqlCommand.Text, "SELECT CatID FROM CategoriesPortals WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                ' A category is removed entirely only when the portal has exactly one category
                ' link and that category is linked to no other portal. Example: portal 5 is linked
                ' only to category 12, and 12 is linked only to portal 5, so the rows for 12 in
                ' Categories, CategoriesModules, CategoriesPages and CategoriesPortals all go. If
                ' 12 were also linked to portal 8, only portal 5's link would be removed and
                ' category 12 would stay.
                If dsTmp2.Tables(0).Rows.Count = 1 Then
                    For Each DR As DataRow In dsTmp2.Tables(0).Rows
                        ' Counts every portal link of this category, including the one for the
                        ' portal being deleted, so a count of one means no other portal uses it.
                        dsTmp3 = control.ExecuteSQL(clsDBOpen.expSqlCommand.Text, "SELECT CatID FROM CategoriesPortals WHERE CatID='" & component.FixWord(component.openNull(DR.Item("CatID"), False)) & "'")
                        If dsTmp3.Tables(0).Rows.Count = 1 Then
                            ' All four deletes read CatID from the first row of dsTmp3, which here
                            ' is its only row and holds the same CatID as DR.
                            control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM Categories WHERE CatID='" & component.FixWord(component.openNull(dsTmp3.Tables(0).Rows(0).Item("CatID"), False)) & "'")
                            control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM CategoriesModules WHERE CatID='" & component.FixWord(component.openNull(dsTmp3.Tables(0).Rows(0).Item("CatID"), False)) & "'")
                            control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM CategoriesPages WHERE CatID='" & component.FixWord(component.openNull(dsTmp3.Tables(0).Rows(0).Item("CatID"), False)) & "'")
                            control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM CategoriesPortals WHERE CatID='" & component.FixWord(component.openNull(dsTmp3.Tables(0).Rows(0).Item("CatID"), False)) & "'")
                        Else
                            ' Drops only this portal's link and leaves the shared category in
                            ' place, passing the ID as parameter @p0 rather than building it into
                            ' the text.
                            control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM CategoriesPortals WHERE PortalID=@p0", IDCNTArr(IDCNT))
                        End If
                        dsTmp3.Dispose()
                    Next
                Else
                    ' With zero links or several links, only this portal's link rows are dropped.
                    ' The categories themselves stay, even one that no other portal uses.
                    control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM CategoriesPortals WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                End If
                ' Released before dsTmp2 is reassigned to the personal pages query.
                dsTmp2.Dispose()

                'Personal Pages
                dsTmp2 = control.ExecuteSQL(clsDBOpen.expSqlCommand.Text, "SELECT M.UserID,M.UserName FROM UPagesSites AS U, Members AS M WHERE U.UserID=M.UserID AND U.PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
                ' The query joins UPagesSites to Members by UserID, so it has to run before the
                ' Members delete at the end of this block. If those member rows were deleted
                ' first, the join would miss them, and their sites, folders and custom fields
                ' would be left behind.
                If dsTmp2.Tables(0).Rows.Count > 0 Then
                    For Each DR As DataRow In dsTmp2.Tables(0).Rows
                        ' The UserID is captured once per row and then used for every UPages and
                        ' custom field delete of that member.
                        TmpUserID = component.openNull(DR.Item("UserID"), False)
                        'UPages_Sites_Folder
                        If objFs.FolderExists(component.GetDirValue("MemberDir", False) & component.openNull(DR.Item("Username"), False)) Then
                            ' A personal folder is named after the member's UserName under the
                            ' member directory, so it is found by name, not by ID.
                            objFs.DeleteFolder(component.GetDirValue("MemberDir", False) & component.openNull(DR.Item("Username"), False))
                        End If

                        'Sites Data Delete
                        control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM UPagesSites WHERE UserID='" & component.FixWord(TmpUserID) & "'")
                        ' These deletes are keyed by UserID rather than PortalID, so they clear
                        ' all of that member's site, page and guestbook rows, not only rows tied
                        ' to this portal.
                        control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM UPagesPages WHERE UserID='" & component.FixWord(TmpUserID) & "'")
                        control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM UPagesGuestbook WHERE UserID='" & component.FixWord(TmpUserID) & "'")
                        'Delete Sites Custom Fields Data
                        control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM CustomFieldUsers WHERE UserID='" & component.FixWord(TmpUserID) & "' AND ModuleID='7'")
                        ' The member's custom field rows are removed only for module numbers 7 and
                        ' 107. Rows for other modules stay, unless they carried this PortalID and
                        ' were already cleared with the module tables above.
                        control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM CustomFieldUsers WHERE UserID='" & component.FixWord(TmpUserID) & "' AND ModuleID='107'")
                    Next
                End If
                dsTmp2.Dispose()
                ' This portal's Members rows are deleted last, after the personal page step has
                ' read them through the join.
                control.ExecuteSQL(clsDBOpen.expSqlCommand.Non, "DELETE FROM Members WHERE PortalID='" & component.FixWord(IDCNTArr(IDCNT)) & "'")
            End If
            ' Each portal's lookup result is released at the end of its iteration, whether or not
            ' the portal existed.
            dsTmp.Dispose()
        Next
        ' Released once, after every ID has been processed.
        objFs = Nothing
    End Sub

End Class
