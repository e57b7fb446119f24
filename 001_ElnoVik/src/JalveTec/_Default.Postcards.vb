Imports System.Web.Mail
Imports System.Web.UI.Page
Imports System.Drawing.Imaging
Imports System.Exception

Namespace JalveTec
Partial Public Class _Default


    ''' <summary>
    ''' Adds the twelve stock e-card categories and their numbered card images, and records each
    ''' image under GetUserID. Each category is checked by name on its own, so a portal that already
    ''' has some of them gets only the missing ones. On a fresh database this inserts 12 category
    ''' rows and 84 card rows (6+8+10+8+8+12+8+4+6+6+4+4). It calls GetIdentity 96 times, once per
    ''' row.
    ''' </summary>
    Public Sub Postcards_Default_Cards(ByVal GetUserID As String)

        ' Overwritten for every card. Each value is used in the card's INSERT and then passed
        ' straight to Upload_Save_Record, before the next card replaces it.
        Dim GetCardID As String = ""
        ' Holds the CatID of the category block being filled. It still holds the previous block's
        ' value when a category is skipped, but a skipped block never reads it.
        Dim GetCatID As String = ""
        ' This value goes only to Upload_Save_Record. The PostcardsCat and Postcards rows written
        ' here always carry PortalID '0' instead, so changing one does not change the other.
        Dim GetPortalID As String = "51"


        ' The existence check matches the exact CategoryName text. A category renamed in the table
        ' no longer matches, and the next run would add a second category with a fresh set of
        ' cards under this name.
        RS = control.ExecuteSQL(1, "SELECT * FROM PostcardsCat WHERE CategoryName='Anniversary'")

        ' Only an empty result leads to seeding, so repeat runs add nothing for this category.
        ' Once the category row exists, no cards are added for it, so a run that stops partway
        ' leaves this category with fewer cards.
        If RS.Tables(0).Rows.Count = 0 Then

            ' The category ID is generated here rather than by the database, because every card
            ' insert below must carry the same CatID.
            GetCatID = modIdentity.GetIdentity()

            ' The category row is written before any of its cards, so each card refers to a CatID
            ' that is already stored.
            control.ExecuteSQL(0, "INSERT INTO PostcardsCat (CatID,CategoryName,PortalID) VALUES('" & GetCatID & "','Anniversary','0')")

            ' Each card takes a new identity before its row is written. Upload_Save_Record then
            ' receives that same CardID, which ties the image record to the card.
            GetCardID = modIdentity.GetIdentity()
            ' DateAdded comes from concatenating DateTime.Now into the statement, so the stored
            ' text follows the current culture's date format. Each card reads the clock on its
            ' own, so cards in one category can differ by a few ticks. SentCount starts at '0' for
            ' every stock card.
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            ' The image record is saved only after its Postcards row exists. The file name's
            ' prefix ("postcard_Anniversary_") and two-digit number (01–06 here) name the stock
            ' image for this card.
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_Anniversary_01.gif", GetUserID)

            ' Card 02 differs from card 01 only in its file number. GetCatID is not reassigned
            ' inside a block, so all six Anniversary rows share the CatID from the category
            ' insert.
            GetCardID = modIdentity.GetIdentity()
            ' Of the three ids in this statement, only CardID changes between the rows of a block.
            ' CatID is the block's value and PortalID is the literal '0'.
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            ' Every Upload_Save_Record call in the method passes its arguments in the same order:
            ' GetPortalID, the CardID just inserted, the file name, and the caller's GetUserID.
            ' GetUserID is passed on unchecked.
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_Anniversary_02.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            ' Nothing in the method catches exceptions. If any query or save throws, every later
            ' card and category is left unchecked until the next run.
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_Anniversary_03.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_Anniversary_04.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            ' By card 05 this block has made six GetIdentity calls: one for the category and five
            ' for cards.
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_Anniversary_05.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            ' This is the last Anniversary card, which closes the block at 6 cards and 7
            ' GetIdentity calls. On a fresh database, the running totals for the method start from
            ' these numbers.
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_Anniversary_06.gif", GetUserID)

        End If

        ' RS is released after every category and reassigned by the next SELECT. The Rows.Count
        ' check must stay between the query and this call.
        RS.Dispose()


        ' Same pattern as above: check by name, then insert the category and 8 cards,
        ' postcard_baby_01 to _08. The file prefix "baby" differs from the category name "Babies".
        RS = control.ExecuteSQL(1, "SELECT * FROM PostcardsCat WHERE CategoryName='Babies'")

        ' Seeding depends only on whether any row matches the name. The SELECT does not filter on
        ' PortalID, so an existing 'Babies' row under any portal skips this block.
        If RS.Tables(0).Rows.Count = 0 Then

            ' A new CatID replaces the Anniversary one. Without this reassignment, the Babies
            ' cards would be filed under the previous category.
            GetCatID = modIdentity.GetIdentity()
            ' The category row stores the name exactly as the SELECT above checks it, which is
            ' what lets the next run find it. Only CatID, CategoryName and PortalID are set, so
            ' any other columns take the table's defaults.
            control.ExecuteSQL(0, "INSERT INTO PostcardsCat (CatID,CategoryName,PortalID) VALUES('" & GetCatID & "','Babies','0')")
            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_baby_01.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_baby_02.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_baby_03.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            ' File numbers run 01 to 08 without gaps. Each number is typed into its own line, so a
            ' copied line needs its number changed by hand.
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_baby_04.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_baby_05.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_baby_06.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_baby_07.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            ' When both blocks run on a fresh database, this eighth Babies card brings the method
            ' to 14 cards and 16 GetIdentity calls.
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_baby_08.gif", GetUserID)

        End If

        ' RS is disposed whether or not the block ran, because the SELECT assigned it in either
        ' case.
        RS.Dispose()


        ' Birthday is the only block with 10 cards, postcard_bday_01 to _10. Numbers 01–09 keep
        ' the leading zero and 10 has two digits, so every name keeps the same width.
        RS = control.ExecuteSQL(1, "SELECT * FROM PostcardsCat WHERE CategoryName='Birthday'")

        ' Each category check stands on its own. Birthday is seeded even when Anniversary and
        ' Babies were skipped, and skipping Birthday does not affect the blocks after it.
        If RS.Tables(0).Rows.Count = 0 Then

            ' Birthday uses 11 GetIdentity calls, one for the category and ten for its cards.
            GetCatID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO PostcardsCat (CatID,CategoryName,PortalID) VALUES('" & GetCatID & "','Birthday','0')")
            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_bday_01.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_bday_02.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            ' Like every card, this one is written in three steps: a new CardID, the Postcards
            ' row, then the image record. The next card does not start until all three have
            ' returned.
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_bday_03.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_bday_04.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_bday_05.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            ' The row insert discards the return value of ExecuteSQL with mode 0. Only the mode 1
            ' SELECT calls have their result kept, in RS.
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_bday_06.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_bday_07.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_bday_08.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_bday_09.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            ' Card 10 ends Birthday. On a fresh database the running totals are now 24 cards and
            ' 27 GetIdentity calls.
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_bday_10.gif", GetUserID)

        End If

        ' This Dispose follows the Birthday check just as the earlier ones do, so no two result
        ' sets are held at once.
        RS.Dispose()


        ' Friendship seeds 8 cards, named with the short prefix "postcard_friend_" rather than the
        ' category name.
        RS = control.ExecuteSQL(1, "SELECT * FROM PostcardsCat WHERE CategoryName='Friendship'")

        ' Only the row count is read from the SELECT; the matching row's columns are never used. A
        ' single match is enough to skip the block.
        If RS.Tables(0).Rows.Count = 0 Then

            ' The Friendship CatID is taken fresh, so it cannot collide with the three CatIDs
            ' produced earlier in this call.
            GetCatID = modIdentity.GetIdentity()
            ' The category insert comes before any Friendship card, matching the order used in
            ' every other block.
            control.ExecuteSQL(0, "INSERT INTO PostcardsCat (CatID,CategoryName,PortalID) VALUES('" & GetCatID & "','Friendship','0')")
            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_friend_01.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_friend_02.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_friend_03.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_friend_04.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            ' Cards 01 to 08 all reuse GetCatID from this block's category insert. Only GetCardID
            ' and the file number change from one card to the next.
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_friend_05.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_friend_06.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_friend_07.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            ' With Friendship seeded, a fresh run reaches 32 cards and 36 GetIdentity calls.
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_friend_08.gif", GetUserID)

        End If

        ' Releases the Friendship result before Get Well is queried.
        RS.Dispose()


        ' The name contains a space and must match exactly, space included, in both this check and
        ' the insert below. Its 8 cards use the prefix "postcard_well_".
        RS = control.ExecuteSQL(1, "SELECT * FROM PostcardsCat WHERE CategoryName='Get Well'")

        ' Because the match is exact, a stored 'Get well' or 'GetWell' does not count, and this
        ' block would add a new 'Get Well' category alongside it.
        If RS.Tables(0).Rows.Count = 0 Then

            ' Get Well takes 9 GetIdentity calls, one for the category and eight for its cards.
            GetCatID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO PostcardsCat (CatID,CategoryName,PortalID) VALUES('" & GetCatID & "','Get Well','0')")
            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_well_01.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_well_02.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_well_03.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            ' After this card, four of the block's eight Get Well rows exist. A stop here would
            ' leave the category with exactly these four, and no later run adds the rest.
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_well_04.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_well_05.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_well_06.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_well_07.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            ' After the eighth Get Well card, a fresh run has written 40 cards and made 45
            ' GetIdentity calls.
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_well_08.gif", GetUserID)

        End If

        ' Released before the Holidays query reassigns RS.
        RS.Dispose()


        ' Holidays is the largest block, with 12 cards from postcard_holiday_01 to _12. The
        ' category name is plural, but the file prefix is singular.
        RS = control.ExecuteSQL(1, "SELECT * FROM PostcardsCat WHERE CategoryName='Holidays'")

        ' Holidays starts from running totals of 40 cards and 45 calls on a fresh database. It is
        ' the only block that adds 12 cards.
        If RS.Tables(0).Rows.Count = 0 Then

            ' Holidays needs 13 GetIdentity calls in all, the most of any block.
            GetCatID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO PostcardsCat (CatID,CategoryName,PortalID) VALUES('" & GetCatID & "','Holidays','0')")
            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_holiday_01.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_holiday_02.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_holiday_03.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_holiday_04.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            ' Card 05 of 12. The remaining seven follow the same three-step pattern with file
            ' numbers 06 to 12.
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_holiday_05.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_holiday_06.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_holiday_07.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_holiday_08.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            ' Card 09 still keeps its leading zero. Cards 10 to 12 are the only two-digit numbers
            ' in this block.
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_holiday_09.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_holiday_10.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_holiday_11.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            ' Card 12 closes Holidays. A fresh run now stands at 52 cards and 58 GetIdentity
            ' calls.
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_holiday_12.gif", GetUserID)

        End If

        ' Releases the Holidays result before Love is checked.
        RS.Dispose()


        ' Love seeds 8 cards. Its file prefix matches the category name in lower case.
        RS = control.ExecuteSQL(1, "SELECT * FROM PostcardsCat WHERE CategoryName='Love'")

        ' As with every block, an existing 'Love' row means nothing is added here, whether it has
        ' all eight cards, fewer, or none.
        If RS.Tables(0).Rows.Count = 0 Then

            ' Love takes 9 GetIdentity calls: one category and eight cards.
            GetCatID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO PostcardsCat (CatID,CategoryName,PortalID) VALUES('" & GetCatID & "','Love','0')")
            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_love_01.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_love_02.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_love_03.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_love_04.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_love_05.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_love_06.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_love_07.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            ' After the eighth Love card, the fresh-run totals are 60 cards and 67 GetIdentity
            ' calls.
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_love_08.gif", GetUserID)

        End If

        ' Released before Miss You is queried.
        RS.Dispose()


        ' The name contains a space, and its four cards use the prefix "postcard_miss_". Miss You,
        ' Thank You and Wedding each seed only 4 cards.
        RS = control.ExecuteSQL(1, "SELECT * FROM PostcardsCat WHERE CategoryName='Miss You'")

        ' Miss You is one of three four-card blocks. On a fresh database it takes 5 GetIdentity
        ' calls.
        If RS.Tables(0).Rows.Count = 0 Then

            GetCatID = modIdentity.GetIdentity()
            ' The name is stored with the same single space the SELECT above matches on.
            control.ExecuteSQL(0, "INSERT INTO PostcardsCat (CatID,CategoryName,PortalID) VALUES('" & GetCatID & "','Miss You','0')")
            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_miss_01.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_miss_02.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_miss_03.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            ' After the fourth Miss You card, a fresh run has 64 cards and 72 GetIdentity calls.
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_miss_04.gif", GetUserID)

        End If

        ' Releases the Miss You result before the Pets check.
        RS.Dispose()


        ' Pets seeds 6 cards with the singular prefix "postcard_pet_".
        RS = control.ExecuteSQL(1, "SELECT * FROM PostcardsCat WHERE CategoryName='Pets'")

        ' Pets adds 6 cards and 7 GetIdentity calls when its name is not found.
        If RS.Tables(0).Rows.Count = 0 Then

            GetCatID = modIdentity.GetIdentity()
            ' Like every category row in this method, Pets is stored with PortalID '0', not the
            ' GetPortalID value passed to Upload_Save_Record.
            control.ExecuteSQL(0, "INSERT INTO PostcardsCat (CatID,CategoryName,PortalID) VALUES('" & GetCatID & "','Pets','0')")
            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_pet_01.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_pet_02.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_pet_03.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_pet_04.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_pet_05.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            ' This ends Pets. A fresh run now totals 70 cards and 79 GetIdentity calls.
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_pet_06.gif", GetUserID)

        End If

        ' Releases the Pets result before Sorry reassigns RS.
        RS.Dispose()

        ' Sorry seeds 6 cards. Its prefix matches the category name in lower case.
        RS = control.ExecuteSQL(1, "SELECT * FROM PostcardsCat WHERE CategoryName='Sorry'")

        ' Sorry is checked by exact name like the others and adds 6 cards when missing.
        If RS.Tables(0).Rows.Count = 0 Then

            ' A new CatID for Sorry. Its six cards all use this value, not the Pets CatID still
            ' held before this line.
            GetCatID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO PostcardsCat (CatID,CategoryName,PortalID) VALUES('" & GetCatID & "','Sorry','0')")
            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_sorry_01.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_sorry_02.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_sorry_03.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_sorry_04.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_sorry_05.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            ' After the sixth Sorry card, a fresh run has written 76 cards and made 86 GetIdentity
            ' calls.
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_sorry_06.gif", GetUserID)

        End If

        ' Released before the Thank You query.
        RS.Dispose()

        ' The name contains a space, and its 4 cards use the prefix "postcard_thanks_". The check
        ' and the insert must spell the name the same way, or each run adds another "Thank You"
        ' category.
        RS = control.ExecuteSQL(1, "SELECT * FROM PostcardsCat WHERE CategoryName='Thank You'")

        ' Thank You adds 4 cards and takes 5 GetIdentity calls when missing.
        If RS.Tables(0).Rows.Count = 0 Then

            GetCatID = modIdentity.GetIdentity()
            ' The stored name 'Thank You' matches the SELECT text character for character.
            control.ExecuteSQL(0, "INSERT INTO PostcardsCat (CatID,CategoryName,PortalID) VALUES('" & GetCatID & "','Thank You','0')")
            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_thanks_01.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_thanks_02.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_thanks_03.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            ' After the fourth Thank You card, the fresh-run totals are 80 cards and 91
            ' GetIdentity calls.
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_thanks_04.gif", GetUserID)

        End If

        ' Releases the Thank You result before the final Wedding check.
        RS.Dispose()


        ' Wedding is the last block, with 4 cards. Adding a category means adding a block like
        ' this one: a name check, a category insert, then one identity, one row and one image
        ' record per card, all sharing the block's CatID.
        RS = control.ExecuteSQL(1, "SELECT * FROM PostcardsCat WHERE CategoryName='Wedding'")

        ' Wedding is checked last. Skipping it leaves every earlier block's outcome unchanged,
        ' because no block reads another's result.
        If RS.Tables(0).Rows.Count = 0 Then

            ' Wedding takes the final 5 GetIdentity calls: one category and four cards.
            GetCatID = modIdentity.GetIdentity()
            ' The last category insert of the method, again with PortalID '0'.
            control.ExecuteSQL(0, "INSERT INTO PostcardsCat (CatID,CategoryName,PortalID) VALUES('" & GetCatID & "','Wedding','0')")
            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_wedding_01.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_wedding_02.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_wedding_03.gif", GetUserID)

            GetCardID = modIdentity.GetIdentity()
            control.ExecuteSQL(0, "INSERT INTO Postcards (CardID,CatID,PortalID,DateAdded,SentCount) VALUES('" & GetCardID & "','" & GetCatID & "','0','" & System.DateTime.Now & "','0')")
            ' With Wedding's fourth card, a fresh database reaches the full 84 cards under 12
            ' categories. The method has then made 96 GetIdentity calls, counted as 12 categories
            ' plus 84 cards.
            cComponent.Upload_Save_Record(GetPortalID, GetCardID, "postcard_wedding_04.gif", GetUserID)

        End If

        ' Releases the last result set. No other result set is open at this point, because each
        ' earlier block released its own before the next query.
        RS.Dispose()

    End Sub

End Class
End Namespace
