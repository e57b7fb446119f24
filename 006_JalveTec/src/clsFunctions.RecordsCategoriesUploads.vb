''' <summary>
''' clsFunctions: the newest-records readers, saving a record from the request, categories
''' and uploads. Values in the SQL below go through FixWord or as parameters @p0, @p1.
''' </summary>
Partial Public Class clsFunctions

#Region "Data readers and records"

    ''' <summary>The readers Data_Table_Reader knows.</summary>
    Public Enum enTable
        Articles
        Auctions
        Blogs
        Business
        CAuction
        Classifieds
        Events
        FAQs
        Files
        Forums
        Jobs
        Links
        News
        Products
        Profiles
        RealEstate
        UserPages
        Vouchers
    End Enum

    ''' <summary>ExecuteSQL modes: 0 runs a statement, anything else reads.</summary>
    Public Enum enRecord
        UpdateRec = 0
        SelectRec = 1
    End Enum

    ''' <summary>
    ''' The statement that reads the intTop newest records of a table for the home page boxes and
    ''' the RSS feeds. strOption is either a column to order by (newest first), e.g. "Visits", or a
    ''' condition starting with " AND " on the table's alias (RE for real estate). strFeatured is a
    ''' condition on PricingOptions AS PO, e.g. "PO.Featured='1' AND PO.UniqueID=CA.AdID AND ...".
    ''' </summary>
    Public Function Data_Table_Reader(ByVal tblType As enTable, ByVal intTop As Long, Optional ByVal strOption As String = "", Optional ByVal strFeatured As String = "") As String
        Dim strAlias As String = ""
        Dim strColumns As String = ""
        Dim strFrom As String = ""
        Dim strWhere As String = ""
        Dim strOrder As String = ""
        Dim strPortal As String = "'" & intPortalID & "'"

        Select Case tblType
            Case enTable.Articles
                strAlias = "ART"
                strColumns = "ART.ArticleID,ART.Headline,ART.Headline_Date,ART.Summary,ART.Author,ART.UserID,ART.CatID,ART.Headline_Date AS DatePosted,CAT.ListUnder," & ISAPI_SQL_Select("ART.ArticleID", 35, False)
                strFrom = "Articles AS ART,Categories AS CAT"
                strWhere = "ART.CatID=CAT.CatID AND ART.Status='1' AND (CAT.Sharing='1' OR ART.PortalID=" & strPortal & ")"
                strOrder = "ART.Headline_Date DESC"
            Case enTable.Auctions
                strAlias = "AA"
                strColumns = "AA.AdID,AA.Title,AA.Description,AA.CatID,AA.CurrentBid,AA.TotalBids,AA.EndDate,AA.DatePosted,AA.UserID,CAT.ListUnder," & Pricing_Select_Tables_SQL("AA.AdID", 31)
                strFrom = "AuctionAds AS AA,Categories AS CAT"
                strWhere = "AA.CatID=CAT.CatID AND AA.Approved='1' AND AA.LinkID=AA.AdID AND AA.EndDate > getDate() AND AA.PortalID=" & strPortal
                strOrder = "AA.DatePosted DESC"
            Case enTable.Blogs
                strAlias = "BG"
                strColumns = "BG.BlogID,BG.BlogName,BG.Message,BG.DatePosted,BG.UserID,M.Username"
                strFrom = "Blog AS BG,Members AS M"
                strWhere = "BG.UserID=M.UserID AND BG.PortalID=" & strPortal
                strOrder = "BG.DatePosted DESC"
            Case enTable.Business
                strAlias = "BL"
                strColumns = "BL.BusinessID,BL.BusinessName,BL.Description,BL.CatID,BL.DatePosted,BL.Visits,BL.UserID,BL.SiteURL,BL.Address,BL.City,BL.State,BL.ZipCode,BL.PhoneNumber,BL.FaxNumber,BL.ContactEmail,CAT.ListUnder,CAT.AccessKeys,CAT.AccessHide," & Pricing_Select_Tables_SQL("BL.BusinessID", 20) & "," & Upload_SQL_Select("BL.BusinessID", 20, "1", "FileName")
                strFrom = "BusinessListings AS BL,Categories AS CAT"
                strWhere = "BL.CatID=CAT.CatID AND BL.Approved='1' AND BL.LinkID=BL.BusinessID AND BL.PortalID=" & strPortal
                strOrder = "BL.DatePosted DESC"
            Case enTable.CAuction
                strAlias = "AU"
                strColumns = "AU.AuctionID,AU.Title,AU.Description,AU.CatID,AU.CurrentBid,AU.TotalBids,AU.StartDate,AU.EndDate,AU.UserID,M.Username," & Upload_SQL_Select("AU.AuctionID", 62, "1", "Filename")
                strFrom = "CAuction AS AU,Members AS M"
                strWhere = "AU.UserID=M.UserID AND AU.Approved='1' AND AU.EndDate > getDate() AND AU.PortalID=" & strPortal
                strOrder = "AU.StartDate DESC"
            Case enTable.Classifieds
                strAlias = "CA"
                strColumns = "CA.AdID,CA.Title,CA.Description,CA.Price,CA.DatePosted,CA.CatID,CA.Visits,M.Username,M.UserID,CAT.ListUnder," & Pricing_Select_Tables_SQL("CA.AdID", 44)
                strFrom = "ClassifiedsAds AS CA,Members AS M,Categories AS CAT"
                strWhere = "CA.UserID=M.UserID AND CA.CatID=CAT.CatID AND CA.Approved='1' AND CA.EndDate > getDate() AND CA.LinkID=CA.AdID AND CA.SoldOut='0' AND CA.PortalID=" & strPortal
                strOrder = "CA.DatePosted DESC"
            Case enTable.Events
                strAlias = "EC"
                strColumns = "EC.*"
                strFrom = "EventCalendar AS EC"
                strWhere = "EC.Approved='1' AND EC.EventDate >= '" & Format(Today, "yyyy-MM-dd") & "' AND (EC.Shared='1' OR EC.PortalID=" & strPortal & ")"
                strOrder = "EC.EventDate,EC.BegTime"
            Case enTable.FAQs
                strAlias = "FQ"
                strColumns = "FQ.*,CAT.ListUnder"
                strFrom = "FAQ AS FQ,Categories AS CAT"
                strWhere = "FQ.CatID=CAT.CatID AND FQ.PortalID=" & strPortal
                strOrder = "FQ.DatePosted DESC"
            Case enTable.Files
                strAlias = "LF"
                strColumns = "LF.*,CAT.ListUnder,CAT.CatType," & Upload_SQL_Select("LF.FileID", 10, "1", "FileName")
                strFrom = "LibrariesFiles AS LF,Categories AS CAT"
                strWhere = "LF.CatID=CAT.CatID AND LF.Approved='1' AND LF.PortalID=" & strPortal
                strOrder = "LF.DatePosted DESC"
            Case enTable.Forums
                strAlias = "FM"
                strColumns = "FM.TopicID,FM.Subject,FM.Message,FM.CatID,FM.DatePosted,FM.Counter,FM.Hits,FM.UserID,M.Username,CAT.ListUnder"
                strFrom = "ForumsMessages AS FM,Members AS M,Categories AS CAT"
                strWhere = "FM.UserID=M.UserID AND FM.CatID=CAT.CatID AND FM.ReplyID='0' AND FM.PortalID=" & strPortal
                strOrder = "FM.DatePosted DESC"
            Case enTable.Jobs
                strAlias = "JL"
                strColumns = "JL.*,JC.CompanyName"
                strFrom = "JobListings AS JL,JobListCompanies AS JC"
                strWhere = "JL.CompanyID=JC.CompanyID AND JL.PortalID=" & strPortal
                strOrder = "JL.DatePosted DESC"
            Case enTable.Links
                strAlias = "LW"
                strColumns = "LW.*"
                strFrom = "LinksWebsites AS LW"
                strWhere = "LW.Approved='1' AND LW.PortalID=" & strPortal
                strOrder = "LW.DatePosted DESC"
            Case enTable.News
                strAlias = "NW"
                strColumns = "NW.*"
                strFrom = "News AS NW"
                strWhere = "NW.PortalID=" & strPortal
                strOrder = "NW.DatePosted DESC"
            Case enTable.Products
                strAlias = "SP"
                strColumns = "SP.*,CAT.ListUnder"
                strFrom = "ShopProducts AS SP,Categories AS CAT"
                strWhere = "SP.CatID=CAT.CatID AND SP.Active='1' AND SP.ModuleID='41' AND SP.PortalID=" & strPortal
                strOrder = "SP.DatePosted DESC"
            Case enTable.Profiles
                strAlias = "P"
                strColumns = "P.ProfileID,P.UserID,P.Views,P.DatePosted,M.Username,M.City,M.State,M.ZipCode,M.Male,M.LastLogin," & Upload_SQL_Select("", 63, "1", "FileName", "P.UserID")
                strFrom = "Profiles AS P,Members AS M"
                strWhere = "P.UserID=M.UserID AND P.Approved='1' AND P.PortalID=" & strPortal
                strOrder = "P.DatePosted DESC"
            Case enTable.RealEstate
                strAlias = "RE"
                strColumns = "RE.*," & Upload_SQL_Select("RE.PropertyID", 32, "1", "FileName")
                strFrom = "RStateProperty AS RE"
                strWhere = "RE.PortalID=" & strPortal
                strOrder = "RE.PropertyID DESC"
            Case enTable.UserPages
                strAlias = "US"
                strColumns = "US.SiteID,US.SiteName,US.Description,US.Visits,US.UserID,US.DateCreated,M.Username"
                strFrom = "UPagesSites AS US,Members AS M"
                strWhere = "US.UserID=M.UserID AND US.PortalID=" & strPortal
                strOrder = "US.DateCreated DESC"
            Case enTable.Vouchers
                strAlias = "VS"
                strColumns = "VS.*"
                strFrom = "Vouchers AS VS"
                strWhere = "VS.BuyEndDate > getDate() AND VS.PortalID=" & strPortal
                strOrder = "VS.DatePosted DESC"
        End Select

        If strOption <> "" Then
            If System.Text.RegularExpressions.Regex.IsMatch(strOption, "^\w+$") Then
                strOrder = strAlias & "." & strOption & " DESC"
            Else
                strWhere = strWhere & strOption
            End If
        End If
        If strFeatured <> "" Then
            strFrom = strFrom & ",PricingOptions AS PO"
            strWhere = strWhere & " AND (" & strFeatured & ")"
        End If

        Return "SELECT TOP " & intTop & " " & strColumns & " FROM " & strFrom & " WHERE " & strWhere & " ORDER BY " & strOrder
    End Function

    ''' <summary>"a|%|b|$$|1|%|2" as names and values: names before "|$$|", values after, both split by "|%|".</summary>
    Private Sub Record_Fields_Add(ByVal objFields As Specialized.OrderedDictionary, ByVal strList As String)
        Dim intSplit As Integer = InStr(strList, "|$$|")
        Dim arrNames() As String
        Dim arrValues() As String

        If strList = "" Or intSplit = 0 Then Exit Sub
        arrNames = Split(Left(strList, intSplit - 1), "|%|")
        arrValues = Split(Mid(strList, intSplit + 4), "|%|")
        For i As Integer = 0 To UBound(arrNames)
            If Trim(arrNames(i)) <> "" Then
                objFields(Trim(arrNames(i))) = IIf(i <= UBound(arrValues), arrValues(i), "")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Saves one record: updates the row whose strKeyFields (comma list) hold strKeyValues (comma
    ''' list), or inserts it when there is none. The columns of strRequestFields take the posted
    ''' values of the same names ([[INT]]Name: as a number; DatePosted, when nothing is posted for it, the
    ''' current time; a key column, its key value);
    ''' strFieldList ("names|$$|values") is written on both paths, strNewFieldList only on insert.
    ''' </summary>
    Public Sub UpdateRecord(ByVal strRequestFields As String, ByVal strTable As String, ByVal strKeyFields As String, ByVal strKeyValues As String, Optional ByVal strFieldList As String = "", Optional ByVal strNewFieldList As String = "")
        Dim control As New clsDBOpen
        Dim objFields As New Specialized.OrderedDictionary(StringComparer.OrdinalIgnoreCase)
        Dim arrKeys() As String = Split(strKeyFields, ",")
        Dim arrKeyValues() As String = Split(strKeyValues, ",")
        Dim strWhere As String = ""
        Dim strValue As String
        Dim sSQL As String = ""
        Dim ds As DataSet
        Dim bExists As Boolean = False

        For Each strName As String In Split(strRequestFields, ",")
            strName = Trim(strName)
            If strName <> "" Then
                Dim blnInt As Boolean = strName.StartsWith("[[INT]]") : strName = Replace(strName, "[[INT]]", "")
                strValue = Request(strName, True) : If blnInt Then strValue = CStr(Val(strValue))
                If strValue = "" And LCase(strName) = "dateposted" Then strValue = Format(Now, "yyyy-MM-dd HH:mm:ss")
                If strValue = "" And Array.IndexOf(arrKeys, strName) >= 0 And Array.IndexOf(arrKeys, strName) <= UBound(arrKeyValues) Then strValue = arrKeyValues(Array.IndexOf(arrKeys, strName))
                objFields(strName) = strValue
            End If
        Next
        Record_Fields_Add(objFields, strFieldList)

        If Trim(strKeyFields) <> "" Then
            For i As Integer = 0 To UBound(arrKeys)
                strWhere = strWhere & IIf(i > 0, " AND ", "") & Trim(arrKeys(i)) & "='" & FixWord(IIf(i <= UBound(arrKeyValues), arrKeyValues(i), "")) & "'"
            Next
            ds = control.ExecuteSQL(1, "SELECT " & Trim(arrKeys(0)) & " FROM " & strTable & " WHERE " & strWhere)
            bExists = ds.Tables(0).Rows.Count > 0
            ds.Dispose()
        End If

        If bExists Then
            If objFields.Count = 0 Then Exit Sub
            For Each objField As DictionaryEntry In objFields
                sSQL = sSQL & IIf(sSQL <> "", ",", "") & objField.Key & "='" & FixWord(objField.Value) & "'"
            Next
            control.ExecuteSQL(0, "UPDATE " & strTable & " SET " & sSQL & " WHERE " & strWhere)
        Else
            Record_Fields_Add(objFields, strNewFieldList)
            If Trim(strKeyFields) <> "" Then
                For i As Integer = 0 To UBound(arrKeys)
                    If Not objFields.Contains(Trim(arrKeys(i))) And i <= UBound(arrKeyValues) Then
                        If arrKeyValues(i) <> "" Then objFields(Trim(arrKeys(i))) = arrKeyValues(i)
                    End If
                Next
            End If
            If objFields.Count = 0 Then Exit Sub
            Dim strNames As String = ""
            For Each objField As DictionaryEntry In objFields
                strNames = strNames & IIf(strNames <> "", ",", "") & objField.Key
                sSQL = sSQL & IIf(sSQL <> "", ",", "") & "'" & FixWord(objField.Value) & "'"
            Next
            control.ExecuteSQL(0, "INSERT INTO " & strTable & " (" & strNames & ") VALUES(" & sSQL & ")")
        End If
    End Sub

    ''' <summary>
    ''' True when strTable holds the record strIDField = strID under another member's UserID: the
    ''' member pages' saves and deletes stop there. strTable and strIDField are names from the code.
    ''' </summary>
    Public Function Record_Owned_By_Other(ByVal strTable As String, ByVal strIDField As String, ByVal strID As String) As Boolean
        Dim control As New clsDBOpen
        Dim ds As DataSet = control.ExecuteSQL(1, "SELECT " & strIDField & " FROM " & strTable & " WHERE " & strIDField & "=@p0 AND UserID<>@p1", strID, Session_User_ID())
        Record_Owned_By_Other = ds.Tables(0).Rows.Count > 0
        ds.Dispose()
    End Function

    ''' <summary>
    ''' Deletes a module's record (the rows of strTable where any of strKeyFields holds strID) with
    ''' what hangs on it under lngModuleID: uploads and their files, comments, pricing options,
    ''' rewritten addresses, custom field answers, associations and approval data. With no table
    ''' only the uploads are removed (a category's picture).
    ''' </summary>
    Public Sub Module_Delete_Associated(ByVal strTable As String, ByVal strKeyFields As String, ByVal strID As String, Optional ByVal lngModuleID As Long = 0)
        Dim control As New clsDBOpen
        Dim strWhere As String = ""

        If strID = "" Then Exit Sub
        Upload_Delete_File("UniqueID", strID, lngModuleID)
        If strTable = "" Then Exit Sub

        For Each strKey As String In Split(strKeyFields, ",")
            If Trim(strKey) <> "" Then strWhere = strWhere & IIf(strWhere <> "", " OR ", "") & Trim(strKey) & "='" & FixWord(strID) & "'"
        Next
        If strWhere <> "" Then control.ExecuteSQL(0, "DELETE FROM " & strTable & " WHERE " & strWhere)

        For Each strAssociated As String In New String() {"Comments", "PricingOptions", "ISAPI", "CustomFieldUsers", "Associations", "ApprovalXML"}
            control.ExecuteSQL(0, "DELETE FROM " & strAssociated & " WHERE UniqueID='" & FixWord(strID) & "' AND ModuleID='" & lngModuleID & "'")
        Next
    End Sub

