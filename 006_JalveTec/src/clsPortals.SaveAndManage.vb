Option Strict Off
Option Explicit On

Imports JalveTec.FSOScript

Partial Public Class clsPortals

    ''' <summary>
    ''' With a positive PortalID in the request, this updates that portal's Portals columns and its
    ''' SETTINGS XML. Otherwise it creates a new portal: an access key, a Portals row, a stats row,
    ''' an optional logo, the portal folder, rows copied from PortalID 0, and the settings.
    ''' Afterwards it may switch the template, save the ISAPI record, clear the cache and redirect.
    ''' </summary>
    Public Sub PUB_Portals_Save(ByVal fromAdmin As Boolean, ByVal sUserID As String, ByVal doRedirect As Boolean, ByVal iCatID As String, ByVal sPortalTitle As String, ByVal sDescription As String, ByVal sDomainName As String, ByVal sLayout As String, ByVal GetLoginKeys As String)
        ' Despite its name, DidUpdate becomes True only when the portal limit below is reached. It
        ' then blocks creation and all the closing steps; only the optional redirect still runs.
        Dim DidUpdate As Boolean = False
        Dim rsCheck As DataSet
        Dim rsTemp As DataSet
        Dim rsRow As DataRow
        Dim rsRow2 As DataRow
        Dim rsData As DataSet
        Dim PortalID As Long = 0
        Dim sXML As String = ""
        ' sOLLayout holds the layout in effect before this save. It stays "default" for new
        ' portals and for portals that had no SETTINGS row, so a layout other than "default"
        ' always triggers Change_Template_Save there.
        Dim sOLLayout As String = "default"
        Dim fsFolder As FileSystemObject
        Dim txtStream As TextStream
        Dim myComponent As clsSiteLooks
        Dim AccessID As String = ""

        ' PageEnable is reset for each template page copied below, from either the template or the
        ' posted form.
        Dim PageEnable As String = "0"

        ' The login requirement is checked before any database or file work starts.
        component.RequireLogin("2", False, "", False)
        fsFolder = New FileSystemObject

        rsCheck = New DataSet
        rsData = New DataSet
        ' An empty layout is turned into "default", so the stored WEBSITELAYOUT and the layout
        ' comparison near the end never see an empty value.
        If sLayout = "" Then sLayout = "default"
        ' Val gives 0 for a missing or non-numeric PortalID, so both of those cases take the
        ' create path.
        If Val(component.Request("PortalID", True)) > 0 Then
            PortalID = Val(component.Request("PortalID", True))
            ' UpdateRecord takes the column names joined by "|%|", then "|$$|", then the values in
            ' the same order. With CatID 5, for example, it starts
            ' "CatID|%|HideList|%|...|$$|5|%|0|%|...". ManageKeys and LoginKeys take the raw sel1
            ' and sel2 request values.
            component.UpdateRecord("PortalTitle,Description,DomainName", "Portals", "PortalID", CStr(PortalID), "CatID|%|HideList|%|ManageKeys|%|LoginKeys|%|ListUnder|$$|" & iCatID & "|%|" & Val(component.Request("HideList", True)) & "|%|" & component.Request("sel1", True) & "|%|" & component.Request("sel2", True) & "|%|" & Val(component.Request("ListUnder", True)), "")
            rsCheck = control.ExecuteSQL(1, "SELECT ScriptText FROM PortalScripts WHERE PortalID='" & CStr(PortalID) & "' AND ScriptType='SETTINGS'")
            ' When the portal has no SETTINGS row, a default one is built from GetUserInformation
            ' fields, seven placeholder menu names, the posted Language and the chosen layout.
            If rsCheck.Tables(0).Rows.Count = 0 Then
                sXML = "<FULLNAME>" & clsEncoding.HTMLEncode(component.GetUserInformation("FirstName", "") & " " & component.GetUserInformation("LastName", "")) & "</FULLNAME>"
                sXML &= "<EMAILADDRESS>" & clsEncoding.HTMLEncode(component.GetUserInformation("EmailAddress", "")) & "</EMAILADDRESS>"
                sXML &= "<COMPANYNAME></COMPANYNAME>"
                sXML &= "<STREET>" & clsEncoding.HTMLEncode(component.GetUserInformation("StreetAddress", "")) & "</STREET>"
                sXML &= "<CITY>" & clsEncoding.HTMLEncode(component.GetUserInformation("City", "")) & "</CITY>"
                sXML &= "<STATE>" & clsEncoding.HTMLEncode(component.GetUserInformation("State", "")) & "</STATE>"
                sXML &= "<POSTALCODE>" & clsEncoding.HTMLEncode(component.GetUserInformation("ZipCode", "")) & "</POSTALCODE>"
                sXML &= "<SITECOUNTER>Yes</SITECOUNTER>"
                sXML &= "<SITEMENU1>" & clsEncoding.HTMLEncode("Site Menu 1") & "</SITEMENU1>"
                sXML &= "<SITEMENU2>" & clsEncoding.HTMLEncode("Site Menu 2") & "</SITEMENU2>"
                sXML &= "<SITEMENU3>" & clsEncoding.HTMLEncode("Site Menu 3") & "</SITEMENU3>"
                sXML &= "<SITEMENU4>" & clsEncoding.HTMLEncode("Site Menu 4") & "</SITEMENU4>"
                sXML &= "<SITEMENU5>" & clsEncoding.HTMLEncode("Site Menu 5") & "</SITEMENU5>"
                sXML &= "<SITEMENU6>" & clsEncoding.HTMLEncode("Site Menu 6") & "</SITEMENU6>"
                sXML &= "<SITEMENU7>" & clsEncoding.HTMLEncode("Site Menu 7") & "</SITEMENU7>"
                sXML &= "<SITELANG>" & clsEncoding.HTMLEncode(component.Request("Language", True)) & "</SITELANG>"
                sXML &= "<WEBSITELAYOUT>" & clsEncoding.HTMLEncode(sLayout) & "</WEBSITELAYOUT>"
                control.ExecuteSQL(0, "INSERT INTO PortalScripts (PortalID,ScriptName,ScriptText,ScriptType) VALUES('" & CStr(PortalID) & "', 'Settings', '" & component.FixWord(sXML) & "', 'SETTINGS')")
            Else
                ' The old layout is read before the XML is rewritten so the end of the method can
                ' tell whether the template changed.
                sOLLayout = component.ParseXML("WEBSITELAYOUT", component.openNull(rsCheck.Tables(0).Rows(0).Item("ScriptText"), False))
                sXML = component.openNull(rsCheck.Tables(0).Rows(0).Item("ScriptText"), False)
                ' Replace swaps the whole element, including the open tag, the current value and
                ' the close tag, leaving the rest of the settings XML as it was.
                sXML = Replace(sXML, "<SITELANG>" & component.ParseXML("SITELANG", sXML) & "</SITELANG>", "<SITELANG>" & clsEncoding.HTMLEncode(component.Request("Language", True)) & "</SITELANG>")
                sXML = Replace(sXML, "<WEBSITELAYOUT>" & component.ParseXML("WEBSITELAYOUT", sXML) & "</WEBSITELAYOUT>", "<WEBSITELAYOUT>" & sLayout & "</WEBSITELAYOUT>")
                control.ExecuteSQL(0, "UPDATE PortalScripts SET ScriptText='" & component.FixWord(sXML) & "' WHERE PortalID='" & CStr(PortalID) & "' AND ScriptType='SETTINGS'")
            End If
            rsCheck.Dispose()
        Else
            ' Creation is blocked only if at least one portal exists and the count has reached the
            ' NumPortals value. With a limit of 3 and three rows, nothing is created; with zero
            ' rows, creation always goes ahead. A non-numeric limit gives Val 0, which blocks
            ' creation as soon as any portal exists.
            rsCheck = control.ExecuteSQL(1, "SELECT PortalID FROM Portals")
            If rsCheck.Tables(0).Rows.Count > 0 AndAlso rsCheck.Tables(0).Rows.Count >= Val(component.Serial_Information(0, clsFunctions.enSerialReturn.NumPortals, "")) Then
                DidUpdate = True
            End If
            rsCheck.Dispose()
            If DidUpdate = False Then
                ' The key name is "Portal-" plus the lowercased UserIDRead result, passed through
                ' FixWord and cut to 40 characters. The same expression is used in the lookup, the
                ' insert and the re-read, so all three refer to the same key.
                rsCheck = control.ExecuteSQL(1, "SELECT * FROM AccessKeys WHERE KeyName='" & Left(component.FixWord("Portal-" & LCase(component.UserIDRead(sUserID))), 40) & "'")
                If rsCheck.Tables(0).Rows.Count = 0 Then
                    control.ExecuteSQL(0, "INSERT INTO AccessKeys (KeyName) VALUES('" & Left(component.FixWord("Portal-" & LCase(component.UserIDRead(sUserID))), 40) & "')")
                    ' After the insert, the newest matching row, by ID descending, supplies
                    ' AccessID. If no row comes back, AccessID stays empty.
                    rsTemp = control.ExecuteSQL(1, "SELECT * FROM AccessKeys WHERE KeyName='" & Left(component.FixWord("Portal-" & LCase(component.UserIDRead(sUserID))), 40) & "' ORDER BY ID DESC")
                    If rsTemp.Tables(0).Rows.Count > 0 Then AccessID = component.openNull(rsTemp.Tables(0).Rows(0).Item("ID"), False)
                    rsTemp.Dispose()
                Else
                    AccessID = component.openNull(rsCheck.Tables(0).Rows(0).Item("ID"), False)
                End If
                rsCheck.Dispose()
                ' The LIKE pattern matches only when ",|ID|" ends the member's AccessKeys. When it
                ' does not, the key is appended; for example ",|2|" with ID 17 becomes
                ' ",|2|,|17|".
                rsCheck = control.ExecuteSQL(1, "SELECT UserID FROM Members WHERE AccessKeys LIKE '%,|" & AccessID & "|' AND UserID='" & component.FixWord(sUserID) & "'")
                If rsCheck.Tables(0).Rows.Count = 0 Then
                    control.ExecuteSQL(0, "UPDATE Members SET AccessKeys='" & component.FixWord(component.GetUserInformation("AccessKeys", "")) & ",|" & AccessID & "|' WHERE UserID='" & component.FixWord(sUserID) & "'")
                End If
                rsCheck.Dispose()
                ' ManageKeys is the new AccessID followed by ",|2|", for example "17,|2|". The
                ' portal is inserted with Active '1'.
                control.ExecuteSQL(0, "INSERT INTO Portals (CatID,DomainName,PortalTitle,Description,ManageKeys,LoginKeys,HideList,ListUnder,UserID,Active) VALUES('" & component.FixWord(iCatID) & "','" & component.FixWord(sDomainName) & "','" & component.FixWord(sPortalTitle) & "','" & component.FixWord(sDescription) & "','" & AccessID & ",|2|','" & component.FixWord(GetLoginKeys) & "','" & Val(component.Request("HideList", True)) & "','" & Val(component.Request("ListUnder", True)) & "','" & component.FixWord(sUserID) & "','1')")
                ' The new PortalID is found by matching the user and title, newest first, so the
                ' insert above must run before this. If several portals share a title, the highest
                ' id is taken. If no row comes back, PortalID stays 0 and all the steps in this
                ' block are skipped.
                rsCheck = control.ExecuteSQL(1, "SELECT PortalID FROM Portals WHERE UserID='" & component.FixWord(sUserID) & "' AND PortalTitle='" & component.FixWord(sPortalTitle) & "' ORDER BY PortalID DESC")
                If rsCheck.Tables(0).Rows.Count > 0 Then
                    PortalID = component.openNull(rsCheck.Tables(0).Rows(0).Item("PortalID"), False)
                    ' One stats row for today, with one page view and one unique view, is added
                    ' for the new portal.
                    control.ExecuteSQL(0, "INSERT INTO PageStats (StatDate, PageViews, UniqueViews, PortalID) VALUES ('" & component.Format_Date(Today.Date, 1, 0) & "', '1', '1', '" & PortalID & "')")
                    If component.Request("FileName", True) <> "" Then
                        Dim strLogoID As String = GetIdentity()
                        ' The upload row uses the new portal id as both UniqueID and PortalID,
                        ' with size 0 and empty contents. Upload_Store_Contents then stores the
                        ' file under the same strLogoID.
                        control.ExecuteSQL(0, "INSERT INTO Uploads (UploadID,UniqueID,UserID,ModuleID,FileName,FileSize,FileContents,DatePosted,ContentType,isTemp,PortalID) VALUES('" & strLogoID & "','" & PortalID & "','" & component.FixWord(sUserID) & "','" & GetModuleID & "','" & component.FixWord(component.Request("FileName", True)) & "','0','','" & component.Format_Date(Now(), 6, 0) & "','','0','" & PortalID & "')")
                        component.Upload_Store_Contents(strLogoID, "ImageDir", component.Request("FileName", True))
                    End If
                    ' The folder copy, the _portalid.cfg file and the copying of template rows and
                    ' pages all happen only when the portal's folder does not exist yet.
                    If (Not fsFolder.FolderExists(component.GetDirValue("PortalsDir", False) & PortalID)) Then
                        fsFolder.CreateFolder((component.GetDirValue("PortalsDir", False) & PortalID))
                        ' The "temp" folder is copied in with overwrite. Any _portalid.cfg brought
                        ' along from it is deleted and then recreated holding the new id as a
                        ' single line.
                        fsFolder.CopyFolder(component.GetDirValue("PortalsDir", False) & "temp", component.GetDirValue("PortalsDir", False) & PortalID, True)
                        If fsFolder.FileExists(component.GetDirValue("PortalsDir", False) & PortalID & "\_portalid.cfg") Then
                            fsFolder.DeleteFile((component.GetDirValue("PortalsDir", False) & PortalID & "\_portalid.cfg"))
                        End If
                        fsFolder = Nothing
                        fsFolder = New FileSystemObject
                        txtStream = fsFolder.OpenTextFile(component.GetDirValue("PortalsDir", False) & PortalID & "\_portalid.cfg", IOMode.ForWriting, True, TriState.[False])
                        txtStream.WriteLine(CStr(PortalID))
                        txtStream.Close()
                        fsFolder = Nothing
                        txtStream = Nothing
                        ' Rows with PortalID 0 serve as the template: each PortalScripts row is
                        ' copied to the new portal with its name, text and type unchanged.
                        rsData = control.ExecuteSQL(1, "SELECT * FROM PortalScripts WHERE PortalID='0'")
                        For Each rsRow In rsData.Tables(0).Rows
                            control.ExecuteSQL(0, "INSERT INTO PortalScripts (PortalID,ScriptName,ScriptText,ScriptType) VALUES('" & CStr(PortalID) & "', '" & component.openNull(rsRow.Item("ScriptName"), True) & "', '" & component.openNull(rsRow.Item("ScriptText"), True) & "', '" & component.openNull(rsRow.Item("ScriptType"), True) & "')")
                        Next
                        rsData.Dispose()
                        rsData = control.ExecuteSQL(1, "SELECT * FROM PortalPages WHERE PortalID='0'")
                        For Each rsRow2 In rsData.Tables(0).Rows
                            ' From admin, each page's Enable comes from the template row.
                            ' Otherwise it comes from the posted field "Page" plus the PageID; for
                            ' example, PageID 4 reads "Page4", and a missing field gives Val 0, so
                            ' the page is disabled.
                            If fromAdmin = True Then
                                If component.openBoolean(rsRow2.Item("Enable")) = True Then
                                    PageEnable = "1"
                                Else
                                    PageEnable = "0"
                                End If
                            Else
                                PageEnable = Val(component.Request("Page" & component.openNull(rsRow2.Item("PageID"), False), True))
                            End If
                            ' Copied pages get empty Keywords and TargetWindow, Weight '0' and
                            ' Activated '1'; the other columns come from the template page.
                            control.ExecuteSQL(0, "INSERT INTO PortalPages (PortalID,PageID,LinkText,PageText,MenuID,Keywords,Weight,Enable,UserPageName,TargetWindow,Activated) VALUES('" & CStr(PortalID) & "', '" & component.openNull(rsRow2.Item("PageID"), True) & "', '" & component.openNull(rsRow2.Item("LinkText"), True) & "', '" & component.openNull(rsRow2.Item("PageText"), True) & "', '" & component.openNull(rsRow2.Item("MenuID"), True) & "', '', '0', '" & PageEnable & "', '" & component.openNull(rsRow2.Item("UserPageName"), True) & "', '', '1')")
                        Next
                        rsData.Dispose()
                    End If
                End If
                rsCheck.Dispose()
                ' The SETTINGS XML is built with the same fields as the default in the update
                ' path. It is written after the template rows are copied, keyed on the pair
                ' PortalID and SETTINGS.
                sXML = "<FULLNAME>" & clsEncoding.HTMLEncode(component.GetUserInformation("FirstName", "") & " " & component.GetUserInformation("LastName", "")) & "</FULLNAME>"
                sXML &= "<EMAILADDRESS>" & clsEncoding.HTMLEncode(component.GetUserInformation("EmailAddress", "")) & "</EMAILADDRESS>"
                sXML &= "<COMPANYNAME></COMPANYNAME>"
                sXML &= "<STREET>" & clsEncoding.HTMLEncode(component.GetUserInformation("StreetAddress", "")) & "</STREET>"
                sXML &= "<CITY>" & clsEncoding.HTMLEncode(component.GetUserInformation("City", "")) & "</CITY>"
                sXML &= "<STATE>" & clsEncoding.HTMLEncode(component.GetUserInformation("State", "")) & "</STATE>"
                sXML &= "<POSTALCODE>" & clsEncoding.HTMLEncode(component.GetUserInformation("ZipCode", "")) & "</POSTALCODE>"
                sXML &= "<SITECOUNTER>Yes</SITECOUNTER>"
                sXML &= "<SITEMENU1>" & clsEncoding.HTMLEncode("Site Menu 1") & "</SITEMENU1>"
                sXML &= "<SITEMENU2>" & clsEncoding.HTMLEncode("Site Menu 2") & "</SITEMENU2>"
                sXML &= "<SITEMENU3>" & clsEncoding.HTMLEncode("Site Menu 3") & "</SITEMENU3>"
                sXML &= "<SITEMENU4>" & clsEncoding.HTMLEncode("Site Menu 4") & "</SITEMENU4>"
                sXML &= "<SITEMENU5>" & clsEncoding.HTMLEncode("Site Menu 5") & "</SITEMENU5>"
                sXML &= "<SITEMENU6>" & clsEncoding.HTMLEncode("Site Menu 6") & "</SITEMENU6>"
                sXML &= "<SITEMENU7>" & clsEncoding.HTMLEncode("Site Menu 7") & "</SITEMENU7>"
                sXML &= "<SITELANG>" & clsEncoding.HTMLEncode(component.Request("Language", True)) & "</SITELANG>"
                sXML &= "<WEBSITELAYOUT>" & clsEncoding.HTMLEncode(sLayout) & "</WEBSITELAYOUT>"
                component.UpdateRecord("", "PortalScripts", "PortalID,ScriptType", CStr(PortalID) & ",SETTINGS", "ScriptType|%|ScriptName|%|ScriptText|%|PortalID|$$|SETTINGS|%|Setup Options|%|" & sXML & "|%|" & CStr(PortalID), "")
            End If
        End If
        If DidUpdate = False Then
            ' The template is changed only when the layout differs from sOLLayout and is not
            ' "BlankTemp".
            If sOLLayout <> sLayout And sLayout <> "BlankTemp" Then
                myComponent = New clsSiteLooks
                myComponent.Change_Template_Save(PortalID, sLayout)
            End If
            ' The ISAPI record is saved only for admin calls; the cache is cleared on every call
            ' that was not blocked.
            If fromAdmin = True Then component.ISAPI_Save_Record(GetModuleID, PortalID, 0, PortalID)
            component.Cache_Remove()
        End If

        ' Admin calls return to the portal's modify page. Public calls go to portals.aspx with
        ' Posted=Y; on a blocked creation, the admin link carries PortalID 0.
        If doRedirect = True Then
            If fromAdmin = True Then
                component.Redirect("/cwadmin/admportals.aspx?DoAction=ModifyPortal&PortalID=" & PortalID)
            Else
                component.Redirect("portals.aspx?Posted=Y")
            End If
        End If
    End Sub

    ''' <summary>
    ''' All portals are listed, sorted by title, each with a checkbox named PortalID and cells that
    ''' link to ModifyPortal. The bulk-action control posts its selected value as DoAction.
    ''' </summary>
    Public Function ADM_Portals_Manage() As String
        Dim DelList As New ArrayList
        Dim TitleList As New ArrayList
        Dim rsTemp As DataSet
        Dim rsRow As DataRow
        Dim cnt As Integer = 0
        Dim sLink As String = ""
        Dim StringOut As New StringBlock

        ' Each label in DelList is paired by index with the DoAction value in TitleList, so the
        ' two lists must be kept in the same order.
        DelList.Add("Delete portals")
        TitleList.Add("DeletePortal")

        DelList.Add("Mark Active")
        TitleList.Add("ActivePortal")

        DelList.Add("Mark Not Active")
        TitleList.Add("NotActivePortal")

        rsTemp = New DataSet
        rsTemp = control.ExecuteSQL(1, "SELECT * FROM Portals ORDER BY PortalTitle")
        ' With no portals, only the message is returned: no form and no action control.
        If rsTemp.Tables(0).Rows.Count = 0 Then
            StringOut.Send("<p class=""errorMsg"">" & component.LangText("No portals have been added.", True) & "</p>")
        Else
            StringOut.Send(component.startForm("/cwadmin/admportals.aspx", "frmPortals", "post", False, "", ""))
            StringOut.Send(component.drawFilterTable(DelList, TitleList, "frmPortals", False, "DoAction"))
            StringOut.Send(component.startTable(GetModuleID))
            StringOut.Send(component.drawTitleBar("Manage Portals", "4", "", True, "", True))
            StringOut.Send(component.startRow(0, "", ""))
            ' The header checkbox passes its checked state to boxcheck for the whole form.
            StringOut.Send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True, "", 0, "", "", "", "", True, "", "", ""))
            StringOut.Send(component.drawColumn(2, 0, "Portal Title", True, "", 0, "", "", "", "", True, "", "", ""))
            StringOut.Send(component.drawColumn(3, 0, "Description", True, "", 0, "", "", "", "", True, "", "", ""))
            StringOut.Send(component.drawColumn(4, 0, "Active", True, "", 0, "", "", "", "", True, "", "", ""))
            StringOut.Send(component.endRow())
            For Each rsRow In rsTemp.Tables(0).Rows
                ' cnt gives each data row its index for startRow and drawColumn; the header row
                ' uses 0.
                cnt = cnt + 1
                sLink = "/cwadmin/admportals.aspx?DoAction=ModifyPortal&PortalID=" & component.openNull(rsRow.Item("PortalID"), False)
                StringOut.Send(component.startRow(cnt, "", ""))
                StringOut.Send(component.drawColumn(1, cnt, component.insCheckbox("PortalID", component.openNull(rsRow.Item("PortalID"), False), "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
                StringOut.Send(component.drawColumn(2, cnt, component.openNull(rsRow.Item("PortalTitle"), False), False, "", 0, sLink, "", "", "", True, "", "", ""))
                ' HTML is removed from the description before display. The title, description and
                ' Active cells all link to the same ModifyPortal URL.
                StringOut.Send(component.drawColumn(3, cnt, component.RemoveHTML(component.openNull(rsRow.Item("Description"), False)), False, "", 0, sLink, "", "", "", True, "", "", ""))
                StringOut.Send(component.drawColumn(4, cnt, IIf(component.openBoolean(rsRow.Item("Active")) = True, component.LangText("Yes", True), component.LangText("No", True)), False, "", 0, sLink, "", "", "", True, "", "", ""))
                StringOut.Send(component.endRow())
            Next
            StringOut.Send(component.endTable())
            StringOut.Send(component.endForm())
        End If
        rsTemp.Dispose()
        ADM_Portals_Manage = StringOut.HTMLsource
    End Function

    ''' <summary>
    ''' The posted PortalID value is split on commas, and one UPDATE runs per part; "3,7" gives two
    ''' updates. DoAction ActivePortal sets Active '1', and any other DoAction sets '0'. An empty
    ''' value still gives one part, an empty string.
    ''' </summary>
    Public Sub ADM_Portals_Mark_Active()
        Dim arParts() As String = Nothing
        Dim cnt As Integer
        arParts = Split(component.Request("PortalID", True), ",")
        For cnt = 0 To UBound(arParts)
            If component.Request("DoAction", True) = "ActivePortal" Then
                control.ExecuteSQL(0, "UPDATE Portals SET Active='1' WHERE PortalID='" & component.FixWord(arParts(cnt)) & "'")
            Else
                control.ExecuteSQL(0, "UPDATE Portals SET Active='0' WHERE PortalID='" & component.FixWord(arParts(cnt)) & "'")
            End If
        Next
    End Sub

End Class
