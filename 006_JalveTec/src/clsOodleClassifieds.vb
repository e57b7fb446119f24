' Builds HTML fragments for a classifieds module: a comma-separated listing of a remote category
' XML feed, a feedback table for one member, and the form for adding or editing an ad. Each method
' collects its output in a StringBlock and returns its HTMLsource. The shared control and
' component fields carry the database queries and the page-building helpers for the feedback and
' form methods. The form method picks add or edit by whether its ad lookup returns a row, and the
' admin flag both widens that lookup and changes where the form posts.
Imports System.Math
Imports System.Xml

Partial Public Class clsOodleClassifieds
    ''' <summary>
    ''' Shared database helper; every query here goes through ExecuteSQL with first argument 1, and
    ''' the code reads the first table of the returned DataSet.
    ''' </summary>
    Dim control As New clsDBOpen
    Dim component As New clsFunctions

    ''' <summary>
    ''' For each "root" element, writes every child as "name: text" with ", " between children, so
    ''' children &lt;a&gt;1&lt;/a&gt;&lt;b&gt;2&lt;/b&gt; give "a: 1, b: 2".
    ''' </summary>
    Function USR_Classifieds_Main() As String
        Dim block As New StringBlock

        Dim sResponse As String
        Dim AdDoc As New XmlDocument
        Dim AdReader As New XmlTextReader("http://developer.oodle.com/files/xml/oodle_categories.xml")
        ' Ignore makes the reader skip a DOCTYPE declaration instead of processing it, so a DTD in
        ' the feed is not used while loading.
        AdReader.DtdProcessing = DtdProcessing.Ignore

        ' The Finally closes the reader even when Load throws, and the exception still reaches the
        ' caller.
        Try
            AdDoc.Load(AdReader)
        Finally
            AdReader.Close()
        End Try

        Dim nodesList As XmlNodeList
        nodesList = AdDoc.GetElementsByTagName("root")

        For Each node As XmlNode In nodesList
            Dim adNodeList As XmlNodeList
            adNodeList = node.ChildNodes
            ' The flag is reset for each root element, so a second root's first child follows the
            ' first root's last child with no separator.
            Dim first As Boolean = True
            For Each ad As XmlNode In adNodeList
                If first = True Then
                    first = False
                Else
                    block.Send(", ")
                End If
                block.Send(ad.Name & ": " & ad.InnerText)
            Next
        Next

        sResponse = block.HTMLsource
        Return sResponse
    End Function


    ''' <summary>
    ''' Joins feedback to Members on the sender's UserID to show the sender's username, keeping only
    ''' feedback sent to the UserID request parameter.
    ''' </summary>
    Function USR_Classifieds_Feedback() As String
        Dim sResponse As String
        Dim block As New StringBlock
        Dim icnt As Integer = 0
        Dim ds As New DataSet
        ds = control.ExecuteSQL(1,
            "SELECT CF.Message,CF.Rating,M.Username " &
            "FROM ClassifiedsFeedback AS CF,Members AS M " &
            "WHERE CF.FromUserID=M.UserID " &
            "AND CF.ToUserID='" & component.FixWord(component.Request("UserID", True)) & "'"
            )

        ' A heading row comes first, then one row per feedback record; an empty result leaves only
        ' the heading.
        block.Send(component.startTable(GetModuleID))
        block.Send(component.drawTitleBar("Feedback for ~~" & component.UserIDRead(component.Request("UserID", True)) & "~~", "3", "", True, ""))
        block.Send(component.startRow(0, "", ""))
        block.Send(component.drawColumn(1, 0, "From Username", True, "", 0, "", "", "", ""))
        block.Send(component.drawColumn(2, 0, "Rating", True, "", 0, "", "", "", ""))
        block.Send(component.drawColumn(3, 0, "Comments", True, "", 0, "", "", "", ""))
        block.Send(component.endRow)

        For Each row As DataRow In ds.Tables(0).Rows
            ' The heading cells pass 0 as drawColumn's second argument, and the data rows pass 1,
            ' 2, 3 and so on.
            icnt = icnt + 1
            block.Send(component.startRow(0, "", ""))
            block.Send(component.drawColumn(1, icnt, component.openNull(row("Username"), False), False, "", 0, "", "", "", ""))
            block.Send(component.drawColumn(2, icnt, component.openNull(row("Rating"), False), False, "", 0, "", "", "", ""))
            block.Send(component.drawColumn(3, icnt, component.openNull(row("Message"), False), False, "", 0, "", "", "", ""))
            block.Send(component.endRow)
        Next

        block.Send(component.endTable)

        ds.Dispose()

        sResponse = block.HTMLsource
        Return sResponse
    End Function

    ''' <summary>
    ''' Renders the add or edit form for an ad; fromAdmin selects the lookup scope, the post target
    ''' and the admin-only inputs.
    ''' </summary>
    Function PUB_Classifieds_Modify(ByVal fromAdmin As Boolean) As String
        Dim sResponse As String
        Dim block As New StringBlock
        Dim ExtraSQL As String = ""
        Dim strNewRec As String = ""
        Dim AdID As String = ""
        Dim Filecount As Long = 0
        Dim PortalID As String = ""
        Dim Title As String = ""
        Dim CatID As String = ""
        Dim lngQuantity As Long = 1
        Dim Price As String = ""
        Dim Description As String = ""
        Dim UserID As String = ""
        Dim CustomClass As String = ""
        Dim modtitle As String = ""
        Dim ds As DataSet
        Dim ds1 As DataSet

        ' Login is required before the ClassifiedPost security check is made.
        component.RequireLogin("2")

        ' When the key check fails, only the output of error 300 is returned and no form is built.
        If component.CompareKeys(component.Security("ClassifiedPost"), True) = False Then
            sResponse = component.Error_Show(300)
            Return sResponse
        Else
            UserID = component.Session_User_ID
            ds = New DataSet
            If fromAdmin = False Then
                ' Outside admin, the lookup is limited to the caller's own ads, so another
                ' member's AdID finds no row and falls into the new-ad branch.
                ExtraSQL = " AND CA.UserID='" & UserID & "'"
            End If
            ds = control.ExecuteSQL(1,
                "SELECT CA.*," &
                component.Upload_SQL_Select_Count("CA.AdID", GetModuleID) &
                " FROM ClassifiedsAds AS CA" & " WHERE CA.AdID='" & component.FixWord(component.Request("AdID", True)) & "'" & ExtraSQL)
            ' No row means a new ad: a fresh identity becomes AdID, NewRec is "Y", the category
            ' comes from the request and the portal is the current one.
            If ds.Tables(0).Rows.Count = 0 Then
                AdID = GetIdentity()
                strNewRec = "Y"
                CatID = component.Request("CatID", True)
                PortalID = component.intPortalID
                If fromAdmin Then
                    modtitle = "Add Ad"
                Else
                    modtitle = "Post a Classified"
                    ' The points check runs only for member posting, not for admin adds.
                    component.Points_Check_Redirect(GetModuleID, "PostPostAd")
                End If
            Else
                ' Edit branch: the fields are filled from the first matching row.
                modtitle = "Edit Classified"
                AdID = component.Request("AdID", True)
                CatID = component.openNull(ds.Tables(0).Rows(0)("CatID"), False)
                PortalID = component.openNull(ds.Tables(0).Rows(0)("PortalID"), False)
                Title = component.openNull(ds.Tables(0).Rows(0)("Title"), False)
                Description = component.openNull(ds.Tables(0).Rows(0)("Description"), False)
                Price = component.openNull(ds.Tables(0).Rows(0)("Price"), False)
                Filecount = component.openNull(ds.Tables(0).Rows(0)("FileCount"), False)
                ds1 = New DataSet
                ' Quantity is the number of ads whose LinkID is this AdID; a COUNT query returns
                ' one row, so the value can be 0.
                ds1 = control.ExecuteSQL(1, "SELECT Count(AdID) As Quantity FROM ClassifiedsAds WHERE LinkID='" & component.FixWord(component.Request("AdID", True)) & "'")
                If ds1.Tables(0).Rows.Count = 0 Then
                    lngQuantity = 1
                Else
                    lngQuantity = component.openNull(ds1.Tables(0).Rows(0)("Quantity"), False)
                End If

                ds1.Dispose()
            End If
            ds.Dispose()

            ' The START and END calls enclose the per-field checks, and the submit button further
            ' down runs Verify().
            block.Send(component.Verify_Form("frmClassified", "CatID", "Category", "String", "START", "", "", "Verify", False, "1"))
            block.Send(component.Verify_Form("frmClassified", "Title", "Title", "String", "", "", "", "Verify", False, "1"))
            block.Send(component.Verify_Form("frmClassified", "ClassifiedDescription", "Description", "WYSIWYG", "", "", "", "Verify", False, "1"))
            block.Send(component.Verify_Form("frmClassified", "Quantity", "Quantity", "Integer", "", "", "", "Verify", False, "1"))
            block.Send(component.Verify_Form("frmClassified", "Price", "Price", "Integer", "", "", "", "Verify", False, "1"))
            block.Send(component.Verify_Form_Custom("frmClassified", GetModuleID))
            block.Send(component.Verify_Form("frmClassified", "", "", "", "END", "", "", "Verify", False, "1"))

            If fromAdmin = True Then
                block.Send(component.startFieldset("/cwadmin/admclassifieds.aspx?DoAction=SaveAd", modtitle, "Classified"))
            Else
                block.Send(component.startFieldset("classifieds.aspx?DoAction=SaveAd", modtitle, "Classified"))
            End If

            ' NewRec is "Y" only for a new ad and empty on edit, and it posts back together with
            ' the ad and category IDs.
            block.Send(component.insHidden("CatID", CatID))
            block.Send(component.insHidden("AdID", AdID))
            block.Send(component.insHidden("NewRec", strNewRec))


            If fromAdmin = True Then
                block.Send(component.Filter_Inputs(GetModuleID))
            End If

            block.Send(component.Pricing_Show(GetModuleID, AdID))

            block.Send(component.Category_Select_Dropdown(GetModuleID, CatID, "frmClassified", "CatID"))
            ' The portal selector appears only when portals are enabled and the caller is admin;
            ' otherwise a hidden field keeps the loaded or current portal.
            If component.Setup(60, "PortalsEnable") = "Enable" And fromAdmin Then
                block.Send(component.makeLabel("List Under Portal", False, True))
                block.Send(component.insPortalSelect(PortalID) & "<br/>")
            Else
                block.Send(component.insHidden("PortalID", PortalID))
            End If
            block.Send(component.makeLabel("Title", True, True))
            block.Send(component.insTextbox("Title", "250", "100", Title, "Textbox") & "<br/>")

            ' This passes the requested AdID, not the local AdID that may have been generated for
            ' a new ad.
            block.Send(component.Custom_Fields_User_List("frmClassified", GetModuleID, component.Request("AdID", True), UserID, "", "1m"))

            block.Send(component.Upload_Select_Files(Filecount, GetModuleID, AdID))

            block.Send(component.insWYSIWYG("ClassifiedDescription", "540", "300", "Classified", Description) & "<br/>")

            ' CustomClass stays empty when no CUSTOMCLASS script row exists.
            ds = control.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE ScriptType='CUSTOMCLASS'")
            If ds.Tables(0).Rows.Count > 0 Then CustomClass = component.openNull(ds.Tables(0).Rows(0)("ScriptText"), False)
            ds.Dispose()

            ' Per-category switches are read from CustomClass under keys built from the requested
            ' CatID: for CatID 5, QUANTITY5 set to "No" with PRICE5 anything else gives a hidden
            ' Quantity of 1 and a visible Price box.
            If component.ParseXML("PRICE" & component.Request("CatID", True), CustomClass) <> "No" Or
               component.ParseXML("QUANTITY" & component.Request("CatID", True), CustomClass) <> "No" Then
                If component.ParseXML("QUANTITY" & component.Request("CatID", True), CustomClass) <> "No" Then
                    block.Send(component.makeLabel("Quantity", True, True))
                    block.Send(component.insTextbox("Quantity", "40", "3", CStr(lngQuantity), "Textbox") & "<br/>")
                Else
                    block.Send(component.insHidden("Quantity", "1"))
                End If

                If component.ParseXML("PRICE" & component.Request("CatID", True), CustomClass) <> "No" Then
                    block.Send(component.makeLabel("Price", True, True))
                    block.Send(component.insTextbox("Price", "70", "8", Price, "Textbox") & "<br/>")
                Else
                    block.Send(component.insHidden("Price", "0"))
                End If
            Else
                ' When both switches are "No", fixed hidden values of quantity 1 and price 0 are
                ' posted.
                block.Send(component.insHidden("Quantity", "1"))
                block.Send(component.insHidden("Price", "0"))
            End If

            ' The button calls the client-side Verify() built above before the form is submitted.
            block.Send(component.FieldsetButtons("javascript:Verify()", True))
            block.Send(component.endFieldset())

            sResponse = block.HTMLsource
            Return sResponse


        End If
    End Function

End Class