#End Region

#Region "Categories"

    ''' <summary>
    ''' The categories of a module (all modules when 0) shown in this portal, in the order the
    ''' category manager keeps (Weight, name); with a parent id only the categories listed under it.
    ''' </summary>
    Private Function Category_Rows(ByVal lngModuleID As Long, Optional ByVal strListUnder As String = Nothing) As DataSet
        Dim control As New clsDBOpen
        Return control.ExecuteSQL(1, "SELECT CAT.CatID,CAT.ListUnder,CAT.CategoryName,CAT.Description,CAT.AccessKeys,CAT.AccessHide,CAT.WriteKeys,CAT.WriteHide," & _
                                     "(SELECT TOP 1 SCAT.CatID FROM Categories AS SCAT WHERE SCAT.ListUnder=CAT.CatID) AS HasSubs" & _
                                     " FROM Categories AS CAT" & _
                                     " WHERE CAT.CatID IN (SELECT TOP 1 CatID FROM CategoriesPortals WHERE (PortalID='" & intPortalID & "' OR PortalID='-1') AND CatID=CAT.CatID)" & _
                                     IIf(lngModuleID > 0, " AND CAT.CatID IN (SELECT TOP 1 CatID FROM CategoriesModules WHERE ModuleID='" & lngModuleID & "' AND CatID=CAT.CatID)", "") & _
                                     IIf(strListUnder Is Nothing, "", " AND CAT.ListUnder='" & FixWord(strListUnder) & "'") & _
                                     " ORDER BY CAT.Weight,CAT.CategoryName")
    End Function

    ''' <summary>A category row is hidden when its Hide flag is set and the member lacks its keys.</summary>
    Private Function Category_Hidden(ByVal drCat As DataRow) As Boolean
        If openBoolean(drCat.Item("AccessHide")) And Not CompareKeys(drCat.Item("AccessKeys"), True) Then Return True
        If openBoolean(drCat.Item("WriteHide")) And Not CompareKeys(drCat.Item("WriteKeys"), True) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' True when the member holds a key of the category's list of that level: 1 access, 2 write,
    ''' 3 manage (the levels GetAccessKeyList edits). An empty list lets everyone through.
    ''' </summary>
    Public Function Category_Check_Security(ByVal objCatID As Object, ByVal intLevel As Integer) As Boolean
        Dim control As New clsDBOpen
        Dim ds As DataSet
        Dim strColumn As String

        Select Case intLevel
            Case 2 : strColumn = "WriteKeys"
            Case 3 : strColumn = "ManageKeys"
            Case Else : strColumn = "AccessKeys"
        End Select
        ds = control.ExecuteSQL(1, "SELECT " & strColumn & " FROM Categories WHERE CatID='" & FixWord(openNull(objCatID, False)) & "'")
        If ds.Tables(0).Rows.Count = 0 Then
            ds.Dispose()
            Return False
        End If
        Category_Check_Security = CompareKeys(ds.Tables(0).Rows(0).Item(strColumn), True)
        ds.Dispose()
    End Function

    ''' <summary>
    ''' The category browser at the top of a module page: the categories under the requested CatID
    ''' in the layout chosen in the category manager (Layout01 names and descriptions, Layout02
    ''' with the subcategories too), two to a row, each linking to strPage?CatID=..&amp;ListUnder=...
    ''' </summary>
    Public Function Category_Layout_Load(ByVal lngModuleID As Object, ByVal strPage As String) As String
        Dim control As New clsDBOpen
        Dim sb As New StringBlock
        Dim ds As DataSet
        Dim dsSubs As DataSet
        Dim strLayout As String = "Layout01"
        Dim strParent As String = CStr(Val(Request("CatID", True)))
        Dim strSubs As String
        Dim intCount As Integer = 0

        ds = control.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE ScriptType='CATLAYOUT'")
        If ds.Tables(0).Rows.Count > 0 AndAlso openNull(ds.Tables(0).Rows(0).Item("ScriptText"), False) <> "" Then strLayout = openNull(ds.Tables(0).Rows(0).Item("ScriptText"), False)
        ds.Dispose()

        ds = Category_Rows(CLng(Val(lngModuleID)), strParent)
        For Each drCat As DataRow In ds.Tables(0).Rows
            If Not Category_Hidden(drCat) Then
                If intCount = 0 Then sb.Send("<table width=""100%"" class=""CategoryLayout""><tr>")
                If intCount > 0 And intCount Mod 2 = 0 Then sb.Send("</tr><tr>")
                intCount = intCount + 1
                sb.Send("<td width=""50%"" valign=""top""><a href=""" & strPage & "?CatID=" & openNull(drCat.Item("CatID"), False) & "&amp;ListUnder=" & strParent & """ class=""CategoryName"">" & clsEncoding.HTMLEncode(openNull(drCat.Item("CategoryName"), False)) & "</a>")
                If strLayout = "Layout02" And openNull(drCat.Item("HasSubs"), False) <> "" Then
                    strSubs = ""
                    dsSubs = Category_Rows(CLng(Val(lngModuleID)), openNull(drCat.Item("CatID"), False))
                    For Each drSub As DataRow In dsSubs.Tables(0).Rows
                        If Not Category_Hidden(drSub) Then strSubs = strSubs & IIf(strSubs <> "", ", ", "") & "<a href=""" & strPage & "?CatID=" & openNull(drSub.Item("CatID"), False) & "&amp;ListUnder=" & openNull(drCat.Item("CatID"), False) & """>" & clsEncoding.HTMLEncode(openNull(drSub.Item("CategoryName"), False)) & "</a>"
                    Next
                    dsSubs.Dispose()
                    If strSubs <> "" Then sb.Send("<br/>" & strSubs)
                End If
                If openNull(drCat.Item("Description"), False) <> "" Then sb.Send("<br/>" & openNull(drCat.Item("Description"), False))
                sb.Send("</td>")
            End If
        Next
        ds.Dispose()
        If intCount > 0 Then sb.Send("</tr></table>")
        Return sb.HTMLsource
    End Function

    ''' <summary>The options of a category tree, indented by level, below strParent.</summary>
    Private Sub Category_Options(ByVal sb As StringBlock, ByVal objRows As DataRow(), ByVal strParent As String, ByVal intLevel As Integer, ByVal strSelected As String, ByVal strExclude As String, ByVal bHonorSelection As Boolean, Optional ByVal bPipes As Boolean = False)
        Dim strID As String
        Dim strAttr As String
        Dim bHasSubs As Boolean

        For Each drCat As DataRow In objRows
            strID = openNull(drCat.Item("CatID"), False)
            If openNull(drCat.Item("ListUnder"), False) = strParent And strID <> strExclude And strID <> "" Then
                If Not Category_Hidden(drCat) Then
                    bHasSubs = openNull(drCat.Item("HasSubs"), False) <> ""
                    If bPipes Then
                        strAttr = IIf(InStr(strSelected, "|" & strID & "|") > 0, " selected=""selected""", "")
                        sb.Send("<option value=""|" & strID & "|""" & strAttr & ">" & StrDup(intLevel * 2, "-") & IIf(intLevel > 0, " ", "") & clsEncoding.HTMLEncode(openNull(drCat.Item("CategoryName"), False)) & "</option>")
                    Else
                        strAttr = IIf(strID = strSelected, " selected=""selected""", "")
                        If bHonorSelection Then
                            If Not CompareKeys(drCat.Item("WriteKeys"), True) Or (bHasSubs And Setup(992, "CatLowestLvl") = "Yes") Then strAttr = strAttr & " disabled=""disabled"""
                        End If
                        sb.Send("<option value=""" & strID & """" & strAttr & ">" & StrDup(intLevel * 2, "-") & IIf(intLevel > 0, " ", "") & clsEncoding.HTMLEncode(openNull(drCat.Item("CategoryName"), False)) & "</option>")
                    End If
                    If bHasSubs Then Category_Options(sb, objRows, strID, intLevel + 1, strSelected, strExclude, bHonorSelection, bPipes)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The category chooser of a module's forms: a list of the module's categories in this portal
    ''' that fills the form's field strPopulateID (the caller writes that hidden field). Categories
    ''' the member may not see are left out; with bHonorSelection the ones he may not post to (and,
    ''' with the CatLowestLvl setting, those with subcategories) cannot be chosen. intFromCat 1 offers
    ''' "Top Level" (0) first, as a parent category; strExclude leaves a category and its subcategories
    ''' out (a category cannot be listed under itself); bOptional drops the required mark.
    ''' </summary>
    Public Function Category_Select_Dropdown(ByVal lngModuleID As Long, Optional ByVal objSelCatID As Object = "", Optional ByVal strFormName As String = "", Optional ByVal strPopulateID As String = "", Optional ByVal intFromCat As Integer = 0, Optional ByVal objAppendName As Object = "", Optional ByVal strExclude As String = "", Optional ByVal bOptional As Object = False, Optional ByVal bHonorSelection As Boolean = False) As String
        Dim sb As New StringBlock
        Dim ds As DataSet
        Dim strSelected As String = openNull(objSelCatID, False)
        Dim strSelectID As String

        If strPopulateID = "" Then strPopulateID = "CatID"
        strSelectID = "catSelect" & strPopulateID & openNull(objAppendName, False)

        sb.Send(makeLabel(IIf(intFromCat = 1, "List Under", "Category"), Not CBool(bOptional)))
        sb.Send("<select id=""" & strSelectID & """ class=""Dropdown"" onchange=""this.form['" & strPopulateID & "'].value=this.value;"">")
        If intFromCat = 1 Then
            sb.Send("<option value=""0"">" & LangText("Top Level", True) & "</option>")
        Else
            sb.Send("<option value="""">" & LangText("Select a Category", True) & "</option>")
        End If
        ds = Category_Rows(lngModuleID)
        Category_Options(sb, ds.Tables(0).Select(), "0", 0, strSelected, strExclude, bHonorSelection)
        ds.Dispose()
        sb.Send("</select><br/>")
        Return sb.HTMLsource
    End Function

    ''' <summary>
    ''' The WHERE clause of the module managers' lists over "Mod" (the module's table) and
    ''' "Categories AS CAT": the record's category joined, the caller's condition (with or without a
    ''' leading AND), and only the categories whose ManageKeys the member holds; administrators
    ''' (key 2) see every category.
    ''' </summary>
    Public Function Category_SQL_Manage_Select(ByVal strWhere As String) As String
        Dim control As New clsDBOpen
        Dim ds As DataSet
        Dim strIDs As String = ""
        Dim strSQL As String = " WHERE Mod.CatID=CAT.CatID"

        strWhere = Trim(strWhere)
        If LCase(Left(strWhere, 4)) = "and " Then strWhere = Trim(Mid(strWhere, 5))
        If strWhere <> "" Then strSQL = strSQL & " AND " & strWhere

        If CompareKeys("|2|", False) Then Return strSQL
        ds = control.ExecuteSQL(1, "SELECT CatID,ManageKeys FROM Categories")
        For Each drCat As DataRow In ds.Tables(0).Rows
            If CompareKeys(drCat.Item("ManageKeys"), False) Then strIDs = strIDs & IIf(strIDs <> "", ",", "") & "'" & FixWord(openNull(drCat.Item("CatID"), False)) & "'"
        Next
        ds.Dispose()
        Return strSQL & IIf(strIDs = "", " AND 1=0", " AND CAT.CatID IN (" & strIDs & ")")
    End Function

    ''' <summary>
    ''' The script GetCategoryList's list uses: on each change it writes the chosen "|id|" values,
    ''' comma separated, into the form's hidden fields whose names end in CatIDs (e.g. fCatIDs).
    ''' </summary>
    Public Function GetCategoryJavascript() As String
        Dim sb As New StringBlock
        sb.Send("<script type=""text/javascript"" language=""JavaScript"">")
        sb.Send("function catGatherIDs(oSelect){var s='';for(var i=0;i<oSelect.options.length;i++){if(oSelect.options[i].selected){s+=(s==''?'':',')+oSelect.options[i].value;}}return s;}")
        sb.Send("function catFillIDs(oSelect){var f=oSelect.form;if(!f)return;for(var i=0;i<f.elements.length;i++){var e=f.elements[i];if(e!=oSelect&&e.type=='hidden'&&/CatIDs$/.test(e.name)){e.value=catGatherIDs(oSelect);}}}")
        sb.Send("</script>")
        Return sb.HTMLsource
    End Function

    ''' <summary>
    ''' A multiple choice list of the categories of this portal, posted as CatIDs ("|id|" values,
    ''' comma separated, as Advertisements.CatIDs stores them); "|0|" stands for all categories.
    ''' </summary>
    Public Function GetCategoryList(ByVal strSelected As String) As String
        Dim sb As New StringBlock
        Dim ds As DataSet

        sb.Send("<select name=""CatIDs"" id=""CatIDs"" multiple=""multiple"" size=""8"" class=""Dropdown"" style=""width:250px"" onchange=""try{catFillIDs(this)}catch(e){}"">")
        sb.Send("<option value=""|0|""" & IIf(InStr(strSelected, "|0|") > 0, " selected=""selected""", "") & ">" & LangText("All Categories", True) & "</option>")
        ds = Category_Rows(0)
        Category_Options(sb, ds.Tables(0).Select(), "0", 0, strSelected, "", False, True)
        ds.Dispose()
        sb.Send("</select>")
        Return sb.HTMLsource
    End Function

#End Region

#Region "Uploads"

    ''' <summary>
    ''' A column of the module's upload for each row: the FileName (as strAlias) of the upload of
    ''' pType for the record in strIDColumn, or with strUserColumn (and no id column) the member's.
    ''' </summary>
    Public Function Upload_SQL_Select(ByVal strIDColumn As String, ByVal lngModuleID As Long, ByVal objPType As Object, Optional ByVal strAlias As String = "FileName", Optional ByVal strUserColumn As String = "") As String
        If strAlias = "" Then strAlias = "FileName"
        Return "(SELECT TOP 1 FileName FROM Uploads WHERE " & Upload_Owner(strIDColumn, strUserColumn) & " AND ModuleID='" & lngModuleID & "' AND pType='" & FixWord(openNull(objPType, False)) & "') AS " & strAlias
    End Function

    ''' <summary>The number of a record's (or with strUserColumn a member's) uploads, as FileCount.</summary>
    Public Function Upload_SQL_Select_Count(ByVal strIDColumn As String, ByVal lngModuleID As Long, Optional ByVal strUserColumn As String = "") As String
        Return "(SELECT COUNT(UploadID) FROM Uploads WHERE " & IIf(strUserColumn <> "", "UserID=" & strUserColumn, "UniqueID=" & strIDColumn) & " AND ModuleID='" & lngModuleID & "') AS FileCount"
    End Function

    Private Function Upload_Owner(ByVal strIDColumn As String, ByVal strUserColumn As String) As String
        If strIDColumn = "" Then Return "UserID=" & strUserColumn
        Return "UniqueID=" & strIDColumn & IIf(strUserColumn <> "", " AND UserID=" & strUserColumn, "")
    End Function

    ''' <summary>
    ''' Records the files upload.aspx saved for a module's record: one Uploads row per name of
    ''' strFileName (the posted FileName when not given), in folder key strDir, of pType (1 when not
    ''' given; later names of a list 0), by strUserID (the member), with strFileContents (else the
    ''' file itself, as getupload.aspx serves it).
    ''' </summary>
    Public Sub Upload_Save_Record(ByVal lngModuleID As Long, ByVal strUniqueID As String, Optional ByVal strDir As String = "ImageDir", Optional ByVal strPType As String = "", Optional ByVal strFileName As String = "", Optional ByVal strUserID As String = "", Optional ByVal strFileContents As String = "")
        Dim control As New clsDBOpen
        Dim intIndex As Integer = 0
        Dim strUploadID As String

        If strFileName = "" Then strFileName = Request("FileName", True)
        If Trim(strFileName) = "" Then Exit Sub
        If strDir = "" Then strDir = "ImageDir"
        If strPType = "" Then strPType = "1"
        If strUserID = "" Then strUserID = Session_User_ID()

        For Each strName As String In Split(strFileName, ",")
            strName = Path.GetFileName(Trim(strName))
            If strName <> "" Then
                strUploadID = GetIdentity()
                control.ExecuteSQL(0, "INSERT INTO Uploads (UploadID,UniqueID,UserID,ModuleID,FileContents,FileName,FileSize,DatePosted,ContentType,isTemp,pType,pDir,Approved,TotalRates,UserRates,PortalID) VALUES ('" & _
                    strUploadID & "','" & FixWord(strUniqueID) & "','" & FixWord(strUserID) & "','" & lngModuleID & "','" & FixWord(strFileContents) & "','" & FixWord(strName) & "','" & Upload_File_Size(strDir, strName) & "','" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "','','0','" & FixWord(IIf(intIndex = 0, strPType, "0")) & "','" & FixWord(strDir) & "','1','0','0','" & intPortalID & "')")
                If strFileContents = "" Then Upload_Store_Contents(strUploadID, strDir, strName)
                intIndex = intIndex + 1
            End If
        Next
    End Sub

    ''' <summary>Keeps the file of an upload row in the row too, with its type: getupload.aspx serves it from there.</summary>
    Public Sub Upload_Store_Contents(ByVal strUploadID As String, ByVal strDir As String, ByVal strFileName As String)
        Dim strPath As String = GetDirValue(strDir, False) & Path.GetFileName(strFileName)
        If Not File.Exists(strPath) Then Exit Sub
        Call New clsDBOpen().ExecuteSQL(0, "UPDATE Uploads SET FileContents=@p0,ContentType=@p1 WHERE UploadID=@p2", Convert.ToBase64String(File.ReadAllBytes(strPath)), MimeMapping.GetMimeMapping(strFileName), strUploadID)
    End Sub

    Private Function Upload_File_Size(ByVal strDir As String, ByVal strFileName As String) As Long
        Dim strPath As String = GetDirValue(strDir, False) & strFileName
        If File.Exists(strPath) Then Return New FileInfo(strPath).Length
        Return 0
    End Function

    ''' <summary>
    ''' Attaches the pictures uploadimages.aspx saved before the record was saved (their UniqueID is
    ''' still their own UploadID, or already the record's id the new-record form handed it) to the
    ''' record strUniqueID, and marks them saved. Without a record
    ''' id (member pictures) they are only marked saved. objUserID limits it to one member's uploads:
    ''' left out it is the member's own, "" any member's (an administrator saving).
    ''' </summary>
    Public Sub Upload_Save_Temp(ByVal lngModuleID As Long, ByVal strUniqueID As String, Optional ByVal objUserID As Object = Nothing)
        Dim control As New clsDBOpen
        Dim strUserID As String = IIf(objUserID Is Nothing, Session_User_ID(), openNull(objUserID, False))
        Dim strWhere As String = " WHERE ModuleID='" & lngModuleID & "' AND (UploadID=UniqueID" & IIf(strUniqueID <> "", " OR UniqueID=@p0", "") & ")" & IIf(strUserID <> "", " AND UserID='" & FixWord(strUserID) & "'", "")

        If strUniqueID <> "" Then
            control.ExecuteSQL(0, "UPDATE Uploads SET UniqueID=@p0,isTemp='0'" & strWhere, strUniqueID)
        Else
            control.ExecuteSQL(0, "UPDATE Uploads SET isTemp='0'" & strWhere)
        End If
    End Sub

    ''' <summary>Whether strPath lies in one of the site's upload folders (images, attachments, skins, portals, members).</summary>
    Public Function Upload_Folder_Allowed(ByVal strPath As String) As Boolean
        Return Array.Exists(New String() {"ImageDir", "AttachmentDir", "SkinsDir", "PortalsDir", "MemberDir"}, Function(strKey As String) Path.GetFullPath(strPath.Replace("\"c, Path.DirectorySeparatorChar)).StartsWith(Path.GetFullPath(GetDirValue(strKey, False)), StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Whether a file of strFileName's type may be saved in the site's folders: not one the web server hands to ASP.NET (aspx, ashx, asmx, axd).</summary>
    Public Function Upload_Type_Allowed(ByVal strFileName As String) As Boolean
        Return InStr("|.aspx|.ashx|.asmx|.axd|", "|" & LCase(Path.GetExtension(strFileName.TrimEnd("."c, " "c))) & "|") = 0
    End Function

    ''' <summary>
    ''' Stores a record's one file inside the database (getupload.aspx serves it by UploadID): the
    ''' file posted with the form, or the one upload.aspx saved as FileName. It replaces the file
    ''' the record had.
    ''' </summary>
    Public Sub Upload_SaveToDB(ByVal lngModuleID As Long, ByVal strUniqueID As String)
        Dim control As New clsDBOpen
        Dim bytFile() As Byte = Nothing
        Dim strFileName As String = ""
        Dim strContentType As String = ""
        Dim strPath As String
        Dim objFile As HttpPostedFile

        If Not HttpContext.Current Is Nothing AndAlso HttpContext.Current.Request.Files.Count > 0 Then
            objFile = HttpContext.Current.Request.Files.Get(0)
            If objFile.FileName <> "" And objFile.ContentLength > 0 Then
                strFileName = Path.GetFileName(objFile.FileName)
                strContentType = objFile.ContentType
                ReDim bytFile(objFile.ContentLength - 1)
                objFile.InputStream.Read(bytFile, 0, objFile.ContentLength)
            End If
        End If
        If bytFile Is Nothing And Request("FileName", True) <> "" Then
            strFileName = Path.GetFileName(Request("FileName", True))
            strPath = IIf(InStr(Request("UploadDirectory", True), ":\") > 0 Or Left(Request("UploadDirectory", True), 1) = "/", Request("UploadDirectory", True), GetDirValue(IIf(Request("UploadDirectory", True) <> "", Request("UploadDirectory", True), "ImageDir"), False))
            If Not Upload_Folder_Allowed(strPath) Then strPath = GetDirValue("ImageDir", False)
            If File.Exists(strPath & strFileName) Then
                bytFile = File.ReadAllBytes(strPath & strFileName)
                strContentType = MimeMapping.GetMimeMapping(strFileName)
            End If
        End If
        If bytFile Is Nothing Then Exit Sub

        control.ExecuteSQL(0, "DELETE FROM Uploads WHERE UniqueID='" & FixWord(strUniqueID) & "' AND ModuleID='" & lngModuleID & "'")
        control.ExecuteSQL(0, "INSERT INTO Uploads (UploadID,UniqueID,UserID,ModuleID,FileContents,FileName,FileSize,DatePosted,ContentType,isTemp,pType,pDir,Approved,TotalRates,UserRates,PortalID) VALUES ('" & _
            GetIdentity() & "','" & FixWord(strUniqueID) & "','" & FixWord(Session_User_ID()) & "','" & lngModuleID & "','" & Convert.ToBase64String(bytFile) & "','" & FixWord(strFileName) & "','" & bytFile.Length & "','" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "','" & FixWord(strContentType) & "','0','1','','1','0','0','" & intPortalID & "')")
    End Sub

    ''' <summary>
    ''' The pictures line of a module's form: how many pictures the record has and the button that
    ''' opens uploadimages.aspx in a box to add, remove or choose the default one (that page updates
    ''' the idTotalFiles text). Without a record id the pictures belong to the member (strUserID when
    ''' an administrator edits another member's).
    ''' </summary>
    Public Function Upload_Select_Files(ByVal lngCount As Long, ByVal lngModuleID As Long, ByVal strUniqueID As String, Optional ByVal objUserID As Object = "") As String
        Dim sb As New StringBlock
        Dim strText As String
        Dim strURL As String = "uploadimages.aspx?ModuleID=" & lngModuleID & "&UniqueID=" & clsEncoding.UrlEncode(strUniqueID) & "&PortalID=" & intPortalID
        If openNull(objUserID, False) <> "" Then strURL = strURL & "&UserID=" & clsEncoding.UrlEncode(openNull(objUserID, False))

        If lngCount = 0 Then
            strText = LangText("(No Pictures Selected)", True)
        ElseIf lngCount = 1 Then
            strText = LangText("(~~" & lngCount & "~~) Total Picture", True)
        Else
            strText = LangText("(~~" & lngCount & "~~) Total Pictures", True)
        End If

        sb.Send(makeLabel("Pictures"))
        sb.Send("<input type=""button"" class=""Button"" value=""" & clsEncoding.HTMLEncode(LangText("Select Pictures", True)) & """ onclick=""Modalbox.show('<iframe name=\'ImageFrame\' width=\'100%\' height=\'350\' frameborder=\'0\' src=\'" & strURL & "\'></iframe>'+unescape('" & clsEncoding.EscQuotes("<p align=""center""><input type=""button"" value=""" & LangText("OK", True) & """ onclick=""Modalbox.hide();""/></p>") & "'), {title: unescape('" & clsEncoding.EscQuotes(LangText("Select Pictures", True)) & "'), width: 430, height: 435});return false;""/> ")
        sb.Send("<span id=""idTotalFiles"">" & strText & "</span><br/>")
        Return sb.HTMLsource
    End Function

    ''' <summary>The saved uploads of a record (or with no id, of a member), the default one (pType 1) first.</summary>
    Private Function Upload_Rows(ByVal strUniqueID As String, ByVal lngModuleID As Long, ByVal strUserID As String) As DataSet
        Dim control As New clsDBOpen
        Return control.ExecuteSQL(1, "SELECT UploadID,FileName,pDir,pType FROM Uploads WHERE ModuleID='" & lngModuleID & "' AND isTemp='0'" & _
            IIf(strUniqueID <> "", " AND UniqueID='" & FixWord(strUniqueID) & "'", "") & _
            IIf(strUserID <> "", " AND UserID='" & FixWord(strUserID) & "'", "") & " ORDER BY pType DESC,DatePosted")
    End Function

    ''' <summary>The address of an upload's file of a size: "thumb_", "large_", "slarge_" or "" for the original.</summary>
    Private Function Upload_URL(ByVal drUpload As DataRow, ByVal strPrefix As String) As String
        If openNull(drUpload.Item("pDir"), False) = "" Then Return "getupload.aspx?UploadID=" & clsEncoding.UrlEncode(openNull(drUpload.Item("UploadID"), False))
        Return GetDirValue(openNull(drUpload.Item("pDir"), False), True) & strPrefix & openNull(drUpload.Item("FileName"), False)
    End Function

    Private Function Upload_Picture(ByVal drUpload As DataRow, ByVal strPrefix As String, ByVal strClass As String, Optional ByVal strAlign As String = "") As String
        Return "<a href=""" & Upload_URL(drUpload, "slarge_") & """ target=""_blank""><img src=""" & Upload_URL(drUpload, strPrefix) & """ alt="""" border=""0"" class=""" & strClass & """" & IIf(strAlign <> "", " align=""" & strAlign & """", "") & "/></a>"
    End Function

    ''' <summary>
    ''' A record's pictures (a member's with strUserID and no record id): the default one in its
    ''' large size, the others as thumbnails below it, each opening its biggest size. With
    ''' bDefaultOnly only the default one; with bAlignRight the block floats right of the text
    ''' that follows.
    ''' </summary>
    Public Function Upload_Image_Display(ByVal objUniqueID As Object, ByVal lngModuleID As Long, Optional ByVal strUserID As String = "", Optional ByVal bDefaultOnly As Boolean = False, Optional ByVal bAlignRight As Boolean = False) As String
        Dim sb As New StringBlock
        Dim ds As DataSet = Upload_Rows(openNull(objUniqueID, False), lngModuleID, strUserID)
        Dim intCount As Integer = 0

        If ds.Tables(0).Rows.Count > 0 Then
            sb.Send("<div class=""UploadImages""" & IIf(bAlignRight, " style=""float:right;margin:0 0 10px 10px;""", "") & ">")
            For Each drUpload As DataRow In ds.Tables(0).Rows
                intCount = intCount + 1
                If intCount = 1 Then
                    sb.Send(Upload_Picture(drUpload, "large_", "UploadLarge") & "<br/>")
                ElseIf Not bDefaultOnly Then
                    sb.Send(Upload_Picture(drUpload, "thumb_", "UploadThumb") & " ")
                End If
            Next
            sb.Send("</div>")
        End If
        ds.Dispose()
        Return sb.HTMLsource
    End Function

    ''' <summary>A record's pictures one under the other (the product page's picture column): the default large, the others as thumbnails.</summary>
    Public Function Upload_Image_Display_Col(ByVal objUniqueID As Object, ByVal lngModuleID As Long) As String
        Dim sb As New StringBlock
        Dim ds As DataSet = Upload_Rows(openNull(objUniqueID, False), lngModuleID, "")
        Dim intCount As Integer = 0

        If ds.Tables(0).Rows.Count > 0 Then
            sb.Send("<table cellpadding=""2"" cellspacing=""0"" class=""UploadImages"">")
            For Each drUpload As DataRow In ds.Tables(0).Rows
                intCount = intCount + 1
                sb.Send("<tr><td align=""center"">" & Upload_Picture(drUpload, IIf(intCount = 1, "large_", "thumb_"), IIf(intCount = 1, "UploadLarge", "UploadThumb")) & "</td></tr>")
            Next
            sb.Send("</table>")
        End If
        ds.Dispose()
        Return sb.HTMLsource
    End Function

    ''' <summary>The file name of a record's default upload (for LoadImage), "" when it has none.</summary>
    Public Function Upload_Open_File(ByVal strUniqueID As String, ByVal lngModuleID As Long) As String
        Dim ds As DataSet = Upload_Rows(strUniqueID, lngModuleID, "")
        Upload_Open_File = ""
        If ds.Tables(0).Rows.Count > 0 Then Upload_Open_File = openNull(ds.Tables(0).Rows(0).Item("FileName"), False)
        ds.Dispose()
    End Function

    ''' <summary>
    ''' Deletes a module's uploads where the columns of strFields (comma list) hold strValues (comma
    ''' list), with their files and the thumb_, large_ and slarge_ copies upload.aspx made.
    ''' </summary>
    Public Sub Upload_Delete_File(ByVal strFields As String, ByVal strValues As String, ByVal lngModuleID As Long)
        Dim control As New clsDBOpen
        Dim ds As DataSet
        Dim arrFields() As String = Split(strFields, ",")
        Dim arrValues() As String = Split(strValues, ",")
        Dim strWhere As String = " WHERE ModuleID='" & lngModuleID & "'"
        Dim strFolder As String
        Dim strName As String

        For i As Integer = 0 To UBound(arrFields)
            If Trim(arrFields(i)) <> "" Then strWhere = strWhere & " AND " & Trim(arrFields(i)) & "='" & FixWord(IIf(i <= UBound(arrValues), arrValues(i), "")) & "'"
        Next

        ds = control.ExecuteSQL(1, "SELECT FileName,pDir FROM Uploads" & strWhere)
        For Each drUpload As DataRow In ds.Tables(0).Rows
            strName = Path.GetFileName(openNull(drUpload.Item("FileName"), False))
            If strName <> "" And openNull(drUpload.Item("pDir"), False) <> "" Then
                strFolder = GetDirValue(openNull(drUpload.Item("pDir"), False), False)
                For Each strPrefix As String In New String() {"", "thumb_", "large_", "slarge_"}
                    If File.Exists(strFolder & strPrefix & strName) Then File.Delete(strFolder & strPrefix & strName)
                Next
            End If
        Next
        ds.Dispose()
        control.ExecuteSQL(0, "DELETE FROM Uploads" & strWhere)
    End Sub

#End Region

End Class
