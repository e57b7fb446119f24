''' <summary>Shop, cart, invoices, memberships and advertising as buyers and the admin use them.</summary>
Public Class ShopTests
    Implements IClassFixture(Of PortalSite)

    ''' <summary>
    ''' The same class fixture as the other test class: one site and database shared by every test
    ''' here, so product names and usernames differ from test to test.
    ''' </summary>
    Private ReadOnly site As PortalSite

    Public Sub New(ByVal fixture As PortalSite)
        site = fixture
    End Sub

    ''' <summary>A new member, signed up through the site and logged in.</summary>
    Private Function Member(ByVal user As String, Optional ByVal extra As String = "") As Browser
        ' A fresh guest browser, so that the signup is not tied to any other session.
        Dim guest As New Browser(site)
        ' extra is appended as it is and must start with "&", for example "&State=Iowa", which the
        ' tax tests use to give the member a taxed state.
        guest.Post("signup.aspx?DoAction=SaveSignup", "Username=" & user & "&Password=Pass1&PasswordRe=Pass1&EmailAddress=" & user & "@example.com&FirstName=" & user & "&LastName=Shopper" & extra)
        ' The plan step after signing up; the site asks for the e-mailed link, so the account is switched on here.
        Assert.Contains("Thank you for signing up", guest.Get("memberships.aspx?DoAction=SelectPlan&UserID=" & CStr(site.Scalar("SELECT UserID FROM Members WHERE Username='" & user & "'"))))
        ' The account is activated straight in the database, after the plan step has run.
        site.Scalar("UPDATE Members SET Active=1 WHERE Username='" & user & "'")
        Return site.LoggedIn(user, "Pass1")
    End Function

    Private Function Product(ByVal admin As Browser, ByVal name As String, ByVal price As String, ByVal handling As String) As String
        ' Category 41001 is created on first use only, so later calls just reuse it.
        If CInt(site.Scalar("SELECT COUNT(*) FROM Categories WHERE CatID=41001")) = 0 Then
            site.Scalar("INSERT INTO Categories (CatID,ListUnder,CategoryName,CatType,AccessKeys,WriteKeys,ManageKeys,Sharing,Weight,ShowList) VALUES(41001,0,'Nuts','','|1|,|2|,|3|,|4|','|2|','|2|',0,1,1)")
            ' The category is tied to module 41, the shop module that the tests pass to addcart.
            site.Scalar("INSERT INTO CategoriesModules (UniqueID,CatID,ModuleID) VALUES(41001,41001,41)")
        End If
        ' An empty ProductID makes the admin's save create a new product, and NoInventory=1 keeps
        ' stock out of the cart tests.
        admin.Post("cwadmin/admshopmall.aspx?DoAction=SaveProduct", "ProductID=&CatID=41001&ProductName=" & name & "&UnitPrice=" & price & "&Handling=" & handling & "&ShortDesc=About+" & name & "&ProductDescription=" & name & "+details&PortalID=0&NoInventory=1")
        ' The new id is found by exact name, so every product in the shared database needs a name
        ' of its own.
        Return CStr(site.Scalar("SELECT ProductID FROM ShopProducts WHERE ProductName='" & name & "'"))
    End Function

    Private Function Cart(ByVal user As String) As String
        ' A member's cart is the invoice flagged inCart='1'. If the member has none, the result is
        ' an empty string.
        Return CStr(site.Scalar("SELECT InvoiceID FROM Invoices WHERE inCart='1' AND UserID=(SELECT UserID FROM Members WHERE Username='" & user & "')"))
    End Function

    <Fact>
    Public Sub AdminAddsProductsAGuestBrowsesFillsUpdatesAndEmptiesTheCart()
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        Dim nuts As String = Product(admin, "Pecan", "20", "0")
        ' Acorn is saved with a handling fee of 2, which the cart total below includes.
        Dim shirt As String = Product(admin, "Acorn", "15", "2")
        ' After the save the admin lands on the product list.
        Assert.Contains("Acorn", admin.Post("cwadmin/admshopmall.aspx?DoAction=SaveProduct", "ProductID=" & shirt & "&CatID=41001&ProductName=Acorn&UnitPrice=15&SalePrice=12&Handling=2&PortalID=0&NoInventory=1"))

        Dim guest As New Browser(site)
        Dim html As String = guest.Get("shopmall.aspx?CatID=41001&ListUnder=0")
        Assert.Contains("Pecan", html)
        ' Each price carries its label once.
        Assert.Matches("Price: \s*\$20\.00\s*</span>", html)
        Assert.Matches("Sale Price: \s*\$12\.00\s*</span>", html)
        Assert.Contains("Pecan details", guest.Get("shopmall.aspx?DoAction=Display&ProductID=" & nuts))
        ' The product page shows the sale price followed by the handling fee.
        Assert.Matches("\$12\.00\s*\+ \$2\.00 Handling Fee", guest.Get("shopmall.aspx?DoAction=Display&ProductID=" & shirt))
        ' ProductID 1 is expected to match no product in this database.
        Assert.Contains("invalid product", guest.Get("shopmall.aspx?DoAction=Display&ProductID=1"))

        ' ContinueURL is carried through to the cart page the site redirects to.
        guest.Post("addcart.aspx", "ProductID=" & nuts & "&ModuleID=41&Quantity=1&ContinueURL=shopmall.aspx")
        Assert.Equal("/viewcart.aspx?ContinueURL=shopmall.aspx", guest.Location)
        guest.Post("addcart.aspx", "ProductID=" & shirt & "&ModuleID=41&Quantity=2")
        html = guest.Get("viewcart.aspx")
        ' 20 + 2 x 12 + 2 handling
        Assert.Contains("$46.00", html)
        ' Each cart line's quantity box is named by its line id, and its single-digit quantity is
        ' captured.
        Dim ids = Regex.Matches(html, "name=""(\d+)"" id=""Product\d+"" value=""(\d)""")
        Assert.Equal(2, ids.Count)

        ' The first line is set to 0 and the second to 3. Quantity 0 removes a line, so only one
        ' of the two ids remains.
        guest.Post("viewcart.aspx?DoAction=UpdateQty", ids(0).Groups(1).Value & "=0&" & ids(1).Groups(1).Value & "=3")
        Assert.Equal(1, CInt(site.Scalar("SELECT COUNT(*) FROM Invoices_Products WHERE InvoiceProductID IN (" & ids(0).Groups(1).Value & "," & ids(1).Groups(1).Value & ")")))
        Assert.Contains("Sorry, the discount code you have entered is invalid.", guest.Get("viewcart.aspx?Discount=Error"))
        ' An unknown code redirects back to the cart with Discount=Error.
        guest.Get("viewcart.aspx?Discount=Yes&DiscountCode=NOPE")
        Assert.Contains("Discount=Error", guest.Location)

        guest.Get("viewcart.aspx?DoAction=EmptyCart")
        Assert.Contains("Your Cart is Empty", guest.Get("viewcart.aspx"))
        ' Emptying the cart deletes the line rows, not just the cart view.
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM Invoices_Products WHERE InvoiceProductID=" & ids(1).Groups(1).Value)))
    End Sub

    <Fact>
    Public Sub MemberChecksOutWithTaxAndTheCardGatewaysDecline()
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        ' All gateway settings are saved in one post, and the Gateways page shows them back.
        admin.Post("cwadmin/admshopcart.aspx?DoAction=GatewaySave", "PPEmail=pay@example.com&ANLogin=login1&ANTransactionKey=key1&ESPAPI=token1&ESPStoreID=store1&CMEmailTo=checks@example.com&CMAddress=1+Walnut+Rd&CMInstructions=Mail+a+check")
        Assert.Contains("value=""login1""", admin.Get("cwadmin/admshopcart.aspx?DoAction=Gateways"))
        admin.Post("cwadmin/admshopcart.aspx?DoAction=TaxSave", "TaxID=&TaxName=Ohio+Tax&TaxPercent=10&State=Ohio")
        admin.Post("cwadmin/admshopcart.aspx?DoAction=TaxSave", "TaxID=&TaxName=Utah+Tax&TaxPercent=5&State=Utah")
        Dim utah As String = CStr(site.Scalar("SELECT ID FROM TaxCalculator WHERE TaxName='Utah Tax'"))
        ' Deleting taxes from the list page returns the updated list: Ohio stays and Utah is gone.
        Dim html As String = admin.Post("cwadmin/admshopcart.aspx?PortalID=0", "DoAction=DeleteTaxes&TaxID=" & utah)
        Assert.Contains("Ohio Tax", html)
        Assert.DoesNotContain("Utah Tax", html)

        Dim buyer As Browser = Member("hank")
        buyer.Post("addcart.aspx", "ProductID=" & Product(admin, "Hazel", "40", "0") & "&ModuleID=41&Quantity=1")
        ' Saving the address also updates the member's own record, as the City check shows.
        buyer.Post("viewcart_ajax.aspx?DoAction=SaveAddress", "EmailAddress=hank@example.com&StreetAddress=1+Main&City=Akron&State=Ohio&ZipCode=44301&Country=United+States")
        Assert.Equal("Akron", CStr(site.Scalar("SELECT City FROM Members WHERE Username='hank'")))
        html = buyer.Get("viewcart_ajax.aspx?DoAction=UpdateAddress")
        Assert.Contains("Ohio Tax", html)
        ' 40 plus 10% Ohio tax gives $44.00.
        Assert.Contains("$44.00", html)
        Assert.Contains("Pay by Check / Money Order", html)
        Assert.Contains("Pay with PayPal", html)

        ' The pay forms carry the invoice and the amount; both card gateways decline and the invoice stays unpaid.
        html = buyer.Get("viewcart.aspx")
        ' Neither card form carries the member's stored password.
        Assert.DoesNotContain(CStr(site.Scalar("SELECT Password FROM Members WHERE Username='hank'")), html)
        ' The page the address and membership forms load into has the region lists their Country list's StateBox fills State from.
        Assert.Contains("function StateBox(", html)
        Dim invoice As String = Cart("hank")
        ' The card forms carry the customer id in a hidden field, and the test reuses it in its
        ' own posts.
        Dim customer As String = Regex.Match(html, "name=""CustomerID"" value=""(\d+)""").Groups(1).Value
        ' SetupPrice is the full amount, 44, tax included.
        Assert.Contains("name=""SetupPrice"" value=""44""", html)
        Dim card As String = "InvoiceID=" & invoice & "&CustomerID=" & customer & "&SetupPrice=44&x_first_name=Hank&x_last_name=S&x_address=1+Main&x_city=Akron&State=Ohio&x_zip=44301&Country=US&x_card_num=4111111111111111&x_card_code=123"
        ' Without DoAction, the page shows the card form for that invoice.
        Assert.Contains("x_card_num", buyer.Post("authorizenet.aspx", "InvoiceID=" & invoice & "&CustomerID=" & customer & "&SetupPrice=44"))
        ' The card gateway declines by default.
        Assert.Contains("This transaction has been declined.", buyer.Post("authorizenet.aspx", "DoAction=Process&x_exp_date=12/2030&" & card))
        Assert.Contains("DECLINED", buyer.Post("eselectplus.aspx", "DoAction=Process&exp_month=12&exp_year=30&" & card))
        ' With no invoice id, the second gateway's page can't build its form.
        Assert.Contains("There has been an error loading the payment form.", buyer.Post("eselectplus.aspx", "CustomerID=" & customer))
        ' OrderStatus 0 means the invoice is still unpaid after both declines.
        Assert.Equal(0, CInt(site.Scalar("SELECT OrderStatus FROM Invoices WHERE InvoiceID=" & invoice)))
        Assert.Contains("order number " & invoice, buyer.Get("viewcart_ajax.aspx?DoAction=PayCheck&InvoiceID=" & invoice))
        ' A charge the Authorize.Net stand-in approves (this test's own call) pays the invoice.
        Using client As New WebClient()
            client.Proxy = Nothing
            ' The gateway port is read from the file ProxyLog reads. count=1 is sent with the
            ' approve request so the next charge goes through.
            client.DownloadString("http://127.0.0.1:" & File.ReadAllText(Path.Combine(site.WorkDir, "run", "gateways.log")).Replace("READY", "").Trim() & "/approve?count=1")
        End Using
        Assert.Contains("Your credit card has been successfully processed", buyer.Post("authorizenet.aspx", "DoAction=Process&x_exp_date=12/2030&" & card))
        ' The approved charge marks the invoice paid (OrderStatus 1).
        Assert.Equal(1, CInt(site.Scalar("SELECT OrderStatus FROM Invoices WHERE InvoiceID=" & invoice)))
    End Sub

    <Fact>
    Public Sub TheCartTheInvoiceListAndTheInvoiceFormChargeTheSame()
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        admin.Post("cwadmin/admshopcart.aspx?DoAction=TaxSave", "TaxID=&TaxName=Iowa+Tax&TaxPercent=6&State=Iowa")
        ' The member signs up with State=Iowa, so tax applies without an address step.
        Dim buyer As Browser = Member("ida", "&State=Iowa")
        buyer.Post("addcart.aspx", "ProductID=" & Product(admin, "Cashew", "19.75", "0") & "&ModuleID=41&Quantity=1")
        buyer.Post("addcart.aspx", "ProductID=" & Product(admin, "Almond", "12", "2") & "&ModuleID=41&Quantity=3")
        ' 19.75 + 3 x 12, 2 handling on the almonds' line, 6% tax on 55.75 (3.345): a half cent rounds up, tax $3.35 and total $61.10 alike
        Dim html As String = buyer.Get("viewcart.aspx")
        Assert.Contains("$3.35", html)
        Assert.Contains("$61.10", html)
        Dim invoice As String = Cart("ida")
        ' The lazy pattern spans line breaks from the invoice id's cell to the first $61.10 after
        ' it.
        Assert.Matches(invoice & "</td>(.|\n)*?\$61\.10", admin.Get("cwadmin/adminvoices.aspx"))
        html = admin.Get("cwadmin/adminvoices.aspx?DoAction=ModifyInvoice&InvoiceID=" & invoice)
        Assert.Contains("Plus $2.00 Handling Fee", html)
        Assert.Contains("$3.35", html)
        Assert.Contains("id=""idGrandTotal"">$61.10", html)
        ' Marked paid from the form with its e-mail: both invoice mails the buyer gets say the same.
        admin.Submit(html, "frmProduct", New Dictionary(Of String, String) From {{"OrderStatus", "1"}, {"SendEmail", "1"}})
        Dim mails As New List(Of String)
        ' Every mail file is read and only this buyer's invoice mails are kept, since the folder
        ' holds mail from every test.
        For Each f As String In Directory.GetFiles(Path.Combine(site.WorkDir, "run", "mail"))
            If File.ReadAllText(f).Contains("To: ida@example.com") AndAlso File.ReadAllText(f).Contains("Subject: Your Invoice") Then mails.Add(File.ReadAllText(f))
        Next
        ' Exactly two invoice mails reach the buyer.
        Assert.Equal(2, mails.Count)
        Assert.All(mails, Sub(m) Assert.Contains("Plus $2.00 Handling Fee", m))
        Assert.All(mails, Sub(m) Assert.Contains("Grand Total:</td><td align=""center"">$61.10", m))
        Assert.All(mails, Sub(m) Assert.Contains("$3.35", m))
        ' The paid order in the buyer's My Account Orders tab: each line's price times its quantity, 19.75 + 3 x 12.
        Assert.Contains("Total Price:</b> $55.75", buyer.Get("account_ajax.aspx?DoAction=Orders"))
    End Sub

    <Fact>
    Public Sub AnOrderTheAdminMarksPaidTakesNoMoreItems()
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        ' A product whose name begins with the ordered one's, then the ordered one, which signs its buyer up for newsletter 42.
        Product(admin, "Sprucewood", "1", "0")
        Dim spruce As String = Product(admin, "Spruce", "19.75", "0")
        ' The newsletter id is set straight in the database.
        site.Scalar("UPDATE ShopProducts SET NewsletID='42' WHERE ProductID=" & spruce)
        Dim buyer As Browser = Member("pearl")
        buyer.Post("addcart.aspx", "ProductID=" & spruce & "&ModuleID=41&Quantity=1")
        Dim paid As String = Cart("pearl")
        ' The list's MarkPaid action marks the cart invoice paid.
        admin.Post("cwadmin/adminvoices.aspx?PortalID=0", "DoAction=MarkPaid&InvoiceID=" & paid)
        ' Shopping on in the same visit starts a new order; the paid one keeps its one line.
        buyer.Post("addcart.aspx", "ProductID=" & spruce & "&ModuleID=41&Quantity=1")
        ' A new cart invoice is opened instead of adding to the paid one.
        Assert.NotEqual(paid, Cart("pearl"))
        Assert.Equal(1, CInt(site.Scalar("SELECT COUNT(*) FROM Invoices WHERE InvoiceID=" & paid)))
        Assert.Equal(1, CInt(site.Scalar("SELECT Quantity FROM Invoices_Products WHERE InvoiceID=" & paid)))
        ' Paid, the buyer gets the newsletter; marked not paid, the buyer is taken off it again.
        Assert.Equal(1, CInt(site.Scalar("SELECT COUNT(*) FROM NewslettersUsers WHERE NewsLetID=42")))
        admin.Post("cwadmin/adminvoices.aspx?PortalID=0", "DoAction=MarkNotPaid&InvoiceID=" & paid)
        ' MarkNotPaid removes that subscription.
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM NewslettersUsers WHERE NewsLetID=42")))
    End Sub

    <Fact>
    Public Sub AdminMarksAMembershipPaidAndTheMemberChangesClass()
        ' The membership product is inserted directly: module 38, no setup price, and 9.95
        ' recurring every "1m".
        site.Scalar("INSERT INTO ShopProducts (ProductID,ModuleID,ModelNumber,ProductName,UnitPrice,RecurringPrice,RecurringCycle,Active,CatID,PortalID) VALUES (3801,38,'Plan-3','Class Name - Moderators',0,9.95,'1m',1,0,0)")
        ' A non-numeric UserID is refused by the plan step.
        Assert.Contains("Invalid request", New Browser(site).Get("memberships.aspx?DoAction=SelectPlan&UserID=nobody"))
        Dim buyer As Browser = Member("marie")
        Assert.Contains("$9.95/month", buyer.Get("memberships.aspx"))
        ' Going to the paying step with nothing in the cart is refused.
        Assert.Contains("Access Denied", buyer.Get("memberships.aspx?DoAction=Paying"))
        buyer.Post("addcart.aspx", "ProductID=3801&ModuleID=38&Quantity=1")
        ' A membership in the cart turns the cart page into a membership confirmation.
        Assert.Contains("Confirm Membership", buyer.Get("viewcart.aspx"))
        Dim invoice As String = Cart("marie")

        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        Assert.Contains(invoice, admin.Get("cwadmin/adminvoices.aspx"))
        Dim html As String = admin.Post("cwadmin/adminvoices.aspx?PortalID=0", "DoAction=MarkPaid&InvoiceID=" & invoice & "&PageName=adminvoices.aspx")
        Assert.Contains(invoice, html)
        Assert.Equal(1, CInt(site.Scalar("SELECT OrderStatus FROM Invoices WHERE InvoiceID=" & invoice)))
        ' Paid, the member's access class becomes 3.
        Assert.Equal(3, CInt(site.Scalar("SELECT AccessClass FROM Members WHERE Username='marie'")))

        admin.Post("cwadmin/adminvoices.aspx?PortalID=0", "DoAction=MarkNotPaid&InvoiceID=" & invoice)
        Assert.Equal(0, CInt(site.Scalar("SELECT OrderStatus FROM Invoices WHERE InvoiceID=" & invoice)))
        ' Marked not paid, the access class goes to 4.
        Assert.Equal(4, CInt(site.Scalar("SELECT AccessClass FROM Members WHERE Username='marie'")))

        ' The invoice form: the status "Paid" pays it, the quantity is kept.
        html = admin.Get("cwadmin/adminvoices.aspx?DoAction=ModifyInvoice&InvoiceID=" & invoice)
        Assert.Contains("Edit Invoice", html)
        ' Only the status is changed on the form, and the rest is submitted as loaded.
        admin.Submit(html, "frmProduct", New Dictionary(Of String, String) From {{"OrderStatus", "1"}})
        ' The save redirects back to the invoice list.
        Assert.Equal("/cwadmin/adminvoices.aspx?PortalID=0", admin.Location)
        Assert.Equal(3, CInt(site.Scalar("SELECT AccessClass FROM Members WHERE Username='marie'")))
        ' The monthly statistics list the membership by its name.
        Assert.Contains("Moderators", admin.Get("cwadmin/adminvoices.aspx?DoAction=MonthlyStats"))

        ' DeleteOrders removes the invoice row.
        admin.Post("cwadmin/adminvoices.aspx?PortalID=0", "DoAction=DeleteOrders&InvoiceID=" & invoice)
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM Invoices WHERE InvoiceID=" & invoice)))
        ' The member's invoice page then shows no orders.
        Assert.Contains("no orders", admin.Get("cwadmin/admmembers.aspx?DoAction=Invoices&UserID=" & CStr(site.Scalar("SELECT UserID FROM Members WHERE Username='marie'"))))
    End Sub

    <Fact>
    Public Sub ThePlanStepMailsNoPasswordAndSwitchesOnOnlyTheMembersOwnAccount()
        Dim buyer As Browser = Member("plato")
        Dim id As String = CStr(site.Scalar("SELECT UserID FROM Members WHERE Username='plato'"))
        ' With the e-mail check on, the member's plan step mails the link again, without the stored password hash.
        buyer.Get("memberships.aspx?DoAction=SelectPlan&UserID=" & id)
        ' Each mail file is read, and only those to this member that carry the link text are kept.
        Dim mails As String() = Array.FindAll(Array.ConvertAll(Directory.GetFiles(Path.Combine(site.WorkDir, "run", "mail")), AddressOf File.ReadAllText), Function(m) m.Contains("To: plato@example.com") AndAlso m.Contains("cut and paste the link"))
        Assert.NotEmpty(mails)
        ' All matching mails are joined so that one check covers every one of them.
        Assert.DoesNotContain(CStr(site.Scalar("SELECT Password FROM Members WHERE Username='plato'")), String.Join("", mails))
        ' With it off, the step switches on the member's own account only, not one a visitor names.
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        ' The e-mail check is switched off on the module 997 setup form.
        admin.Submit(admin.Get("cwadmin/admsetup.aspx?ModuleID=997"), "SetupForm", New Dictionary(Of String, String) From {{"SignupVerify", "No"}})
        ' The setting is put back in Finally, so later tests run with the check on even when an
        ' assertion here fails.
        Try
            site.Scalar("UPDATE Members SET Active=0 WHERE Username='plato'")
            ' A separate guest browser names plato's id; it is not his session.
            Call New Browser(site).Get("memberships.aspx?DoAction=SelectPlan&UserID=" & id)
            ' plato's account stays inactive when a visitor, not plato, names his id.
            Assert.Equal(0, CInt(site.Scalar("SELECT Active FROM Members WHERE Username='plato'")))
        Finally
            admin.Submit(admin.Get("cwadmin/admsetup.aspx?ModuleID=997"), "SetupForm", New Dictionary(Of String, String) From {{"SignupVerify", "Yes"}})
        End Try
    End Sub

    <Fact>
    Public Sub AdvertiserOrdersAPlanAndTheAdGoesLiveWhenPaid()
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        ' Saving a plan creates a shop product with the plan's name, which the query then finds.
        admin.Post("cwadmin/admadvertising.aspx?DoAction=SavePrice&PortalID=0", "PriceID=&PlanName=Side+Banner&PlanPrice=25&RecurringCycle=1m&Description=Right+column&MaxClicks=100&MaxExposures=1000")
        Dim plan As String = CStr(site.Scalar("SELECT ProductID FROM ShopProducts WHERE ProductName='Side Banner'"))
        Dim plans As String = New Browser(site).Get("advertising.aspx")
        Assert.Contains("Side Banner", plans)
        ' Order Now's script link loads the order form; a "return false;" left at its end stopped the whole script.
        Assert.Contains("PlanID=" & plan & "&#39;,&#39;ajaxBody&#39;);;void(0)""", plans)

        Dim buyer As Browser = Member("ted")
        Assert.Contains("WebsiteURL", buyer.Get("advertising_ajax.aspx?PlanID=" & plan))
        ' The order is created from the posted fields, and the answer carries an addcart link for
        ' the plan.
        Dim html As String = buyer.Post("advertising_ajax.aspx?DoAction=ProcessOrder", "PlanID=" & plan & "&WebsiteURL=www.walnut.example&ZoneID=1&FileName=ad.gif")
        Dim addCart As String = Regex.Match(html, "href='(addcart\.aspx[^']*)'").Groups(1).Value
        Assert.False(CBool(site.Scalar("SELECT Status FROM Advertisements WHERE SiteURL='http://www.walnut.example'")))
        ' Following the link puts the plan in the buyer's cart.
        buyer.Get(addCart)
        Dim invoice As String = Cart("ted")
        Assert.Contains("Side Banner", buyer.Get("viewcart.aspx"))

        admin.Post("cwadmin/adminvoices.aspx?PortalID=0", "DoAction=MarkPaid&InvoiceID=" & invoice)
        ' Marking the invoice paid switches the ad on.
        Assert.True(CBool(site.Scalar("SELECT Status FROM Advertisements WHERE SiteURL='http://www.walnut.example'")))
        Assert.Contains("walnut.example", admin.Get("cwadmin/admadvertising.aspx?DoAction=ManageAds"))
        ' A file named in a folder outside the site's folders is not stored with an ad.
        File.WriteAllText(Path.Combine(site.WorkDir, "notes.txt"), "private")
        ' UploadDirectory is escaped because it is a full path inside a query-like body.
        buyer.Post("advertising_ajax.aspx?DoAction=ProcessOrder", "PlanID=" & plan & "&WebsiteURL=www.oak.example&ZoneID=1&UploadDirectory=" & Uri.EscapeDataString(site.WorkDir & "/") & "&FileName=notes.txt")
        ' No upload row is stored under the outside file's name.
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM Uploads WHERE FileName='notes.txt'")))
    End Sub

    <Fact>
    Public Sub AdminManagesResellerPackagesAndAffiliates()
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        ' Saving a package returns the pricing page.
        Assert.Contains("Module Pricing", admin.Post("cwadmin/admvar.aspx?DoAction=SavePackage&PortalID=0", "ProductID=&ProductName=Starter+Pack&UnitPrice=99&RecurringPrice=10&RecurringCycle=1m&PortalID=0"))
        admin.Post("cwadmin/admvar.aspx?DoAction=SaveSupport&PortalID=0", "ProductID=&ProductName=Phone+Support&UnitPrice=30&PortalID=0")
        Dim html As String = admin.Get("cwadmin/admvar.aspx?DoAction=ManagePackages")
        Assert.Contains("Starter Pack", html)
        ' Support products are listed separately, not with the packages.
        Assert.DoesNotContain("Phone Support", html)
        Assert.Contains("Phone Support", admin.Get("cwadmin/admvar.aspx?DoAction=ManageSupport"))

        Member("gus")
        ' The member's affiliate id is read from the database.
        Dim affiliate As String = CStr(site.Scalar("SELECT AffiliateID FROM Members WHERE Username='gus'"))
        admin.Post("cwadmin/admaffiliate.aspx?PortalID=0", "DoAction=ResetUsers&AffiliateID=" & affiliate)
        ' The "& """ turns a null column into "" before the check, so the check only passes once
        ' ResetUsers has written a value.
        Assert.NotEqual("", CStr(site.Scalar("SELECT AffiliatePaid FROM Members WHERE Username='gus'") & ""))
        ' The history page still reports no payments.
        Assert.Contains("This user has never been paid.", admin.Get("cwadmin/admaffiliate.aspx?DoAction=History&AffiliateID=" & affiliate))
    End Sub

    <Fact>
    Public Sub GuestPutsAResellerPackageAndAPortalInTheCart()
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        admin.Post("cwadmin/admvar.aspx?DoAction=SavePackage&PortalID=0", "ProductID=&ProductName=Oak+Pack&UnitPrice=99&RecurringPrice=10&RecurringCycle=1m&PortalID=0")
        Dim guest As New Browser(site)
        Dim html As String = guest.Get("var.aspx?DoAction=Packages")
        Assert.Contains("Oak Pack", html)
        ' The addcart link for module 6 is taken from the package page, and its &amp; entities are
        ' decoded before the request.
        guest.Get(WebUtility.HtmlDecode(Regex.Match(html, "href=""(addcart\.aspx[^""]*ModuleID=6[^""]*)""").Groups(1).Value))
        ' The purchase form as it comes (hosted, $39 a month) goes into the cart with its price.
        html = guest.Get("var.aspx?DomainName=www.oak.example")
        Assert.Contains("www.oak.example", html)
        ' The purchase form is submitted with only its action changed.
        guest.Submit(html, "frmCreditCard", New Dictionary(Of String, String) From {{"DoAction", "AddPortal"}})
        html = guest.Get("viewcart.aspx")
        Assert.Contains("Reseller Package", html)
        ' 99 + 10 a month + 39
        Assert.Contains("$148.00", html)
    End Sub

    <Fact>
    Public Sub ResellerPricingLinksItsProductListsAndPurchaseForm()
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        admin.Post("cwadmin/admvar.aspx?DoAction=SaveSupport&PortalID=0", "ProductID=&ProductName=Elm+Support&UnitPrice=30&PortalID=0")
        admin.Post("cwadmin/admvar.aspx?DoAction=SaveEnterprise&PortalID=0", "ProductID=&ProductName=Elm+Source&UnitPrice=500&ProductDescription=All+of+it&PortalID=0")
        Dim guest As New Browser(site)
        Dim main As String = guest.Get("var.aspx")
        ' Follow opens the link with the given text, so each check also proves that the link
        ' exists.
        Assert.Contains("Elm Support", guest.Follow(main, "Support"))
        Assert.Contains("Elm Source", guest.Follow(main, "Enterprise"))
        Assert.Contains("href=""var.aspx?DoAction=Packages""", main)
        Assert.Contains("name=""frmCreditCard""", guest.Follow(main, "Purchase"))
    End Sub

    <Fact>
    Public Sub ResellerPackagesAndEnterpriseOptionsSitTwoToARow()
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        ' Two items of each kind put a second cell in a row.
        For Each name As String In {"Ash", "Birch"}
            admin.Post("cwadmin/admvar.aspx?DoAction=SavePackage&PortalID=0", "ProductID=&ProductName=" & name & "+Pack&UnitPrice=99&RecurringPrice=10&RecurringCycle=1m&PortalID=0")
            admin.Post("cwadmin/admvar.aspx?DoAction=SaveEnterprise&PortalID=0", "ProductID=&ProductName=" & name & "+Source&UnitPrice=500&ProductDescription=All+of+it&PortalID=0")
        Next
        For Each page As String In {"Packages", "Enterprise"}
            Dim html As String = New Browser(site).Get("var.aspx?DoAction=" & page)
            Assert.Contains("Birch", html)
            ' The second cell of a row follows the first, inside the row.
            Assert.DoesNotMatch("</tr>\s*<td", html)
        Next
    End Sub

    <Fact>
    Public Sub TheAffiliateListShowsMembersOnceTheyHoldTheJoinKeys()
        Member("amy")
        ' ben signs up with amy's username as referrer.
        Member("ben", "&AffiliateOptions=Username&ReferralID=amy")
        ' ben's ReferralID must equal amy's AffiliateID.
        Assert.Equal(site.Scalar("SELECT AffiliateID FROM Members WHERE Username='amy'"), site.Scalar("SELECT ReferralID FROM Members WHERE Username='ben'"))
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        ' The list shows the members holding the keys to join the programme: Administrators until the admin gives them to Members.
        Assert.DoesNotContain(">amy<", admin.Get("cwadmin/admaffiliate.aspx"))
        ' The security form gives the join key to another class.
        admin.Submit(admin.Get("cwadmin/admsecurity.aspx"), "frmSecurity", New Dictionary(Of String, String) From {{"AffiliateJoin", "|4|"}})
        Dim html As String = admin.Get("cwadmin/admaffiliate.aspx")
        Assert.Contains(">amy<", html)
        Assert.Contains(">ben<", html)
    End Sub

    <Fact>
    Public Sub ADiscountCodeLowersTheCartTotalOnce()
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        ' OAK5 allows 5 uses and takes 5 off.
        admin.Post("cwadmin/admdiscounts.aspx?DoAction=DiscountSave", "NewRec=Y&CatID=0&DiscountCode=OAK5&CompanyName=Oak&Quantity=5&PriceType=0&MarkOff=5&ExpireDate=2040-01-01&PortalID=0")
        Dim guest As New Browser(site)
        guest.Post("addcart.aspx", "ProductID=" & Product(admin, "Chestnut", "20", "0") & "&ModuleID=41&Quantity=1")
        ' Applying the code redirects back to the cart with an empty ContinueURL.
        guest.Get("viewcart.aspx?Discount=Yes&DiscountCode=OAK5")
        Assert.Equal("/viewcart.aspx?ContinueURL=", guest.Location)
        ' 20 − 5 = 15.
        Assert.Contains("$15.00", guest.Get("viewcart.aspx"))
        ' Entering the code again is refused with Discount=Entered.
        guest.Get("viewcart.aspx?Discount=Yes&DiscountCode=OAK5")
        Assert.Contains("Discount=Entered", guest.Location)
        ' The code's count drops from 5 to 4, once only.
        Assert.Equal(4, CInt(site.Scalar("SELECT Quantity FROM DiscountSystem WHERE DiscountCode='OAK5'")))
    End Sub

    <Fact>
    Public Sub TheGuestsCartIsTheOneCheckedOutAfterTheLogin()
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        ' gwen's own older cart holds Hickory.
        Member("gwen").Post("addcart.aspx", "ProductID=" & Product(admin, "Hickory", "8", "0") & "&ModuleID=41&Quantity=1")
        ' A guest fills a cart a second after the member's older one, then logs in at checkout as that member.
        Threading.Thread.Sleep(1000)
        Dim guest As New Browser(site)
        guest.Post("addcart.aspx", "ProductID=" & Product(admin, "Filbert", "4", "0") & "&ModuleID=41&Quantity=1")
        ' The login link is taken from the cart page, and its entities are decoded before the
        ' request.
        Dim html As String = guest.Get(WebUtility.HtmlDecode(Regex.Match(guest.Get("viewcart.aspx"), "login_ajax\.aspx\?ComeBackTo=[^&']*").Value))
        guest.Submit(html, "frmLogin", New Dictionary(Of String, String) From {{"Username", "gwen"}, {"Password", "Pass1"}})
        ' After the login, the redirect is followed to the checkout page.
        html = guest.Get(guest.Location)
        Assert.Contains("Filbert", html)
        Assert.DoesNotContain("Hickory", html)
    End Sub

    <Fact>
    Public Sub PageAndProductGoToTheMembersFavoritesAfterALogin()
        Dim nuts As String = Product(site.LoggedIn("admin", "Secret1"), "Hazelnut", "9", "0")
        Member("fern")
        ' A guest presses the Favorites button over the FAQ, logs in and comes back to it.
        Dim b As New Browser(site)
        ' The favorites link is taken from the FAQ page and decoded.
        b.Get(WebUtility.HtmlDecode(Regex.Match(b.Get("faq.aspx"), "href=""(favorites\.aspx[^""]*)""").Groups(1).Value))
        ' A guest is sent to the login page with a comeback address.
        Assert.Contains("login.aspx?comebackto=", b.Location)
        Dim html As String = b.Get(b.Location)
        ' The login page may redirect once more before it shows the form.
        If b.Status = 302 Then html = b.Get(b.Location)
        b.Submit(html, "frmLogin", New Dictionary(Of String, String) From {{"Username", "fern"}, {"Password", "Pass1"}})
        b.Get(b.Location)
        ' After the login, the comeback lands on the favorites tab.
        Assert.Equal("/account.aspx?Show=Favorites", b.Location)
        ' The product page's wish list button, pressed twice, adds the product once.
        Dim link As String = WebUtility.HtmlDecode(Regex.Match(b.Get("shopmall.aspx?DoAction=Display&ProductID=" & nuts), "href=""(favorites\.aspx[^""]*WISHLIST[^""]*)""").Groups(1).Value)
        b.Get(link)
        b.Get(link)
        ' Both presses redirect to the wish-list tab.
        Assert.Equal("/account.aspx?Show=WishList", b.Location)
        html = b.Get("account_ajax.aspx?DoAction=WishList")
        Assert.Contains("Hazelnut", html)
        Assert.Contains("$9.00", html)
        Assert.Contains(">FAQ</a>", b.Get("account_ajax.aspx?DoAction=Favorites"))
        ' Two rows: the FAQ favorite and one wish-list entry, not two.
        Assert.Equal(2, CInt(site.Scalar("SELECT COUNT(*) FROM Favorites WHERE UserID=(SELECT UserID FROM Members WHERE Username='fern')")))
        ' The favorite's Rename form saves its title; the wish list's Delete removes the product.
        html = b.Get("account_ajax.aspx?DoAction=Favorites")
        ' The first favorite's form name carries its id.
        Dim fav As String = Regex.Match(html, "name=""frm(\d+)""").Groups(1).Value
        ' The rename field is named ptext plus that id.
        b.Submit(html, "frm" & fav, New Dictionary(Of String, String) From {{"ptext" & fav, "Questions"}})
        Assert.Equal("Questions", CStr(site.Scalar("SELECT PageTitle FROM Favorites WHERE ID=" & fav)))
        ' The delete link is taken from the decoded wish list.
        b.Get(Regex.Match(WebUtility.HtmlDecode(b.Get("account_ajax.aspx?DoAction=WishList")), "account_ajax\.aspx\?DoAction=DeleteWishList&ID=\d+").Value)
        ' One row, the FAQ favorite, remains.
        Assert.Equal(1, CInt(site.Scalar("SELECT COUNT(*) FROM Favorites WHERE UserID=(SELECT UserID FROM Members WHERE Username='fern')")))
    End Sub

    <Fact>
    Public Sub ProductCustomFieldKeepsItsOptionsWhenTheFormIsSavedAgain()
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        Dim id As String = Product(admin, "Walnut", "5", "0")
        ' What the Custom Fields tab's Save Field leaves in the form: the field, then its options.
        Dim field As String = "771|%|Size|%|DropdownS|%|1|%|1|%|OPTIONID:772|%|Small|!|1|!|0|!|0|!||%|OPTIONID:773|%|Large|!|2|!|1.5|!|0|!||%||$$|"
        ' The field string is saved together with lbs as the weight type and newsletter 43.
        admin.Submit(admin.Get("cwadmin/admshopmall.aspx?DoAction=ModifyProduct&ProductID=" & id & "&PortalID=0"), "frmProduct", New Dictionary(Of String, String) From {{"CustomFieldOptions", field}, {"WeightType", "lbs"}, {"NewsletID", "43"}})
        ' The field's edit page shows its saved name.
        Assert.Contains("value=""Size""", admin.Get("cwadmin/admshopmall.aspx?DoAction=CustomField&TopMenu=False&FieldID=771"))
        ' Saved again as it comes, the form hands each option back under its own id and keeps the weight in lbs and the product's newsletter.
        admin.Submit(admin.Get("cwadmin/admshopmall.aspx?DoAction=ModifyProduct&ProductID=" & id & "&PortalID=0"), "frmProduct", New Dictionary(Of String, String))
        Assert.Equal("Large", CStr(site.Scalar("SELECT OptionName FROM CustomFieldOptions WHERE OptionID=773")))
        Assert.Equal(1.5, CDbl(site.Scalar("SELECT Price FROM CustomFieldOptions WHERE OptionID=773")))
        Assert.Equal("lbs", CStr(site.Scalar("SELECT WeightType FROM ShopProducts WHERE ProductID=" & id)))
        Assert.Equal("43", CStr(site.Scalar("SELECT NewsletID FROM ShopProducts WHERE ProductID=" & id)))
    End Sub

    <Fact>
    Public Sub ANewInvoiceTheAdminSavesPaidIsAddedToVTiger()
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        ' The setup page is kept as loaded, so the Finally block can submit it unchanged to put
        ' the settings back.
        Dim setup As String = admin.Get("cwadmin/admsetup.aspx?ModuleID=53")
        admin.Submit(setup, "SetupForm", New Dictionary(Of String, String) From {{"vTigerURL", "http://invoices.example/vtiger/"}, {"vTigerPass", "vtpass"}, {"vTigerInvoices", "Yes"}})
        Try
            ' Add Invoice, Add User (the picker fills UserID), Paid, Save.
            Dim form As String = admin.Follow(admin.Get("cwadmin/adminvoices.aspx"), "Add Invoice")
            Dim invoice As String = Regex.Match(form, "name=""InvoiceID"" value=""(\d+)""").Groups(1).Value
            ' The admin's own id fills UserID, and the status is set to paid.
            admin.Submit(form, "frmProduct", New Dictionary(Of String, String) From {{"UserID", CStr(site.Scalar("SELECT UserID FROM Members WHERE Username='admin'"))}, {"OrderStatus", "1"}})
            Assert.Equal(1, CInt(site.Scalar("SELECT OrderStatus FROM Invoices WHERE InvoiceID=" & invoice)))
            Using client As New WebClient()
                client.Proxy = Nothing
                ' The proxy log shows the invoice posted to the CRM's service script.
                Assert.Contains("POST http://invoices.example/vtiger/vtigerservice.php", client.DownloadString("http://127.0.0.1:" & File.ReadAllText(Path.Combine(site.WorkDir, "run", "gateways.log")).Replace("READY", "").Trim() & "/log"))
            End Using
            ' Marked paid again from the list, the page shows the list, not what went to the CRM.
            admin.Post("cwadmin/adminvoices.aspx?PortalID=0", "DoAction=MarkNotPaid&InvoiceID=" & invoice)
            ' The list's MarkPaid returns the invoice list.
            Assert.DoesNotContain("AddInvoice", admin.Post("cwadmin/adminvoices.aspx?PortalID=0", "DoAction=MarkPaid&InvoiceID=" & invoice))
        Finally
            ' The setup page fetched before the change is submitted again with nothing altered,
            ' which restores the earlier values.
            admin.Submit(setup, "SetupForm", New Dictionary(Of String, String))
        End Try
    End Sub

    <Fact>
    Public Sub TheInvoiceFormStoresEachAddedProductsOwnFlagsAndAnEmptyInvoiceIsDeleted()
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        Dim larch As String = Product(admin, "Larch", "10", "0")
        ' Only Larch gets a recurring price.
        admin.Submit(admin.Get("cwadmin/admshopmall.aspx?DoAction=ModifyProduct&ProductID=" & larch & "&PortalID=0"), "frmProduct", New Dictionary(Of String, String) From {{"RecurringPrice", "9.95"}})
        Dim rowan As String = Product(admin, "Rowan", "5", "0")
        Dim alder As String = Product(admin, "Alder", "7", "0")
        ' Only Alder is kept out of affiliate pay.
        admin.Submit(admin.Get("cwadmin/admshopmall.aspx?DoAction=ModifyProduct&ProductID=" & alder & "&PortalID=0"), "frmProduct", New Dictionary(Of String, String) From {{"ExcludeAffiliate", "1"}})
        ' Add Invoice, Add User, Add Product three times (the picker adds ",<id>" each), Save.
        Dim user As String = CStr(site.Scalar("SELECT UserID FROM Members WHERE Username='admin'"))
        Dim form As String = admin.Follow(admin.Get("cwadmin/adminvoices.aspx"), "Add Invoice")
        Dim invoice As String = Regex.Match(form, "name=""InvoiceID"" value=""(\d+)""").Groups(1).Value
        ' AddedProducts starts with a comma, as the picker builds it: ",larch,rowan,alder".
        admin.Submit(form, "frmProduct", New Dictionary(Of String, String) From {{"UserID", user}, {"AddedProducts", "," & larch & "," & rowan & "," & alder}})
        ' Only the larch recurs, only the alder is kept out of affiliate pay.
        Dim line As String = " FROM Invoices_Products WHERE InvoiceID=" & invoice & " AND ProductID="
        Assert.True(CBool(site.Scalar("SELECT isRecurring" & line & larch)))
        Assert.False(CBool(site.Scalar("SELECT isRecurring" & line & rowan)))
        Assert.False(CBool(site.Scalar("SELECT ExcludeAffiliate" & line & larch)))
        Assert.True(CBool(site.Scalar("SELECT ExcludeAffiliate" & line & alder)))
        ' An invoice saved without products is deleted from the list like any other.
        form = admin.Follow(admin.Get("cwadmin/adminvoices.aspx"), "Add Invoice")
        Dim empty As String = Regex.Match(form, "name=""InvoiceID"" value=""(\d+)""").Groups(1).Value
        ' A second invoice is saved with a user but no products.
        admin.Submit(form, "frmProduct", New Dictionary(Of String, String) From {{"UserID", user}})
        ' The empty invoice is still stored.
        Assert.Equal(1, CInt(site.Scalar("SELECT COUNT(*) FROM Invoices WHERE InvoiceID=" & empty)))
        admin.Post("cwadmin/adminvoices.aspx?PortalID=0", "DoAction=DeleteOrders&InvoiceID=" & empty)
        ' DeleteOrders removes it like any other invoice.
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM Invoices WHERE InvoiceID=" & empty)))
    End Sub

    <Fact>
    Public Sub AnotherModulesItemIsTaxedOnItsQuantityAndANegativeQuantityTakesItOut()
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        admin.Post("cwadmin/admshopcart.aspx?DoAction=TaxSave", "TaxID=&TaxName=Maine+Tax&TaxPercent=10&State=Maine")
        Dim buyer As Browser = Member("mona", "&State=Maine")
        ' A library download's Purchase address (Add_Cart_Item), then 3 of it in the cart's Qty box.
        buyer.Get("addcart.aspx?Item=Field+guide&Quantity=1&Price=10&RecurringPrice=0&RecurringCycle=1m&ModuleID=10")
        Dim html As String = buyer.Get("viewcart.aspx")
        ' The line's quantity box name is its line id.
        Dim line As String = Regex.Match(html, "name=""(\d+)"" id=""Product\d+""").Groups(1).Value
        ' The quantity is set to 3 through the cart's update form.
        buyer.Submit(html, "frmUpdate", New Dictionary(Of String, String) From {{line, "3"}})
        ' 3 x 10 and 10% tax on it: $3.00 tax and $33.00 in the cart and the invoice list alike.
        html = buyer.Get("viewcart.aspx")
        Assert.Contains("$3.00", html)
        Assert.Contains("$33.00", html)
        ' The invoice list shows the same 33.00 for this cart.
        Assert.Matches(Cart("mona") & "</td>(.|\n)*?\$33\.00", admin.Get("cwadmin/adminvoices.aspx"))
        ' A negative quantity takes the line out, as 0 does.
        buyer.Submit(html, "frmUpdate", New Dictionary(Of String, String) From {{line, "-2"}})
        ' The line row is deleted.
        Assert.Equal(0, CInt(site.Scalar("SELECT COUNT(*) FROM Invoices_Products WHERE InvoiceProductID=" & line)))
    End Sub

    <Fact>
    Public Sub CartUpdatesKeepTheDiscountOfACodeWhoseLastUseTheCartTook()
        Dim admin As Browser = site.LoggedIn("admin", "Secret1")
        ' ELM1 allows a single use and takes 5 off.
        admin.Post("cwadmin/admdiscounts.aspx?DoAction=DiscountSave", "NewRec=Y&CatID=0&DiscountCode=ELM1&CompanyName=Elm&Quantity=1&PriceType=0&MarkOff=5&ExpireDate=2040-01-01&PortalID=0")
        Dim guest As New Browser(site)
        guest.Post("addcart.aspx", "ProductID=" & Product(admin, "Beechnut", "20", "0") & "&ModuleID=41&Quantity=1")
        guest.Get("viewcart.aspx?Discount=Yes&DiscountCode=ELM1")
        ' Two updates to 2 nuts: 2 x 20 less 5 each time, and the code's one use is taken once.
        For i As Integer = 1 To 2
            Dim html As String = guest.Get("viewcart.aspx")
            ' The line id is read fresh from each page before the quantity is set to 2.
            guest.Submit(html, "frmUpdate", New Dictionary(Of String, String) From {{Regex.Match(html, "name=""(\d+)"" id=""Product\d+""").Groups(1).Value, "2"}})
        Next
        ' 2 × 20 − 5 = 35: the discount stays after both updates.
        Assert.Contains("$35.00", guest.Get("viewcart.aspx"))
        ' The code's single use drops from 1 to 0 and no further.
        Assert.Equal(0, CInt(site.Scalar("SELECT Quantity FROM DiscountSystem WHERE DiscountCode='ELM1'")))
    End Sub

End Class
