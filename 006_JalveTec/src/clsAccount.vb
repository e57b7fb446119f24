Imports System.Web
Imports System.Configuration.ConfigurationManager

''' <summary>
''' Builds the member account area as HTML and script strings. USR_Account_Main serves a shell page
''' that loads one section at a time into the ajaxPersonal div through account_ajax.aspx, and one
''' builder per section produces it: favorites, friends, orders, memberships, ad stats, affiliate
''' pages, forums, blogs, messenger and the account form. Edits post back to account.aspx, often
''' through the hidden ajaxpublicframe, where USR_Account_Main runs the matching save method and
''' replies with script that updates the parent page. Database work goes through control, all other
''' helpers through component, and rows are scoped to component.Session_User_ID. The Graph_ methods
''' write chart XML straight to the response.
''' </summary>
Public Class clsAccount

   ''' <summary>
   ''' Database helper. Every call in this class that reads the returned DataSet passes 1 as the
   ''' first argument and reads table index 0; most writes whose result is ignored pass 0.
   ''' </summary>
   Dim control As New clsDBOpen
   ''' <summary>
   ''' Shared helper for request values, session identity, site setup, language text, HTML builders,
   ''' email and redirects; HttpContext is used directly only for the host name, server variables,
   ''' content type and ending the request.
   ''' </summary>
   Dim component As New clsFunctions
   ''' <summary>
   ''' Module id passed to startTable, Setup, REP_Page_Text, Replace_Functions and the Comments
   ''' lookup in USR_Blogs.
   ''' </summary>
   Const GetModuleID As Long = 33

#Region "Public Subs"

   ''' <summary>
   ''' Entry point for account.aspx. It requires login and emits the client checks for the account
   ''' form. It then either answers an inline favorite rename, or emits the ClearFields script and
   ''' picks the section to load into ajaxPersonal, running a save first when DoAction names one.
   ''' The returned string is the whole response body, and several branches return only script meant
   ''' to run inside the hidden frame that received a post.
   ''' </summary>
   Public Function USR_Account_Main() As String

      Dim strReturn As String
      Dim objAffiliate As New clsAffiliate

      Dim strHTML As New StringBlock
      ' Reused for the favorites query, the pending-friend check and the profile check; each use
      ' is disposed before the next assignment, apart from the early return in ApproveFriend.
      Dim rsData As New DataSet
      Dim rsRow As DataRow


      ' CustomizeSave is handled before anything is written. Personal_Customize_Save stores the
      ' choices and then calls component.Redirect back to account.aspx.
      If component.Request("DoAction", True) = "CustomizeSave" Then
         component.RequireLogin("2", False, "account.aspx", False)
         Personal_Customize_Save()
      End If

      ' Every other action also needs a logged-in member, since all queries below are scoped to
      ' component.Session_User_ID.
      component.RequireLogin("2", False, "account.aspx", False)

      strHTML.Send(component.CountryJavaScript())

      ' The START and END calls bracket the per-field checks that Verify_Form builds for
      ' frmAccount under the name Verify; the Save button of USR_Account_Form calls
      ' javascript:Verify().
      strHTML.Send(component.Verify_Form("frmAccount", "", "", "", "START", "", "", "Verify", False, "1", False, True))

      ' The two password checks sit inside an emitted JavaScript if, so they run only when both
      ' boxes hold text. A member who leaves the hidden change-password area empty passes
      ' validation, and USR_Account_Save then leaves the stored password alone because the posted
      ' value is blank.
      strHTML.Send("if(document.getElementById('Password').value != '' && document.getElementById('PasswordRe').value != ''){")
      strHTML.Send(component.Verify_Form("frmAccount", "Password", "Password", "String", "", "", "", "Verify", False, "1", False, True))
      strHTML.Send(component.Verify_Form("frmAccount", "PasswordRe", "Re-type Password", "String", "", "", "", "Verify", False, "1", False, True))
      strHTML.Send("}")

      ' The email check is unconditional because USR_Account_Save changes the member row only when
      ' an email was posted.
      strHTML.Send(component.Verify_Form("frmAccount", "EmailAddress", "Email Address", "Email", "", "", "", "Verify", False, "1", False, True))

      strHTML.Send(component.Verify_Form("frmAccount", "", "", "", "END", "", "", "Verify", False, "1", False, True))

      ' Second step of an inline rename from USR_Favorites. Its row form posts here with ID in the
      ' query string and the new title in field ptext<ID>. The update also matches UserID, so an
      ' ID that belongs to another member's favorite changes nothing.
      If component.Request("DoAction", True) = "UpdateFavorite" Then
         control.ExecuteSQL(0, "UPDATE Favorites SET PageTitle='" & component.FixWord(component.Request("ptext" & component.Request("ID", True), True)) & "' WHERE ID='" & component.FixWord(component.Request("ID", True)) & "' AND UserID='" & component.Session_User_ID & "'")

         ' This reply lands in the hidden frame, so the script reaches the account page through
         ' parent.document. It copies the new title into the link ppage<ID> and switches the row
         ' from edit mode back to link mode.
         strHTML.Send("<script type=""text/javascript"" language=""JavaScript"">")
         strHTML.Send("parent.document.getElementById(unescape('ppage" & clsEncoding.EscQuotes(component.Request("ID", True)) & "')).innerHTML=unescape('" & clsEncoding.EscQuotes(component.Request("ptext" & component.Request("ID", True), True)) & "');")
         strHTML.Send("parent.document.getElementById(unescape('ppage" & clsEncoding.EscQuotes(component.Request("ID", True)) & "')).style.display='';")
         strHTML.Send("parent.document.getElementById(unescape('ptext" & clsEncoding.EscQuotes(component.Request("ID", True)) & "')).style.display='none';")
         strHTML.Send("parent.document.getElementById(unescape('ptextbutt" & clsEncoding.EscQuotes(component.Request("ID", True)) & "')).style.display='none';")
         strHTML.Send("parent.document.getElementById(unescape('pcancel" & clsEncoding.EscQuotes(component.Request("ID", True)) & "')).style.display='none';")
         strHTML.Send("</script>")
         strReturn = strHTML.HTMLsource

      Else
         ' Loads every favorite and wish-list row of the member so that ClearFields, the Rename
         ' handler used by the rows of USR_Favorites, knows every row ID.
         rsData = control.ExecuteSQL(1, "SELECT * FROM Favorites WHERE UserID='" & component.Session_User_ID & "' ORDER BY PageTitle,ID")
         ' With no rows there is nothing to rename, so ClearFields is not emitted at all.
         If rsData.Tables(0).Rows.Count > 0 Then

            strHTML.Send("<script type=""text/javascript"" language=""JavaScript"">")

            ' ClearFields(arg) keeps only one row in edit mode. For every row it restores link
            ' mode, asking first when the textbox differs from the link text. If the member
            ' declines to discard, strReturn becomes '1' and the clicked row arg is not opened.
            strHTML.Send("function ClearFields(arg){")
            strHTML.Send("var strReturn = '0';")

            For Each rsRow In rsData.Tables(0).Rows

               ' Each row's block sits in try/catch because only one list, favorites or wish list,
               ' is on the page while this query covers both. getElementById returns null for the
               ' other list's ids, and the resulting error is swallowed.
               strHTML.Send("try{")
               strHTML.Send("if (document.getElementById('ppage" & component.openNull(rsRow.Item("ID"), False) & "').innerHTML == document.getElementById('ptext" & component.openNull(rsRow.Item("ID"), False) & "').value){")

               strHTML.Send("document.getElementById('ppage" & component.openNull(rsRow.Item("ID"), False) & "').style.display='';")
               strHTML.Send("document.getElementById('ptext" & component.openNull(rsRow.Item("ID"), False) & "').style.display='none';")
               strHTML.Send("document.getElementById('ptextbutt" & component.openNull(rsRow.Item("ID"), False) & "').style.display='none';")
               strHTML.Send("document.getElementById('pcancel" & component.openNull(rsRow.Item("ID"), False) & "').style.display='none';")

               strHTML.Send("}else{")
               ' The confirm text is escaped with EscQuotes and wrapped in unescape so quotes in
               ' the translated text cannot end the JavaScript string.
               strHTML.Send("if(confirm(unescape('" & clsEncoding.EscQuotes(component.LangText("You have changed a value that has not been saved.", True)) & "'))){")

               strHTML.Send("document.getElementById('ptext" & component.openNull(rsRow.Item("ID"), False) & "').value=document.getElementById('ppage" & component.openNull(rsRow.Item("ID"), False) & "').innerHTML;")

               strHTML.Send("document.getElementById('ppage" & component.openNull(rsRow.Item("ID"), False) & "').style.display='';")
               strHTML.Send("document.getElementById('ptext" & component.openNull(rsRow.Item("ID"), False) & "').style.display='none';")
               strHTML.Send("document.getElementById('ptextbutt" & component.openNull(rsRow.Item("ID"), False) & "').style.display='none';")
               strHTML.Send("document.getElementById('pcancel" & component.openNull(rsRow.Item("ID"), False) & "').style.display='none';")
               strHTML.Send("}else{strReturn = '1'}")

               strHTML.Send("}")

               strHTML.Send("}catch(e){}")

            Next

            ' strReturn is still '0' when there were no unsaved changes or all were discarded. The
            ' clicked row then shows its textbox, Save and Cancel in place of the link.
            strHTML.Send("if(strReturn != '1'){")
            strHTML.Send("document.getElementById('ppage'+arg).style.display='none';")
            strHTML.Send("document.getElementById('ptext'+arg).style.display='';")
            strHTML.Send("document.getElementById('ptextbutt'+arg).style.display='';")
            strHTML.Send("document.getElementById('pcancel'+arg).style.display='';")
            strHTML.Send("}")
            strHTML.Send("}</script>")

         End If
         ' Disposed even when no rows were found; rsData is reassigned before any later use.
         rsData.Dispose()

         ' The affiliate script receives account_ajax.aspx, the same page every section below is
         ' loaded from.
         strHTML.Send(objAffiliate.PUB_Affiliate_Javascript("account_ajax.aspx"))

         ' idSave receives the success messages written by the save replies below; ajaxPersonal is
         ' the target div of every ajaxLoadPage call in this method.
         strHTML.Send("<br/><br/><div id=""idSave""></div>")
         strHTML.Send("<div id=""ajaxPersonal"" style=""float:left;""></div>")

         ' Show picks a section directly. Favorites and WishList are the values USR_Favorites_Add
         ' redirects with. Any other value, or none, falls through to the DoAction handling and
         ' then to the tab selection.
         Select Case component.Request("Show", True)
            Case "Favorites"
               ' Only script is sent; the list itself arrives when the browser runs ajaxLoadPage
               ' against account_ajax.aspx.
               strHTML.Send("<script type=""text/javascript"" language=""JavaScript"">ajaxLoadPage('account_ajax.aspx?DoAction=Favorites','ajaxPersonal');</script>")
               strReturn = strHTML.HTMLsource

            Case "WishList"
               strHTML.Send("<script type=""text/javascript"" language=""JavaScript"">ajaxLoadPage('account_ajax.aspx?DoAction=WishList','ajaxPersonal');</script>")
               strReturn = strHTML.HTMLsource

            Case "Friends"
               strHTML.Send("<script type=""text/javascript"" language=""JavaScript"">ajaxLoadPage('account_ajax.aspx?DoAction=Friends','ajaxPersonal');</script>")
               strReturn = strHTML.HTMLsource

            Case Else
               Select Case component.Request("DoAction", True)
                  ' Approval reply for a pending request listed in USR_Friends. It goes ahead only
                  ' if the named member added this member and that row still has Approved='0';
                  ' otherwise the friends section is just reloaded.
                  Case "ApproveFriend"
                     rsData = control.ExecuteSQL(1, "SELECT * FROM FriendsList WHERE Approved='0' AND UserID='" & component.FixWord(component.Request("UserID", True)) & "' AND AddedUserID='" & component.Session_User_ID & "'")
                     If rsData.Tables(0).Rows.Count = 0 Then
                        strHTML.Send("<script type=""text/javascript"" language=""JavaScript"">ajaxLoadPage('account_ajax.aspx?DoAction=Friends','ajaxPersonal','yes');</script>")
                        strReturn = strHTML.HTMLsource
                        Return strReturn
                     End If

                     rsData.Dispose()

                     ' Approving marks the requester's row approved and adds the reverse row
                     ' already approved, so each member then lists the other.
                     control.ExecuteSQL(0, "UPDATE FriendsList SET Approved='1' WHERE AddedUserID='" & component.Session_User_ID & "' AND UserID='" & component.FixWord(component.Request("UserID", True)) & "'")
                     control.ExecuteSQL(0, "INSERT INTO FriendsList (UserID, AddedUserID, Approved) VALUES('" & component.Session_User_ID & "', '" & component.FixWord(component.Request("UserID", True)) & "', '1')")
                     strHTML.Send("<script type=""text/javascript"" language=""JavaScript"">ajaxLoadPage('account_ajax.aspx?DoAction=Friends','ajaxPersonal','yes');</script>")

                  ' Reached from the add form in USR_Friends, posted into the hidden frame, or
                  ' from the invite link that USR_Friends offers to copy, which carries Username
                  ' in the query string. Afterwards the friends section is reloaded and a message
                  ' is written to idSave.
                  Case "SaveFriend"
                     USR_Friends_Save()
                     strHTML.Send("<script type=""text/javascript"" language=""JavaScript"">")
                     strHTML.Send("ajaxLoadPage('account_ajax.aspx?DoAction=Friends','ajaxPersonal','yes');")
                     strHTML.Send("parent.document.getElementById('idSave').innerHTML=unescape('" & clsEncoding.EscQuotes(("<p class=""successMsg"">") & component.LangText("New Friend Added", True) & "</p>") & "');")
                     strHTML.Send("</script>")

                  ' Reply to the USR_Account_Form post in the hidden frame. After saving, it hides
                  ' and clears the password fields, re-enables the Save button idSaveAccount and
                  ' shows the success message.
                  Case "SaveAccount"
                     USR_Account_Save()
                     strHTML.Send("<script type=""text/javascript"" language=""JavaScript"">")
                     strHTML.Send("parent.document.getElementById('changePassword').style.display='none';")
                     strHTML.Send("parent.document.getElementById('Password').value='';")
                     strHTML.Send("parent.document.getElementById('PasswordRe').value='';")
                     strHTML.Send("parent.document.getElementById('idSaveAccount').disabled=false;")
                     strHTML.Send("parent.document.getElementById('idSave').innerHTML=unescape('" & clsEncoding.EscQuotes(("<p class=""successMsg"">") & component.LangText("Account information successfully saved", True) & "</p>") & "');")
                     strHTML.Send("</script>")

                  Case Else
                     ' A tab of the account menu (Show=<section>) opens its section; otherwise the default page.
                     Select Case IIf(component.Request("Show", True) <> "", component.Request("Show", True), component.Setup(1, "PPDefaultPage"))
                        Case "PageText"
                           strHTML.Send("<script type=""text/javascript"" language=""JavaScript"">ajaxLoadPage('account_ajax.aspx?DoAction=MainPage','ajaxPersonal');</script>")

                        Case "Memberships"
                           strHTML.Send("<script type=""text/javascript"" language=""JavaScript"">ajaxLoadPage('account_ajax.aspx?DoAction=Memberships','ajaxPersonal');</script>")

                        Case "Orders"
                           strHTML.Send("<script type=""text/javascript"" language=""JavaScript"">ajaxLoadPage('account_ajax.aspx?DoAction=Orders','ajaxPersonal');</script>")

                        Case "AdStats"
                           strHTML.Send("<script type=""text/javascript"" language=""JavaScript"">ajaxLoadPage('account_ajax.aspx?DoAction=AdStats','ajaxPersonal');</script>")

                        Case "Friends"
                           strHTML.Send("<script type=""text/javascript"" language=""JavaScript"">ajaxLoadPage('account_ajax.aspx?DoAction=Friends','ajaxPersonal');</script>")

                        Case "Favorites"
                           strHTML.Send("<script type=""text/javascript"" language=""JavaScript"">ajaxLoadPage('account_ajax.aspx?DoAction=Favorites','ajaxPersonal');</script>")

                        Case "Affiliate"
                           ' Loads the five empty level columns from USR_Affiliate_Tree, then
                           ' after 1000 ms calls expandATree for level 1 with the member's own
                           ' AffiliateID, giving the load time to insert those columns first.
                           strHTML.Send("<script type=""text/javascript"" language=""JavaScript"">ajaxLoadPage('account_ajax.aspx?DoAction=AffiliateTree','ajaxPersonal');setTimeout('expandATree(\'1\',\'" & component.GetUserInformation("AffiliateID", "") & "\')',1000);</script>")

                        Case "Messenger"
                           strHTML.Send("<script type=""text/javascript"" language=""JavaScript"">ajaxLoadPage('account_ajax.aspx?DoAction=Messenger','ajaxPersonal');</script>")

                        Case "Profile"
                           ' Shows the public profile when the member has one, otherwise the
                           ' account form. With PortalProfiles set to Yes a profile from any
                           ' portal counts; otherwise only one stored for the current portal
                           ' counts.
                           rsData = control.ExecuteSQL(1, "SELECT UserID FROM Profiles WHERE UserID='" & component.Session_User_ID & "'" & IIf(component.Setup(60, "PortalProfiles") = "Yes", "", " AND PortalID='" & component.intPortalID & "'"))

                           If rsData.Tables(0).Rows.Count > 0 Then
                              strHTML.Send("<script type=""text/javascript"" language=""JavaScript"">ajaxLoadPage('profiles_ajax.aspx?DoAction=ViewProfile&UserID=" & component.Session_User_ID & "&Print=Escape','ajaxPersonal');</script>")
                           Else
                              ' A member without a profile lands on the same account form as the
                              ' default case.
                              strHTML.Send("<script type=""text/javascript"" language=""JavaScript"">ajaxLoadPage('account_ajax.aspx?DoAction=Account','ajaxPersonal');</script>")
                           End If
                           rsData.Dispose()

                        Case "Blogs"
                           strHTML.Send("<script type=""text/javascript"" language=""JavaScript"">ajaxLoadPage('account_ajax.aspx?DoAction=Blogs','ajaxPersonal');</script>")

                        Case "Forums"
                           strHTML.Send("<script type=""text/javascript"" language=""JavaScript"">ajaxLoadPage('account_ajax.aspx?DoAction=Forums','ajaxPersonal');</script>")

                        ' Any unknown section name, including an empty PPDefaultPage setting,
                        ' opens the account form.
                        Case Else
                           strHTML.Send("<script type=""text/javascript"" language=""JavaScript"">ajaxLoadPage('account_ajax.aspx?DoAction=Account','ajaxPersonal');</script>")

                     End Select

               End Select
               ' Every DoAction branch ends here; the three Show sections above set strReturn
               ' themselves.
               strReturn = strHTML.HTMLsource

         End Select


      End If

      Return strReturn

   End Function


   Public Sub USR_Page_Text()

   End Sub


   ''' <summary>
   ''' Builds the personal-page settings form. Each section gets a Yes/No select preset from the
   ''' member's saved USERPAGE script or, if there is none, from the site defaults. A select is
   ''' shown only when its section applies to this member or is enabled on the site. The form posts
   ''' to account.aspx with DoAction=CustomizeSave.
   ''' </summary>
   Public Function Personal_Customize() As String

      Dim strHTML As New StringBlock
      Dim strReturn As String
      Dim rsData As New DataSet
      Dim rsRow As DataRow

      Dim blnShowMemberships As Boolean = False
      Dim blnShowOrders As Boolean = False
      Dim blnShowAdStats As Boolean = False
      Dim blnShowFriends As Boolean = False
      Dim blnShowFavorites As Boolean = False
      Dim blnShowAffiliate As Boolean = False
      Dim blnShowMessenger As Boolean = False
      Dim blnShowProfile As Boolean = False
      Dim blnShowBlogs As Boolean = False
      Dim blnShowForums As Boolean = False
      Dim blnShowMain As Boolean = False
      Dim blnAllowCustom As Boolean = False
      Dim blnShowMerchant As Boolean = False

      Dim strPersonal As String = ""

      ' A member has at most the one USERPAGE row that Personal_Customize_Save writes; only its
      ' first row is read below.
      rsData = control.ExecuteSQL(1, "SELECT * FROM Scripts WHERE ScriptType='USERPAGE' AND UserID='" & component.Session_User_ID & "'")
      ' With no saved choices, each flag comes from its PP* site setting, and any value but "No",
      ' blank included, turns the section on.
      If rsData.Tables(0).Rows.Count = 0 Then

         If component.Setup(1, "PPShowMemberships") <> "No" Then
            blnShowMemberships = True
         End If

         If component.Setup(1, "PPShowOrders") <> "No" Then
            blnShowOrders = True
         End If

         If component.Setup(1, "PPShowAdStats") <> "No" Then
            blnShowAdStats = True
         End If

         If component.Setup(1, "PPShowFriends") <> "No" Then
            blnShowFriends = True
         End If

         If component.Setup(1, "PPShowFavorites") <> "No" Then
            blnShowFavorites = True
         End If

         If component.Setup(1, "PPShowAffiliate") <> "No" Then
            blnShowAffiliate = True
         End If

         If component.Setup(1, "PPShowMessenger") <> "No" Then
            blnShowMessenger = True
         End If

         If component.Setup(1, "PPShowProfile") <> "No" Then
            blnShowProfile = True
         End If

         If component.Setup(1, "PPShowBlogs") <> "No" Then
            blnShowBlogs = True
         End If

         If component.Setup(1, "PPShowForums") <> "No" Then
            blnShowForums = True
         End If

         If component.Setup(1, "PPShowMain") <> "No" Then
            blnShowMain = True
         End If

         If component.Setup(1, "PPAllowCustom") <> "No" Then
            blnAllowCustom = True
         End If

      Else

         ' Saved choices are the tag string written by Personal_Customize_Save. A tag that holds
         ' anything but "No", an empty tag included, counts as shown.
         strPersonal = component.openNull(rsData.Tables(0).Rows(0).Item("ScriptText"), False)

         If component.ParseXML("SHOWMEMBERSHIPS", strPersonal) <> "No" Then
            blnShowMemberships = True
         End If

         If component.ParseXML("SHOWORDERS", strPersonal) <> "No" Then
            blnShowOrders = True
         End If

         If component.ParseXML("SHOWADSTATS", strPersonal) <> "No" Then
            blnShowAdStats = True
         End If

         If component.ParseXML("SHOWFRIENDS", strPersonal) <> "No" Then
            blnShowFriends = True
         End If

         If component.ParseXML("SHOWFAVORITES", strPersonal) <> "No" Then
            blnShowFavorites = True
         End If

         If component.ParseXML("SHOWAFFILIATE", strPersonal) <> "No" Then
            blnShowAffiliate = True
         End If

         If component.ParseXML("SHOWMESSENGER", strPersonal) <> "No" Then
            blnShowMessenger = True
         End If

         If component.ParseXML("SHOWPROFILE", strPersonal) <> "No" Then
            blnShowProfile = True
         End If

         If component.ParseXML("SHOWBLOGS", strPersonal) <> "No" Then
            blnShowBlogs = True
         End If

         If component.ParseXML("SHOWMAIN", strPersonal) <> "No" Then
            blnShowMain = True
         End If

         If component.ParseXML("SHOWFORUMS", strPersonal) <> "No" Then
            blnShowForums = True
         End If

      End If
      rsData.Dispose()

      ' Memberships are offered only when at least one product with ModuleID 38 has a non-zero
      ' unit or recurring price. Val turns blank prices into 0, and the loop stops at the first
      ' priced product.
      rsData = control.ExecuteSQL(1, "SELECT UnitPrice, RecurringPrice FROM ShopProducts WHERE ModuleID='38'")
      If rsData.Tables(0).Rows.Count > 0 Then
         For Each rsRow In rsData.Tables(0).Rows
            If Val(component.openNull(rsRow.Item("UnitPrice"), False)) <> 0 Or Val(component.openNull(rsRow.Item("RecurringPrice"), False)) <> 0 Then
               blnShowMerchant = True
               Exit For
            End If
         Next
      End If
      rsData.Dispose()


      ' The fieldset posts to account.aspx with DoAction=CustomizeSave, which USR_Account_Main
      ' hands to Personal_Customize_Save.
      strHTML.Send(component.startFieldset("account.aspx?DoAction=CustomizeSave", "Personal Page", "Personal", True, False, "", True, ""))

      strHTML.Send(component.makeLabel("Show Main Page", False, True, False, False, "", "", ""))
      strHTML.Send(component.insSelect_YN("ShowMain", blnShowMain) & "<br/>")

      ' The memberships select depends only on priced products existing, not on the member's own
      ' purchases.
      If blnShowMerchant Then
         strHTML.Send(component.makeLabel("Show Memberships", False, True, False, False, "", "", ""))
         strHTML.Send(component.insSelect_YN("ShowMemberships", blnShowMemberships) & "<br/>")
      End If

      ' Order status is offered only to members with at least one invoice row, whatever its
      ' status.
      rsData = control.ExecuteSQL(1, "SELECT InvoiceID FROM Invoices WHERE UserID='" & component.Session_User_ID & "'")
      If rsData.Tables(0).Rows.Count > 0 Then
         strHTML.Send(component.makeLabel("Show Order Status", False, True, False, False, "", "", ""))

         strHTML.Send(component.insSelect_YN("ShowOrders", blnShowOrders) & "<br/>")
      End If
      rsData.Dispose()

      ' Ad stats need the AdsStats security key; each option further down compares its module's
      ' enable setting with the exact text Yes or Enable.
      If component.CompareKeys(component.Security("AdsStats"), True, "") Then
         strHTML.Send(component.makeLabel("Show Ad Stats", False, True, False, False, "", "", ""))
         strHTML.Send(component.insSelect_YN("ShowAdStats", blnShowAdStats) & "<br/>")
      End If

      If component.Setup(62, "FriendsEnable") = "Yes" Then
         strHTML.Send(component.makeLabel("Show Friends", False, True, False, False, "", "", ""))
         strHTML.Send(component.insSelect_YN("ShowFriends", blnShowFriends) & "<br/>")
      End If

      ' Favorites has no site switch and is always offered.
      strHTML.Send(component.makeLabel("Show Favorites", False, True, False, False, "", "", ""))
      strHTML.Send(component.insSelect_YN("ShowFavorites", blnShowFavorites) & "<br/>")

      If component.Setup(39, "AffiliateEnable") = "Enable" Then
         strHTML.Send(component.makeLabel("Show Affiliate", False, True, False, False, "", "", ""))
         strHTML.Send(component.insSelect_YN("ShowAffiliate", blnShowAffiliate) & "<br/>")
      End If

      If component.Setup(17, "MessengerEnable") = "Enable" Then
         strHTML.Send(component.makeLabel("My Messenger", False, True, False, False, "", "", ""))
         strHTML.Send(component.insSelect_YN("ShowMessenger", blnShowMessenger) & "<br/>")
      End If

      If component.Setup(63, "ProfilesEnable") = "Enable" Then
         strHTML.Send(component.makeLabel("My Profile", False, True, False, False, "", "", ""))
         strHTML.Send(component.insSelect_YN("ShowProfile", blnShowProfile) & "<br/>")
      End If

      If component.Setup(61, "BlogsEnable") = "Enable" Then
         strHTML.Send(component.makeLabel("My Blogs", False, True, False, False, "", "", ""))
         strHTML.Send(component.insSelect_YN("ShowBlogs", blnShowBlogs) & "<br/>")
      End If

      If component.Setup(12, "ForumsEnable") = "Enable" Then
         strHTML.Send(component.makeLabel("My Forums", False, True, False, False, "", "", ""))
         strHTML.Send(component.insSelect_YN("ShowForums", blnShowForums) & "<br/>")
      End If


      ' The button submits document.frmPersonal by name, so the form opened by startFieldset must
      ' carry that name.
      strHTML.Send("<div class=""fieldsetButton"">" & component.InsButton("Save", "javascript:document.frmPersonal.submit()", "", "", "", "", "") & "</div>")
      strHTML.Send(component.endFieldset())
      strReturn = strHTML.HTMLsource

      Return strReturn

   End Function


   ''' <summary>
   ''' Saves the Yes/No choices of the Personal_Customize form as a tag string in the member's
   ''' Scripts row of type USERPAGE. It inserts the row on the first save and updates it after that,
   ''' then redirects to account.aspx.
   ''' </summary>
   Public Sub Personal_Customize_Save()

      Dim strScriptText As String = ""
      Dim rsData As New DataSet

      ' Tag names must match what Personal_Customize reads with ParseXML. An option the form did
      ' not render is saved with whatever Request returns for it, and an empty tag later reads
      ' back as shown.
      strScriptText = "<SHOWMEMBERSHIPS>" & component.Request("ShowMemberships", True) & "</SHOWMEMBERSHIPS>"
      strScriptText += "<SHOWORDERS>" & component.Request("ShowOrders", True) & "</SHOWORDERS>"
      strScriptText += "<SHOWADSTATS>" & component.Request("ShowAdStats", True) & "</SHOWADSTATS>"
      strScriptText += "<SHOWFRIENDS>" & component.Request("ShowFriends", True) & "</SHOWFRIENDS>"
      strScriptText += "<SHOWFAVORITES>" & component.Request("ShowFavorites", True) & "</SHOWFAVORITES>"
      strScriptText += "<SHOWAFFILIATE>" & component.Request("ShowAffiliate", True) & "</SHOWAFFILIATE>"
      strScriptText += "<SHOWMESSENGER>" & component.Request("ShowMessenger", True) & "</SHOWMESSENGER>"
      strScriptText += "<SHOWPROFILE>" & component.Request("ShowProfile", True) & "</SHOWPROFILE>"
      strScriptText += "<SHOWBLOGS>" & component.Request("ShowBlogs", True) & "</SHOWBLOGS>"
      strScriptText += "<SHOWFORUMS>" & component.Request("ShowForums", True) & "</SHOWFORUMS>"
      strScriptText += "<SHOWMAIN>" & component.Request("ShowMain", True) & "</SHOWMAIN>"

      ' The existence check decides between insert and update, so a member keeps one USERPAGE row.
      rsData = control.ExecuteSQL(1, "SELECT * FROM Scripts WHERE ScriptType='USERPAGE' AND UserID='" & component.Session_User_ID & "'")
      If rsData.Tables(0).Rows.Count = 0 Then
         ' ModuleIDs, CatIDs and PortalIDs are stored as '|0|', and DatePosted is the current time
         ' in Format_Date style 6.
         control.ExecuteSQL(0, "INSERT INTO Scripts (ModuleIDs,CatIDs,UserID,PortalIDs,ScriptType,Description,ScriptText,DatePosted) values ('|0|','|0|','" & component.Session_User_ID & "','|0|','USERPAGE','Custom User Page','" & component.FixWord(strScriptText) & "','" & component.Format_Date(CStr(Now), 6, 0) & "')  ")
      Else
         control.ExecuteSQL(0, "UPDATE Scripts set ModuleIDs='|0|',CatIDs='|0|',PortalIDs='|0|',ScriptType='USERPAGE',Description='Custom User Page',ScriptText='" & component.FixWord(strScriptText) & "',DatePosted='" & component.Format_Date(CStr(Now), 6, 0) & "' where UserID='" & component.Session_User_ID & "' ")
      End If
      rsData.Dispose()

      ' USR_Account_Main then serves account.aspx again, and Personal_Customize reads the new row.
      component.Redirect("account.aspx")

   End Sub


   ''' <summary>
   ''' Renders either the favorites list or the wish list, chosen by isWishList. Both are stored in
   ''' Favorites and told apart by a PageURL prefix of WISHLIST:. Each row carries an inline rename
   ''' form tied to ClearFields and to the UpdateFavorite reply in USR_Account_Main, plus a Delete
   ''' button that reloads this section through account_ajax.aspx.
   ''' </summary>
   Public Function USR_Favorites(ByVal isWishList As Boolean) As String

      Dim intCounter As Integer = 0
      Dim strHTML As New StringBlock
      Dim strReturn As String
      Dim rsFavs As DataSet
      Dim rsProducts As DataSet
      Dim strForm As String = ""
      Dim strLink As String = ""
      Dim strDesc As String = ""
      Dim strPrice As String = ""
      Dim blnAvailable As Boolean = True
      Dim strTitle As String = ""
      Dim strScriptSQL As String = ""

      Dim rsRow As DataRow

      ' The delete runs before the query so the list below reflects it. The Delete buttons further
      ' down call this section back with one of these two actions and the row ID, and the UserID
      ' condition limits the delete to the member's own rows.
      If component.Request("DoAction", True) = "DeleteFavorite" Or component.Request("DoAction", True) = "DeleteWishList" Then
         control.ExecuteSQL(0, "DELETE FROM Favorites WHERE ID='" & component.FixWord(component.Request("ID", True)) & "' AND UserID='" & component.Session_User_ID & "'")
      End If

      If isWishList Then
         ' Left(PageURL, 9) is exactly the nine characters WISHLIST:, so an entry such as
         ' WISHLIST:42 goes to the wish list and every other URL goes to favorites.
         strScriptSQL = "SELECT * FROM Favorites WHERE UserID='" & component.Session_User_ID & "' AND Left(PageURL, 9) = 'WISHLIST:' ORDER BY PageTitle,ID"
         strTitle = "My Wish List"
      Else
         strScriptSQL = "SELECT * FROM Favorites WHERE UserID='" & component.Session_User_ID & "' AND Left(PageURL, 9) <> 'WISHLIST:' ORDER BY PageTitle,ID"
         strTitle = "My Favorites"
      End If

      rsFavs = New DataSet
      rsProducts = New DataSet
      rsFavs = control.ExecuteSQL(1, strScriptSQL)

      ' An empty list gets only the message, with no table and no rename forms.
      If rsFavs.Tables(0).Rows.Count = 0 Then
         If isWishList Then
            strHTML.Send("<p class=""errorMsg"">" & component.LangText("You currently do not have any items on your wish list.", True) & "</p>")
         Else
            strHTML.Send("<p class=""errorMsg"">" & component.LangText("You currently do not have any favorites.", True) & "</p>")
         End If
      Else

         strHTML.Send(component.startTable(GetModuleID))
         strHTML.Send(component.drawTitleBar(strTitle, "5", "", True, "", True))

         ' Both lists share five columns; for favorites, columns 2 and 3 hold dates instead of
         ' description and price.
         strHTML.Send(component.startRow(0, "", ""))
         If isWishList Then
            strHTML.Send(component.drawColumn(1, 0, "Product Name", True, "", 0, "", "", "", "", True, "", "", ""))
            strHTML.Send(component.drawColumn(2, 0, "Description", True, "", 0, "", "", "", "", True, "", "", ""))
            strHTML.Send(component.drawColumn(3, 0, "Price", True, "", 0, "", "", "", "", True, "", "", ""))
         Else
            strHTML.Send(component.drawColumn(1, 0, "Page Title", True, "", 0, "", "", "", "", True, "", "", ""))
            strHTML.Send(component.drawColumn(2, 0, "Date Created", True, "", 0, "", "", "", "", True, "", "", ""))
            strHTML.Send(component.drawColumn(3, 0, "Last Accessed", True, "", 0, "", "", "", "", True, "", "", ""))
         End If

         strHTML.Send(component.drawColumn(4, 0, "Rename", True, "", 0, "", "", "", "", True, "", "", ""))
         strHTML.Send(component.drawColumn(5, 0, "Delete", True, "", 0, "", "", "", "", True, "", "", ""))
         strHTML.Send(component.endRow())

         For Each rsRow In rsFavs.Tables(0).Rows

            intCounter = intCounter + 1

            If isWishList Then
               ' The product ID is the PageURL with WISHLIST: removed, so WISHLIST:42 gives 42.
               ' The product is joined to its category so the link can carry CatID and ListUnder.
               rsProducts = control.ExecuteSQL(1, "SELECT CAT.CatID,CAT.ListUnder,SP.ProductID,SP.ShortDesc,SP.UnitPrice,SP.SalePrice,SP.RecurringPrice,SP.RecurringCycle FROM ShopProducts AS SP,Categories as CAT WHERE CAT.CatID=SP.CatID AND SP.ProductID='" & component.FixWord(Replace(component.openNull(rsRow.Item("PageURL"), False), "WISHLIST:", "")) & "'")

               If rsProducts.Tables(0).Rows.Count = 0 Then
                  blnAvailable = False
               Else
                  blnAvailable = True

                  ' The product link asks shopmall.aspx for the display page with Print=NoReturn
                  ' and TopMenu=False.
                  strLink = "shopmall.aspx?DoAction=Display&ProductID=" & component.openNull(rsProducts.Tables(0).Rows(0).Item("ProductID"), False) & "&CatID=" & component.openNull(rsProducts.Tables(0).Rows(0).Item("CatID"), False) & "&ListUnder=" & component.openNull(rsProducts.Tables(0).Rows(0).Item("ListUnder"), False) & "&Print=NoReturn&TopMenu=False"
                  strDesc = component.openNull(rsProducts.Tables(0).Rows(0).Item("ShortDesc"), False)

                  ' The sale price wins only when it is non-zero and below the unit price. Unit 20
                  ' with sale 15 shows 15, while sale 0 or sale 25 shows 20. The recurring price
                  ' and cycle are passed to Pricing_Long_Price either way.
                  If Val(component.openNull(rsProducts.Tables(0).Rows(0).Item("SalePrice"), False)) <> 0 And Val(component.openNull(rsProducts.Tables(0).Rows(0).Item("SalePrice"), False)) < Val(component.openNull(rsProducts.Tables(0).Rows(0).Item("UnitPrice"), False)) Then
                     strPrice = component.Pricing_Long_Price(Val(component.openNull(rsProducts.Tables(0).Rows(0).Item("SalePrice"), False)), Val(component.openNull(rsProducts.Tables(0).Rows(0).Item("RecurringPrice"), False)), component.openNull(rsProducts.Tables(0).Rows(0).Item("RecurringCycle"), False))
                  Else
                     strPrice = component.Pricing_Long_Price(Val(component.openNull(rsProducts.Tables(0).Rows(0).Item("UnitPrice"), False)), Val(component.openNull(rsProducts.Tables(0).Rows(0).Item("RecurringPrice"), False)), component.openNull(rsProducts.Tables(0).Rows(0).Item("RecurringCycle"), False))
                  End If
               End If

               rsProducts.Dispose()
            Else
               ' For favorites, the description and price variables are reused for the date posted
               ' and last accessed, both formatted with Format_Date style 1.
               blnAvailable = True
               strLink = component.openNull(rsRow.Item("PageURL"), False)
               strDesc = component.Format_Date(component.openNull(rsRow.Item("DatePosted"), False), 1, 1)
               strPrice = component.Format_Date(component.openNull(rsRow.Item("LastAccessed"), False), 1, 1)
            End If

            strHTML.Send(component.startRow(0, "", ""))

            ' Each row gets its own form frm<ID> that posts UpdateFavorite into ajaxpublicframe,
            ' so saving a new title does not reload the page; the reply script in USR_Account_Main
            ' switches the row back.
            strForm = component.startForm("account.aspx?DoAction=UpdateFavorite&ID=" & component.openNull(rsRow.Item("ID"), False), "frm" & component.openNull(rsRow.Item("ID"), False), "post", False, "ajaxpublicframe", "")


            ' The ids ppage, ptext, ptextbutt and pcancel followed by the row ID are what
            ' ClearFields and the UpdateFavorite reply look up. The textbox, Save and Cancel start
            ' hidden, so each row opens in link mode.
            strForm += component.insHref(strLink, component.openNull(rsRow.Item("PageTitle"), False), "", False, "", "clearSaveDiv();", "ppage" & component.openNull(rsRow.Item("ID"), False), "", "", True, "")
            strForm += component.insTextbox("ptext" & component.openNull(rsRow.Item("ID"), False), "150", "200", component.openNull(rsRow.Item("PageTitle"), False), "Textbox", "", "display:none", "", "", "") & " "
            strForm += component.InsButton("Save", "javascript:document.frm" & component.openNull(rsRow.Item("ID"), False) & ".submit()", "", "", "", "display:none", "ptextbutt" & component.openNull(rsRow.Item("ID"), False)) & " "
            ' Cancel only switches the row back to link mode. The textbox keeps what was typed,
            ' and ClearFields later sees it differ from the link text and asks before discarding
            ' it.
            strForm += component.InsButton("Cancel", "javascript:document.getElementById('ppage" & component.openNull(rsRow.Item("ID"), False) & "').style.display='';document.getElementById('ptext" & component.openNull(rsRow.Item("ID"), False) & "').style.display='none';document.getElementById('ptextbutt" & component.openNull(rsRow.Item("ID"), False) & "').style.display='none';document.getElementById('pcancel" & component.openNull(rsRow.Item("ID"), False) & "').style.display='none';", "", "", "", "DISPLAY:none", "pcancel" & component.openNull(rsRow.Item("ID"), False))
            strForm += component.endForm()
            strHTML.Send(component.drawColumn(1, intCounter, strForm, False, "", 0, "", "", "", "", True, "", "", ""))
            strHTML.Send(component.drawColumn(2, intCounter, strDesc, False, "", 0, "", "", "", "", True, "", "", ""))
            strHTML.Send(component.drawColumn(3, intCounter, strPrice, False, "", 0, "", "", "", "", True, "", "", ""))
            ' Rename hands the row ID to ClearFields, which USR_Account_Main emitted from the same
            ' Favorites rows.
            strHTML.Send(component.drawColumn(4, intCounter, component.InsButton("Rename", "javascript:ClearFields('" & component.openNull(rsRow.Item("ID"), False) & "')", "", "", "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))

            ' Delete asks for confirmation, then reloads this section with DeleteWishList or
            ' DeleteFavorite and the row ID, which the top of this method handles.
            strHTML.Send(component.drawColumn(5, intCounter, component.InsButton("Delete", "javascript:if(confirm(unescape('" & clsEncoding.EscQuotes(component.LangText("Are you sure you want to delete this link?", True)) & "'))){ajaxLoadPage('account_ajax.aspx?DoAction=" & IIf(isWishList, "DeleteWishList", "DeleteFavorite") & "&ID=" & component.openNull(rsRow.Item("ID"), False) & "','ajaxPersonal')}", "", "", "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))

            strHTML.Send(component.endRow())

         Next

         strHTML.Send(component.endForm())

      End If
      rsFavs.Dispose()

      strReturn = strHTML.HTMLsource

      Return strReturn

   End Function

   ' favorites.aspx: adds the page of the Favorites button, or the shop's product (WISHLIST:<ProductID>), to
   ' the member's Favorites and shows them; a guest logs in first and comes back here.
   Public Sub USR_Favorites_Add()

      ' PageURL is the address to save; for the shop it starts with WISHLIST: followed by the
      ' product ID.
      Dim strPageURL As String = component.Request("PageURL", True)
      Dim strTitle As String
      Dim rsData As DataSet

      ' A guest is sent to log in and then returned to favorites.aspx with the module id and the
      ' page URL, so the add can run after login.
      component.RequireLogin("2", False, "favorites.aspx?ModuleID=" & Val(component.Request("ModuleID", True)) & "&FavoritePageURL=" & strPageURL)

      If Left(strPageURL, 9) = "WISHLIST:" Then
         ' The shop adds "&ModuleID=" after the product ID; the wish list reads the ID alone.
         strPageURL = Split(strPageURL, "&")(0)
         ' Mid from position 10 skips the nine characters of WISHLIST:, and Val reads the digits
         ' that follow, so WISHLIST:42 queries product 42.
         rsData = control.ExecuteSQL(1, "SELECT ProductName FROM ShopProducts WHERE ProductID=@p0", Val(Mid(strPageURL, 10)))
      Else
         ' For an ordinary page, the title is the LinkText of the page whose PageID equals the
         ' ModuleID in the request.
         rsData = control.ExecuteSQL(1, "SELECT LinkText FROM ModulesNPages WHERE PageID=@p0", Val(component.Request("ModuleID", True)))
      End If
      ' The title falls back to the site name when no product or page row is found; otherwise it
      ' is the first column of the first row, the product name or the link text.
      strTitle = component.GetSiteName()
      If rsData.Tables(0).Rows.Count > 0 Then strTitle = component.openNull(rsData.Tables(0).Rows(0).Item(0), False)
      rsData.Dispose()

      ' A URL already saved for this member is not added twice, and an empty PageURL is never
      ' stored; both cases still redirect to the list.
      rsData = control.ExecuteSQL(1, "SELECT ID FROM Favorites WHERE UserID=@p0 AND PageURL=@p1", component.Session_User_ID, strPageURL)
      If strPageURL <> "" And rsData.Tables(0).Rows.Count = 0 Then
         ' The same formatted time @p3 fills both DatePosted and LastAccessed.
         control.ExecuteSQL(0, "INSERT INTO Favorites (PageTitle, UserID, PageURL, DatePosted, LastAccessed) VALUES(@p0, @p1, @p2, @p3, @p3)", strTitle, component.Session_User_ID, strPageURL, component.Format_Date(CStr(Now), 6, 0))
      End If
      rsData.Dispose()

      ' The Show value picks which list USR_Account_Main loads after the redirect.
      component.Redirect("account.aspx?Show=" & IIf(Left(strPageURL, 9) = "WISHLIST:", "WishList", "Favorites"))

   End Sub


   ''' <summary>
   ''' Summarises the member's forum activity from ForumsMessages. Every message row of the member
   ''' is counted as a topic, and rows whose ReplyID is not '0' are counted as replies. Links lead
   ''' to the forums page and to its search.
   ''' </summary>
   Public Function USR_Forums() As String

      Dim strHTML As New StringBlock
      Dim strReturn As String
      Dim rsData As DataSet

      Dim intTopics As Long = 0
      Dim intReplies As Long = 0

      rsData = New DataSet
      rsData = control.ExecuteSQL(1, "SELECT Count(TopicID) AS Counter FROM ForumsMessages WHERE UserID='" & component.Session_User_ID & "'")
      ' A Count query always yields one row, so Rows(0) exists even for a member with no posts,
      ' giving 0.
      intTopics = CLng(component.openNull(rsData.Tables(0).Rows(0).Item("Counter"), False))
      rsData.Dispose()

      rsData = control.ExecuteSQL(1, "SELECT Count(TopicID) AS Counter FROM ForumsMessages WHERE ReplyID <> '0' AND UserID='" & component.Session_User_ID & "'")
      intReplies = CLng(component.openNull(rsData.Tables(0).Rows(0).Item("Counter"), False))
      rsData.Dispose()

      strHTML.Send(component.drawHeading("My Forums", True))
      strHTML.Send(component.LangText("Your currently started ~~" & CStr(intTopics) & "~~ topics to our forums.", True) & "<br/>")
      strHTML.Send(component.LangText("You have posted ~~" & CStr(intReplies) & "~~ replies to other topics.", True) & "<br/><br/>")

      strHTML.Send("[ " & component.insHref("forums.aspx", "Main Forums Page", "", True, "", "", "", "", "", True, "") & " | " & component.insHref("forums.aspx?DoAction=Search", "Search Topics", "", True, "", "", "", "", "", True, "") & " ]")

      strReturn = strHTML.HTMLsource

      Return strReturn

   End Function


   ''' <summary>
   ''' Shows inbox totals and a compose box. The totals are all messages sent to the member, and
   ''' those with ReadNew='0' as unread. The form posts ToUsername to messenger.aspx with
   ''' DoAction=Compose.
   ''' </summary>
   Public Function USR_Messenger() As String

      Dim strHTML As New StringBlock
      Dim strReturn As String
      Dim rsData As DataSet

      Dim intItems As Long = 0
      Dim intUnread As Long = 0

      rsData = New DataSet
      rsData = control.ExecuteSQL(1, "SELECT Count(ID) AS Counter FROM  Messenger WHERE ToUserID='" & component.Session_User_ID & "'")

      intItems = CLng(component.openNull(rsData.Tables(0).Rows(0).Item("Counter"), False))
      rsData.Dispose()

      ' Unread is a subset of the first count, so it never exceeds the inbox total.
      rsData = control.ExecuteSQL(1, "SELECT Count(ID) AS Counter FROM  Messenger WHERE ReadNew='0' AND ToUserID='" & component.Session_User_ID & "'")
      intUnread = CLng(component.openNull(rsData.Tables(0).Rows(0).Item("Counter"), False))
      rsData.Dispose()

      ' The form name frmNewMessage2 is what the Compose button submits below.
      strHTML.Send(component.startForm("messenger.aspx?DoAction=Compose", "frmNewMessage2", "post", False, "", ""))
      strHTML.Send(component.drawHeading("My Messenger", True))
      strHTML.Send(component.LangText("You have ~~" & CStr(intItems) & "~~ messages in your inbox.", True) & "<br/>")
      strHTML.Send(component.LangText("There are ~~" & CStr(intUnread) & "~~ unread messages to you.", True) & "<br/><br/>")
      strHTML.Send(component.LangText("Send a message to", True) & " " & component.insTextbox("ToUsername", "150", "25", "", "Textbox", "", "", "", "", ""))
      strHTML.Send(component.InsButton("Compose", "javascript:document.frmNewMessage2.submit()", "", "", "", "", "") & "<br/><br/>")
      strHTML.Send("[ " & component.insHref("messenger.aspx?DoAction=Find", "Find a User", "", True, "", "", "", "", "", True, "") & " | " & component.insHref("messenger.aspx", "My Inbox", "", True, "", "", "", "", "", True, "") & " ]")
      strHTML.Send(component.endForm())

      strReturn = strHTML.HTMLsource

      Return strReturn

   End Function


   ''' <summary>
   ''' Counts the member's Blog rows, then adds up the Comments rows of each blog by matching
   ''' UniqueID to BlogID and ModuleID to GetModuleID, one query per blog.
   ''' </summary>
   Public Function USR_Blogs() As String

      Dim strHTML As New StringBlock
      Dim strReturn As String
      Dim rsData, rsBlogs As DataSet
      Dim rsRow As DataRow
      Dim lngBlogs As Long = 0
      Dim lngComments As Long = 0

      rsData = New DataSet
      rsBlogs = New DataSet
      rsData = control.ExecuteSQL(1, "SELECT Count(UserID) as TotalBlogs FROM Blog WHERE UserID='" & component.Session_User_ID & "'")
      lngBlogs = CLng(component.openNull(rsData.Tables(0).Rows(0).Item("TotalBlogs"), False))
      rsData.Dispose()

      ' Blogs are visited in BlogID order; the order does not change the total.
      rsData = control.ExecuteSQL(1, "SELECT BlogID,UserID FROM Blog WHERE UserID='" & component.Session_User_ID & "' ORDER BY BlogID")

      For Each rsRow In rsData.Tables(0).Rows
         rsBlogs = control.ExecuteSQL(1, "SELECT Count(UniqueID) as TotalComments FROM Comments WHERE UniqueID='" & component.openNull(rsRow.Item("BlogID"), True) & "' AND ModuleID='" & GetModuleID & "'")
         If rsBlogs.Tables(0).Rows.Count > 0 Then
            ' Each blog adds its comment count to lngComments, so blogs with 3 and 4 comments show
            ' 7.
            lngComments += CLng(component.openNull(rsBlogs.Tables(0).Rows(0).Item("TotalComments"), False)) * 1
         End If
         rsBlogs.Dispose()
      Next
      rsData.Dispose()

      strHTML.Send(component.drawHeading("My Blogs", True))
      strHTML.Send(component.LangText("You have posted ~~" & CStr(lngBlogs) & "~~ to our web site.", True) & "<br/>")
      strHTML.Send(component.LangText("Our users have left you ~~" & CStr(lngComments) & "~~ comments to your blogs.", True) & "<br/><br/>")
      strHTML.Send("[ " & component.insHref("blogs.aspx?DoAction=Manage", "Manage Blogs", "", True, "", "", "", "", "", True, "") & " | " & component.insHref("blogs.aspx?DoAction=ModifyBlog", "Add a Blogs", "", True, "", "", "", "", "", True, "") & " ]")

      strReturn = strHTML.HTMLsource

      Return strReturn

   End Function


   ''' <summary>
   ''' Lists the order lines of the member's invoices whose OrderStatus is not '0' and whose inCart
   ''' is '0', newest first, followed by a grand total. Each row is one product of an invoice, so an
   ''' order with two products shows two rows under one order number.
   ''' </summary>
   Public Function USR_Orders() As String

      Dim strHTML As New StringBlock
      Dim intCounter As Integer = 0
      Dim dblPrice As Double = 0
      Dim objInvoices As clsInvoices = New clsInvoices
      Dim strReturn As String
      Dim rsOrders As DataSet

      Dim rsRow As DataRow

      rsOrders = New DataSet
      ' Joining Invoices_Products gives one result row per product line, which is why quantity and
      ' product name sit on each row.
      rsOrders = control.ExecuteSQL(1, "SELECT INV.InvoiceID,INV.OrderDate,INV.OrderStatus,IP.UnitPrice,IP.RecurringPrice,IP.RecurringCycle,IP.Quantity,IP.ProductName FROM Invoices AS INV,Invoices_Products AS IP WHERE INV.InvoiceID=IP.InvoiceID AND INV.UserID='" & component.Session_User_ID & "' AND INV.OrderStatus <> '0' AND INV.inCart='0' ORDER BY INV.OrderDate DESC")

      If rsOrders.Tables(0).Rows.Count = 0 Then
         strHTML.Send("<p class=""errorMsg"">" & component.LangText("You currently do not have any orders to list.", True) & "</p>")
      Else

         strHTML.Send(component.startTable(GetModuleID))
         strHTML.Send(component.drawTitleBar("Order Status", "6", "", True, "", True))
         strHTML.Send(component.startRow(0, "", ""))
         strHTML.Send(component.drawColumn(1, 0, "Date", True, "", 0, "", "", "", "", True, "", "", ""))
         strHTML.Send(component.drawColumn(2, 0, "Order No", True, "", 0, "", "", "", "", True, "", "", ""))
         strHTML.Send(component.drawColumn(3, 0, "Qty", True, "", 0, "", "", "", "", True, "", "", ""))
         strHTML.Send(component.drawColumn(4, 0, "Product Name", True, "", 0, "", "", "", "", True, "", "", ""))
         strHTML.Send(component.drawColumn(5, 0, "Pricing", True, "", 0, "", "", "", "", True, "", "", ""))
         strHTML.Send(component.drawColumn(6, 0, "Order Status", True, "", 0, "", "", "", "", True, "", "", ""))
         strHTML.Send(component.endRow())

         For Each rsRow In rsOrders.Tables(0).Rows
            intCounter = intCounter + 1

            ' The total adds unit price plus recurring price, times quantity, for each line: unit
            ' 10, recurring 5 and quantity 2 add 30. Val turns blank values into 0.
            dblPrice = dblPrice + (Val(component.openNull(rsRow.Item("UnitPrice"), False)) + Val(component.openNull(rsRow.Item("RecurringPrice"), False))) * Val(component.openNull(rsRow.Item("Quantity"), False))

            strHTML.Send(component.startRow(0, "", ""))
            strHTML.Send(component.drawColumn(1, intCounter, component.openNull(rsRow.Item("OrderDate"), False), False, "", 0, "", "", "", "", True, "", "", ""))
            strHTML.Send(component.drawColumn(2, intCounter, component.openNull(rsRow.Item("InvoiceID"), False), False, "", 0, "", "", "", "", True, "", "", ""))
            strHTML.Send(component.drawColumn(3, intCounter, component.openNull(rsRow.Item("Quantity"), False), False, "", 0, "", "", "", "", True, "", "", ""))
            strHTML.Send(component.drawColumn(4, intCounter, component.openNull(rsRow.Item("ProductName"), False), False, "", 0, "", "", "", "", True, "", "", ""))
            strHTML.Send(component.drawColumn(5, intCounter, component.Pricing_Long_Price(Val(component.openNull(rsRow.Item("UnitPrice"), False)), Val(component.openNull(rsRow.Item("RecurringPrice"), False)), component.openNull(rsRow.Item("RecurringCycle"), False)), False, "", 0, "", "", "", "", True, "", "", ""))
            ' The numeric status is turned into text by clsInvoices.PUB_Order_Status.
            strHTML.Send(component.drawColumn(6, intCounter, objInvoices.PUB_Order_Status(CLng(Val(component.openNull(rsRow.Item("OrderStatus"), False)))), False, "", 0, "", "", "", "", True, "", "", ""))
            strHTML.Send(component.endRow())

         Next

         strHTML.Send(component.endTable())

         ' The total appears only when at least one line exists, formatted by Format_Currency.
         strHTML.Send("<p align=""center""><b>" & component.LangText("Total Price:", True) & "</b> " & component.Format_Currency(dblPrice) & "</p>")

      End If
      rsOrders.Dispose()

      strReturn = strHTML.HTMLsource

      Return strReturn

   End Function


   ''' <summary>
   ''' Friends section. It handles DeleteFriend, then shows an add form, the paged list of members
   ''' this member added, the list of members waiting for this member's approval, and an invite
   ''' link. The lists show online status, plus sex and age when the site asks for them. Adds go
   ''' through USR_Friends_Save, and approvals through the ApproveFriend branch of USR_Account_Main.
   ''' </summary>
   Public Function USR_Friends() As String

      Dim strHDiv As String
      Dim strADiv As String

      Dim strHTML As New StringBlock
      Dim intPage As Integer = 0
      Dim intPerPage As Integer = 0
      Dim intMaxPage As Integer = 0
      Dim intStartRec As Integer = 0
      Dim intLastRec As Integer = 0
      Dim intTotalRec As Integer = 0
      Dim intCounter As Integer = 0
      Dim intCount As Integer = 0
      Dim strReturn As String
      Dim rsUserInfo, rsOnline As DataSet
      Dim rsRow As DataRow
      Dim strStatus As String = ""
      Dim strSex As String = ""
      Dim strFriendID As String = ""
      Dim intColumns As Integer = 0

      ' The Sex and Age columns of both tables appear only when these two settings are exactly
      ' Yes.
      strADiv = component.Setup(994, "AskGender")
      strHDiv = component.Setup(994, "AskBirthDate")

      ' Deleting removes the pair in both directions, so the friendship disappears for the other
      ' member too. The same action serves the Delete buttons of both tables.
      If component.Request("DoAction", True) = "DeleteFriend" Then
         control.ExecuteSQL(0, "DELETE FROM FriendsList WHERE UserID='" & component.Session_User_ID & "' AND AddedUserID='" & component.FixWord(component.Request("UserID", True)) & "'")
         control.ExecuteSQL(0, "DELETE FROM FriendsList WHERE UserID='" & component.FixWord(component.Request("UserID", True)) & "' AND AddedUserID='" & component.Session_User_ID & "'")
      End If

      If component.Setup(994, "AskGender") <> "Yes" Then
         intColumns = intColumns - 1
      End If

      If component.Setup(994, "AskBirthDate") <> "Yes" Then
         intColumns = intColumns - 1
      End If

      'add new friend form
      strHTML.Send(component.startForm("account.aspx?DoAction=SaveFriend", "frmFriends", "post", False, "ajaxpublicframe", ""))
      ' The add form posts SaveFriend to account.aspx in the hidden frame; USR_Account_Main runs
      ' USR_Friends_Save and reloads this section.
      strHTML.Send("<p align=""center"">" & component.LangText("Add Member", True) & " ")
      strHTML.Send(component.insTextbox("Username", "120", "25", "", "Textbox", "", "", "", "", "") & " ")
      strHTML.Send(component.InsButton("Add User", "javascript:document.frmFriends.submit()", "", "", "", "", "") & "</p>")
      strHTML.Send(component.endForm())

      'get friends
      rsUserInfo = New DataSet
      rsOnline = New DataSet
      ' Selects the rows where this member is UserID and the friend is AddedUserID, approved or
      ' not, limited to active, undeleted members and sorted by username. FileName comes from the
      ' upload select built by Upload_SQL_Select.
      rsUserInfo = control.ExecuteSQL(1, "SELECT FL.ID,FL.AddedUserID,M.Username,M.BirthDate,M.Male,FL.Approved," & component.Upload_SQL_Select("", 63, "1", "FileName", "M.UserID") & " FROM FriendsList AS FL,Members AS M WHERE M.UserID=FL.AddedUserID AND FL.UserID='" & component.Session_User_ID & "' AND M.Active='1' AND M.Deleted='0' ORDER BY M.Username")

      ' A page below 1, or a missing one, counts as page 1.
      intPage = CInt(Val(component.Request("Page", True)))
      ' intPerPage is one less than RecPerAPage because the inclusive loop below shows intPerPage
      ' + 1 rows.
      intPerPage = CInt(Val(component.Setup(992, "RecPerAPage"))) - 1
      intTotalRec = rsUserInfo.Tables(0).Rows.Count
      intMaxPage = If(intPerPage > 0, CInt(intTotalRec / intPerPage), 0)

      If intTotalRec Mod 20 <> 0 Then
         intMaxPage = intMaxPage
      End If

      If intPage <= 1 Then
         intStartRec = 0
         intPage = 1
      Else
         ' The start index is (page − 1) × (intPerPage + 1). With RecPerAPage 10, intPerPage is 9,
         ' and page 2 starts at 2×9 − 9 + 2 − 1 = 10.
         intStartRec = intPage * intPerPage - intPerPage + intPage - 1
      End If

      ' With the same numbers, page 2 ends at index 19, which gives ten rows.
      intLastRec = intStartRec + intPerPage

      ' Clamps the last index to the final row: 15 friends on page 2 give a last index of 14.
      If intTotalRec < intLastRec Then
         intLastRec = intTotalRec - 1
      End If

      'start the user information listing
      If rsUserInfo.Tables(0).Rows.Count = 0 Then
         strHTML.Send("<p class=""errorMsg"">" & component.LangText("You currently do not have any friends on your list.", True) & "</p>")
      Else

         strHTML.Send(component.startTable(GetModuleID))
         strHTML.Send(component.drawTitleBar("My Friends", CStr(Val(4 - intColumns)), "", True, "", True))
         strHTML.Send(component.startRow(0, "", ""))
         strHTML.Send(component.drawColumn(1, 0, "Username", True, "", 0, "", "", "", "", True, "", "", ""))
         If strADiv = "Yes" Then
            strHTML.Send(component.drawColumn(2, 0, "Sex", True, "", 0, "", "", "", "", True, "", "", ""))
         End If

         If strHDiv = "Yes" Then
            strHTML.Send(component.drawColumn(3, 0, "Age", True, "", 0, "", "", "", "", True, "", "", ""))
         End If

         strHTML.Send(component.drawColumn(4, 0, "Delete", True, "", 0, "", "", "", "", True, "", "", ""))
         strHTML.Send(component.endRow())

         For intCount = intStartRec To intLastRec
            ' Stops once the index reaches the row count, which also covers a start index past the
            ' end.
            If rsUserInfo.Tables(0).Rows.Count = intCount Then
               Exit For
            End If

            intCounter = intCounter + 1

            ' For this table the friend is AddedUserID; the pending table below reads UserID
            ' instead.
            strFriendID = component.openNull(rsUserInfo.Tables(0).Rows(intCount).Item("AddedUserID"), False)

            strHTML.Send(component.startRow(0, "", ""))

            ' A friend counts as online when an OnlineUsers row exists for that UserID.
            rsOnline = control.ExecuteSQL(1, "SELECT UserID FROM OnlineUsers WHERE UserID='" & component.FixWord(strFriendID) & "'")
            If rsOnline.Tables(0).Rows.Count = 0 Then
               strStatus = component.LangText("Offline", True)
            Else
               strStatus = component.LangText("Online", True)
            End If
            rsOnline.Dispose()

            ' The avatar comes from LoadImage and the FileName column, and the name links to
            ' userinfo.aspx with the URL-encoded UserID.
            strHTML.Send(component.drawColumn(1, intCounter, component.LoadImage(component.openNull(rsUserInfo.Tables(0).Rows(intCount).Item("FileName"), False), 63, 1, False, "left", "") & " " & component.insHref("userinfo.aspx?UserID=" & clsEncoding.UrlEncode(strFriendID), component.openNull(rsUserInfo.Tables(0).Rows(intCount).Item("Username"), False) & " - " & strStatus, "", False, "", "", "", "", "", True, ""), False, "", 0, "", "", "", "", True, "", "", ""))

            If strADiv = "Yes" Then
               If component.openBoolean(rsUserInfo.Tables(0).Rows(intCount).Item("Male")) = True Then
                  strSex = component.LangText("Male", True)
               Else
                  strSex = component.LangText("Female", True)
               End If
               strHTML.Send(component.drawColumn(2, intCounter, strSex, False, "", 0, "", "", "", "", True, "", "", ""))
            End If

            If strHDiv = "Yes" Then
               ' The age comes from GetUserAge using the friend's UserID, not from the BirthDate
               ' column selected above.
               strHTML.Send(component.drawColumn(3, intCounter, component.GetUserAge(strFriendID), False, "", 0, "", "", "", "", True, "", "", ""))
            End If

            ' The Delete button reloads this section through account_ajax.aspx with DeleteFriend,
            ' which the top of this method handles.
            strHTML.Send(component.drawColumn(4, intCounter, component.InsButton("Delete", "javascript:if(confirm('" & component.LangText("Are you sure you want to delete this record?", True) & "')){ajaxLoadPage('account_ajax.aspx?DoAction=DeleteFriend&UserID=" & clsEncoding.UrlEncode(strFriendID) & "','ajaxPersonal')}", "", "", "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))

            strHTML.Send(component.endRow())

         Next

         strHTML.Send(component.endTable() & "<br/>")

         ' PageList builds the page links from the total, intPerPage and the current page,
         ' pointing at account.aspx.
         strHTML.Send(component.PageList(intTotalRec, intPerPage, intPage, "account.aspx?", ""))
      End If
      rsUserInfo.Dispose()

      'Waiting Approval
      rsUserInfo = control.ExecuteSQL(1, "SELECT FL.ID,FL.AddedUserID,M.Username,M.BirthDate,M.Male,FL.Approved,FL.UserID," & component.Upload_SQL_Select("", 63, "1", "FileName", "M.UserID") & " FROM FriendsList AS FL,Members AS M WHERE M.UserID=FL.UserID AND FL.AddedUserID='" & component.Session_User_ID & "' AND Approved='0' AND M.Active='1' AND M.Deleted='0' ORDER BY M.Username")

      ' Pending requests are rows where another member added this one and Approved is still '0'.
      ' The requester is FL.UserID, which is why strFriendID below reads UserID rather than
      ' AddedUserID.
      If rsUserInfo.Tables(0).Rows.Count > 0 Then

         strHTML.Send(component.startTable(GetModuleID))
         strHTML.Send(component.drawTitleBar("Waiting Approval", CStr(Val(5 - intColumns)), "", True, "", True))

         strHTML.Send(component.startRow(0, "", ""))
         strHTML.Send(component.drawColumn(1, 0, "Username", True, "", 0, "", "", "", "", True, "", "", ""))
         If strADiv = "Yes" Then
            strHTML.Send(component.drawColumn(2, 0, "Sex", True, "", 0, "", "", "", "", True, "", "", ""))
         End If
         If strHDiv = "Yes" Then
            strHTML.Send(component.drawColumn(3, 0, "Age", True, "", 0, "", "", "", "", True, "", "", ""))
         End If
         strHTML.Send(component.drawColumn(4, 0, "Approve", True, "", 0, "", "", "", "", True, "", "", ""))
         strHTML.Send(component.drawColumn(5, 0, "Delete", True, "", 0, "", "", "", "", True, "", "", ""))
         strHTML.Send(component.endRow())

         For Each rsRow In rsUserInfo.Tables(0).Rows

            ' intCounter carries on from the first table, so row numbering continues across both
            ' tables.
            intCounter = intCounter + 1

            strFriendID = component.openNull(rsRow.Item("UserID"), False)

            strHTML.Send(component.startRow(0, "", ""))

            rsOnline = control.ExecuteSQL(1, "SELECT UserID FROM OnlineUsers WHERE UserID='" & component.FixWord(strFriendID) & "'")
            If rsOnline.Tables(0).Rows.Count = 0 Then
               strStatus = component.LangText("Offline", True)
            Else
               strStatus = component.LangText("Online", True)
            End If
            rsOnline.Dispose()

            strHTML.Send(component.drawColumn(1, intCounter, component.LoadImage(component.openNull(rsRow.Item("FileName"), False), 63, 1, False, "left", "") & " " & component.insHref("userinfo.aspx?UserID=" & clsEncoding.UrlEncode(strFriendID), component.openNull(rsRow.Item("Username"), False) & " - " & strStatus, "", False, "", "", "", "", "", True, ""), False, "", 0, "", "", "", "", True, "", "", ""))
            If strADiv = "Yes" Then
               If component.openBoolean(rsRow.Item("Male")) = True Then
                  strSex = component.LangText("Male", True)
               Else
                  strSex = component.LangText("Female", True)
               End If
               strHTML.Send(component.drawColumn(2, intCounter, strSex, False, "", 0, "", "", "", "", True, "", "", ""))
            End If

            If strHDiv = "Yes" Then
               strHTML.Send(component.drawColumn(3, intCounter, component.GetUserAge(strFriendID), False, "", 0, "", "", "", "", True, "", "", ""))
            End If

            ' Approve loads account.aspx with ApproveFriend through getPublicFrame, so the
            ' approval reply runs out of view and then reloads this section.
            strHTML.Send(component.drawColumn(4, intCounter, component.insHref("javascript:if(confirm('" & component.LangText("Are you sure you want to approve this friend?", True) & "')){getPublicFrame('account.aspx?DoAction=ApproveFriend&UserID=" & clsEncoding.UrlEncode(strFriendID) & "')};", "Click to Approve", "", True, "", "", "", "", "", True, ""), False, "", 0, "", "", "", "", True, "", "", ""))
            ' Deleting a pending request uses the same DeleteFriend action as the friends table,
            ' removing rows in both directions.
            strHTML.Send(component.drawColumn(5, intCounter, component.InsButton("Delete", "javascript:if(confirm('" & component.LangText("Are you sure you want to delete this record?", True) & "')){ajaxLoadPage('account_ajax.aspx?DoAction=DeleteFriend&UserID=" & clsEncoding.UrlEncode(strFriendID) & "','ajaxPersonal')}", "", "", "", "", ""), False, "", 0, "", "", "", "", True, "", "", ""))
            strHTML.Send(component.endRow())
         Next
         strHTML.Send(component.endTable())
      End If
      rsUserInfo.Dispose()

      strHTML.Send("<p align=""center"">" & component.LangText("Copy and Paste the Following Code to your Favorite Social Networking Website to Invite Users to Become You friend on ~~" & component.GetSiteName & "~~.", True) & "</p>")

      ' The invite link points to account.aspx on the current host, with SaveFriend and this
      ' member's username. A logged-in visitor who opens it adds this member through
      ' USR_Friends_Save, and this member's own ApproveFriends setting then decides whether
      ' approval is needed.
      strHTML.Send("<p align=""center""><textarea style=""width:400px;height:60px;"" name=""copyfriend"" class=""textbox"">" & component.insHref("http://" & HttpContext.Current.Request.Url.Host & "/account.aspx?DoAction=SaveFriend&Username=" & clsEncoding.UrlEncode(component.Session_User_Name), "Become my Friend on ~~" & component.GetSiteName & "~~.", "", True, "", "", "", "", "", True, "") & "</textarea></p>")

      strReturn = strHTML.HTMLsource

      Return strReturn

   End Function

   ''' <summary>
   ''' Adds the member named by Username to this member's friends list. If that member requires
   ''' approval (ApproveFriends = Yes), the row is stored with Approved 0 and an email points them
   ''' to account.aspx; otherwise it is stored approved. Only this direction is written here; the
   ''' reverse row is added when a request is approved.
   ''' </summary>
   Public Sub USR_Friends_Save()

      Dim intUserApprove As Long = 0
      Dim rsData, rsFriendList As DataSet
      Dim strReturn As String = ""
      Dim strSubject As String = ""
      Dim strBody As String = ""
      Dim strHTML As String = ""
      Dim strFrom As String = component.Setup(991, "AdminEmailAddress")

      'add member to list
      If LCase(Trim(component.Request("Username", True))) <> LCase(component.Session_User_Name) Then
         ' The enclosing check skips everything when the requested name equals the member's own,
         ' compared trimmed and case-insensitively, so members cannot add themselves.
         rsData = New DataSet
         ' Looks the username up through GetUserID and ignores deleted members; an unknown name
         ' finds no row, and nothing is stored.
         rsData = control.ExecuteSQL(1, "SELECT EmailAddress,ApproveFriends FROM Members WHERE UserID='" & component.FixWord(component.GetUserID(component.Request("Username", True))) & "' AND Deleted='0'")

         If rsData.Tables(0).Rows.Count > 0 Then

            ' Any value other than Yes, blank included, means the friend is added approved at
            ' once.
            If component.openNull(rsData.Tables(0).Rows(0).Item("ApproveFriends"), False) = "Yes" Then
               intUserApprove = 0
               strSubject = component.LangText("A friend is waiting approval on ~~" & component.Setup(992, "WebSiteName") & "~~", True)
               strBody = component.LangText("~~" & component.Session_User_Name & "~~ is trying to add you to their friends list!", True) & "<br/><br/>"
               strBody += component.LangText("To approve this friend please visit ~~" & component.insHref(component.GetSiteDomain & "account.aspx", component.GetSiteDomain & "account.aspx", "", False, "", "", "", "", "", True, "") & "~~.", True) & "<br/><br/><b>"
               strBody += component.LangText("Username", True) & "</b> " & component.Session_User_Name & "<br/><br/>"
               strBody += component.LangText("If you have any questions regarding this email or your account, please feel free to email us by responding to this message.", True)

               ' The notice goes to the target's EmailAddress, with the AdminEmailAddress setting
               ' passed for both sender arguments.
               component.Send_Email(component.openNull(rsData.Tables(0).Rows(0).Item("EmailAddress"), False), strFrom, strFrom, strSubject, strBody, "")
            Else
               intUserApprove = 1
            End If

            rsFriendList = New DataSet
            ' An existing row for the same pair ends the method without a second insert.
            rsFriendList = control.ExecuteSQL(1, "SELECT UserID FROM FriendsList WHERE UserID='" & component.Session_User_ID & "' AND AddedUserID='" & component.FixWord(component.GetUserID(component.Request("Username", True))) & "'")
            If rsFriendList.Tables(0).Rows.Count > 0 Then
               Exit Sub
            End If
            rsFriendList.Dispose()

            ' intUserApprove becomes the Approved column, 0 for a pending request and 1 for an
            ' immediate friend.
            control.ExecuteSQL(0, "INSERT INTO FriendsList (UserID, AddedUserID, Approved) VALUES('" & component.Session_User_ID & "', '" & component.FixWord(component.GetUserID(component.Request("Username", True))) & "', '" & intUserApprove & "')")

         End If
         rsData.Dispose()
      End If


   End Sub

   ''' <summary>
   ''' Builds the membership sign-up page. It shows the membership page text, then a two-column
   ''' table with one cell per access class, and each cell is an add-to-cart form posting to
   ''' addcart.aspx.
   ''' </summary>
   Public Function USR_Memberships() As String
      'add the products that this user belongs too and add links to the cart page

      'page gets content from the ModulesNPages after perfoming a replace from Replace_Functions.

      Dim strHTML As New StringBlock
      Dim intCounter As Integer = 0
      Dim strReturn As String
      Dim objTemplate As New clsTemplate
      Dim rsProducts, rsClasses, rsPricing As DataSet
      Dim rsRow, prsRow As DataRow
      Dim strModelNum() As String = Nothing
      Dim strClass As String = ""
      Dim objReplace As clsReplace
      Dim intRow As Integer = 0

      rsProducts = New DataSet

      rsProducts = control.ExecuteSQL(1, "SELECT PageText FROM ModulesNPages WHERE PageID='38'")
      If rsProducts.Tables(0).Rows.Count > 0 Then
         objReplace = New clsReplace
         ' The page text goes through Replace_Functions with GetModuleID and the server name
         ' before it is shown.
         strHTML.Send(objReplace.Replace_Functions(component.openNull(rsProducts.Tables(0).Rows(0).Item("PageText"), False), GetModuleID, HttpContext.Current.Request.ServerVariables("SERVER_NAME"), "", False) & "<br/>")
      End If
      rsProducts.Dispose()

      ' Products with ModuleID 38 in ProductName order; each one's ModelNumber names its access
      ' class.
      rsProducts = control.ExecuteSQL(1, "SELECT SP.ProductID,SP.ModelNumber,SP.ProductName,SP.UnitPrice,SP.RecurringPrice,SP.RecurringCycle,SP.Description " & _
                                      "FROM ShopProducts AS SP WHERE SP.ModuleID='38' " & _
                                      "ORDER BY SP.ProductName")

      If rsProducts.Tables(0).Rows.Count > 0 Then
         rsClasses = New DataSet
         rsPricing = New DataSet

         strHTML.Send("<table width=""100%"">")
         For Each rsRow In rsProducts.Tables(0).Rows

            ' ModelNumber carries the access class after a dash, so GOLD-5 gives class 5. ReDim
            ' Preserve to two elements keeps index 1 valid when there is no dash; that element is
            ' Nothing, which VB compares as equal to an empty string. It also drops any third
            ' part.
            strModelNum = Split(component.openNull(rsRow.Item("ModelNumber"), False), "-")
            ReDim Preserve strModelNum(1)

            ' A cell is built only when the class differs from the previous product's, so
            ' consecutive products of one class in ProductName order give a single cell.
            If strClass <> strModelNum(1) Then

               'get access level and description of that access level
               rsClasses = control.ExecuteSQL(1, "SELECT ID,Description FROM AccessClasses WHERE ID='" & component.FixWord(strModelNum(1)) & "' AND PrivateClass='0' AND (PortalIDs LIKE '%|" & component.intPortalID & "|%' OR PortalIDs LIKE '%|-1|%')")

               ' The class must exist, not be private, and list the current portal or -1 in
               ' PortalIDs. Otherwise no cell is made, but strClass still moves on.
               If rsClasses.Tables(0).Rows.Count > 0 Then

                  intRow = intRow + 1

                  ' A table row opens before every even-numbered cell (0, 2, 4…), giving two cells
                  ' per row.
                  If intCounter Mod 2 = 0 Then
                     strHTML.Send("<tr>")
                  End If

                  strHTML.Send("<td valign=""top"" width=""50%"">")

                  ' intRow numbers the forms frmAddCart1, frmAddCart2 and so on, so each Order Now
                  ' button submits its own form.
                  strHTML.Send(component.startForm("addcart.aspx", "frmAddCart" & intRow, "post", False, "", ""))

                  strHTML.Send(component.insHidden("Quantity", "1", ""))
                  strHTML.Send(component.insHidden("ModuleID", "38", ""))

                  ' The display name drops a leading "Class Name - " text wherever it occurs in
                  ' ProductName.
                  strHTML.Send("<b>" & Replace(component.openNull(rsRow.Item("ProductName"), False), "Class Name - ", "") & "</b><br/>")
                  ' Every ModuleID 38 product whose model number ends in -<class> is a pricing
                  ' option of the class. With more than one, the member picks a ProductID from a
                  ' list.
                  rsPricing = control.ExecuteSQL(1, "SELECT ProductID,UnitPrice,RecurringPrice,RecurringCycle FROM ShopProducts WHERE ModuleID='38' AND ModelNumber LIKE '%-" & component.FixWord(strModelNum(1)) & "' ORDER BY ProductName")

                  If rsPricing.Tables(0).Rows.Count > 1 Then
                     strHTML.Send("<select name=""ProductID"">")
                     For Each prsRow In rsPricing.Tables(0).Rows
                        strHTML.Send("<option value=""" & component.openNull(prsRow.Item("ProductID"), False) & """>" & component.Pricing_Long_Price(Val(component.openNull(prsRow.Item("UnitPrice"), False)), Val(component.openNull(prsRow.Item("RecurringPrice"), False)), component.openNull(prsRow.Item("RecurringCycle"), False)) & "</option>")
                     Next
                     strHTML.Send("</select>")
                  Else
                     ' A single option sends the current product's ID in a hidden field and prints
                     ' its price through USR_Memberships_Pricing.
                     strHTML.Send(component.insHidden("ProductID", component.openNull(rsRow.Item("ProductID"), False), ""))
                     strHTML.Send(USR_Memberships_Pricing(Val(component.openNull(rsRow.Item("UnitPrice"), False)), Val(component.openNull(rsRow.Item("RecurringPrice"), False)), component.openNull(rsRow.Item("RecurringCycle"), False)))
                  End If

                  rsPricing.Dispose()

                  ' The class description from AccessClasses is shown under the price.
                  strHTML.Send("<br/>" & component.openNull(rsClasses.Tables(0).Rows(0).Item("Description"), False))

                  strHTML.Send("<br/>" & component.InsButton("Order Now", "javascript:document.frmAddCart" & intRow & ".submit()", "", "", "", "", ""))

                  strHTML.Send(component.endForm())

                  strHTML.Send("</td>")

                  intCounter = intCounter + 1

               End If
               rsClasses.Dispose()

            End If

            ' strClass always takes the current class, whether or not a cell was drawn, so the
            ' next product is compared with this one.
            strClass = strModelNum(1)

         Next
         strHTML.Send("</table>")

         strHTML.Send("<br/>")

      End If
      rsProducts.Dispose()

      strReturn = strHTML.HTMLsource

      Return strReturn

   End Function

   ''' <summary>
   ''' Formats a membership price. A non-zero unit price alone prints as Price:. Together with a
   ''' recurring price it prints as Setup Fee:, then Recurring Fee: and the recurring amount with
   ''' its cycle. A recurring price alone prints just that amount, and both zero give an empty
   ''' string.
   ''' </summary>
   Public Function USR_Memberships_Pricing(ByVal strUnitPrice As Double, ByVal strRecurringPrice As Double, ByVal strRecurringCycle As String) As String

      Dim strHTML As New StringBlock
      Dim strReturn As String

      If Val(strUnitPrice) <> 0 Then
         If Val(strRecurringPrice) <> 0 Then
            strHTML.Send(component.LangText("Setup Fee:", True) & " ")
         Else
            strHTML.Send(component.LangText("Price:", True) & " ")
         End If
         strHTML.Send(component.Format_Currency(strUnitPrice) & "<br/>")
      End If

      If Val(strRecurringPrice) <> 0 And Val(strUnitPrice) <> 0 Then
         strHTML.Send(component.LangText("Recurring Fee:", True) & " ")
      End If

      ' Passing 0 as the unit price makes Pricing_Long_Price show only the recurring part, since
      ' the unit price was already printed above.
      If Val(strRecurringPrice) <> 0 Then strHTML.Send(component.Pricing_Long_Price(0, strRecurringPrice, strRecurringCycle))

      strReturn = strHTML.HTMLsource

      Return strReturn

   End Function

   ''' <summary>
   ''' Advertising statistics for members holding the AdsStats key. It lists their own
   ''' Advertisements rows, or every ad when they also hold AdsAllStats, with the click ratio as a
   ''' percentage.
   ''' </summary>
   Public Function USR_Ad_Stats() As String

      Dim strHTML As New StringBlock
      Dim dblPercentage As Double = 0
      Dim intCounter As Integer = 0
      Dim strReturn As String
      Dim rsData As DataSet

      Dim rsRow As DataRow

      component.RequireLogin(component.Security("AdsStats"), False, "", False)

      ' After RequireLogin, a member who still lacks the key gets the Error_Show(300) markup
      ' instead of the table.
      If component.CompareKeys(component.Security("AdsStats"), True, "") = False Then
         Return component.Error_Show(300)
      End If

      rsData = New DataSet
      If component.CompareKeys(component.Security("AdsAllStats"), True, "") Then
         rsData = control.ExecuteSQL(1, "SELECT * FROM Advertisements ORDER BY AdID")
      Else
         rsData = control.ExecuteSQL(1, "SELECT * FROM Advertisements WHERE UserID='" & component.Session_User_ID & "' ORDER BY AdID")
      End If

      If rsData.Tables(0).Rows.Count > 0 Then
         strHTML.Send(component.startTable(GetModuleID))
         strHTML.Send(component.startRow(0, "", ""))
         strHTML.Send(component.drawColumn(1, 0, "Site URL", True, "", 0, "", "", "", "", True, "", "", ""))
         strHTML.Send(component.drawColumn(2, 0, "Date Started", True, "", 0, "", "", "", "", True, "", "", ""))
         strHTML.Send(component.drawColumn(3, 0, "Total Impressions", True, "", 0, "", "", "", "", True, "", "", ""))
         strHTML.Send(component.drawColumn(4, 0, "Total Clicks", True, "", 0, "", "", "", "", True, "", "", ""))
         strHTML.Send(component.drawColumn(5, 0, "Max Clicks", True, "", 0, "", "", "", "", True, "", "", ""))
         strHTML.Send(component.drawColumn(6, 0, "Ratio", True, "", 0, "", "", "", "", True, "", "", ""))
         strHTML.Send(component.endRow())

         For Each rsRow In rsData.Tables(0).Rows
            intCounter = intCounter + 1

            ' Ratio is clicks ÷ impressions × 100, shown with two decimals: 5 clicks over 200
            ' impressions show 2.50%. Zero or blank impressions show 0.00% instead of dividing by
            ' zero.
            If Val(component.openNull(rsRow.Item("TotalExposures"), False)) = 0 Then
               dblPercentage = 0
            Else
               dblPercentage = (Val(component.openNull(rsRow.Item("TotalClicks"), False)) / Val(component.openNull(rsRow.Item("TotalExposures"), False))) * 100
            End If

            strHTML.Send(component.startRow(0, "", ""))
            strHTML.Send(component.drawColumn(1, intCounter, component.openNull(rsRow.Item("SiteURL"), False), False, "", 0, "", "", "", "", True, "", "", ""))
            strHTML.Send(component.drawColumn(2, intCounter, component.openNull(rsRow.Item("StartDate"), False), False, "", 0, "", "", "", "", True, "", "", ""))
            strHTML.Send(component.drawColumn(3, intCounter, component.openNull(rsRow.Item("TotalExposures"), False), False, "", 0, "", "", "", "", True, "", "", ""))
            strHTML.Send(component.drawColumn(4, intCounter, component.openNull(rsRow.Item("TotalClicks"), False), False, "", 0, "", "", "", "", True, "", "", ""))
            strHTML.Send(component.drawColumn(5, intCounter, component.openNull(rsRow.Item("MaxClicks"), False), False, "", 0, "", "", "", "", True, "", "", ""))
            strHTML.Send(component.drawColumn(6, intCounter, Format(dblPercentage, "0.00") & "%", False, "", 0, "", "", "", "", True, "", "", ""))
            strHTML.Send(component.endRow())
         Next
         strHTML.Send(component.endTable())
      End If
      rsData.Dispose()

      strReturn = strHTML.HTMLsource

      Return strReturn

   End Function

   ''' <summary>
   ''' Returns five empty side-by-side columns, selDivLVL1 to selDivLVL5, one per level of the
   ''' referral tree. USR_Account_Main's Affiliate case then calls expandATree for level 1, and the
   ''' Next links of USR_Affiliate_AJax_Tree ask for deeper levels up to 5.
   ''' </summary>
   Public Function USR_Affiliate_Tree() As String

      Dim objHTML As New StringBlock

      objHTML.Send("<table width=""90%"">")
      objHTML.Send("<tr>")
      objHTML.Send("<td width=""20%"" valign=""top""><div id=""selDivLVL1""></div></td>")
      objHTML.Send("<td width=""20%"" valign=""top""><div id=""selDivLVL2""></div></td>")
      objHTML.Send("<td width=""20%"" valign=""top""><div id=""selDivLVL3""></div></td>")
      objHTML.Send("<td width=""20%"" valign=""top""><div id=""selDivLVL4""></div></td>")
      objHTML.Send("<td width=""20%"" valign=""top""><div id=""selDivLVL5""></div></td>")
      objHTML.Send("</tr>")
      objHTML.Send("</table>")

      USR_Affiliate_Tree = objHTML.HTMLsource

   End Function

   ''' <summary>
   ''' Affiliate banners page. It shows the module 39 page text, the member's affiliate URL and, for
   ''' each banner image, an HTML snippet linking to that URL. A member whose AffiliateID is blank
   ''' or "0" gets one from GetIdentity, stored here before the URL is built.
   ''' </summary>
   Public Function USR_Affiliate_Images() As String

      Dim strHTML As New StringBlock
      Dim strAffiliateID As String = ""
      Dim strReturnPage As String
      Dim objTemplate As New clsTemplate
      Dim rsData, rsImages As DataSet
      Dim rsRow As DataRow

      strHTML.Send(objTemplate.REP_Page_Text(39))

      ' The affiliate URL points to the AffiliateReturnPage setting, trimmed, or to default.aspx
      ' when that setting is blank.
      If Trim(component.Setup(39, "AffiliateReturnPage")) <> "" Then
         strReturnPage = Trim(component.Setup(39, "AffiliateReturnPage"))
      Else
         strReturnPage = "default.aspx"
      End If

      rsData = New DataSet
      rsData = control.ExecuteSQL(1, "SELECT AffiliateID,AffiliatePaid FROM Members WHERE UserID='" & component.Session_User_ID & "' AND Active='1' AND Deleted='0'")

      ' A session with no active, undeleted member row gets only the page text.
      If rsData.Tables(0).Rows.Count > 0 Then
         ' Blank and "0" both mean there is no id yet. GetIdentity supplies one, saved to the same
         ' active, undeleted member row that was read.
         If component.openNull(rsData.Tables(0).Rows(0).Item("AffiliateID"), False) <> "" And component.openNull(rsData.Tables(0).Rows(0).Item("AffiliateID"), False) <> "0" Then
            strAffiliateID = component.openNull(rsData.Tables(0).Rows(0).Item("AffiliateID"), False)
         Else
            strAffiliateID = GetIdentity()
            control.ExecuteSQL(0, "UPDATE Members SET AffiliateID='" & component.FixWord(strAffiliateID) & "' WHERE UserID='" & component.Session_User_ID & "' AND Active='1' AND Deleted='0'")
         End If

         ' The optional intro text is stored HTML-encoded in setup and decoded before it is shown.
         If Trim(clsEncoding.HTMLDecode(component.Setup(39, "AffiliateImageText"))) <> "" Then
            strHTML.Send(clsEncoding.HTMLDecode(component.Setup(39, "AffiliateImageText")) & "<br/>")
         End If

         rsImages = New DataSet
         ' Banners are ModuleID 39 uploads whose FileContents is null, contains the current portal
         ' between pipes, or contains -1.
         rsImages = control.ExecuteSQL(1, "SELECT * FROM Uploads WHERE ModuleID='39' AND (FileContents IS NULL OR FileContents LIKE '%|" & component.intPortalID & "|%' OR FileContents LIKE '%|-1|%')")
         If rsImages.Tables(0).Rows.Count > 0 Then

            strHTML.Send("<p>" & component.LangText("To get credit as an affiliate you can either copy and paste the following ""Affiliate URL"" or the HTML Code below each image to your web site to get credit.", True) & "</p>")
            ' The URL is the site domain, the return page, ?AffiliateID= and the id, the same
            ' address each banner snippet links to.
            strHTML.Send("<b>" & component.LangText("Affiliate URL", True) & "</b> " & component.GetSiteDomain & strReturnPage & "?AffiliateID=" & strAffiliateID & "<br/><br/>")

            For Each rsRow In rsImages.Tables(0).Rows

               strHTML.Send("<br/><br/>" & component.insImage(component.GetDirValue("ImageDir", True) & component.openNull(rsRow.Item("FileName"), False), "Affiliate Image", "", "", True, "", "") & "<br/>")
               strHTML.Send("<b>" & component.LangText("HTML Code", True) & "</b><br/>")
               ' The textarea holds the anchor wrapping the banner image as markup, so it can be
               ' copied.
               strHTML.Send(component.insTextarea("HTMLCode", "400", "100", component.insHref(component.GetSiteDomain & strReturnPage & "?AffiliateID=" & strAffiliateID, component.insImage(component.GetDirValue("ImageDir", True) & component.openNull(rsRow.Item("FileName"), False), "Affiliate Image", "", "", True, "", ""), "", False, "", "", "", "", "", True, ""), ""))

            Next

         End If
         rsImages.Dispose()

      End If
      rsData.Dispose()

      USR_Affiliate_Images = strHTML.HTMLsource

   End Function

   ''' <summary>
   ''' Shows the member's AffiliateID, the commission percentage of each level whose setting is
   ''' non-zero, and a chart object that loads its data from account_graphs.aspx with
   ''' DoAction=Totals.
   ''' </summary>
   Public Function USR_Affiliate_Stats() As String

      Dim rsData As DataSet = Nothing
      Dim objHTML As StringBlock = New StringBlock

      rsData = New DataSet

      objHTML.Send("<p align=""center"">")
      rsData = control.ExecuteSQL(1, "SELECT AffiliateID FROM Members WHERE UserID='" & component.Session_User_ID & "' AND Active='1' AND Deleted='0'")
      If rsData.Tables(0).Rows.Count > 0 Then
         objHTML.Send(component.LangText("Your Affiliate ID is ~~" & component.openNull(rsData.Tables(0).Rows(0).Item("AffiliateID"), False) & "~~", True) & "<br/>")
      End If
      rsData.Dispose()

      ' Levels with a zero or blank percentage are left out, just as Graph_Affiliate_Totals leaves
      ' them out of its chart.
      If Val(component.Setup(39, "AffiliateLVL1")) <> 0 Then
         objHTML.Send("<b>" & component.LangText("Level 1 Percentage", True) & "</b> " & component.Setup(39, "AffiliateLVL1") & "%<br/>")
      End If

      If Val(component.Setup(39, "AffiliateLVL2")) <> 0 Then
         objHTML.Send("<b>" & component.LangText("Level 2 Percentage", True) & "</b> " & component.Setup(39, "AffiliateLVL2") & "%<br/>")
      End If

      If Val(component.Setup(39, "AffiliateLVL3")) <> 0 Then
         objHTML.Send("<b>" & component.LangText("Level 3 Percentage", True) & "</b> " & component.Setup(39, "AffiliateLVL3") & "%<br/>")
      End If

      If Val(component.Setup(39, "AffiliateLVL4")) <> 0 Then
         objHTML.Send("<b>" & component.LangText("Level 4 Percentage", True) & "</b> " & component.Setup(39, "AffiliateLVL4") & "%<br/>")
      End If

      If Val(component.Setup(39, "AffiliateLVL5")) <> 0 Then
         objHTML.Send("<b>" & component.LangText("Level 5 Percentage", True) & "</b> " & component.Setup(39, "AffiliateLVL5") & "%<br/><br/>")
      End If


      ' Both the object and the nested embed load the column chart from the image directory's
      ' admin/charts folder and point it at the Totals data URL; browsers that ignore the object
      ' tag use the embed.
      objHTML.Send("<object classid=""clsid:d27cdb6e-ae6d-11cf-96b8-444553540000"" codebase=""http://fpdownload.macromedia.com/pub/shockwave/cabs/flash/swflash.cab#version=8,0,0,0"" width=""550"" height=""400"" id=""idMonthlyOrders"" >")
      objHTML.Send("<param name=""movie"" value=""" & component.GetDirValue("ImageDir", True) & "admin/charts/MSColumn3D.swf"" />")
      objHTML.Send("<param name=""FlashVars"" value=""&dataURL=" & clsEncoding.UrlEncode("account_graphs.aspx?DoAction=Totals") & """>")
      objHTML.Send("<param name=""quality"" value=""high"" />")
      objHTML.Send("<embed src=""" & component.GetDirValue("ImageDir", True) & "admin/charts/MSColumn3D.swf"" flashVars=""&dataURL=account_graphs.aspx?DoAction=Totals"" quality=""high"" width=""550"" height=""400"" name=""idMonthlyOrders"" type=""application/x-shockwave-flash"" pluginspage=""http://www.macromedia.com/go/getflashplayer"" />")
      objHTML.Send("</object>")

      objHTML.Send("</p>")

      USR_Affiliate_Stats = objHTML.HTMLsource

   End Function

   ''' <summary>
   ''' Writes chart XML with one point per day, today and the 30 days before it, newest first (31
   ''' points). Each point is the number of active, undeleted members created that day whose
   ''' ReferralID equals this member's AffiliateID. It then ends the request.
   ''' </summary>
   Public Sub Graph_Monthly_Signups()

      Dim rsData As DataSet
      Dim intDay As Integer

      ' The content type is set before any output so the chart receives the response as XML.
      HttpContext.Current.Response.ContentType = "text/xml"
      component.send("<?xml version=""1.0"" encoding=""utf-8""?>")

      rsData = New DataSet

      component.send("<chart caption='" & component.LangText("Latest Members by Day", True) & "' xAxisName='" & component.LangText("Days", True) & "' yAxisName='" & component.LangText("Number of Signups", True) & "' showValues='0' decimals='0' formatNumberScale='0' chartRightMargin='30'>")

      For intDay = 0 To 30
         ' Day, month and year are compared separately, so the time part of CreateDate does not
         ' matter; intDay 0 is today and 30 is thirty days back.
         rsData = control.ExecuteSQL(1, "SELECT Count(UserId) AS Counter FROM Members WHERE Day(CreateDate) = '" & Day(DateAdd(DateInterval.Day, 0 - intDay, Now)) & "' AND Month(CreateDate) = '" & Month(DateAdd(DateInterval.Day, 0 - intDay, Now)) & "' AND Year(CreateDate) = '" & Year(DateAdd(DateInterval.Day, 0 - intDay, Now)) & "' AND ReferralID='" & component.FixWord(component.GetUserInformation("AffiliateID", "")) & "' AND Active='1' AND Deleted='0'")

         ' The label is the full DateAdd value as a string, so it includes the current time of
         ' day.
         component.send("<set label='" & DateAdd(DateInterval.Day, 0 - intDay, Now) & "' value='" & component.openNull(rsData.Tables(0).Rows(0).Item("Counter"), False) & "'/>")

         rsData.Dispose()
      Next

      component.send("</chart>")
      ' CompleteRequest tells ASP.NET to skip the remaining pipeline events once the XML is
      ' written.
      HttpContext.Current.ApplicationInstance.CompleteRequest()

   End Sub

   ''' <summary>
   ''' Writes chart XML of affiliate volume and estimated earnings per level for the member's
   ''' AffiliateID: categories, an actual series and an estimate series. All three list only the
   ''' levels whose percentage setting is non-zero, so the category and value counts match.
   ''' </summary>
   Public Sub Graph_Affiliate_Totals()

      Dim objAffiliate As New clsAffiliate
      Dim rsData As DataSet
      Dim strAffiliateID As String = ""
      Dim strXML1 As String = ""
      Dim strXML2 As String = ""
      Dim strValues1 As String = ""
      Dim strValues2 As String = ""
      Dim dblLVL1Actual As Double = 0
      Dim dblLVL2Actual As Double = 0
      Dim dblLVL3Actual As Double = 0
      Dim dblLVL4Actual As Double = 0
      Dim dblLVL5Actual As Double = 0
      Dim dblLVL1Estimate As Double = 0
      Dim dblLVL2Estimate As Double = 0
      Dim dblLVL3Estimate As Double = 0
      Dim dblLVL4Estimate As Double = 0
      Dim dblLVL5Estimate As Double = 0

      Dim lngCurrent As Long
      Dim lngCash As Long

      HttpContext.Current.Response.ContentType = "text/xml"

      rsData = New DataSet
      rsData = control.ExecuteSQL(1, "SELECT AffiliateID FROM Members WHERE UserID='" & component.Session_User_ID & "' AND Active='1' AND Deleted='0'")

      ' A session with no matching active member writes nothing beyond the content type and ends
      ' the request.
      If rsData.Tables(0).Rows.Count = 0 Then
         HttpContext.Current.ApplicationInstance.CompleteRequest()
         Exit Sub
      End If

      strAffiliateID = component.openNull(rsData.Tables(0).Rows(0).Item("AffiliateID"), False)
      rsData.Dispose()

      component.send("<?xml version=""1.0"" encoding=""utf-8""?>")
      component.send("<chart caption=""" & component.LangText("Affiliate Referral Statistics", True) & """ shownames=""1"" showvalues=""0"" decimals=""0"" numberPrefix=""$"">")

      ' The category labels decide the column order, Level 1 up to Level 5, which the two value
      ' lists below follow.
      component.send("<categories>")
      If Val(component.Setup(39, "AffiliateLVL1")) <> 0 Then
         component.send("<category label=""Level 1""/>")
      End If
      If Val(component.Setup(39, "AffiliateLVL2")) <> 0 Then
         component.send("<category label=""Level 2""/>")
      End If
      If Val(component.Setup(39, "AffiliateLVL3")) <> 0 Then
         component.send("<category label=""Level 3""/>")
      End If
      If Val(component.Setup(39, "AffiliateLVL4")) <> 0 Then
         component.send("<category label=""Level 4""/>")
      End If
      If Val(component.Setup(39, "AffiliateLVL5")) <> 0 Then
         component.send("<category label=""Level 5""/>")
      End If
      component.send("</categories>")

      ' PUB_Affiliate_Five_Level_Sales returns the actual amount for the level. Each estimate
      ' variable is passed in and read afterwards as the earnings series, so that series depends
      ' on the call filling it. All five levels are computed even when some are hidden.
      dblLVL1Actual = component.Format_Double(CStr(objAffiliate.PUB_Affiliate_Five_Level_Sales(strAffiliateID, dblLVL1Estimate, 1)))
      dblLVL2Actual = component.Format_Double(CStr(objAffiliate.PUB_Affiliate_Five_Level_Sales(strAffiliateID, dblLVL2Estimate, 2)))
      dblLVL3Actual = component.Format_Double(CStr(objAffiliate.PUB_Affiliate_Five_Level_Sales(strAffiliateID, dblLVL3Estimate, 3)))
      dblLVL4Actual = component.Format_Double(CStr(objAffiliate.PUB_Affiliate_Five_Level_Sales(strAffiliateID, dblLVL4Estimate, 4)))
      dblLVL5Actual = component.Format_Double(CStr(objAffiliate.PUB_Affiliate_Five_Level_Sales(strAffiliateID, dblLVL5Estimate, 5)))

      If Val(component.Setup(39, "AffiliateLVL1")) <> 0 Then
         strValues1 += "<set value=""" & dblLVL1Actual & """/>" & vbCrLf
      End If
      If Val(component.Setup(39, "AffiliateLVL2")) <> 0 Then
         strValues1 += "<set value=""" & dblLVL2Actual & """/>" & vbCrLf
      End If
      If Val(component.Setup(39, "AffiliateLVL3")) <> 0 Then
         strValues1 += "<set value=""" & dblLVL3Actual & """/>" & vbCrLf
      End If
      If Val(component.Setup(39, "AffiliateLVL4")) <> 0 Then
         strValues1 += "<set value=""" & dblLVL4Actual & """/>" & vbCrLf
      End If
      If Val(component.Setup(39, "AffiliateLVL5")) <> 0 Then
         strValues1 += "<set value=""" & dblLVL5Actual & """/>" & vbCrLf
      End If

      ' The estimate values use the same five conditions as the actual values, in the same order.
      If Val(component.Setup(39, "AffiliateLVL1")) <> 0 Then
         strValues2 += "<set value=""" & dblLVL1Estimate & """/>" & vbCrLf
      End If
      If Val(component.Setup(39, "AffiliateLVL2")) <> 0 Then
         strValues2 += "<set value=""" & dblLVL2Estimate & """/>" & vbCrLf
      End If
      If Val(component.Setup(39, "AffiliateLVL3")) <> 0 Then
         strValues2 += "<set value=""" & dblLVL3Estimate & """/>" & vbCrLf
      End If
      If Val(component.Setup(39, "AffiliateLVL4")) <> 0 Then
         strValues2 += "<set value=""" & dblLVL4Estimate & """/>" & vbCrLf
      End If
      If Val(component.Setup(39, "AffiliateLVL5")) <> 0 Then
         strValues2 += "<set value=""" & dblLVL5Estimate & """/>" & vbCrLf
      End If

      ' Series totals are rounded by CLng, which rounds halves to even: actuals of 10.25 and 2.25
      ' sum to 12.5 and show 12. Hidden levels still count toward these totals.
      lngCurrent = CLng(dblLVL1Actual + dblLVL2Actual + dblLVL3Actual + dblLVL4Actual + dblLVL5Actual)
      lngCash = CLng(dblLVL1Estimate + dblLVL2Estimate + dblLVL3Estimate + dblLVL4Estimate + dblLVL5Estimate)


      ' The rounded totals go into the series names through LangText, and each series has a fixed
      ' colour.
      strXML1 = "<dataset seriesName=""" & component.LangText("Your Volume - ~~" & CStr(lngCurrent) & "~~", True) & """ color=""F6BD0F"" showValues=""0"">" & vbCrLf
      strXML2 = "<dataset seriesName=""" & component.LangText("Your Earnings Based on Current Placements - ~~" & CStr(lngCash) & "~~", True) & """ color=""972c2c"" showValues=""0"">" & vbCrLf

      strValues1 = strValues1 & "</dataset>" & vbCrLf
      strValues2 = strValues2 & "</dataset>" & vbCrLf

      component.send(strXML1 & strValues1)
      component.send(strXML2 & strValues2)

      component.send("</chart>")
      HttpContext.Current.ApplicationInstance.CompleteRequest()

   End Sub

   ''' <summary>
   ''' Returns one level of the referral tree as table rows. It lists members referred by the
   ''' AffiliateID in the request, with the extra conditions from PUB_Affiliate_JoinKeys, each with
   ''' a join date and, below level 5, a Next link when they referred anyone. fromAdmin adds Edit
   ''' and Tree links to the admin member pages.
   ''' </summary>
   Public Function USR_Affiliate_AJax_Tree(ByVal fromAdmin As Boolean) As String

      Dim objHTML As StringBlock = New StringBlock
      Dim objAffiliate As New clsAffiliate
      Dim intCounter As Integer = 0
      Dim rsUsers, rsRef As DataSet
      Dim rsRow As DataRow

      rsUsers = New DataSet
      rsRef = New DataSet

      objHTML.Send("<table class=""Table"" width=""100%"">")
      ' JoinKeys output is added twice around the ReferralID match; the listed members are also
      ' active and not deleted, sorted by username.
      rsUsers = control.ExecuteSQL(1, "SELECT AffiliateID,ReferralID,Username,UserID,CreateDate FROM Members WHERE (((ReferralID='" & component.FixWord(component.Request("AffiliateID", True)) & "'" & objAffiliate.PUB_Affiliate_JoinKeys("") & "))" & objAffiliate.PUB_Affiliate_JoinKeys("") & ") AND ((AffiliateID IS NOT NULL OR AffiliateID <> '') AND Active='1' AND Deleted='0') ORDER BY Username")
      For Each rsRow In rsUsers.Tables(0).Rows
         intCounter = intCounter + 1

         ' OffSetRows switches between the TableBody1 and TableBody2 classes by counter. Row ids
         ' join the requested Offset and the counter, so the third member at offset 2 gets
         ' RowLVL23, the id highlightRow uses.
         If component.OffSetRows(intCounter) Then
            objHTML.Send("<tr class=""TableBody1"" id=""RowLVL" & component.Request("Offset", True) & intCounter & """>")
         Else
            objHTML.Send("<tr class=""TableBody2"" id=""RowLVL" & component.Request("Offset", True) & intCounter & """>")
         End If

         objHTML.Send("<td width=""100%"" valign=""top"">" & component.openNull(rsRow.Item("Username"), False) & "</td>")

         If fromAdmin Then
            ' The admin links carry the member's UserID and the current portal id.
            objHTML.Send("<td valign=""top"">" & component.insHref("/cwadmin/admmembers.aspx?DoAction=ModifyMember&UserID=" & component.openNull(rsRow.Item("UserID"), False) & "&PortalID=" & component.intPortalID, "Edit", "", True, "", "", "", " style=""text-decoration:none""", "", True, "") & "</td>")
            objHTML.Send("<td valign=""top"">" & component.insHref("/cwadmin/admmembers.aspx?DoAction=Affiliate&UserID=" & component.openNull(rsRow.Item("UserID"), False) & "&PortalID=" & component.intPortalID, "Tree", "", True, "", "", "", " style=""text-decoration:none""", "", True, "") & "</td>")
         End If

         ' Offset is the level being shown. Below 5 a member may open the next column; at 5 no
         ' Next cell is made, matching the five columns of USR_Affiliate_Tree.
         If Val(component.Request("offset", True)) < 5 Then
            'if expand icon show then get sub users
            objHTML.Send("<td valign=""top"">")
            ' One extra query per listed member checks whether anyone was referred by them, under
            ' the same JoinKeys conditions.
            rsRef = control.ExecuteSQL(1, "SELECT AffiliateID FROM Members WHERE ReferralID='" & component.openNull(rsRow.Item("AffiliateID"), True) & "' AND Active='1' AND Deleted='0'" & objAffiliate.PUB_Affiliate_JoinKeys("") & " ORDER BY Username")
            If rsRef.Tables(0).Rows.Count > 0 Then
               ' + is evaluated before &, so the level passed is offset plus one: offset 2 asks
               ' expandATree for level 3 with this member's AffiliateID.
               objHTML.Send(component.insHref("javascript:expandATree('" & Val(component.Request("offset", True)) + 1 & "','" & component.openNull(rsRow.Item("AffiliateID"), False) & "')", "Next", "", True, "", "highlightRow('LVL" & component.Request("Offset", True) & intCounter & "','" & component.Request("Offset", True) & "')", "", " style=""text-decoration:none""", "", True, "") & "&nbsp;")
            End If
            rsRef.Dispose()
            objHTML.Send("</td>")
         End If

         objHTML.Send("</tr>")

         'create date = date the user was created

         If component.OffSetRows(intCounter) Then
            objHTML.Send("<tr class=""TableBody1"" id=""InfoLVL" & component.Request("Offset", True) & intCounter & """>")
         Else
            objHTML.Send("<tr class=""TableBody2"" id=""InfoLVL" & component.Request("Offset", True) & intCounter & """>")
         End If

         If fromAdmin Then
            ' The info row spans 6 columns when the admin links are present, and 3 otherwise.
            objHTML.Send("<td colspan=""6"">")
         Else
            objHTML.Send("<td colspan=""3"">")
         End If
         ' The join date is CreateDate in Format_Date style 1.
         objHTML.Send(component.LangText("Date Joined:", True) & " " & component.Format_Date(component.openNull(rsRow.Item("CreateDate"), False), 1, 1) & "<br/>")
         objHTML.Send("</td>")
         objHTML.Send("</tr>")


      Next
      rsUsers.Dispose()

      objHTML.Send("</table>")

      USR_Affiliate_AJax_Tree = objHTML.HTMLsource

   End Function


   ''' <summary>
   ''' Builds the account edit form from the member's Members row. It shows fixed username and name,
   ''' a hidden change-password area, email, the address and profile fields the site asks for, the
   ''' friend-approval choice, custom fields and newsletter checkboxes. It posts SaveAccount to
   ''' account.aspx in the hidden frame, after the Verify script from USR_Account_Main has checked
   ''' it.
   ''' </summary>
   Public Function USR_Account_Form() As String

      Dim rsRef, rsRef2, rsData As DataSet
      Dim strPoints As String
      Dim strName As String
      Dim strState As String
      Dim strStreet As String
      Dim strStreetNumber As String
      Dim strCity As String
      Dim strPayPal As String
      Dim strPhone As String
      Dim strEmailAddress As String
      Dim strZipCode As String
      Dim strBirthDate As String
      Dim strMale As String
      Dim strFemale As String
      Dim strApproveYes As String
      Dim strApproveNo As String
      Dim strFirstName As String
      Dim strLastName As String
      Dim strLang As String
      Dim intRow As Integer
      Dim objTemplate As clsTemplate
      Dim strHTML As New StringBlock
      Dim rsRows As DataRow
      Dim strReturn As String
      Dim strCustom As String

      rsRef = New DataSet
      rsData = New DataSet
      rsRef2 = New DataSet

      strName = ""
      strState = ""
      strPoints = ""
      strStreet = ""
      strStreetNumber = ""
      strFirstName = ""
      strEmailAddress = ""
      strLastName = ""
      strCity = ""
      strPayPal = ""
      strPhone = ""
      strZipCode = ""
      strBirthDate = ""
      strMale = ""
      strFemale = ""
      strApproveYes = ""
      strApproveNo = ""
      strLang = ""
      strCustom = ""
      intRow = 0

      strHTML.Send(component.CountryJavaScript())

      rsRef = control.ExecuteSQL(1, "SELECT * FROM Members WHERE UserID='" & component.Session_User_ID & "'")

      ' Without a member row or a session username, the member is sent to signup.aspx.
      If rsRef.Tables(0).Rows.Count = 0 Or component.Session_User_Name = "" Then
         component.Redirect("signup.aspx")
      Else

         strPoints = component.openNull(rsRef.Tables(0).Rows(0).Item("UserPoints"), False)
         ' A blank points value shows as 0.
         If Trim(strPoints) = "" Then
            strPoints = "0"
         End If

         strEmailAddress = component.openNull(rsRef.Tables(0).Rows(0).Item("EmailAddress"), False)

         strFirstName = component.openNull(rsRef.Tables(0).Rows(0).Item("FirstName"), False)
         strLastName = component.openNull(rsRef.Tables(0).Rows(0).Item("LastName"), False)

         ' strName holds the Country column and is used for both the country list and the state
         ' list.
         strName = component.openNull(rsRef.Tables(0).Rows(0).Item("Country"), False)
         strStreetNumber = component.openNull(rsRef.Tables(0).Rows(0).Item("StreetNumber"), False)
         strStreet = component.openNull(rsRef.Tables(0).Rows(0).Item("StreetAddress"), False)
         strCity = component.openNull(rsRef.Tables(0).Rows(0).Item("City"), False)
         strState = component.openNull(rsRef.Tables(0).Rows(0).Item("State"), False)
         strZipCode = component.openNull(rsRef.Tables(0).Rows(0).Item("ZipCode"), False)
         strPayPal = component.openNull(rsRef.Tables(0).Rows(0).Item("PayPal"), False)
         strCustom = component.openNull(rsRef.Tables(0).Rows(0).Item("SkinFolder"), False)

         ' Exactly one gender radio is preset, from the Male flag.
         If component.openBoolean(rsRef.Tables(0).Rows(0).Item("Male")) Then
            strMale = " checked=""checked"""
         End If

         If component.openBoolean(rsRef.Tables(0).Rows(0).Item("Male")) = False Then
            strFemale = " checked=""checked"""
         End If

         ' ApproveFriends preselects Yes or No only for those exact values; anything else leaves
         ' the browser on the first option, Yes.
         If component.openNull(rsRef.Tables(0).Rows(0).Item("ApproveFriends"), False) = "Yes" Then
            strApproveYes = " selected=""selected"""
         End If

         If component.openNull(rsRef.Tables(0).Rows(0).Item("ApproveFriends"), False) = "No" Then
            strApproveNo = " selected=""selected"""
         End If

         strBirthDate = component.openNull(rsRef.Tables(0).Rows(0).Item("BirthDate"), False)
         strPhone = component.openNull(rsRef.Tables(0).Rows(0).Item("PhoneNumber"), False)
         strLang = component.openNull(rsRef.Tables(0).Rows(0).Item("Lang"), False)

      End If
      rsRef.Dispose()

      ' When Account is the default page and the main page is hidden, the module page text is
      ' shown above the form.
      If component.Setup(GetModuleID, "PPDefaultPage") = "Account" And component.Setup(GetModuleID, "PPShowMain") = "No" Then
         objTemplate = New clsTemplate
         strHTML.Send(objTemplate.REP_Page_Text(GetModuleID))
      End If

      ' The Error query value shows a message for an email that is already taken or for passwords
      ' that do not match.
      If component.Request("Error", True) = "EmailExists" Then
         strHTML.Send("<p class=""errorMsg"">" & component.LangText("Email address already exists in our database.", True) & "</p>")
      End If

      If component.Request("Error", True) = "PasswordMatch" Then
         strHTML.Send("<p class=""errorMsg"">" & component.LangText("Password verification does not match.", True) & "</p>")
      End If

      strHTML.Send(component.startFieldset("account.aspx?DoAction=SaveAccount", "My Account", "Account", True, False, "ajaxpublicframe", True, ""))

      If component.Setup(GetModuleID, "ShowPoints") = "Yes" Then
         strHTML.Send(component.LangText("You currently have ~~" & strPoints & "~~ points remaining on your account.", True) & "<br/><br/>")
      End If

      strHTML.Send(component.makeLabel("Username", True, True, False, False, "", "", ""))
      strHTML.Send(component.Session_User_Name & "<br/>")

      strHTML.Send(component.makeLabel("Password", True, True, False, False, "", "", ""))

      ' The link only toggles the changePassword div; it returns false so the # address is not
      ' followed.
      strHTML.Send(component.insHref("#", "Change Password", "", True, "", "if(document.getElementById('changePassword').style.display==''){document.getElementById('changePassword').style.display='none';}else{document.getElementById('changePassword').style.display='';}return false;", "", "", "", True, "") & "<br/>")

      strHTML.Send("<div id=""changePassword"" style=""display:none"">")
      strHTML.Send(component.makeLabel("Password", True, True, False, False, "", "", ""))
      strHTML.Send(component.insPassword("Password", "200", "15", "", "Textbox", "") & "<br/>")
      strHTML.Send(component.makeLabel("Re-type Password", True, True, False, False, "", "", ""))
      strHTML.Send(component.insPassword("PasswordRe", "200", "15", "", "Textbox", "") & "<br/>")
      strHTML.Send("</div>")

      strHTML.Send(component.makeLabel("Email Address", True, True, False, False, "", "", ""))
      strHTML.Send(component.insTextbox("EmailAddress", "200", "100", strEmailAddress, "Textbox", "", "", "", "", "") & "<br/>")

      strHTML.Send(component.makeLabel("First, Last Name", False, True, False, False, "", "", ""))
      strHTML.Send(strFirstName & " " & strLastName & "<br/>")

      ' Each optional field appears only when its setting is exactly Yes, and USR_Account_Save
      ' still writes the column from whatever is posted.
      If component.Setup(994, "AskCountry") = "Yes" Then
         strHTML.Send(component.makeLabel("Country", False, True, False, False, "", "", ""))
         strHTML.Send(component.insCountryList(strName, "frmAccount", "", "Country") & "<br/>")
      End If

      ' When postal codes are asked and the postal lookup key setting is filled, postal code and
      ' street number come first, and the zip box's script points ajaxtopframe at a lookup action
      ' of account_ajax.aspx with the typed code. Without the key, the plain postal code box
      ' further down is used, so only one of the two branches renders.
      If component.Setup(994, "AskZipCode") = "Yes" And component.Setup(997, "Pro6ppAPI") <> "" Then
         strHTML.Send(component.makeLabel("Postal Code", IIf(component.Setup(GetModuleID, "ReqAddress") = "Yes", True, False), True, False, False, "", "", ""))
         strHTML.Send(component.insTextbox("ZipCode", "100", "10", strZipCode, "Textbox", "document.getElementById('ajaxtopframe').src='account_ajax.aspx?DoAction=Pro6pp&PostalCode='+this.value;", "", "", "", "") & "<br/>")

         strHTML.Send(component.makeLabel("Street Number", IIf(component.Setup(GetModuleID, "ReqAddress") = "Yes", True, False), True, False, False, "", "", ""))
         strHTML.Send(component.insTextbox("StreetNumber", "200", "100", strStreetNumber, "Textbox", "", "", "", "", "") & "<br/>")

      End If


      If component.Setup(994, "AskStreetAddress") = "Yes" Then
         strHTML.Send(component.makeLabel("Street Address", False, True, False, False, "", "", ""))
         strHTML.Send(component.insTextbox("StreetAddress", "200", "100", strStreet, "Textbox", "", "", "", "", "") & "<br/>")
      End If

      If component.Setup(994, "AskCity") = "Yes" Then
         strHTML.Send(component.makeLabel("City/Town", False, True, False, False, "", "", ""))
         strHTML.Send(component.insTextbox("City", "200", "40", strCity, "Textbox", "", "", "", "", "") & "<br/>")
      End If

      If component.Setup(994, "AskState") = "Yes" Then
         strHTML.Send(component.makeLabel("State/Province", False, True, False, False, "", "", ""))
         strHTML.Send(component.insStateList(strState, strName, "") & "<br/>")
      End If

      If component.Setup(994, "AskZipCode") = "Yes" And component.Setup(997, "Pro6ppAPI") = "" Then
         strHTML.Send(component.makeLabel("Postal Code", False, True, False, False, "", "", ""))
         strHTML.Send(component.insTextbox("ZipCode", "100", "10", strZipCode, "Textbox", "", "", "", "", "") & "<br/>")
      End If

      If component.Setup(994, "AskGender") = "Yes" Then
         strHTML.Send(component.makeLabel("Gender", False, True, False, False, "", "", ""))
         strHTML.Send(component.insRadio("Gender", "1", strMale, "") & " " & component.LangText("Male", True) & " " & component.insRadio("Gender", "0", strFemale, "") & " " & component.LangText("Female", True) & "<br/>")
      Else
         ' When gender is not asked, a hidden 0 is posted, and USR_Account_Save stores Male as Val
         ' of it, which is 0.
         strHTML.Send(component.insHidden("Gender", "0", ""))
      End If

      If component.Setup(994, "AskBirthDate") = "Yes" Then
         strHTML.Send(component.makeLabel("Birth Date", False, True, False, False, "", "", ""))
         strHTML.Send(component.insAgeSelect(strBirthDate, 994) & "<br/>")
      Else
         ' When birth date is not asked, today's month, day and year are posted, so
         ' USR_Account_Save stores today's date.
         strHTML.Send(component.insHidden("BirthMonth", Month(Today).ToString, ""))
         strHTML.Send(component.insHidden("BirthDay", Day(Today).ToString, ""))
         strHTML.Send(component.insHidden("BirthYear", Year(Today).ToString, ""))
      End If
      If component.Setup(994, "AskPhoneNumber") = "Yes" Then
         strHTML.Send(component.makeLabel("Phone Number", False, True, False, False, "", "", ""))
         strHTML.Send(component.insTextbox("PhoneNumber", "200", "12", strPhone, "Textbox", "", "", "", "", "") & "<br/>")
      End If

      If component.Setup(62, "FriendsEnable") = "Yes" Then
         strHTML.Send(component.LangText("Approval before a user can add you to their friends list.", True))
         strHTML.Send("<select name=""Friends"" class=""Dropdown"">")
         strHTML.Send("<option value=""Yes""" & strApproveYes & ">" & component.LangText("Yes", True) & "</option>")
         strHTML.Send("<option value=""No""" & strApproveNo & ">" & component.LangText("No", True) & "</option>")
         strHTML.Send("</select><br/>")
      Else
         ' With friends disabled, Friends posts No, so USR_Account_Save writes ApproveFriends as
         ' No.
         strHTML.Send(component.insHidden("Friends", "No", ""))
      End If

      If component.Setup(994, "AskPayPal") = "Yes" Then
         strHTML.Send(component.makeLabel("PayPal Email", False, True, False, False, "", "", ""))
         strHTML.Send(component.insTextbox("PayPal", "200", "100", strPayPal, "Textbox", "", "", "", "", "") & "<br/>")
      End If

      ' Custom fields are listed for the frmAccount form; USR_Account_Save stores the answers
      ' through Custom_Fields_Answers_Save with the same ids.
      strHTML.Send(component.Custom_Fields_User_List("frmAccount", 29, "29", component.Session_User_ID, "", "1m"))

      If component.Setup(24, "NewsLetEnable") = "Enable" Then
         ' The newsletters offered are those for the current portal or for all portals (-1).
         rsData = control.ExecuteSQL(1, "SELECT * FROM Newsletters WHERE PortalIDs LIKE '%|" & CStr(component.intPortalID) & "|%' OR PortalIDs LIKE '%|-1|%' ORDER BY NewsletName")
         If rsData.Tables(0).Rows.Count > 0 Then
            strHTML.Send("<br/>" & component.LangText("Select the Newsletters you wish to join", True) & "<br/>")
            strHTML.Send("<table width=""90%"">")

            For Each rsRows In rsData.Tables(0).Rows
               intRow = intRow + 1

               ' A table row opens before each odd-numbered newsletter, giving two per row.
               If intRow Mod 2 = 1 Then
                  strHTML.Send("<tr>")
               End If

               ' intRow − 1 is the index of the current row, so LetterID and name are read from
               ' it. The checkbox is named after LetterID and is checked when this member already
               ' has a subscription row for it.
               rsRef2 = control.ExecuteSQL(1, "SELECT * FROM NewslettersUsers WHERE UserID='" & component.Session_User_ID & "' AND LetterID='" & component.openNull(rsData.Tables(0).Rows(intRow - 1).Item("LetterID"), True) & "'")

               If rsRef2.Tables(0).Rows.Count > 0 Then
                  strHTML.Send("<td width=""50%"">" & component.insCheckbox(component.openNull(rsData.Tables(0).Rows(intRow - 1).Item("LetterID"), False), "1", "checked", "", "") & " " & component.openNull(rsData.Tables(0).Rows(intRow - 1).Item("NewsletName"), False) & "</td>")
               Else
                  strHTML.Send("<td width=""50%"">" & component.insCheckbox(component.openNull(rsData.Tables(0).Rows(intRow - 1).Item("LetterID"), False), "1", "", "", "") & " " & component.openNull(rsData.Tables(0).Rows(intRow - 1).Item("NewsletName"), False) & "</td>")
               End If

               rsRef2.Dispose()

            Next
            strHTML.Send("</table>")
         End If
         rsData.Dispose()
      End If

      ' Save runs Verify() instead of posting directly, and the SaveAccount reply re-enables
      ' idSaveAccount.
      strHTML.Send("<div class=""fieldsetButton"">" & component.InsButton("Save", "javascript:Verify()", "", "", "", "", "idSaveAccount") & "</div>")
      strHTML.Send(component.endFieldset())
      strReturn = strHTML.HTMLsource

      Return strReturn

   End Function


   ''' <summary>
   ''' Saves the account form. It builds the birth date, then, when an email was posted, updates the
   ''' Members row, saves custom-field answers and logs an activity entry. Finally it syncs the
   ''' newsletter subscriptions with the checkboxes named by LetterID.
   ''' </summary>
   Public Sub USR_Account_Save()

      Dim rsData, rsRef As DataSet
      Dim rsRow As DataRow
      Dim strBirthDate As String = ""
      Dim strReturn As String = ""
      Dim objW As clsWHMCS

      ' The birth date string follows the site's date order: US sites join month/day/year, others
      ' day-month-year. An impossible date such as 2/30/1990 is replaced by today.
      If component.isUSDate = True Then
         If IsDate(component.Request("BirthMonth", True) & "/" & component.Request("BirthDay", True) & "/" & component.Request("BirthYear", True)) = True Then
            strBirthDate = component.Request("BirthMonth", True) & "/" & component.Request("BirthDay", True) & "/" & component.Request("BirthYear", True)
         Else
            strBirthDate = Month(Today) & "/" & Day(Today) & "/" & Year(Today)
         End If
      Else
         If IsDate(component.Request("BirthDay", True) & "-" & component.Request("BirthMonth", True) & "-" & component.Request("BirthYear", True)) = True Then
            strBirthDate = component.Request("BirthDay", True) & "-" & component.Request("BirthMonth", True) & "-" & component.Request("BirthYear", True)
         Else
            strBirthDate = CStr(Today)
         End If
      End If

      rsData = New DataSet
      ' An empty email skips every member-row change, including the password.
      If component.Request("EmailAddress", True) <> "" Then

         ' When Serial_Information reports "True" and the member has a non-empty external id,
         ' objW.Update_User receives the new contact fields and the posted password before the
         ' local update.
         If component.Serial_Information(0, clsFunctions.enSerialReturn.isTelbebexCity, "") = "True" Then
            objW = New clsWHMCS
            rsData = control.ExecuteSQL(1, "SELECT WHMCS_Id FROM Members WHERE UserID='" & component.Session_User_ID & "'")
            If rsData.Tables(0).Rows.Count > 0 Then
               If component.openNull(rsData.Tables(0).Rows(0).Item("WHMCS_Id"), False) <> "" Then
                  objW.Update_User(component.openNull(rsData.Tables(0).Rows(0).Item("WHMCS_Id"), False), "", "", component.Request("EmailAddress", True), component.Request("StreetAddress", True), component.Request("City", True), component.Request("State", True), component.Request("ZipCode", True), component.Request("Country", True), component.Request("PhoneNumber", True), component.Request("Password", True))
               End If
            End If
            rsData.Dispose()

         End If


         ' Password is set only when the posted value is not blank, hashed with MD5Hash_Encrypt
         ' after RemoveHTML. SkinFolder and Lang change only when posted non-empty, so absent
         ' fields keep their stored values. Male stores Val of Gender, 1 or 0.
         control.ExecuteSQL(0, "UPDATE Members SET " & IIf(Trim(component.Request("Password", True)) <> "", "Password='" & component.FixWord(component.MD5Hash_Encrypt(component.RemoveHTML(component.Request("Password", True)))) & "', ", "") & "EmailAddress='" & component.FixWord(component.RemoveHTML(component.Request("EmailAddress", True))) & "', StreetAddress='" & component.FixWord(component.RemoveHTML(component.Request("StreetAddress", True))) & "', City='" & component.FixWord(component.RemoveHTML(component.Request("City", True))) & "', State='" & component.FixWord(component.RemoveHTML(component.Request("State", True))) & "', ZipCode='" & component.FixWord(component.RemoveHTML(component.Request("ZipCode", True))) & "', Country='" & component.FixWord(component.RemoveHTML(component.Request("Country", True))) & "', Male='" & Val(component.Request("Gender", True)) & "', BirthDate='" & strBirthDate & "', PhoneNumber='" & component.FixWord(component.RemoveHTML(component.Request("PhoneNumber", True))) & "', PayPal='" & component.FixWord(component.RemoveHTML(component.Request("PayPal", True))) & "', ApproveFriends='" & component.FixWord(component.Request("Friends", True)) & "'" & IIf(component.Request("SkinFolder", True) <> "", ", SkinFolder='" & component.FixWord(component.Request("SkinFolder", True)) & "'", "") & IIf(component.Request("Lang", True) <> "", ", Lang='" & component.FixWord(component.Request("Lang", True)) & "'", "") & " WHERE UserID='" & component.Session_User_ID & "'")

         component.Custom_Fields_Answers_Save(29, "29", component.Session_User_ID, "")

         strReturn = component.LangText("[[Username]] has been edited", True) & vbCrLf
         ' Logs an EDITUSER activity with the edited text from LangText.
         component.Activity_Write("EDITUSER", strReturn, 994, "", "", "")
      End If

      'If email address changes delete the newsletter subscription (user will need to resubscribe).
      If component.Request("OldEmailAddress", True) <> component.Request("EmailAddress", True) Then
         ' Subscriptions stored under the old email are dropped, and the loop below re-adds the
         ' ticked ones under the new address.
         control.ExecuteSQL(1, "DELETE FROM NewslettersUsers WHERE EmailAddress='" & component.FixWord(component.Request("OldEmailAddress", True)) & "'")
      End If

      rsRef = New DataSet
      ' Every newsletter is visited, not only those of the current portal. A ticked one (value 1)
      ' gets a row for the posted email if none exists, and an unticked or absent one loses this
      ' member's row.
      rsData = control.ExecuteSQL(1, "SELECT LetterID FROM Newsletters ORDER BY NewsletName")

      For Each rsRow In rsData.Tables(0).Rows
         If Val(component.Request(component.openNull(rsRow.Item("LetterID"), False), True)) = 1 Then
            ' The existence check uses the posted email and LetterID, so a repeated save does not
            ' add a second row.
            rsRef = control.ExecuteSQL(1, "SELECT * FROM NewslettersUsers WHERE EmailAddress='" & component.FixWord(component.Request("EmailAddress", True)) & "' AND LetterID='" & component.openNull(rsRow.Item("LetterID"), True) & "'")

            If rsRef.Tables(0).Rows.Count = 0 Then
               ' NUserID comes from GetIdentity, and the stored email goes through RemoveHTML like
               ' the member update.
               control.ExecuteSQL(0, "INSERT INTO NewslettersUsers (NUserID, LetterID, UserID, EmailAddress) VALUES('" & GetIdentity() & "','" & component.openNull(rsRow.Item("LetterID"), True) & "','" & component.Session_User_ID & "','" & component.FixWord(component.RemoveHTML(component.Request("EmailAddress", True))) & "')")
            End If
            rsRef.Dispose()
         Else
            control.ExecuteSQL(1, "DELETE FROM NewslettersUsers WHERE UserID='" & component.Session_User_ID & "' AND LetterID='" & component.openNull(rsRow.Item("LetterID"), True) & "'")
         End If
      Next
      rsData.Dispose()

   End Sub


   ''' <summary>
   ''' Returns a fixed no-payments-due message.
   ''' </summary>
   Public Function USR_Payments() As String

      Dim strReturn As String

      strReturn = "<p class=""errorMsg"">" & component.LangText("There currently are no payments due", True) & "</p>"

      Return strReturn

   End Function

#End Region

End Class
