Imports System.Web.HttpContext

''' <summary>
''' Expands bracketed placeholder tokens in page text into generated HTML. Replace_Functions handles
''' layout widgets and module listings. Replace_Fields handles member, voucher and invoice data.
''' Both share the two helper objects below.
''' </summary>
Public Class clsReplace

    ''' <summary>
    ''' Every query in this class goes through control.ExecuteSQL(1, sql), and each call returns a
    ''' DataSet whose first table is read.
    ''' </summary>
    Private control As New clsDBOpen
    ''' <summary>
    ''' Shared helper object for both methods: it wraps values placed into SQL text (FixWord), turns
    ''' row fields into strings (openNull), and formats links, images, currency and language text.
    ''' </summary>
    Private component As New clsFunctions

    ''' <summary>
    ''' Returns the expanded text built in sinfo; strText itself is only read. Steps run in a fixed
    ''' order. First the member photo is filled. Then single-bracket Top5 and Random shorthands are
    ''' rewritten into the double-bracket "||05" form, so the listing sections further down expand
    ''' them with a count of 5. Ad and rotator zones, categories and the generic widgets follow.
    ''' Each check scans the current sinfo, so a token that appears in HTML inserted by an earlier
    ''' step is picked up by a later step but never by an earlier one.
    ''' </summary>
    Public Function Replace_Functions(ByRef strText As String, ByVal iModuleID As Long, ByVal sDomain As String, Optional ByVal OverwriteTitle As String = "", Optional excludeCache As Boolean = False) As String
        ' With Resume Next, a failing statement is skipped and the next one runs. If a query, a
        ' module call or a CLng conversion throws while the replacement is being built, the whole
        ' assignment is skipped, sinfo keeps its previous value and the token stays in the output.
        On Error Resume Next
        Dim objArticles As clsArticles, objAuction As clsAuction, objBlogs As clsBlogs, objBusiness As clsBusiness, objClassifieds As clsClassifieds, objDiscounts As clsDiscounts
        Dim objEvents As clsEvents, objFaq As clsFaq, objForums As clsForums, objJobs As clsJobs, objLibrary As clsLibrary, objLinks As clsLinks, objNews As clsNews, objProfiles As clsProfiles
        ' bBasic is not assigned anywhere in this method and starts as False. It is passed along
        ' to most module listing calls.
        Dim objRealEstate As clsRealEstate, objShopMall As clsShopMall, objTemplate As clsTemplate, objUserPages As clsUserPages, objVouchers As clsVouchers, bBasic As Boolean
        Dim lResult As Long, lPosition As Integer
        Dim iPosition, iPosition2 As Integer, ds As New DataSet, sIPosition As String
        Dim bOpenDBinNeeded As Boolean, sSQLInfo(), sSQL As String
        Dim sUniqueID As String = ""
        Dim dr As DataRow, dr2 As DataRow, ar() As String = Nothing
        bOpenDBinNeeded = True
        Dim strBlock As String, strBlock1 As String, strColumnName As String = ""
        ' All replacements work on this copy, and the copy is what gets returned.
        Dim sinfo As String = strText

        ' ---------------------------------------------------------------------------------------
        '           First tree lines will give a speed up in case we don't need to go throw the rest of the function
        '           because if there isn't are neither "[" or "]" we can skip this function code
        ' ---------------------------------------------------------------------------------------


        If InStr(strText, "[", CompareMethod.Text) = 0 And InStr(strText, "]", CompareMethod.Text) = 0 Then
            ' The early exit needs both brackets to be absent. Text such as "a [b" still runs
            ' through every check below.
            Replace_Functions = strText
            Exit Function
        End If

        ' ---------------------------------------------------------------------------------------
        '       Replace the Member Photo
        ' ---------------------------------------------------------------------------------------

        If InStr(sinfo, "[[ProfilePic]]", CompareMethod.Text) > 0 Then
            ' Looks up the session user's member row, with an extra FileName column supplied by
            ' Upload_SQL_Select. The user id is passed through FixWord because it is concatenated
            ' straight into the SQL text.
            ds = control.ExecuteSQL(1, "SELECT M.UserID,M.Username,M.LastLogin,M.CreateDate,M.AccessClass," & component.Upload_SQL_Select("", 63, "1", "FileName", "M.UserID") & " FROM Members AS M WHERE M.UserID='" & component.FixWord(component.Session_User_ID()) & "'")
            ' If no member row matches, [[ProfilePic]] is left in the text unchanged.
            If ds.Tables(0).Rows.Count > 0 Then
                ' Every occurrence of the token gets the same image markup, built from the
                ' FileName column.
                sinfo = Replace(sinfo, "[[ProfilePic]]", component.LoadImage(component.openNull(ds.Tables(0).Rows(0).Item("FileName"), False), 63, 1, False, "", ""))
            End If
            ds.Dispose()
        End If

        ' ---------------------------------------------------------------------------------------
        '       This is only to block the loneliness of the first group of indicators
        ' ---------------------------------------------------------------------------------------

        If InStr(sinfo, "[DisplayTop5Articles]", CompareMethod.Text) > 0 Then
            ' The shorthand carries no count, so "05" is written in. The Top 5 section below then
            ' reads "05" as its two-character count. The result [[DisplayTop5Articles||05]] no
            ' longer contains "[DisplayTop5Articles]", so this rewrite cannot repeat on its own
            ' output.
            sinfo = Replace(sinfo, "[DisplayTop5Articles]", "[[DisplayTop5Articles||05]]")
        End If
        If InStr(sinfo, "[DisplayTop5News]", CompareMethod.Text) > 0 Then
            sinfo = Replace(sinfo, "[DisplayTop5News]", "[[DisplayTop5News||05]]")
        End If
        If InStr(sinfo, "[DisplayTop5Classifieds]", CompareMethod.Text) > 0 Then
            sinfo = Replace(sinfo, "[DisplayTop5Classifieds]", "[[DisplayTop5Classifieds||05]]")
        End If
        If InStr(sinfo, "[DisplayTop5Auctions]", CompareMethod.Text) > 0 Then
            sinfo = Replace(sinfo, "[DisplayTop5Auctions]", "[[DisplayTop5Auctions||05]]")
        End If
        If InStr(sinfo, "[DisplayTop5Jobs]", CompareMethod.Text) > 0 Then
            sinfo = Replace(sinfo, "[DisplayTop5Jobs]", "[[DisplayTop5Jobs||05]]")
        End If
        If InStr(sinfo, "[DisplayTop5Files]", CompareMethod.Text) > 0 Then
            sinfo = Replace(sinfo, "[DisplayTop5Files]", "[[DisplayTop5Files||05]]")
        End If
        If InStr(sinfo, "[DisplayTop5Forums]", CompareMethod.Text) > 0 Then
            sinfo = Replace(sinfo, "[DisplayTop5Forums]", "[[DisplayTop5Forums||05]]")
        End If
        If InStr(sinfo, "[DisplayTop5Links]", CompareMethod.Text) > 0 Then
            sinfo = Replace(sinfo, "[DisplayTop5Links]", "[[DisplayTop5Links||05]]")
        End If
        If InStr(sinfo, "[DisplayTop5Products]", CompareMethod.Text) > 0 Then
            sinfo = Replace(sinfo, "[DisplayTop5Products]", "[[DisplayTop5Products||05]]")
        End If
        If InStr(sinfo, "[DisplayTop5PFiles]", CompareMethod.Text) > 0 Then
            sinfo = Replace(sinfo, "[DisplayTop5PFiles]", "[[DisplayTop5PFiles||05]]")
        End If
        If InStr(sinfo, "[DisplayTop5Blogs]", CompareMethod.Text) > 0 Then
            sinfo = Replace(sinfo, "[DisplayTop5Blogs]", "[[DisplayTop5Blogs||05]]")
        End If
        If InStr(sinfo, "[DisplayTop5FAQs]", CompareMethod.Text) > 0 Then
            sinfo = Replace(sinfo, "[DisplayTop5FAQs]", "[[DisplayTop5FAQs||05]]")
        End If
        If InStr(sinfo, "[DisplayTop5Events]", CompareMethod.Text) > 0 Then
            sinfo = Replace(sinfo, "[DisplayTop5Events]", "[[DisplayTop5Events||05]]")
        End If
        If InStr(sinfo, "[DisplayTop5Profiles]", CompareMethod.Text) > 0 Then
            sinfo = Replace(sinfo, "[DisplayTop5Profiles]", "[[DisplayTop5Profiles||05]]")
        End If
        If InStr(sinfo, "[DisplayTop5Properties]", CompareMethod.Text) > 0 Then
            sinfo = Replace(sinfo, "[DisplayTop5Properties]", "[[DisplayTop5Properties||05]]")
        End If
        If InStr(sinfo, "[DisplayTop5Business]", CompareMethod.Text) > 0 Then
            sinfo = Replace(sinfo, "[DisplayTop5Business]", "[[DisplayTop5Business||05]]")
        End If
        ' The Random shorthands become the "||05" form too. They are handled by the
        ' DisplayRandomBusiness and DisplayRandomProfiles sections further down.
        If InStr(sinfo, "[DisplayRandomBusiness]", CompareMethod.Text) > 0 Then
            sinfo = Replace(sinfo, "[DisplayRandomBusiness]", "[[DisplayRandomBusiness||05]]")
        End If
        If InStr(sinfo, "[DisplayRandomProfiles]", CompareMethod.Text) > 0 Then
            sinfo = Replace(sinfo, "[DisplayRandomProfiles]", "[[DisplayRandomProfiles||05]]")
        End If
        ' LiveSupport is expanded here, ahead of the listing sections. The check at the end of the
        ' method then finds nothing left to do unless a later step has inserted the token again.
        If InStr(sinfo, "[[LiveSupport]]", CompareMethod.Text) > 0 Then
            objTemplate = New clsTemplate
            ' excludeCache is set on each new clsTemplate before any REP_ call, so every template
            ' widget sees the caller's choice.
            objTemplate.excludeCache = excludeCache
            sinfo = Replace(sinfo, "[[LiveSupport]]", objTemplate.REP_Live_Support())
        End If
        If InStr(sinfo, "[[DisplayBusinessPics]]", CompareMethod.Text) > 0 Then
            objBusiness = New clsBusiness
            ' The first argument is the only thing that separates the Pics token (False) from the
            ' Name token (True).
            sinfo = Replace(sinfo, "[[DisplayBusinessPics]]", objBusiness.PUB_Business_Listing(False, bBasic))
        End If
        If InStr(sinfo, "[[DisplayBusinessName]]", CompareMethod.Text) > 0 Then
            objBusiness = New clsBusiness
            sinfo = Replace(sinfo, "[[DisplayBusinessName]]", objBusiness.PUB_Business_Listing(True, bBasic))
        End If

        ' ---------------------------------------------------------------------------------------
        '           TOP 5 MODULES SECTIONS
        ' ---------------------------------------------------------------------------------------

        If InStr(sinfo, "[[DisplayTop5Articles||", CompareMethod.Text) > 0 Then
            objArticles = New clsArticles
            ' Every listing section works the same way. Find the first occurrence of the prefix,
            ' take the two characters right after "||" as the count, then replace both the plain
            ' form and the "|Simple" form for that exact count. Example:
            ' "[[DisplayTop5Articles||10|Simple]]" gives strBlock "10". The plain key "...||10]]"
            ' is absent, and the Simple key is replaced with PUB_Articles_Newest_Simple(10).
            iPosition = InStr(sinfo, "[[DisplayTop5Articles||", CompareMethod.Text) + Len("[[DisplayTop5Articles||")
            ' The count must be exactly two digits. "||5]]" gives strBlock "5]", CLng throws, both
            ' Replace lines are skipped under Resume Next, and the token stays. Only the first
            ' occurrence's count is read, so if the text also holds "||08", that variant is left
            ' unexpanded.
            strBlock = Mid(sinfo, iPosition, 2)
            ' InStr above compares case-insensitively, but Replace here uses the default binary
            ' compare. A token written in different letter case is detected but not replaced.
            sinfo = Replace(sinfo, "[[DisplayTop5Articles||" & strBlock & "]]", objArticles.PUB_Articles_Newest(CLng(strBlock), bBasic))
            sinfo = Replace(sinfo, "[[DisplayTop5Articles||" & strBlock & "|Simple]]", objArticles.PUB_Articles_Newest_Simple(CLng(strBlock), bBasic))
        End If
        If InStr(sinfo, "[[DisplayTop5Auctions||", CompareMethod.Text) > 0 Then
            objAuction = New clsAuction
            iPosition = InStr(sinfo, "[[DisplayTop5Auctions||", CompareMethod.Text) + Len("[[DisplayTop5Auctions||")
            strBlock = Mid(sinfo, iPosition, 2)
            sinfo = Replace(sinfo, "[[DisplayTop5Auctions||" & strBlock & "]]", objAuction.PUB_Auctions_Newest(CLng(strBlock), bBasic))
            sinfo = Replace(sinfo, "[[DisplayTop5Auctions||" & strBlock & "|Simple]]", objAuction.PUB_Auctions_Newest_Simple(CLng(strBlock), bBasic))
        End If
        If InStr(sinfo, "[[DisplayFeaturedAuctions||", CompareMethod.Text) > 0 Then
            objAuction = New clsAuction
            iPosition = InStr(sinfo, "[[DisplayFeaturedAuctions||", CompareMethod.Text) + Len("[[DisplayFeaturedAuctions||")
            strBlock = Mid(sinfo, iPosition, 2)
            ' Featured auctions have only the plain form. A "|Simple" variant of this token is not
            ' replaced.
            sinfo = Replace(sinfo, "[[DisplayFeaturedAuctions||" & strBlock & "]]", objAuction.PUB_Auctions_Newest_Featured(CLng(strBlock), bBasic))
        End If
        If InStr(sinfo, "[[DisplayTop5Blogs||", CompareMethod.Text) > 0 Then
            objBlogs = New clsBlogs
            iPosition = InStr(sinfo, "[[DisplayTop5Blogs||", CompareMethod.Text) + Len("[[DisplayTop5Blogs||")
            strBlock = Mid(sinfo, iPosition, 2)
            sinfo = Replace(sinfo, "[[DisplayTop5Blogs||" & strBlock & "]]", objBlogs.PUB_Blogs_Newest(CLng(strBlock), bBasic))
            sinfo = Replace(sinfo, "[[DisplayTop5Blogs||" & strBlock & "|Simple]]", objBlogs.PUB_Blogs_Newest_Simple(CLng(strBlock), bBasic))
        End If
        If InStr(sinfo, "[[DisplayTop5Business||", CompareMethod.Text) > 0 Then
            objBusiness = New clsBusiness
            iPosition = InStr(sinfo, "[[DisplayTop5Business||", CompareMethod.Text) + Len("[[DisplayTop5Business||")
            strBlock = Mid(sinfo, iPosition, 2)
            sinfo = Replace(sinfo, "[[DisplayTop5Business||" & strBlock & "]]", objBusiness.PUB_Business_Newest(CLng(strBlock), bBasic))
            sinfo = Replace(sinfo, "[[DisplayTop5Business||" & strBlock & "|Simple]]", objBusiness.PUB_Business_Newest_Simple(CLng(strBlock), bBasic))
        End If
        If InStr(sinfo, "[[DisplayFeaturedBusiness||", CompareMethod.Text) > 0 Then
            objBusiness = New clsBusiness
            iPosition = InStr(sinfo, "[[DisplayFeaturedBusiness||", CompareMethod.Text) + Len("[[DisplayFeaturedBusiness||")
            strBlock = Mid(sinfo, iPosition, 2)
            sinfo = Replace(sinfo, "[[DisplayFeaturedBusiness||" & strBlock & "]]", objBusiness.PUB_Business_Newest_Featured(CLng(strBlock), bBasic))
        End If
        If InStr(sinfo, "[[DisplayTop5Classifieds||", CompareMethod.Text) > 0 Then
            objClassifieds = New clsClassifieds
            iPosition = InStr(sinfo, "[[DisplayTop5Classifieds||", CompareMethod.Text) + Len("[[DisplayTop5Classifieds||")
            strBlock = Mid(sinfo, iPosition, 2)
            sinfo = Replace(sinfo, "[[DisplayTop5Classifieds||" & strBlock & "]]", objClassifieds.PUB_Classifieds_Newest(CLng(strBlock), bBasic))
            sinfo = Replace(sinfo, "[[DisplayTop5Classifieds||" & strBlock & "|Simple]]", objClassifieds.PUB_Classifieds_Newest_Simple(CLng(strBlock), bBasic))
        End If
        If InStr(sinfo, "[[DisplayTop5Discounts||", CompareMethod.Text) > 0 Then
            objDiscounts = New clsDiscounts
            iPosition = InStr(sinfo, "[[DisplayTop5Discounts||", CompareMethod.Text) + Len("[[DisplayTop5Discounts||")
            strBlock = Mid(sinfo, iPosition, 2)
            ' Discounts take only the count: no bBasic argument and no "|Simple" form.
            sinfo = Replace(sinfo, "[[DisplayTop5Discounts||" & strBlock & "]]", objDiscounts.PUB_Discounts_Newest(CLng(strBlock)))
        End If
        If InStr(sinfo, "[[DisplayFeaturedClassifieds||", CompareMethod.Text) > 0 Then
            objClassifieds = New clsClassifieds
            iPosition = InStr(sinfo, "[[DisplayFeaturedClassifieds||", CompareMethod.Text) + Len("[[DisplayFeaturedClassifieds||")
            strBlock = Mid(sinfo, iPosition, 2)
            sinfo = Replace(sinfo, "[[DisplayFeaturedClassifieds||" & strBlock & "]]", objClassifieds.PUB_Classifieds_Newest_Featured(CLng(strBlock), bBasic))
        End If
        If InStr(sinfo, "[[DisplayTop5Events||", CompareMethod.Text) > 0 Then
            objEvents = New clsEvents
            iPosition = InStr(sinfo, "[[DisplayTop5Events||", CompareMethod.Text) + Len("[[DisplayTop5Events||")
            strBlock = Mid(sinfo, iPosition, 2)
            sinfo = Replace(sinfo, "[[DisplayTop5Events||" & strBlock & "]]", objEvents.PUB_Events_Newest(CLng(strBlock), bBasic))
            sinfo = Replace(sinfo, "[[DisplayTop5Events||" & strBlock & "|Simple]]", objEvents.PUB_Events_Newest_Simple(CLng(strBlock), bBasic))
        End If
        If InStr(sinfo, "[[DisplayTop5FAQs||", CompareMethod.Text) > 0 Then
            objFaq = New clsFaq
            iPosition = InStr(sinfo, "[[DisplayTop5FAQs||", CompareMethod.Text) + Len("[[DisplayTop5FAQs||")
            strBlock = Mid(sinfo, iPosition, 2)
            sinfo = Replace(sinfo, "[[DisplayTop5FAQs||" & strBlock & "]]", objFaq.PUB_FAQ_Newest(CLng(strBlock), bBasic))
            sinfo = Replace(sinfo, "[[DisplayTop5FAQs||" & strBlock & "|Simple]]", objFaq.PUB_FAQ_Newest_Simple(CLng(strBlock), bBasic))
        End If
        If InStr(sinfo, "[[DisplayTop5Files||", CompareMethod.Text) > 0 Then
            objLibrary = New clsLibrary
            iPosition = InStr(sinfo, "[[DisplayTop5Files||", CompareMethod.Text) + Len("[[DisplayTop5Files||")
            strBlock = Mid(sinfo, iPosition, 2)
            ' Files and PFiles call the same library methods. The only difference is the second
            ' argument: "DatePosted" here, "Downloads" in the PFiles section.
            sinfo = Replace(sinfo, "[[DisplayTop5Files||" & strBlock & "]]", objLibrary.PUB_Library_Newest(CLng(strBlock), "DatePosted", bBasic))
            sinfo = Replace(sinfo, "[[DisplayTop5Files||" & strBlock & "|Simple]]", objLibrary.PUB_Library_Newest_Simple(CLng(strBlock), "DatePosted", bBasic))
        End If
        If InStr(sinfo, "[[DisplayTop5Forums||", CompareMethod.Text) > 0 Then
            objForums = New clsForums
            iPosition = InStr(sinfo, "[[DisplayTop5Forums||", CompareMethod.Text) + Len("[[DisplayTop5Forums||")
            strBlock = Mid(sinfo, iPosition, 2)
            sinfo = Replace(sinfo, "[[DisplayTop5Forums||" & strBlock & "]]", objForums.PUB_Forums_Newest(CLng(strBlock), bBasic))
            sinfo = Replace(sinfo, "[[DisplayTop5Forums||" & strBlock & "|Simple]]", objForums.PUB_Forums_Newest_Simple(CLng(strBlock), bBasic))
        End If
        If InStr(sinfo, "[[DisplayTop5Jobs||", CompareMethod.Text) > 0 Then
            objJobs = New clsJobs
            iPosition = InStr(sinfo, "[[DisplayTop5Jobs||", CompareMethod.Text) + Len("[[DisplayTop5Jobs||")
            strBlock = Mid(sinfo, iPosition, 2)
            sinfo = Replace(sinfo, "[[DisplayTop5Jobs||" & strBlock & "]]", objJobs.PUB_Jobs_Newest(CLng(strBlock), bBasic))
            sinfo = Replace(sinfo, "[[DisplayTop5Jobs||" & strBlock & "|Simple]]", objJobs.PUB_Jobs_Newest_Simple(CLng(strBlock), bBasic))
        End If
        If InStr(sinfo, "[[DisplayTop5Links||", CompareMethod.Text) > 0 Then
            objLinks = New clsLinks
            iPosition = InStr(sinfo, "[[DisplayTop5Links||", CompareMethod.Text) + Len("[[DisplayTop5Links||")
            strBlock = Mid(sinfo, iPosition, 2)
            sinfo = Replace(sinfo, "[[DisplayTop5Links||" & strBlock & "]]", objLinks.PUB_Links_Newest(CLng(strBlock), "DatePosted", bBasic))
            sinfo = Replace(sinfo, "[[DisplayTop5Links||" & strBlock & "|Simple]]", objLinks.PUB_Links_Newest_Simple(CLng(strBlock), "DatePosted", bBasic))
        End If
        If InStr(sinfo, "[[DisplayTop5News||", CompareMethod.Text) > 0 Then
            objNews = New clsNews
            iPosition = InStr(sinfo, "[[DisplayTop5News||", CompareMethod.Text) + Len("[[DisplayTop5News||")
            strBlock = Mid(sinfo, iPosition, 2)
            ' News is the other listing called with just the count and no bBasic.
            sinfo = Replace(sinfo, "[[DisplayTop5News||" & strBlock & "]]", objNews.PUB_News_Newest(CLng(strBlock)))
            sinfo = Replace(sinfo, "[[DisplayTop5News||" & strBlock & "|Simple]]", objNews.PUB_News_Newest_Simple(CLng(strBlock)))
        End If
        If InStr(sinfo, "[[DisplayTop5Products||", CompareMethod.Text) > 0 Then
            objShopMall = New clsShopMall
            iPosition = InStr(sinfo, "[[DisplayTop5Products||", CompareMethod.Text) + Len("[[DisplayTop5Products||")
            strBlock = Mid(sinfo, iPosition, 2)
            sinfo = Replace(sinfo, "[[DisplayTop5Products||" & strBlock & "]]", objShopMall.PUB_Shopmall_Newest(CLng(strBlock), bBasic))
            sinfo = Replace(sinfo, "[[DisplayTop5Products||" & strBlock & "|Simple]]", objShopMall.PUB_Shopmall_Newest_Simple(CLng(strBlock), bBasic))
        End If
        If InStr(sinfo, "[[DisplayTop5Profiles||", CompareMethod.Text) > 0 Then
            objProfiles = New clsProfiles
            iPosition = InStr(sinfo, "[[DisplayTop5Profiles||", CompareMethod.Text) + Len("[[DisplayTop5Profiles||")
            strBlock = Mid(sinfo, iPosition, 2)
            sinfo = Replace(sinfo, "[[DisplayTop5Profiles||" & strBlock & "]]", objProfiles.PUB_Profiles_Newest(CLng(strBlock), bBasic))
            sinfo = Replace(sinfo, "[[DisplayTop5Profiles||" & strBlock & "|Simple]]", objProfiles.PUB_Profiles_Newest_Simple(CLng(strBlock), bBasic))
        End If
        If InStr(sinfo, "[[DisplayTop5Properties||", CompareMethod.Text) > 0 Then
            objRealEstate = New clsRealEstate
            iPosition = InStr(sinfo, "[[DisplayTop5Properties||", CompareMethod.Text) + Len("[[DisplayTop5Properties||")
            strBlock = Mid(sinfo, iPosition, 2)
            ' Property listings take a third argument, fixed here at 0.
            sinfo = Replace(sinfo, "[[DisplayTop5Properties||" & strBlock & "]]", objRealEstate.PUB_RState_Newest(CLng(strBlock), bBasic, 0))
            sinfo = Replace(sinfo, "[[DisplayTop5Properties||" & strBlock & "|Simple]]", objRealEstate.PUB_RState_Newest_Simple(CLng(strBlock), bBasic, 0))
        End If
        If InStr(sinfo, "[[DisplayTop5Vouchers||", CompareMethod.Text) > 0 Then
            objVouchers = New clsVouchers
            iPosition = InStr(sinfo, "[[DisplayTop5Vouchers||", CompareMethod.Text) + Len("[[DisplayTop5Vouchers||")
            strBlock = Mid(sinfo, iPosition, 2)
            sinfo = Replace(sinfo, "[[DisplayTop5Vouchers||" & strBlock & "]]", objVouchers.PUB_Vouchers_Newest(CLng(strBlock), bBasic))
            sinfo = Replace(sinfo, "[[DisplayTop5Vouchers||" & strBlock & "|Simple]]", objVouchers.PUB_Vouchers_Newest_Simple(CLng(strBlock), bBasic))
        End If
        If InStr(sinfo, "[[DisplayTopUserPages||", CompareMethod.Text) > 0 Then
            objUserPages = New clsUserPages
            iPosition = InStr(sinfo, "[[DisplayTopUserPages||", CompareMethod.Text) + Len("[[DisplayTopUserPages||")
            strBlock = Mid(sinfo, iPosition, 2)
            sinfo = Replace(sinfo, "[[DisplayTopUserPages||" & strBlock & "]]", objUserPages.PUB_Newest_Sites(CLng(strBlock), bBasic))
        End If
        If InStr(sinfo, "[[DisplayTop5PFiles||", CompareMethod.Text) > 0 Then
            objLibrary = New clsLibrary
            iPosition = InStr(sinfo, "[[DisplayTop5PFiles||", CompareMethod.Text) + Len("[[DisplayTop5PFiles||")
            strBlock = Mid(sinfo, iPosition, 2)
            sinfo = Replace(sinfo, "[[DisplayTop5PFiles||" & strBlock & "]]", objLibrary.PUB_Library_Newest(CLng(strBlock), "Downloads", bBasic))
            sinfo = Replace(sinfo, "[[DisplayTop5PFiles||" & strBlock & "|Simple]]", objLibrary.PUB_Library_Newest_Simple(CLng(strBlock), "Downloads", bBasic))
        End If
        If InStr(sinfo, "[[DisplayRandomBusiness||", CompareMethod.Text) > 0 Then
            objBusiness = New clsBusiness
            iPosition = InStr(sinfo, "[[DisplayRandomBusiness||", CompareMethod.Text) + Len("[[DisplayRandomBusiness||")
            strBlock = Mid(sinfo, iPosition, 2)
            ' The raw two characters go to the business random methods as a string, so no numeric
            ' conversion can fail in this method for this token.
            sinfo = Replace(sinfo, "[[DisplayRandomBusiness||" & strBlock & "]]", objBusiness.PUB_Business_Random(strBlock, bBasic))
            sinfo = Replace(sinfo, "[[DisplayRandomBusiness||" & strBlock & "|Simple]]", objBusiness.PUB_Business_Random_Simple(strBlock, bBasic))
        End If
        If InStr(sinfo, "[[DisplayRandomBusinessPics||", CompareMethod.Text) > 0 Then
            objBusiness = New clsBusiness
            iPosition = InStr(sinfo, "[[DisplayRandomBusinessPics||", CompareMethod.Text) + Len("[[DisplayRandomBusinessPics||")
            strBlock = Mid(sinfo, iPosition, 2)
            sinfo = Replace(sinfo, "[[DisplayRandomBusinessPics||" & strBlock & "]]", objBusiness.PUB_Business_Random_Pics(strBlock))
        End If
        If InStr(sinfo, "[[DisplayRandomProfiles||", CompareMethod.Text) > 0 Then
            objProfiles = New clsProfiles
            iPosition = InStr(sinfo, "[[DisplayRandomProfiles||", CompareMethod.Text) + Len("[[DisplayRandomProfiles||")
            strBlock = Mid(sinfo, iPosition, 2)
            ' Val does not throw: Val("5]") is 5. The replace key, though, is still built from
            ' "5]", giving "[[DisplayRandomProfiles||5]]]", which only matches when another "]"
            ' follows. So a one-digit count still leaves the token in place.
            sinfo = Replace(sinfo, "[[DisplayRandomProfiles||" & strBlock & "]]", objProfiles.PUB_Profiles_Random(Val(strBlock), bBasic))
        End If
        If InStr(sinfo, "[[Ads|", CompareMethod.Text) > 0 Then
            objTemplate = New clsTemplate
            objTemplate.excludeCache = excludeCache
            ' Loads every ad zone name (ModuleID '2'). Only tokens whose text after "[[Ads|"
            ' equals a stored ZoneName are expanded; tokens naming an unknown zone remain.
            ds = control.ExecuteSQL(1, "SELECT ZoneName FROM TargetZones WHERE ModuleID='2' ORDER BY ZoneName")
            For Each dr In ds.Tables(0).Rows
                sUniqueID = component.openNull(dr("ZoneName"), False)
                ' The presence check uses the prefix without "]]", so zone "Top" also matches
                ' inside "[[Ads|TopBanner". That is harmless, because Replace needs the exact
                ' "[[Ads|Top]]".
                If InStr(sinfo, "[[Ads|" & sUniqueID, CompareMethod.Text) > 0 Then sinfo = Replace(sinfo, "[[Ads|" & sUniqueID & "]]", objTemplate.REP_Ad_Server(sUniqueID, iModuleID))
            Next
            ds.Dispose()
        End If
        If InStr(sinfo, "[[CR|", CompareMethod.Text) > 0 Then
            objTemplate = New clsTemplate
            objTemplate.excludeCache = excludeCache
            ' Same scheme as the ad zones, but for content rotator zones stored under ModuleID
            ' '1'. Each exact "[[CR|zone]]" is expanded with REP_Content_Rotator.
            ds = control.ExecuteSQL(1, "SELECT * FROM TargetZones WHERE ModuleID='1' ORDER BY ZoneName")
            For Each dr In ds.Tables(0).Rows
                sUniqueID = component.openNull(dr("ZoneName"), False)
                If InStr(sinfo, "[[CR|" & sUniqueID, CompareMethod.Text) > 0 Then sinfo = Replace(sinfo, "[[CR|" & sUniqueID & "]]", objTemplate.REP_Content_Rotator(sUniqueID, iModuleID))
            Next
            ds.Dispose()
        End If
        If InStr(sinfo, "[[DisplayRandomPictures]]", CompareMethod.Text) > 0 Then
            objProfiles = New clsProfiles
            sinfo = Replace(sinfo, "[[DisplayRandomPictures]]", objProfiles.PUB_Profiles_Random_Pictures())
        End If
        If InStr(sinfo, "[[Categories||", CompareMethod.Text) > 0 Then
            iPosition = InStr(sinfo, "[[Categories||", CompareMethod.Text) + Len("[[Categories||")
            ' Categories use the same two-character count scheme, but the markup comes from
            ' component.Category_Layout_Load, and Val turns a non-numeric count into 0 instead of
            ' throwing.
            strBlock = Mid(sinfo, iPosition, 2)
            sinfo = Replace(sinfo, "[[Categories||" & strBlock & "]]", component.Category_Layout_Load(Val(strBlock), ""))
        End If
        ' The remaining widgets are tried only when both "[[" and "]]" are still present after all
        ' the expansions above.
        If InStr(sinfo, "]]", CompareMethod.Text) > 0 And InStr(sinfo, "[[", CompareMethod.Text) > 0 Then
            objTemplate = New clsTemplate

            objTemplate.excludeCache = excludeCache

            If InStr(sinfo, "[[LiveSupport]]", CompareMethod.Text) > 0 Then sinfo = Replace(sinfo, "[[LiveSupport]]", objTemplate.REP_Live_Support())
            ' Several widgets are skipped when iModuleID is 7, and their tokens then stay in the
            ' text. For module 7 only LiveSupport, AffiliateInfo, SiteStats, AffiliateStats,
            ' SiteLogo and SearchEngine are still expanded.
            If InStr(sinfo, "[[MemberStats]]", CompareMethod.Text) > 0 And iModuleID <> 7 Then sinfo = Replace(sinfo, "[[MemberStats]]", objTemplate.REP_Members_Stats())
            If InStr(sinfo, "[[AffiliateInfo]]", CompareMethod.Text) > 0 Then sinfo = Replace(sinfo, "[[AffiliateInfo]]", objTemplate.REP_Affiliate_Name())
            If InStr(sinfo, "[[Members]]", CompareMethod.Text) > 0 And iModuleID <> 7 Then sinfo = Replace(sinfo, "[[Members]]", objTemplate.REP_Members_Newest())
            If InStr(sinfo, "[[AccountMenu]]", CompareMethod.Text) > 0 And iModuleID <> 7 Then sinfo = Replace(sinfo, "[[AccountMenu]]", objTemplate.REP_Account_Menu(iModuleID))
            ' The calendar gets the string "84" as its argument in every case.
            If InStr(sinfo, "[[Calendar]]", CompareMethod.Text) > 0 And iModuleID <> 7 Then sinfo = Replace(sinfo, "[[Calendar]]", objTemplate.REP_Calendar("84"))
            If InStr(sinfo, "[[Friends]]", CompareMethod.Text) > 0 And iModuleID <> 7 Then sinfo = Replace(sinfo, "[[Friends]]", objTemplate.REP_Friends())
            If InStr(sinfo, "[[Polls]]", CompareMethod.Text) > 0 And iModuleID <> 7 Then sinfo = Replace(sinfo, "[[Polls]]", objTemplate.REP_Polls())
            If InStr(sinfo, "[[SiteStats]]", CompareMethod.Text) > 0 Then sinfo = Replace(sinfo, "[[SiteStats]]", objTemplate.REP_Site_Stats())
            If InStr(sinfo, "[[Stocks]]", CompareMethod.Text) > 0 And iModuleID <> 7 Then sinfo = Replace(sinfo, "[[Stocks]]", objTemplate.REP_Stocks())
            If InStr(sinfo, "[[WhosOn]]", CompareMethod.Text) > 0 And iModuleID <> 7 Then sinfo = Replace(sinfo, "[[WhosOn]]", objTemplate.REP_Whos_Online())
            If InStr(sinfo, "[[UnreadMessages]]", CompareMethod.Text) > 0 And iModuleID <> 7 Then sinfo = Replace(sinfo, "[[UnreadMessages]]", objTemplate.REP_Messenger_Unread())
            If InStr(sinfo, "[[AffiliateStats]]", CompareMethod.Text) > 0 Then sinfo = Replace(sinfo, "[[AffiliateStats]]", objTemplate.REP_Affiliate_Stats())
            If InStr(sinfo, "[[ViewCart]]", CompareMethod.Text) > 0 And iModuleID <> 7 Then sinfo = Replace(sinfo, "[[ViewCart]]", objTemplate.REP_View_Cart())
            If InStr(sinfo, "[[Newsletters]]", CompareMethod.Text) > 0 And iModuleID <> 7 Then sinfo = Replace(sinfo, "[[Newsletters]]", objTemplate.REP_Newsletters())
            If InStr(sinfo, "[[PortalList]]", CompareMethod.Text) > 0 And iModuleID <> 7 Then sinfo = Replace(sinfo, "[[PortalList]]", objTemplate.REP_Portal_List())
            If InStr(sinfo, "[[SiteLogo]]", CompareMethod.Text) > 0 Then sinfo = Replace(sinfo, "[[SiteLogo]]", objTemplate.REP_Site_Logo())
            If InStr(sinfo, "[[SearchEngine]]", CompareMethod.Text) > 0 Then sinfo = Replace(sinfo, "[[SearchEngine]]", objTemplate.REP_Search_Engine())
            ' For module 7 no site menu token is expanded. Otherwise the digit in [[SiteMenuN]] is
            ' passed to REP_Site_Menu as the menu number (1 to 7), with the current module and
            ' False.
            If iModuleID <> 7 Then
                If InStr(sinfo, "[[SiteMenu1]]", CompareMethod.Text) > 0 Then sinfo = Replace(sinfo, "[[SiteMenu1]]", objTemplate.REP_Site_Menu(1, iModuleID, False))
                If InStr(sinfo, "[[SiteMenu2]]", CompareMethod.Text) > 0 Then sinfo = Replace(sinfo, "[[SiteMenu2]]", objTemplate.REP_Site_Menu(2, iModuleID, False))
                If InStr(sinfo, "[[SiteMenu3]]", CompareMethod.Text) > 0 Then sinfo = Replace(sinfo, "[[SiteMenu3]]", objTemplate.REP_Site_Menu(3, iModuleID, False))
                If InStr(sinfo, "[[SiteMenu4]]", CompareMethod.Text) > 0 Then sinfo = Replace(sinfo, "[[SiteMenu4]]", objTemplate.REP_Site_Menu(4, iModuleID, False))
                If InStr(sinfo, "[[SiteMenu5]]", CompareMethod.Text) > 0 Then sinfo = Replace(sinfo, "[[SiteMenu5]]", objTemplate.REP_Site_Menu(5, iModuleID, False))
                If InStr(sinfo, "[[SiteMenu6]]", CompareMethod.Text) > 0 Then sinfo = Replace(sinfo, "[[SiteMenu6]]", objTemplate.REP_Site_Menu(6, iModuleID, False))
                If InStr(sinfo, "[[SiteMenu7]]", CompareMethod.Text) > 0 Then sinfo = Replace(sinfo, "[[SiteMenu7]]", objTemplate.REP_Site_Menu(7, iModuleID, False))
            End If
        End If

        ' The return value is sinfo. Any token not matched above, or whose step failed, passes
        ' through unchanged.
        Replace_Functions = sinfo

    End Function

    ''' <summary>
    ''' Fills member fields for UserId, then the voucher print token, then the invoice table for the
    ''' invoice id held in session, and returns the edited text. There is no error handler here, so
    ''' a failing query or column lookup raises to the caller.
    ''' </summary>
    Public Function Replace_Fields(ByVal sText As String, ByVal UserId As String, Optional ByVal sUniqueID As String = "", Optional ByVal bBoolean As Boolean = False) As String
        Dim sFieldValue As String, ds As DataSet, ds2 As DataSet, i As Integer, dr, dr2 As DataRow
        Dim myStringBlock As New StringBlock, dTotal As Double, dItemPrice As Double, objVouchers As clsVouchers
        ds = New DataSet
        ' Selects every Members column, so any column can be used as a token without changing this
        ' code.
        ds = control.ExecuteSQL(1, "SELECT * FROM Members WHERE UserID='" & component.FixWord(UserId) & "'")
        ' If no member row is found, all member tokens stay in the text and the voucher and
        ' invoice steps still run.
        If ds.Tables(0).Rows.Count > 0 Then
            For i = 0 To ds.Tables(0).Columns.Count - 1
                ' Builds a token per column. Example: a column named Email gives
                ' "[[Members.Email]]", which is replaced with that row's Email value as a string.
                ' The check is case-insensitive, but the Replace is binary, so the token's case
                ' must match the column name exactly.
                If InStr(sText, "[[Members." & component.openNull(ds.Tables(0).Columns(i).ColumnName, False) & "]]", CompareMethod.Text) > 0 Then
                    sText = Replace(sText, "[[Members." & component.openNull(ds.Tables(0).Columns(i).ColumnName, False) & "]]", component.openNull(ds.Tables(0).Rows(0).Item(ds.Tables(0).Columns(i).ColumnName), False))
                End If
            Next
            ' These short forms require the Members table to have FirstName, LastName and
            ' AffiliateID columns. Item raises if one of them is missing.
            If InStr(sText, "[[FirstName]]", CompareMethod.Text) > 0 Then
                sText = Replace(sText, "[[FirstName]]", component.openNull(ds.Tables(0).Rows(0).Item("FirstName"), False))
            End If
            If InStr(sText, "[[LastName]]", CompareMethod.Text) > 0 Then
                sText = Replace(sText, "[[LastName]]", component.openNull(ds.Tables(0).Rows(0).Item("LastName"), False))
            End If
            If InStr(sText, "[[AffiliateID]]", CompareMethod.Text) > 0 Then
                sText = Replace(sText, "[[AffiliateID]]", component.openNull(ds.Tables(0).Rows(0).Item("AffiliateID"), False))
            End If
        End If
        ds.Dispose()
        ' The voucher token is handled only when a unique id was passed; with an empty id,
        ' [[Voucher.Print]] is left as is.
        If sUniqueID <> "" Then
            If InStr(sText, "[[Voucher.Print]]", CompareMethod.Text) > 0 Then
                ' When bBoolean is True, the printed voucher is embedded directly. Otherwise a
                ' link to vouchers.aspx is built, carrying the id URL-encoded as CartID.
                If bBoolean = True Then
                    objVouchers = New clsVouchers
                    sText = Replace(sText, "[[Voucher.Print]]", objVouchers.USR_Vouchers_Print(sUniqueID))
                Else
                    sText = Replace(sText, "[[Voucher.Print]]", component.insHref(component.GetSiteDomain() & "vouchers.aspx?DoAction=Print&CartID=" & clsEncoding.UrlEncode(sUniqueID), "Click here to view your voucher", "", True, "", "", "", "", "", True, ""))
                End If
            End If
        End If

        ' ---------------------------------------------------------------------------------------
        '           Invoices
        ' ---------------------------------------------------------------------------------------

        If InStr(sText, "[[Invoices.Display_Invoice]]", CompareMethod.Text) > 0 And CStr(Current.Session("InvoiceID")) <> "" Then
            ' Joins the invoice with its product lines and sorts them by product name. The session
            ' id goes through FixWord because it is concatenated into the SQL.
            ds = control.ExecuteSQL(1, "SELECT IP.ProductID,IP.InvoiceProductID,IP.UnitPrice,IP.RecurringPrice,IP.RecurringCycle,IP.Quantity,IP.ProductName FROM Invoices AS INV,Invoices_Products AS IP WHERE INV.InvoiceID=IP.InvoiceID AND INV.InvoiceID='" & component.FixWord(CStr(Current.Session("InvoiceID"))) & "' ORDER BY IP.ProductName")
            ' With no product lines nothing is sent to myStringBlock, and the token is still
            ' replaced at the end with the block's HTMLsource.
            If ds.Tables(0).Rows.Count > 0 Then
                myStringBlock.Send("<table class=""FieldsetBox"" width=""500"" align=""center"" border=""0"" cellpadding=""0"" cellspacing=""0"">")
                myStringBlock.Send("<tr class=""FieldsetBoxTitle"">")
                myStringBlock.Send("<td width=""290"">" & component.LangText("Product Name", True) & "</td>")
                myStringBlock.Send("<td width=""80"" align=""center"">" & component.LangText("Unit Price", True) & "</td>")
                myStringBlock.Send("<td width=""50"" align=""center"">" & component.LangText("Qty", True) & "</td>")
                myStringBlock.Send("<td width=""80"" align=""center"">" & component.LangText("Total", True) & "</td>")
                myStringBlock.Send("</tr>")
                For Each dr In ds.Tables(0).Rows
                    ' The line total is (UnitPrice + RecurringPrice) * Quantity, with each value
                    ' read through Val, so null or non-numeric text counts as 0. Example: 10, 2.5
                    ' and 3 give (10 + 2.5) * 3 = 37.5.
                    dItemPrice = (Val(component.openNull(dr("UnitPrice"), False)) + Val(component.openNull(dr("RecurringPrice"), False))) * Val(component.openNull(dr("Quantity"), False))
                    ' The hidden field subprice<InvoiceProductID> holds the per-unit figure (12.5
                    ' in the example), while the cell id itemprice<InvoiceProductID> holds the
                    ' line total. Both give page elements a fixed id per invoice line.
                    myStringBlock.Send(component.insHidden("subprice" & component.openNull(dr("InvoiceProductID"), False), Val(component.openNull(dr("UnitPrice"), False)) + Val(component.openNull(dr("RecurringPrice"), False)), ""))
                    myStringBlock.Send("<tr id=""Product" & component.openNull(dr("ProductID"), False) & """>")
                    myStringBlock.Send("<td valign=""top"">")
                    myStringBlock.Send(component.openNull(dr("ProductName"), False))
                    ' Custom shop-cart fields are rendered under the name only for lines that have
                    ' a ProductID.
                    If component.openNull(dr("ProductID"), False) <> "" Then
                        myStringBlock.Send("<br/>")
                        myStringBlock.Send(component.Custom_Fields_ShopCart(component.openNull(dr("InvoiceProductID"), False), component.openNull(dr("ProductID"), False)))
                    End If
                    myStringBlock.Send("</td>")
                    myStringBlock.Send("<td align=""center"" valign=""top"">" & component.Format_Currency(Val(component.openNull(dr("UnitPrice"), False)) + Val(component.openNull(dr("RecurringPrice"), False))) & "</td>")
                    myStringBlock.Send("<td align=""center"" valign=""top"">" & component.openNull(dr("Quantity"), False) & "</td>")
                    myStringBlock.Send("<td align=""center"" valign=""top"" id=""itemprice" & component.openNull(dr("InvoiceProductID"), False) & """>" & component.Format_Currency(dItemPrice) & "</td>")
                    myStringBlock.Send("</tr>")
                    ' dTotal starts at 0 and sums the line totals, so the grand total is the sum
                    ' of all lines: 37.5 plus 20 gives 57.5.
                    dTotal = dTotal + dItemPrice
                Next
                ds2 = New DataSet
                ' Loads the invoice's custom field values stored under ModuleID '41' for the
                ' current portal, keyed by the session InvoiceID.
                ds2 = control.ExecuteSQL(1, "SELECT FieldValue FROM CustomFieldUsers WHERE UniqueID='" & component.FixWord(CStr(Current.Session("InvoiceID"))) & "' AND ModuleID='41' AND PortalID='" & component.intPortalID & "'")
                For Each dr2 In ds2.Tables(0).Rows
                    ' dr still holds the last product row from the loop above. Every extra row's
                    ' id is therefore that product's ProductID with "2" appended.
                    myStringBlock.Send("<tr id=""Product" & component.openNull(dr("ProductID"), False) & "2"">")
                    ' Each custom field value is HTML-encoded and shown as an indented row
                    ' spanning all four columns.
                    myStringBlock.Send("<td valign=""top"" colspan=""4""><span style=""padding-left:20px"">" & System.Web.HttpUtility.HtmlEncode(component.openNull(dr2("FieldValue"), False)) & "</span></td>")
                    myStringBlock.Send("</tr>")
                Next
                ds2.Dispose()
                myStringBlock.Send("<tr>")
                ' The empty NewProductList container and the idGrandTotal cell give the finished
                ' table fixed element ids.
                myStringBlock.Send("<td colspan=""4""><div id=""NewProductList"" style=""width:500px""></div></td>")
                myStringBlock.Send("</tr><tr class=""FieldsetBoxTitle"">")
                myStringBlock.Send("<td colspan=""3"" align=""right"">" & component.LangText("Grand Total:", True) & "</td>")
                myStringBlock.Send("<td align=""center"" id=""idGrandTotal"">" & component.Format_Currency(dTotal) & "</td>")
                myStringBlock.Send("</tr>")
                myStringBlock.Send("</table>")
            End If
            ds.Dispose()
            ' Every occurrence of the invoice token gets the same table.
            sText = Replace(sText, "[[Invoices.Display_Invoice]]", myStringBlock.HTMLsource)
        End If

        ' Returns the edited copy; tokens with no matching data are left in place.
        Replace_Fields = sText

    End Function
End Class
