' Rewrites database data and regenerates master-page templates for one site folder, or for every
' site under C:\InetPub\ when ALLASP is entered. btStart_Click chooses the folders and hands each
' one to Load_Site_Info. Load_Site_Info reads connection and directory settings from web.config,
' connects the shared business layer, and rewrites category key lists into pipe-wrapped form. It
' then decides which skin the site and each portal use and calls Write_Template for every target.
' Write_Template joins the skin's header and footer and writes a master page through GetMasterASPX
' and its code-behind through GetMasterVB, and both of those pass the same layout through
' Replace_Functions so that label IDs in the markup match the lines that fill them.
Imports Update_to_9714.FSOScript

Public Class frmMain
    ''' <summary>
    ''' One business layer serves every site in an ALLASP run. Load_Site_Info calls connection
    ''' for each site before querying.
    ''' </summary>
    Dim control As New BusinessLayer

    ''' <summary>
    ''' Entry point. The literal text ALLASP switches to batch mode over C:\InetPub\. Any other text
    ''' is used unchanged as one site folder, and Load_Site_Info appends suffixes that start with a
    ''' backslash, such as \web.config.
    ''' </summary>
    Private Sub btStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btStart.Click
        Dim fso As New FSOScript.FileSystemObject
        If txtDirectory.Text = "ALLASP" Then
            ' Every direct subfolder of C:\InetPub\ is a candidate site, but only folders that
            ' hold a web.config are processed; the others are passed over without any message.
            Dim portalObj = FileSystemObject.GetFolder("C:\InetPub\", "", "")
            For Each oFolder In portalObj.SubFolders
                If FileSystemObject.FileExists(oFolder.Path & "\web.config") Then
                    Call Load_Site_Info(oFolder.Path)
                End If
            Next

            ' One Done message covers the whole batch. Because Load_Site_Info resumes past errors,
            ' the message appears even when a site failed part-way.
            MsgBox("Done")

            fso = Nothing
            portalObj = Nothing
            ' Returning here stops the single-folder branch below from also treating the text
            ' ALLASP as a path.
            Return
        End If

        Call Load_Site_Info(txtDirectory.Text)

        MsgBox("Done")
    End Sub

    ''' <summary>
    ''' Handles one site in a fixed order: clear the attachment cache, parse web.config, connect,
    ''' normalise category keys, find the site skin, regenerate the site-level template in the skins
    ''' directory, then regenerate each portal's template. Later steps depend on values gathered
    ''' earlier (sConn, sSkinDir, sPortalsDir, siteSkin), so the steps cannot be reordered freely.
    ''' </summary>
    Sub Load_Site_Info(ByVal sPath As String)
        ' With resume-next active, a failing statement is skipped and the next one runs. For
        ' example, if web.config has no connection string, sConn stays empty and Split yields one
        ' element. The lookups of sTextArr(1) to (3) then fail, leaving server, user and password
        ' empty, and the rest of the sub still runs.
        On Error Resume Next

        Dim thisPortalName As String = ""
        Dim fso As New FSOScript.FileSystemObject
        Dim RDS As New DataSet

        Dim sDBServer As String = ""
        Dim sDBName As String = ""
        Dim sDBUsername As String = ""
        Dim sDBPassword As String = ""
        Dim sLine As String = ""
        Dim lStartPos As Long = 0
        Dim lLength As Long = 0
        Dim sConn As String = ""
        Dim sSkinDir As String = ""
        Dim siteSkin As String = ""
        Dim sPortalsDir As String = ""
        Dim sTextArr() As String = Nothing
        Dim oFo As Object
        Dim oRow As DataRow
        Dim x, y, z As Integer

        ' The whole attachments\cache folder is removed when it is present, and nothing in this
        ' sub recreates it.
        If FileSystemObject.FolderExists(sPath & "\attachments\cache\") Then
            FSOScript.FileSystemObject.DeleteFolder(sPath & "\attachments\cache\")
        End If

        'Open web.config
        Dim oTS As TextStream = FileSystemObject.OpenTextFile(sPath & "\web.config", IOMode.ForReading, False, _
TriState.False)
        ' web.config is scanned as plain text, not parsed as XML, so each setting must sit on a
        ' single line. When a key matches on several lines, the last one wins because each match
        ' overwrites the variable.
        Do While Not oTS.AtEndOfStream = True

            'Read the file line by line
            sLine = Trim(oTS.ReadLine())

            'Check For connection string info
            If InStr(1, sLine, "CONNECTION_STRING", vbTextCompare) > 0 Then
                ' Adding 7 skips the six characters of value= plus the opening quote. The length
                ' then drops the last four characters of the line, so the line must end with the
                ' quote followed by space, slash and bracket. For the trimmed line value="ab" />
                ' (13 characters), the start is 1+7=8 and the length is 13-8-3=2, which gives ab.
                lStartPos = InStr(1, sLine, "value=", vbTextCompare) + 7
                lLength = Len(sLine) - lStartPos - 3
                sConn = Mid(sLine, lStartPos, lLength)
            End If

            'Check For skin directory
            If InStr(sLine, "<add key=""SkinsDir"" value=", vbTextCompare) > 0 Then
                ' Strips the key prefix and either closing form, then removes every space and tab,
                ' including any inside the path itself. The result is joined directly to a skin
                ' name later on, so the configured value needs a trailing backslash.
                sSkinDir = Trim(Replace(Replace(Replace(Replace(Replace(sLine, "<add key=""SkinsDir"" value=""", ""), """/>", ""), """ />", ""), " ", ""), vbTab, ""))
            End If

            'Check For portals directory
            If InStr(sLine, "<add key=""PortalsDir"" value=", vbTextCompare) > 0 Then
                ' Uses the same stripping as SkinsDir. The result is joined directly to each
                ' portal folder name, so it also needs a trailing backslash.
                sPortalsDir = Trim(Replace(Replace(Replace(Replace(Replace(sLine, "<add key=""PortalsDir"" value=""", ""), """/>", ""), """ />", ""), " ", ""), vbTab, ""))
            End If
        Loop
        oTS.Close()
        oTS = Nothing

        ' The connection string is read by position: element 0 must be the database, 1 the server,
        ' 2 the user id and 3 the password. For database=Shop;server=db1;user id=u;password=p,
        ' Replace_DBInfo turns the pieces into Shop, db1, u and p.
        sTextArr = Split(sConn, ";")
        sDBServer = Replace_DBInfo(sTextArr(1))
        sDBUsername = Replace_DBInfo(sTextArr(2))
        sDBPassword = Replace_DBInfo(sTextArr(3))
        sDBName = Replace_DBInfo(sTextArr(0))

        ' The rebuilt string is also passed to every query below, alongside connection.
        sConn = "DATABASE=" & sDBName & ";SERVER=" & sDBServer & ";user id=" & sDBUsername & ";PASSWORD=" & sDBPassword & ";"
        control.connection(sConn)

        Dim arrKeys() As String = Nothing

        Dim sAccessKeys As String = ""
        Dim sWriteKeys As String = ""
        Dim sManageKeys As String = ""

        ' Fetches only categories where at least one of the three key columns has no pipe. Each
        ' fetched row has all three columns rewritten, so a column already in pipe form must come
        ' through the rewrite unchanged.
        RDS = control.ExecuteSQL(1, "SELECT CatID,AccessKeys,WriteKeys,ManageKeys FROM Categories WHERE AccessKeys NOT LIKE '%|%' OR WriteKeys NOT LIKE '%|%' OR ManageKeys NOT LIKE '%|%' ORDER BY CategoryName", sConn)
        For Each oRow In RDS.Tables(0).Rows
            sAccessKeys = ""

            ' Each comma-separated key has any pipes removed and is then wrapped again, so 3,5
            ' becomes |3|,|5| and an already converted |3|,|5| comes out the same. A NULL column
            ' gives Nothing, which Split turns into one empty element, producing ||.
            arrKeys = Split(openNull(oRow("AccessKeys")), ",")
            For x = 0 To UBound(arrKeys)
                ' A comma goes before every key except the first, so the list never starts or ends
                ' with a comma.
                If x > 0 Then sAccessKeys = sAccessKeys & ","
                sAccessKeys = sAccessKeys & "|" & Replace(arrKeys(x), "|", "") & "|"
            Next x

            sWriteKeys = ""
            arrKeys = Split(openNull(oRow("WriteKeys")), ",")
            For y = 0 To UBound(arrKeys)
                If y > 0 Then sWriteKeys = sWriteKeys & ","
                sWriteKeys = sWriteKeys & "|" & Replace(arrKeys(y), "|", "") & "|"
            Next y

            sManageKeys = ""
            arrKeys = Split(openNull(oRow("ManageKeys")), ",")
            For z = 0 To UBound(arrKeys)
                If z > 0 Then sManageKeys = sManageKeys & ","
                sManageKeys = sManageKeys & "|" & Replace(arrKeys(z), "|", "") & "|"
            Next z

            ' Every value passes through FixWord so that embedded single quotes are doubled inside
            ' the SQL literals. CatID is also compared as a quoted string.
            control.ExecuteSQL(0, "UPDATE Categories SET AccessKeys='" & FixWord(sAccessKeys) & "',WriteKeys='" & FixWord(sWriteKeys) & "',ManageKeys='" & FixWord(sManageKeys) & "' WHERE CatID='" & FixWord(openNull(oRow("CatID"))) & "'", sConn)
        Next
        ' RDS is reused for the next query, so the current DataSet is disposed first.
        RDS.Dispose()

        ' Looks for the setup script whose module, portal and category lists each contain 0 and
        ' whose user is 0. The layout found there is the site-wide skin.
        RDS = control.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE ScriptType='SETUP' AND ModuleIDs LIKE '%|0|%' AND PortalIDs LIKE '%|0|%' AND UserID='0' AND CatIDs LIKE '%|0|%'", sConn)

        ' If no setup script matches, or the layout value is blank, the skin named default is
        ' used.
        If RDS.Tables(0).Rows.Count = 0 Then
            siteSkin = "default"
        Else
            ' The skin name sits two levels deep: the MODULE993 section is cut out first, then
            ' WebsiteLayout inside it. ParseXML returns an empty string when either tag is
            ' missing, and the check below turns that into default.
            siteSkin = ParseXML("WebsiteLayout", ParseXML("MODULE993", openNull(RDS.Tables(0).Rows(0)("ScriptText"))))

            If Trim(siteSkin) = "" Then
                siteSkin = "default"
            End If
        End If
        RDS.Dispose()

        ' The site-level template is regenerated only when the skins directory is configured and
        ' exists and the chosen skin has both header.html and footer.html, because Write_Template
        ' reads both files. The output is written into the skins directory itself, alongside the
        ' skin folders.
        If sSkinDir <> "" Then
            If FileSystemObject.FolderExists(sSkinDir) Then
                If FileSystemObject.FileExists(sSkinDir & siteSkin & "\layout\header.html") And FileSystemObject.FileExists(sSkinDir & siteSkin & "\layout\footer.html") Then
                    Call Write_Template(sSkinDir, siteSkin, sSkinDir, sConn)
                    ' Menu files are optional. Each of menu1 to menu7 that exists in the skin's
                    ' layout folder is copied up into the skins directory.
                    If FileSystemObject.FileExists(sSkinDir & siteSkin & "\layout\menu1.html") Then
                        FileSystemObject.CopyFile((sSkinDir & siteSkin & "\layout\menu1.html"), (sSkinDir & "\menu1.html"))
                    End If
                    If FileSystemObject.FileExists(sSkinDir & siteSkin & "\layout\menu2.html") Then
                        FileSystemObject.CopyFile((sSkinDir & siteSkin & "\layout\menu2.html"), (sSkinDir & "\menu2.html"))
                    End If
                    If FileSystemObject.FileExists(sSkinDir & siteSkin & "\layout\menu3.html") Then
                        FileSystemObject.CopyFile((sSkinDir & siteSkin & "\layout\menu3.html"), (sSkinDir & "\menu3.html"))
                    End If
                    If FileSystemObject.FileExists(sSkinDir & siteSkin & "\layout\menu4.html") Then
                        FileSystemObject.CopyFile((sSkinDir & siteSkin & "\layout\menu4.html"), (sSkinDir & "\menu4.html"))
                    End If
                    If FileSystemObject.FileExists(sSkinDir & siteSkin & "\layout\menu5.html") Then
                        FileSystemObject.CopyFile((sSkinDir & siteSkin & "\layout\menu5.html"), (sSkinDir & "\menu5.html"))
                    End If
                    If FileSystemObject.FileExists(sSkinDir & siteSkin & "\layout\menu6.html") Then
                        FileSystemObject.CopyFile((sSkinDir & siteSkin & "\layout\menu6.html"), (sSkinDir & "\menu6.html"))
                    End If
                    If FileSystemObject.FileExists(sSkinDir & siteSkin & "\layout\menu7.html") Then
                        FileSystemObject.CopyFile((sSkinDir & siteSkin & "\layout\menu7.html"), (sSkinDir & "\menu7.html"))
                    End If
                End If
            End If
        End If

        ' Each subfolder of the portals directory is treated as a portal. Its skins folder is
        ' created first so that Write_Template and the copies below have somewhere to write; any
        ' error from creating it is skipped under resume-next.
        Dim dirObj = FileSystemObject.GetFolder(sPortalsDir, "", "")
        For Each oFo In dirObj.SubFolders
            FileSystemObject.CreateFolder(sPortalsDir & oFo.name & "\skins\")

            ' A folder named temp, in any letter case, gets no database lookup and no skin files.
            ' It only gets a template built from whatever siteSkin holds when that folder is
            ' reached: either the site skin or the skin of the portal handled just before it.
            If LCase(oFo.name) <> "temp" Then
                ' Val turns the folder name into a portal ID, so 12 gives 12 and a non-numeric
                ' name such as abc gives 0.
                RDS = control.ExecuteSQL(1, "SELECT ScriptText FROM PortalScripts WHERE ScriptType='SETTINGS' AND PortalID='" & Val(oFo.name) & "'", sConn)

                If RDS.Tables(0).Rows.Count = 0 Then
                    siteSkin = "default"
                Else
                    ' Portal settings keep the layout tag at the top level, so one ParseXML call
                    ' is enough. The match ignores case, so WEBSITELAYOUT finds a WebsiteLayout
                    ' tag.
                    siteSkin = ParseXML("WEBSITELAYOUT", openNull(RDS.Tables(0).Rows(0)("ScriptText")))

                    If Trim(siteSkin) = "" Then
                        siteSkin = "default"
                    End If
                End If
                RDS.Dispose()

                'Write Template
                Call Write_Template(sSkinDir, siteSkin, sPortalsDir & oFo.name & "\skins\", sConn)

                'Copy CSS
                FileSystemObject.CopyFolder(sSkinDir & siteSkin, sPortalsDir & oFo.name & "\skins\" & siteSkin & "\", True)

                ' Each stylesheet that exists is also copied directly into the portal's
                ' skins\styles folder, separately from the per-skin folder copy made just above.
                If FileSystemObject.FileExists(sSkinDir & siteSkin & "\styles\colors.css") Then FileSystemObject.CopyFile((sSkinDir & siteSkin & "\styles\colors.css"), (sPortalsDir & oFo.name & "\skins\styles\colors.css"))
                If FileSystemObject.FileExists(sSkinDir & siteSkin & "\styles\menus.css") Then FileSystemObject.CopyFile((sSkinDir & siteSkin & "\styles\menus.css"), (sPortalsDir & oFo.name & "\skins\styles\menus.css"))
                If FileSystemObject.FileExists(sSkinDir & siteSkin & "\styles\layout.css") Then FileSystemObject.CopyFile((sSkinDir & siteSkin & "\styles\layout.css"), (sPortalsDir & oFo.name & "\skins\styles\layout.css"))

                'Copy menus
                If FileSystemObject.FileExists(sSkinDir & siteSkin & "\layout\menu1.html") Then FileSystemObject.CopyFile((sSkinDir & siteSkin & "\layout\menu1.html"), (sPortalsDir & oFo.name & "\skins\menu1.html"))
                If FileSystemObject.FileExists(sSkinDir & siteSkin & "\layout\menu2.html") Then FileSystemObject.CopyFile((sSkinDir & siteSkin & "\layout\menu2.html"), (sPortalsDir & oFo.name & "\skins\menu2.html"))
                If FileSystemObject.FileExists(sSkinDir & siteSkin & "\layout\menu3.html") Then FileSystemObject.CopyFile((sSkinDir & siteSkin & "\layout\menu3.html"), (sPortalsDir & oFo.name & "\skins\menu3.html"))
                If FileSystemObject.FileExists(sSkinDir & siteSkin & "\layout\menu4.html") Then FileSystemObject.CopyFile((sSkinDir & siteSkin & "\layout\menu4.html"), (sPortalsDir & oFo.name & "\skins\menu4.html"))
                If FileSystemObject.FileExists(sSkinDir & siteSkin & "\layout\menu5.html") Then FileSystemObject.CopyFile((sSkinDir & siteSkin & "\layout\menu5.html"), (sPortalsDir & oFo.name & "\skins\menu5.html"))
                If FileSystemObject.FileExists(sSkinDir & siteSkin & "\layout\menu6.html") Then FileSystemObject.CopyFile((sSkinDir & siteSkin & "\layout\menu6.html"), (sPortalsDir & oFo.name & "\skins\menu6.html"))
                If FileSystemObject.FileExists(sSkinDir & siteSkin & "\layout\menu7.html") Then FileSystemObject.CopyFile((sSkinDir & siteSkin & "\layout\menu7.html"), (sPortalsDir & oFo.name & "\skins\menu7.html"))
            Else
                Call Write_Template(sSkinDir, siteSkin, sPortalsDir & "temp\skins\", sConn)
            End If
        Next

        fso = Nothing
    End Sub

    ''' <summary>
    ''' Builds one layout from the skin's header.html, three fixed labels and footer.html, then
    ''' writes template.master and template.master.vb into sWritePath. sPath and sWritePath are
    ''' joined directly to names, so both need a trailing backslash. Both outputs come from the same
    ''' layout text, which keeps the label IDs in the markup in step with the code-behind lines that
    ''' fill them.
    ''' </summary>
    Sub Write_Template(ByVal sPath As String, ByVal siteSkin As String, ByVal sWritePath As String, ByVal sConn As String)

        Dim fso As New FSOScript.FileSystemObject
        Dim part1 As String = ""
        Dim part2 As String = ""

        Dim otemplate As String = ""
        Dim otext As String = ""

        ' These three labels sit between header and footer. The generated code-behind fills
        ' idPageContent and idModuleMenu by their IDs.
        otext = otext & "<asp:label id=""idModuleMenu"" Runat=""server""></asp:label>" & vbCrLf
        otext = otext & "<asp:label id=""idPageContent"" Runat=""server""></asp:label>" & vbCrLf
        otext = otext & "<asp:label id=""idModuleContent"" Runat=""server""></asp:label>" & vbCrLf

        Dim oTS As TextStream = FileSystemObject.OpenTextFile(sPath & siteSkin & "\layout\header.html", IOMode.ForReading, False, _
TriState.False)
        part1 = oTS.ReadAll()
        oTS.Close()

        oTS = FileSystemObject.OpenTextFile(sPath & siteSkin & "\layout\footer.html", IOMode.ForReading, False, TriState.False)
        part2 = oTS.ReadAll()
        oTS.Close()

        otemplate = part1 & otext & part2

        ' The third argument, True, lets the output file be created when it does not yet exist.
        oTS = FileSystemObject.OpenTextFile(sWritePath & "template.master", IOMode.ForWriting, True, TriState.False)
        ' Markup and code-behind are both generated from the same otemplate. Replace_Functions
        ' numbers labels from 1 on each call, so both passes produce the same IDs as long as the
        ' zone tables do not change between the calls.
        oTS.Write(GetMasterASPX(otemplate, siteSkin, sConn))
        oTS.Close()

        oTS = FileSystemObject.OpenTextFile(sWritePath & "template.master.vb", IOMode.ForWriting, True, TriState.False)
        oTS.Write(GetMasterVB(otemplate, sConn))
        oTS.Close()

        oTS = Nothing
        fso = Nothing
    End Sub

    ''' <summary>
    ''' Wraps the processed layout in a complete master page. The CodeFile and Inherits values in
    ''' the directive must match the file name written by Write_Template and the class name emitted
    ''' by GetMasterVB. The stylesheet links point to skins/&lt;skin&gt;/styles/ under the relative
    ''' path of the chosen skin.
    ''' </summary>
    Function GetMasterASPX(ByVal sTemplate As String, ByVal siteSkin As String, ByVal sConn As String) As String
        Dim nText As String = ""

        nText = nText & "<%@ Master Language=""VB"" CodeFile=""template.master.vb"" Inherits=""clsMasterFile"" %>" & vbCrLf
        nText = nText & "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf
        nText = nText & "<html xmlns=""http://www.w3.org/1999/xhtml"" xml:lang=""en"">" & vbCrLf
        nText = nText & "<head>" & vbCrLf
        ' The title and the two meta tags are server controls, and the generated Page_Load sets
        ' them from the SEO lookup.
        nText = nText & "<title id=""ssPageTitle"" runat=""server""></title>" & vbCrLf
        nText = nText & "<meta name=""Description"" content="""" runat=""server"" id=""ssDescription""/>" & vbCrLf
        nText = nText & "<meta name=""Keywords"" content="""" runat=""server"" id=""ssKeywords""/>" & vbCrLf

        nText = nText & "<script src=""/scripts/other/ajax.js"" type=""text/javascript"" language=""JavaScript""></script>" & vbCrLf
        nText = nText & "<script src=""/scripts/other/popup.js"" type=""text/javascript"" language=""JavaScript""></script>" & vbCrLf
        nText = nText & "<script src=""/scripts/other/tools.js"" type=""text/javascript"" language=""JavaScript""></script>" & vbCrLf
        nText = nText & "<script src=""/scripts/other/main.js"" type=""text/javascript"" language=""JavaScript""></script>" & vbCrLf
        nText = nText & "<script src=""/scripts/other/charts.js"" type=""text/javascript"" language=""JavaScript""></script>" & vbCrLf
        nText = nText & "<script src=""/scripts/other/tablehighlight.js"" type=""text/javascript"" language=""JavaScript""></script>" & vbCrLf

        nText = nText & "<link rel=""stylesheet"" type=""text/css"" href=""skins/" & siteSkin & "/styles/colors.css""/>" & vbCrLf
        nText = nText & "<link rel=""stylesheet"" type=""text/css"" href=""skins/" & siteSkin & "/styles/menus.css""/>" & vbCrLf
        nText = nText & "<link rel=""stylesheet"" type=""text/css"" href=""skins/" & siteSkin & "/styles/layout.css""/>" & vbCrLf
        nText = nText & "<link rel=""alternate"" type=""application/rss+xml"" title=""Latest Forums"" href=""rss.aspx?DoAction=Forums"" />" & vbCrLf
        nText = nText & "<link rel=""alternate"" type=""application/rss+xml"" title=""Latest News"" href=""rss.aspx?DoAction=News"" />" & vbCrLf
        nText = nText & "</head>" & vbCrLf

        nText = nText & "<body>" & vbCrLf
        nText = nText & "<asp:label id=""idPageLoad"" Runat=""server""></asp:label>" & vbCrLf & vbCrLf

        nText = nText & "<div class=""contentstyle"" id=""ajaxpublic"" style=""display:none""><iframe id=""ajaxpublicframe"" name=""ajaxpublicframe"" style=""overflow: visible; width: 0px; height: 0px"" marginwidth=""0"" marginheight=""0"" src="""" frameborder=""0"" scrolling=""no""></iframe></div>" & vbCrLf
        nText = nText & "<div style=""position:absolute;display:none;"" id=""ajaxpublicalert""></div>" & vbCrLf & vbCrLf

        ' Passing 1 makes the Boolean parameter True, so Replace_Functions returns the layout with
        ' its tokens replaced by labels rather than the code lines.
        nText = nText & Replace_Functions(sTemplate, 1, sConn) & vbCrLf

        ' The SiteContent placeholder that content pages fill comes after the whole layout, footer
        ' included.
        nText = nText & "<asp:contentplaceholder id=""SiteContent"" runat=""server"">" & vbCrLf
        nText = nText & "</asp:contentplaceholder>" & vbCrLf & vbCrLf

        nText = nText & "</body>" & vbCrLf
        nText = nText & "</html>"

        GetMasterASPX = nText
    End Function

    ''' <summary>
    ''' Emits the code-behind class for the master page. Its Page_Load fills the fixed labels, runs
    ''' the template-specific lines produced by Replace_Functions, and then sets the title,
    ''' description and keywords. sTemplate must be the same text that was given to GetMasterASPX,
    ''' or the generated lines would name labels the markup does not have.
    ''' </summary>
    Function GetMasterVB(ByVal sTemplate As String, ByVal sConn As String) As String
        Dim nText As String = ""

        ' The class name must equal the Inherits value written by GetMasterASPX.
        nText = nText & "Partial Class clsMasterFile" & vbCrLf & vbCrLf

        nText = nText & vbTab & "Inherits System.Web.UI.MasterPage" & vbCrLf & vbCrLf

        ' iModuleID starts at 0, is exposed through LoadModuleID, and is the value passed to the
        ' module-aware layout calls below.
        nText = nText & vbTab & "Dim iModuleID As Long = 0" & vbCrLf & vbCrLf

        nText = nText & vbTab & "Public Property LoadModuleID() As Long" & vbCrLf
        nText = nText & vbTab & vbTab & "Get" & vbCrLf
        nText = nText & vbTab & vbTab & vbTab & "Return iModuleID" & vbCrLf
        nText = nText & vbTab & vbTab & "End Get" & vbCrLf

        nText = nText & vbTab & vbTab & "Set(ByVal value As Long)" & vbCrLf
        nText = nText & vbTab & vbTab & vbTab & "iModuleID = value" & vbCrLf
        nText = nText & vbTab & vbTab & "End Set" & vbCrLf
        nText = nText & vbTab & "End Property" & vbCrLf & vbCrLf

        ' functInsert is a parameterised property, so a generated line of the form
        ' functInsert(label) = value assigns value to that label's Text.
        nText = nText & vbTab & "Public Property functInsert(ByVal objLabel As Label) As String" & vbCrLf
        nText = nText & vbTab & vbTab & "Get" & vbCrLf
        nText = nText & vbTab & vbTab & vbTab & "Return objLabel.Text" & vbCrLf
        nText = nText & vbTab & vbTab & "End Get" & vbCrLf
        nText = nText & vbTab & vbTab & "Set(ByVal value As String)" & vbCrLf
        nText = nText & vbTab & vbTab & vbTab & "objLabel.Text = value" & vbCrLf
        nText = nText & vbTab & vbTab & "End Set" & vbCrLf
        nText = nText & vbTab & "End Property" & vbCrLf & vbCrLf


        nText = nText & vbTab & "Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load" & vbCrLf & vbCrLf

        nText = nText & vbTab & vbTab & "Dim OverwriteTitle As String = """"" & vbCrLf
        nText = nText & vbTab & vbTab & "Dim arrHeader() As String = Nothing" & vbCrLf
        nText = nText & vbTab & vbTab & "Dim CLayout As New JalveTec.clsTemplate" & vbCrLf & vbCrLf

        nText = nText & vbTab & vbTab & "CType(Page.Master, clsMasterFile).functInsert(idPageContent) = CLayout.REP_Page_Text(iModuleID)" & vbCrLf
        ' Passing 0 selects the code pass: one assignment line per token found, in the order the
        ' tokens appear in the layout. These lines run after the page content is set and before
        ' the page stats.
        nText = nText & vbTab & vbTab & Replace_Functions(sTemplate, 0, sConn) & vbCrLf
        nText = nText & vbTab & vbTab & "CType(Page.Master, clsMasterFile).functInsert(idPageLoad) = CLayout.User_Page_Stats(iModuleID)" & vbCrLf
        nText = nText & vbTab & vbTab & "CType(Page.Master, clsMasterFile).functInsert(idModuleMenu) = CLayout.Menu_User_Top_Menu(iModuleID)" & vbCrLf & vbCrLf

        ' The SEO text is split on |$$| and the array is then resized to three slots. A result
        ' with fewer parts leaves the missing title, description or keywords as Nothing instead of
        ' failing on the index, and any extra parts are dropped.
        nText = nText & vbTab & vbTab & "arrHeader = Split(CLayout.USR_Page_SEO(iModuleID, OverwriteTitle), ""|$$|"")" & vbCrLf
        nText = nText & vbTab & vbTab & "ReDim Preserve arrHeader(2)" & vbCrLf
        nText = nText & vbTab & vbTab & "ssPageTitle.InnerText = arrHeader(0)" & vbCrLf
        nText = nText & vbTab & vbTab & "ssDescription.Attributes.Item(""content"") = arrHeader(1)" & vbCrLf
        nText = nText & vbTab & vbTab & "ssKeywords.Attributes.Item(""content"") = arrHeader(2)" & vbCrLf & vbCrLf

        nText = nText & vbTab & "End Sub" & vbCrLf & vbCrLf
        nText = nText & "End Class" & vbCrLf

        GetMasterVB = nText
    End Function

    ''' <summary>
    ''' Scans the layout line by line for [[...]] tokens. Each token found raises iCnt and is
    ''' replaced by an asp:Label whose ID is a type prefix plus the counter. At the same time, a
    ''' matching functInsert line that fills that label is appended to FTemplate. fromMasterASPX
    ''' decides which of the two results is returned.
    ''' </summary>
    Function Replace_Functions(ByVal sHTML As String, ByVal fromMasterASPX As Boolean, ByVal sConn As String) As String
        Dim sLine As String = ""
        Dim nContainer As String = ""
        Dim FTemplate As String = ""
        Dim iCnt As Long = 0
        Dim RDS As New DataSet
        Dim oRow As DataRow
        Dim sTextArr() As String = Nothing

        ' Lines are split on CR LF only. A layout that uses bare LF is processed as a single line,
        ' and every output line ends with CR LF.
        sTextArr = Split(sHTML, vbCrLf)
        For x = 0 To UBound(sTextArr)
            sLine = sTextArr(x)
            nContainer = nContainer & ""

            If InStr(sLine, "[[LiveSupport]]", vbTextCompare) > 0 Then
                ' One counter is shared by all token types, so IDs stay unique across the layout.
                ' For example, a SiteMenu1 token found after two other tokens becomes
                ' idSiteMenu13.
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[LiveSupport]]", "<asp:Label ID=""idLiveSupport" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idLiveSupport" & iCnt & ") = CLayout.REP_Live_Support" & vbCrLf
            End If

            'SiteMenu1
            If InStr(sLine, "[[SiteMenu1]]", vbTextCompare) > 0 Then
                ' The seven site menus differ only in their ID prefix and in the number passed to
                ' REP_Site_Menu.
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[SiteMenu1]]", "<asp:Label ID=""idSiteMenu1" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idSiteMenu1" & iCnt & ") = CLayout.REP_Site_Menu(1, iModuleID)" & vbCrLf
            End If

            'SiteMenu2
            If InStr(sLine, "[[SiteMenu2]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[SiteMenu2]]", "<asp:Label ID=""idSiteMenu2" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idSiteMenu2" & iCnt & ") = CLayout.REP_Site_Menu(2, iModuleID)" & vbCrLf
            End If

            'SiteMenu3
            If InStr(sLine, "[[SiteMenu3]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[SiteMenu3]]", "<asp:Label ID=""idSiteMenu3" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idSiteMenu3" & iCnt & ") = CLayout.REP_Site_Menu(3, iModuleID)" & vbCrLf
            End If

            'SiteMenu4
            If InStr(sLine, "[[SiteMenu4]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[SiteMenu4]]", "<asp:Label ID=""idSiteMenu4" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idSiteMenu4" & iCnt & ") = CLayout.REP_Site_Menu(4, iModuleID)" & vbCrLf
            End If

            'SiteMenu5
            If InStr(sLine, "[[SiteMenu5]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[SiteMenu5]]", "<asp:Label ID=""idSiteMenu5" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idSiteMenu5" & iCnt & ") = CLayout.REP_Site_Menu(5, iModuleID)" & vbCrLf
            End If

            'SiteMenu6
            If InStr(sLine, "[[SiteMenu6]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[SiteMenu6]]", "<asp:Label ID=""idSiteMenu6" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idSiteMenu6" & iCnt & ") = CLayout.REP_Site_Menu(6, iModuleID)" & vbCrLf
            End If

            'SiteMenu7
            If InStr(sLine, "[[SiteMenu7]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[SiteMenu7]]", "<asp:Label ID=""idSiteMenu7" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idSiteMenu7" & iCnt & ") = CLayout.REP_Site_Menu(7, iModuleID)" & vbCrLf
            End If

            'AccountMenu
            If InStr(sLine, "[[AccountMenu]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[AccountMenu]]", "<asp:Label ID=""idAccount" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idAccount" & iCnt & ") = CLayout.REP_Account_Menu(iModuleID)" & vbCrLf
            End If

            'SearchEngine
            If InStr(sLine, "[[SearchEngine]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[SearchEngine]]", "<asp:Label ID=""idSearchEngine" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idSearchEngine" & iCnt & ") = CLayout.REP_Search_Engine()" & vbCrLf
            End If

            'Languages
            If InStr(sLine, "[[Languages]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[Languages]]", "<asp:Label ID=""idLanguages" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idLanguages" & iCnt & ") = CLayout.REP_Languages()" & vbCrLf
            End If

            'Title
            If InStr(sLine, "[[TitleBar]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[TitleBar]]", "<asp:Label ID=""idTitleBar" & iCnt & """ runat=""server""></asp:Label>")
                ' OverwriteTitle is the local declared in the generated Page_Load. This call comes
                ' before USR_Page_SEO, which is given the same variable.
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idTitleBar" & iCnt & ") = CLayout.REP_Title_Bar(iModuleID, OverwriteTitle)" & vbCrLf
            End If

            'Members
            If InStr(sLine, "[[MemberStats]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[MemberStats]]", "<asp:Label ID=""idMemberStats" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idMemberStats" & iCnt & ") = CLayout.REP_Members_Stats" & vbCrLf
            End If

            'AffiliateInfo
            If InStr(sLine, "[[AffiliateInfo]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[AffiliateInfo]]", "<asp:Label ID=""idAffiliateInfo" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idAffiliateInfo" & iCnt & ") = CLayout.REP_Affiliate_Name" & vbCrLf
            End If

            If InStr(sLine, "[[UserZipCode]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[UserZipCode]]", "<asp:Label ID=""idUserZipCode" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idUserZipCode" & iCnt & ") = CLayout.REP_User_Postal_Code" & vbCrLf
            End If

            If InStr(sLine, "[[Members]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[Members]]", "<asp:Label ID=""idMembers" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idMembers" & iCnt & ") = CLayout.REP_Members_Newest" & vbCrLf
            End If

            'Calendar
            If InStr(sLine, "[[Calendar]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[Calendar]]", "<asp:Label ID=""idCalendar" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idCalendar" & iCnt & ") = CLayout.REP_Calendar" & vbCrLf
            End If

            'Friends
            If InStr(sLine, "[[Friends]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[Friends]]", "<asp:Label ID=""idFriends" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idFriends" & iCnt & ") = CLayout.REP_Friends" & vbCrLf
            End If

            'Polls
            If InStr(sLine, "[[Polls]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[Polls]]", "<asp:Label ID=""idPolls" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idPolls" & iCnt & ") = CLayout.REP_Polls" & vbCrLf
            End If

            'Site Stats
            If InStr(sLine, "[[SiteStats]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[SiteStats]]", "<asp:Label ID=""idSiteStats" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idSiteStats" & iCnt & ") = CLayout.REP_Site_Stats" & vbCrLf
            End If

            'Stocks
            If InStr(sLine, "[[Stocks]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[Stocks]]", "<asp:Label ID=""idStocks" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idStocks" & iCnt & ") = CLayout.REP_Stocks" & vbCrLf
            End If

            'Whos On
            If InStr(sLine, "[[WhosOn]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[WhosOn]]", "<asp:Label ID=""idWhosOn" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idWhosOn" & iCnt & ") = CLayout.REP_Whos_Online" & vbCrLf
            End If

            'Logo
            If InStr(sLine, "[[SiteLogo]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[SiteLogo]]", "<asp:Label ID=""idSiteLogo" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idSiteLogo" & iCnt & ") = CLayout.REP_Site_Logo" & vbCrLf
            End If

            'Messages
            If InStr(sLine, "[[UnreadMessages]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[UnreadMessages]]", "<asp:Label ID=""idUnreadMessages" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idUnreadMessages" & iCnt & ") = CLayout.REP_Messenger_Unread" & vbCrLf
            End If

            'Newsletters
            If InStr(sLine, "[[Newsletters]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[Newsletters]]", "<asp:Label ID=""idNewsletters" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idNewsletters" & iCnt & ") = CLayout.REP_Newsletters" & vbCrLf
            End If

            If InStr(sLine, "[[PortalList]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[PortalList]]", "<asp:Label ID=""idPortalList" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idPortalList" & iCnt & ") = CLayout.REP_Portal_List" & vbCrLf
            End If

            If InStr(sLine, "[[AffiliateStats]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[AffiliateStats]]", "<asp:Label ID=""idAffiliateStats" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idAffiliateStats" & iCnt & ") = CLayout.REP_Affiliate_Stats" & vbCrLf
            End If

            If InStr(sLine, "[[ViewCart]]", vbTextCompare) > 0 Then
                iCnt = iCnt + 1
                sLine = Replace(sLine, "[[ViewCart]]", "<asp:Label ID=""idViewCart" & iCnt & """ runat=""server""></asp:Label>")
                FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(idViewCart" & iCnt & ") = CLayout.REP_View_Cart" & vbCrLf
            End If

            'Ad Server
            If InStr(sLine, "[[Ads|", vbTextCompare) > 0 Then
                ' Ad tokens are resolved against the zone names stored for module 2. The table is
                ' queried once for each line that contains [[Ads|, and every zone whose
                ' [[Ads|name]] token appears on the line is replaced. A token naming a zone that
                ' is not in the table stays as literal text.
                RDS = control.ExecuteSQL(1, "SELECT ZoneName FROM TargetZones WHERE ModuleID='2' ORDER BY ZoneName", sConn)
                For Each oRow In RDS.Tables(0).Rows
                    If InStr(sLine, "[[Ads|" & openNull(oRow("ZoneName")) & "]]", vbTextCompare) > 0 Then
                        iCnt = iCnt + 1
                        ' The label ID is id plus the zone name with its spaces removed plus the
                        ' counter, so zone Top Banner as the fourth token gives idTopBanner4. The
                        ' label's Text holds the original zone name, which the generated line
                        ' reads back as the first argument to REP_Ad_Server.
                        sLine = Replace(sLine, "[[Ads|" & openNull(oRow("ZoneName")) & "]]", "<asp:Label ID=""id" & Replace(openNull(oRow("ZoneName")), " ", "") & iCnt & """ runat=""server"" Text=""" & openNull(oRow("ZoneName")) & """></asp:Label>")
                        FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(id" & Replace(openNull(oRow("ZoneName")), " ", "") & iCnt & ") = CLayout.REP_Ad_Server(id" & Replace(openNull(oRow("ZoneName")), " ", "") & iCnt & ".Text, iModuleID)" & vbCrLf
                    End If
                Next
                RDS.Dispose()
            End If

            'Content Rotater
            If InStr(sLine, "[[CR|", vbTextCompare) > 0 Then
                ' Content rotator tokens are handled the same way, using the zones stored for
                ' module 1.
                RDS = control.ExecuteSQL(1, "SELECT ZoneName FROM TargetZones WHERE ModuleID='1' ORDER BY ZoneName", sConn)
                For Each oRow In RDS.Tables(0).Rows
                    If InStr(sLine, "[[CR|" & openNull(oRow("ZoneName")) & "]]", vbTextCompare) > 0 Then
                        iCnt = iCnt + 1
                        sLine = Replace(sLine, "[[CR|" & openNull(oRow("ZoneName")) & "]]", "<asp:Label ID=""id" & Replace(openNull(oRow("ZoneName")), " ", "") & iCnt & """ runat=""server"" Text=""" & openNull(oRow("ZoneName")) & """></asp:Label>")
                        FTemplate = FTemplate & "CType(Page.Master, clsMasterFile).functInsert(id" & Replace(openNull(oRow("ZoneName")), " ", "") & iCnt & ") = CLayout.REP_Content_Rotator(id" & Replace(openNull(oRow("ZoneName")), " ", "") & iCnt & ".Text, iModuleID)" & vbCrLf
                    End If
                Next
                RDS.Dispose()
            End If

            nContainer = nContainer & sLine & vbCrLf
        Next

        ' Only one of the two accumulated results is returned and the other is discarded, which is
        ' why each output file needs its own call.
        If fromMasterASPX = True Then
            Replace_Functions = nContainer
        Else
            Replace_Functions = FTemplate
        End If
    End Function


    ''' <summary>
    ''' Turns DBNull into Nothing. Any other value is converted to String by the function's return
    ''' type, so a numeric CatID comes back as its text.
    ''' </summary>
    Function openNull(ByVal strText As Object) As String
        openNull = IIf(IsDBNull(strText), Nothing, strText)
    End Function

    ''' <summary>
    ''' Removes every semicolon and each of the four key prefixes wherever they occur, ignoring
    ''' case, so Server=db1 and SERVER=db1 both give db1. The function has no declared return type,
    ''' so it returns Object, which becomes String when assigned to the callers' variables.
    ''' </summary>
    Function Replace_DBInfo(ByVal strText As String)
        Replace_DBInfo = Replace(Replace(Replace(Replace(Replace(strText, ";", "", 1, -1, vbTextCompare), "database=", "", 1, -1, vbTextCompare), "server=", "", 1, -1, vbTextCompare), "user id=", "", 1, -1, vbTextCompare), "password=", "", 1, -1, vbTextCompare)
    End Function

    ''' <summary>
    ''' Returns the text between the first &lt;fieldname&gt; and the next &lt;/fieldname&gt;,
    ''' matching tags without regard to case. For fieldname A and &lt;A&gt;xy&lt;/A&gt;, the open
    ''' tag is at 1 and the close tag at 6, so Mid starts at 1+1+2=4 and takes 6-1-1-2=2 characters,
    ''' giving xy. A missing open tag gives a start of 0, which InStr rejects, and a missing close
    ''' tag gives a negative length, which Mid rejects; both land in the Catch and return an empty
    ''' string.
    ''' </summary>
    Public Function ParseXML(ByRef fieldname As String, ByRef apstring As String) As String

        Dim lparsestart As Integer = 0
        Dim lparseend As Integer = 0

        Try
            lparsestart = InStr(1, apstring, "<" & fieldname & ">", vbTextCompare)
            lparseend = InStr(lparsestart, apstring, "</" & fieldname & ">", vbTextCompare)
            ParseXML = Mid(apstring, lparsestart + Len(fieldname) + 2, lparseend - lparsestart - Len(fieldname) - 2)
        Catch ex As Exception
            ParseXML = ""
        End Try
    End Function

    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a quoted SQL literal; for example,
    ''' it's becomes it''s.
    ''' </summary>
    Public Function FixWord(ByVal stext As String) As String
        FixWord = Replace(stext, "'", "''")
    End Function
End Class
