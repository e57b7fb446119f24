' Holds three parts of the classifieds class: an admin action that records an uploaded ad image,
' an admin form that lets each category hide its price or quantity, and a public table of the
' newest ads. All three get request values, settings and HTML helpers from `component`. They query
' the database through `control.ExecuteSQL`, where mode 0 runs an update and mode 1 returns a
' DataSet. The customize form posts back to itself, saves a tagged text block in the Scripts table
' under type CUSTOMCLASS, then reads that block back to preselect every Yes/No box. HTML is built
' up in a StringBlock and returned through HTMLsource, so an empty string means nothing was drawn.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Mail
Imports System.Web.UI


Partial Public Class clsClassifieds

    '********************************************************************************
    '*** ADMIN
    '********************************************************************************
    '*------------------------------------------------------------------------------*
    '* Description:
    '*   Saving the uploaded image of an ad
    '*------------------------------------------------------------------------------*
    Sub ADM_Classified_Upload_Image()
        ' The same FileName is written twice: first to the ad matching the AdID, then to every ad
        ' whose LinkID matches the posted LinkID. Both values come from the request and pass
        ' through FixWord before they go into the SQL.
        control.ExecuteSQL(0, "UPDATE ClassifiedsAds SET ClassifiedLogo='" & component.FixWord(component.Request("FileName")) & "' WHERE AdID='" & component.FixWord(component.Request("AdID")) & "'")
        control.ExecuteSQL(0, "UPDATE ClassifiedsAds SET ClassifiedLogo='" & component.FixWord(component.Request("FileName")) & "' WHERE LinkID='" & component.FixWord(component.Request("LinkID")) & "'")
        ' Sends the admin back to the modify page for the same ad and category, with AdID and
        ' CatID URL-encoded and the current portal added.
        component.Redirect("/cwadmin/admclassifieds.aspx?DoAction=ModifyAd&AdID=" & clsEncoding.UrlEncode(component.Request("AdID")) & "&CatID=" & clsEncoding.UrlEncode(component.Request("CatID")) & "&PortalID=" & component.intPortalID)
    End Sub

    '*------------------------------------------------------------------------------*
    '* Description:   Customize form
    '*------------------------------------------------------------------------------*
    Function ADM_Customize_Form() As String
        Dim objStringBlock As New StringBlock
        Dim cntr As Integer = 0, strScript As String = "", boolPrice As Boolean = False, boolQuantity As Boolean = False
        Dim objCat As New DataSet()
        Dim objCat1 As DataSet
        Dim objCat2 As DataSet
        Dim objCat3 As DataSet
        Dim objDataRow, objDataRow1, objDataRow2, objDataRow3, objDataRow4 As DataRow

        ' The save runs before the stored block is read at the next step, so the form drawn after
        ' a post already shows the values just submitted.
        If component.Request("DoAction") = "SaveCustomize" Then
            ' Finds every category linked to this module at any depth. The TOP 1 subquery only
            ' checks that a link row exists. The form itself shows only four levels, but every
            ' linked category is saved here.
            objCat = control.ExecuteSQL(1, "SELECT CatID FROM Categories AS CAT WHERE CAT.CatID IN (SELECT TOP 1 CatID FROM CategoriesModules WHERE ModuleID='" & GetModuleID & "' AND CatID=CAT.CatID) ORDER BY Weight,CategoryName")
            strScript = "<CUSTOMIZE>" & vbCrLf
            For Each objDataRow In objCat.Tables(0).Rows
                ' Only "No" answers produce tags, and the form treats a missing tag as Yes. For
                ' example, CatID 7 posted with Price7=No and Quantity7=Yes adds only
                ' <PRICE7>No</PRICE7>.
                If component.Request("Price" & component.openNull(objDataRow.Item("CatID"))) = "No" Then
                    strScript &= "<PRICE" & component.openNull(objDataRow.Item("CatID")) & ">" & component.Request("Price" & component.openNull(objDataRow.Item("CatID"))) & "</PRICE" & component.openNull(objDataRow.Item("CatID")) & ">" & vbCrLf
                End If
                If component.Request("Quantity" & component.openNull(objDataRow.Item("CatID"))) = "No" Then
                    strScript &= "<QUANTITY" & component.openNull(objDataRow.Item("CatID")) & ">" & component.Request("Quantity" & component.openNull(objDataRow.Item("CatID"))) & "</QUANTITY" & component.openNull(objDataRow.Item("CatID")) & ">" & vbCrLf
                End If
            Next
            strScript &= "</CUSTOMIZE>" & vbCrLf
            objCat.Dispose()
            ' Field names and values are split by |$$|, and each list is split by |%| and paired
            ' in order. ScriptText gets the block, ModuleIDs gets the module ID wrapped in pipes,
            ' UserID gets the session user, PortalIDs gets |0| and ScriptType gets CUSTOMCLASS.
            component.UpdateRecord("DatePosted", "Scripts", "ScriptType", "CUSTOMCLASS", "ScriptText|%|ModuleIDs|%|UserID|%|PortalIDs|%|ScriptType|$$|" & strScript & "|%||" & GetModuleID & "||%|" & component.Session_User_ID & "|%||0||%|CUSTOMCLASS")
        End If

        ' Takes the first CUSTOMCLASS row with no module filter. If there is none, strScript keeps
        ' its earlier value: empty on a plain visit, or the block just built after a save.
        objCat = control.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE ScriptType='CUSTOMCLASS'")
        If objCat.Tables(0).Rows.Count > 0 Then
            strScript = component.openNull(objCat.Tables(0).Rows(0).Item("ScriptText"))
        End If
        objCat.Dispose()

        ' Gets the root categories (ListUnder '0') linked to this module, sorted by Weight and
        ' then by name. Each deeper level uses the same query with the parent's CatID.
        objCat = control.ExecuteSQL(1, "SELECT CatID,ListUnder,CategoryName,Description FROM Categories AS CAT WHERE ListUnder IN (SELECT ListUnder FROM Categories WHERE ListUnder='0') AND CAT.CatID IN (SELECT TOP 1 CatID FROM CategoriesModules WHERE ModuleID='" & GetModuleID & "' AND CatID=CAT.CatID) ORDER BY Weight,CategoryName")
        ' With no linked root category the function returns an empty string and draws no form.
        If objCat.Tables(0).Rows.Count > 0 Then
            objCat1 = New DataSet()
            objCat2 = New DataSet()
            objCat3 = New DataSet()
            ' The form posts to this page with DoAction=SaveCustomize, which starts the save
            ' branch above. The hidden ModuleID field carries the module through the post.
            objStringBlock.Send(component.startForm("/cwadmin/admclassifieds.aspx?DoAction=SaveCustomize&PortalID=" & component.intPortalID, "Customize",, False))
            objStringBlock.Send(component.insHidden("ModuleID", component.Request("ModuleID")))
            objStringBlock.Send("<table width=""100%"" class=""Table"">")
            objStringBlock.Send(component.drawTitleBar("Customize Form", "3"))
            objStringBlock.Send("<tr class=""TableHeader"">")
            objStringBlock.Send("<td width=""200""><b>" & component.LangText("Category Name", True) & "</b></td>")
            objStringBlock.Send("<td><b>" & component.LangText("Show Price?", True) & "</b></td>")
            objStringBlock.Send("<td><b>" & component.LangText("Show Quantity?", True) & "</b></td>")
            objStringBlock.Send("</tr>")
            ' Walks four levels, the root and three child levels, with indents of 0, 15, 30 and 45
            ' px. cntr is shared by all levels, so the alternating row styles keep going across
            ' nested rows.
            For Each objDataRow1 In objCat.Tables(0).Rows
                cntr += 1
                ' ParseXML looks up the tag for this CatID. Any result other than "No", including
                ' a missing tag, shows Yes. So a new category starts out with both columns shown.
                If (component.ParseXML("PRICE" & component.openNull(objDataRow1.Item("CatID")), strScript) = "No") Then
                    boolPrice = False
                Else
                    boolPrice = True
                End If
                If (component.ParseXML("QUANTITY" & component.openNull(objDataRow1.Item("CatID")), strScript) = "No") Then
                    boolQuantity = False
                Else
                    boolQuantity = True
                End If
                ' cntr is raised before each row is drawn, and OffSetRows(cntr) picks between the
                ' two body styles.
                If component.OffSetRows(cntr) Then
                    objStringBlock.Send("<tr class=""TableBody1"">")
                Else
                    objStringBlock.Send("<tr class=""TableBody2"">")
                End If
                objStringBlock.Send("<td valign=""top"">" & component.insImage(component.GetDirValue("ImageDir") & "admin/dir_dir.gif", "Folder") & " " & component.openNull(objDataRow1.Item("CategoryName")) & "</td>")
                ' The select is named Price plus the CatID, which is the same key the save branch
                ' reads back from the request.
                objStringBlock.Send("<td valign=""top"">" & component.insSelect_YN("Price" & component.openNull(objDataRow1.Item("CatID")), boolPrice) & "</td>")
                objStringBlock.Send("<td valign=""top"">" & component.insSelect_YN("Quantity" & component.openNull(objDataRow1.Item("CatID")), boolQuantity) & "</td>")
                objStringBlock.Send("</tr>")

                ' Gets the children of the current root category. The same pattern repeats for the
                ' next two levels down.
                objCat1 = control.ExecuteSQL(1, "SELECT CatID,ListUnder,CategoryName,Description FROM Categories AS CAT WHERE ListUnder IN (SELECT ListUnder FROM Categories WHERE ListUnder='" & component.FixWord(objDataRow1.Item("CatID")) & "') AND CAT.CatID IN (SELECT TOP 1 CatID FROM CategoriesModules WHERE ModuleID='" & GetModuleID & "' AND CatID=CAT.CatID) ORDER BY Weight,CategoryName")
                If objCat1.Tables(0).Rows.Count > 0 Then
                    For Each objDataRow2 In objCat1.Tables(0).Rows
                        cntr += 1
                        If component.OffSetRows(cntr) Then
                            objStringBlock.Send("<tr class=""TableBody1"">")
                        Else
                            objStringBlock.Send("<tr class=""TableBody2"">")
                        End If
                        ' The icon's padding sets the visual depth, here 15 px for the first child
                        ' level.
                        objStringBlock.Send("<td valign=""top"">" & component.insImage(component.GetDirValue("ImageDir") & "admin/folder.gif", "Folder",,,,, " style=""padding-left:15px;""") & " " & component.openNull(objDataRow2.Item("CategoryName")) & "</td>")
                        If (component.ParseXML("PRICE" & component.openNull(objDataRow2.Item("CatID")), strScript) = "No") Then
                            boolPrice = False
                        Else
                            boolPrice = True
                        End If
                        objStringBlock.Send("<td valign=""top"">" & component.insSelect_YN("Price" & component.openNull(objDataRow2.Item("CatID")), boolPrice) & "</td>")
                        If (component.ParseXML("QUANTITY" & component.openNull(objDataRow2.Item("CatID")), strScript) = "No") Then
                            boolQuantity = False
                        Else
                            boolQuantity = True
                        End If
                        objStringBlock.Send("<td valign=""top"">" & component.insSelect_YN("Quantity" & component.openNull(objDataRow2.Item("CatID")), boolQuantity) & "</td>")
                        objStringBlock.Send("</tr>")

                        ' Gets the grandchildren of the current child category.
                        objCat2 = control.ExecuteSQL(1, "SELECT CatID,ListUnder,CategoryName,Description FROM Categories AS CAT WHERE ListUnder IN (SELECT ListUnder FROM Categories WHERE ListUnder='" & component.FixWord(objDataRow2.Item("CatID")) & "') AND CAT.CatID IN (SELECT TOP 1 CatID FROM CategoriesModules WHERE ModuleID='" & GetModuleID & "' AND CatID=CAT.CatID) ORDER BY Weight,CategoryName")
                        If objCat2.Tables(0).Rows.Count > 0 Then
                            For Each objDataRow3 In objCat2.Tables(0).Rows
                                cntr += 1
                                If component.OffSetRows(cntr) Then
                                    objStringBlock.Send("<tr class=""TableBody1"">")
                                Else
                                    objStringBlock.Send("<tr class=""TableBody2"">")
                                End If
                                objStringBlock.Send("<td valign=""top"">" & component.insImage(component.GetDirValue("ImageDir") & "admin/folder.gif", "Folder",,,,, " style=""padding-left:30px;""") & " " & component.openNull(objDataRow3.Item("CategoryName")) & "</td>")
                                If (component.ParseXML("PRICE" & component.openNull(objDataRow3.Item("CatID")), strScript) = "No") Then
                                    boolPrice = False
                                Else
                                    boolPrice = True
                                End If
                                objStringBlock.Send("<td valign=""top"">" & component.insSelect_YN("Price" & component.openNull(objDataRow3.Item("CatID")), boolPrice) & "</td>")
                                If (component.ParseXML("QUANTITY" & component.openNull(objDataRow3.Item("CatID")), strScript) = "No") Then
                                    boolQuantity = False
                                Else
                                    boolQuantity = True
                                End If
                                objStringBlock.Send("<td valign=""top"">" & component.insSelect_YN("Quantity" & component.openNull(objDataRow3.Item("CatID")), boolQuantity) & "</td>")
                                objStringBlock.Send("</tr>")

                                ' Gets the deepest level shown. Categories below it get no rows of
                                ' their own.
                                objCat3 = control.ExecuteSQL(1, "SELECT CatID,ListUnder,CategoryName,Description FROM Categories AS CAT WHERE ListUnder IN (SELECT ListUnder FROM Categories WHERE ListUnder='" & component.FixWord(objDataRow3.Item("CatID")) & "') AND CAT.CatID IN (SELECT TOP 1 CatID FROM CategoriesModules WHERE ModuleID='" & GetModuleID & "' AND CatID=CAT.CatID) ORDER BY Weight,CategoryName")
                                If objCat3.Tables(0).Rows.Count > 0 Then
                                    For Each objDataRow4 In objCat3.Tables(0).Rows
                                        cntr += 1
                                        If component.OffSetRows(cntr) Then
                                            objStringBlock.Send("<tr class=""TableBody1"">")
                                        Else
                                            objStringBlock.Send("<tr class=""TableBody2"">")
                                        End If
                                        objStringBlock.Send("<td valign=""top"">" & component.insImage(component.GetDirValue("ImageDir") & "admin/folder.gif", "Folder",,,,, " style=""padding-left:45px;""") & " " & component.openNull(objDataRow4.Item("CategoryName")) & "</td>")
                                        If (component.ParseXML("PRICE" & component.openNull(objDataRow4.Item("CatID")), strScript) = "No") Then
                                            boolPrice = False
                                        Else
                                            boolPrice = True
                                        End If
                                        objStringBlock.Send("<td valign=""top"">" & component.insSelect_YN("Price" & component.openNull(objDataRow4.Item("CatID")), boolPrice) & "</td>")
                                        If (component.ParseXML("QUANTITY" & component.openNull(objDataRow4.Item("CatID")), strScript) = "No") Then
                                            boolQuantity = False
                                        Else
                                            boolQuantity = True
                                        End If
                                        objStringBlock.Send("<td valign=""top"">" & component.insSelect_YN("Quantity" & component.openNull(objDataRow4.Item("CatID")), boolQuantity) & "</td>")
                                        objStringBlock.Send("</tr>")
                                    Next
                                End If
                                ' Each child DataSet is released once its rows are drawn, inside
                                ' the loop that assigned it.
                                objCat3.Dispose()
                            Next
                        End If
                        objCat2.Dispose()
                    Next
                End If
                objCat1.Dispose()
            Next

            ' The Save row uses the last cntr without raising it, and its button submits the form
            ' named Customize.
            If component.OffSetRows(cntr) Then
                objStringBlock.Send("<tr class=""TableBody1"">")
            Else
                objStringBlock.Send("<tr class=""TableBody2"">")
            End If
            objStringBlock.Send("<td colspan=""3"" align=""center"">" & component.InsButton("Save", "javascript:document.Customize.submit()") & "</td>")
            objStringBlock.Send("</tr>")
            objStringBlock.Send("</table>")
            objStringBlock.Send(component.endForm())
        End If
        objCat.Dispose()

        ' Returns the form HTML, or an empty string when there are no root categories.
        ADM_Customize_Form = objStringBlock.HTMLsource
    End Function

    '********************************************************************************
    '*** PUBLIC
    '********************************************************************************
    '*------------------------------------------------------------------------------*
    '* Description:  Drawing the newest classifieds
    '*------------------------------------------------------------------------------*
    Function PUB_Classifieds_Newest(ByRef intTop As Long, ByVal fromHome As Boolean) As String
        Dim objStringBlock As New StringBlock
        Dim objRecordSet As DataSet
        Dim objDataRow As DataRow
        ' boolNoUser is a String setting compared with "Yes"; when it equals "Yes", the Username
        ' column is hidden in both the header and the body rows.
        Dim intRowCount As Integer = 0, boolNoUser As String = component.Setup(GetModuleID, "ClassifiedNoUser")
        Dim strBoldStart As String = ""
        Dim strBoldEnd As String = ""
        Dim strHighlight As String = ""

        ' The table is drawn only when the module setting ClassifiedEnable is "Enable"; otherwise
        ' the result is empty.
        If component.Setup(GetModuleID, "ClassifiedEnable") = "Enable" Then

            objRecordSet = New DataSet
            ' The empty DataSet made just above is replaced by the query result. Data_Table_Reader
            ' builds the query for the Classifieds table from intTop.
            objRecordSet = control.ExecuteSQL(1, component.Data_Table_Reader(clsFunctions.enTable.Classifieds, intTop))

            If objRecordSet.Tables(0).Rows.Count > 0 Then

                objStringBlock.Send(component.startTable(GetModuleID))
                objStringBlock.Send(component.startRow(0))
                ' The title bar spans 3 columns when the username is hidden and 4 when it is
                ' shown, and it carries an RSS link. intTop appears in the title between ~~
                ' markers.
                objStringBlock.Send(component.drawTitleBar("Top ~~" & intTop & "~~ Newest Classifieds", IIf(component.Setup(GetModuleID, "ClassifiedNoUser") = "Yes", "3", "4"), "rss.aspx?DoAction=Classified"))
                objStringBlock.Send(component.endRow())

                objStringBlock.Send(component.startRow())
                ' Header cells pass row number 0, and data rows count up from 1 through
                ' intRowCount.
                objStringBlock.Send(component.drawColumn(1, 0, "Title", True))
                objStringBlock.Send(component.drawColumn(2, 0, "Price", True))
                If boolNoUser <> "Yes" Then
                    objStringBlock.Send(component.drawColumn(3, 0, "Username", True))
                End If
                objStringBlock.Send(component.drawColumn(4, 0, "Date Posted", True))
                objStringBlock.Send(component.endRow())

                For Each objDataRow In objRecordSet.Tables(0).Rows
                    intRowCount = intRowCount + 1

                    ' The bold tags and the highlight class are set again on every row, so no
                    ' style carries over from the row before.
                    If component.openBoolean(objDataRow.Item("BoldTitle")) = True Then
                        strBoldStart = "<b>"
                        strBoldEnd = "</b>"
                    Else
                        strBoldStart = ""
                        strBoldEnd = ""
                    End If

                    If component.openBoolean((objDataRow.Item("Highlight"))) = True Then
                        strHighlight = "TableBodyHighlight"
                    Else
                        strHighlight = ""
                    End If

                    objStringBlock.Send(component.startRow())
                    ' The title links to the ad's display page with its CatID, AdID and ListUnder,
                    ' and the title text is HTML-encoded.
                    objStringBlock.Send(component.drawColumn(1, intRowCount, strBoldStart & component.insHref("classifieds.aspx?DoAction=Display&CatID=" & component.openNull(objDataRow.Item("CatID")) & "&AdID=" & component.openNull(objDataRow.Item("AdID")) & "&ListUnder=" & component.openNull(objDataRow.Item("ListUnder")), System.Web.HttpUtility.HtmlEncode(component.openNull(objDataRow.Item("Title"))), "", False) & strBoldEnd, False,,,,,,,, strHighlight))

                    ' An empty price shows the translated "N/A" text; otherwise the value is
                    ' formatted as currency.
                    If component.openNull(objDataRow.Item("Price"), False) <> "" Then
                        objStringBlock.Send(component.drawColumn(2, intRowCount, strBoldStart & component.Format_Currency(component.openNull(objDataRow.Item("Price"))) & strBoldEnd, False,,,,,,,, strHighlight))
                    Else
                        objStringBlock.Send(component.drawColumn(2, intRowCount, strBoldStart & component.LangText("N/A", True) & strBoldEnd, False,,,,,,,, strHighlight))
                    End If
                    If boolNoUser <> "Yes" Then
                        ' The username is HTML-encoded before it is output.
                        objStringBlock.Send(component.drawColumn(3, intRowCount, strBoldStart & System.Web.HttpUtility.HtmlEncode(component.openNull(objDataRow.Item("Username"))) & strBoldEnd, False,,,,,,,, strHighlight))
                    End If
                    objStringBlock.Send(component.drawColumn(4, intRowCount, strBoldStart & component.Format_Date(component.openNull(objDataRow.Item("DatePosted")), 1, 1) & strBoldEnd, False,,,,,,,, strHighlight))

                    objStringBlock.Send(component.endRow())
                Next

                objStringBlock.Send(component.endTable())
                ' Only the home page version adds the right-aligned Read More link below the
                ' table.
                If fromHome Then
                    objStringBlock.Send("<div style=""width:100%;text-align:right;"" class=""topmore"">" & component.insHref("classifieds.aspx", "Read More") & "</div>")
                End If
            End If

            ' The DataSet is disposed only inside the enabled branch, because that is the only
            ' place it is assigned.
            objRecordSet.Dispose()
        End If
        ' Returns the table HTML, or an empty string when the module is disabled or has no ads.
        PUB_Classifieds_Newest = objStringBlock.HTMLsource
    End Function

End Class
