Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Collections
Imports System.Web.UI.WebControls

Public Class clsClasses

    ''' <summary>
    ''' Database access object shared by every method. Calls whose first argument is 1 return a
    ''' DataSet that the caller reads rows from; calls with 0 run the statement and ignore the
    ''' result.
    ''' </summary>
    Dim control As New clsDBOpen
    ''' <summary>
    ''' Helper object for reading request values, escaping text for SQL, building form and table
    ''' HTML, translating labels and formatting values. Every page method builds its markup through
    ''' it.
    ''' </summary>
    Dim component As New clsFunctions

    Const GetModuleID As Long = 0

    ''' <summary>
    ''' Builds the HTML list of access classes, one row per class, with a Private flag and up to
    ''' four pricing plans. Plans are stored as ShopProducts rows whose ModelNumber is
    ''' "&lt;plan&gt;-&lt;class ID&gt;" with ModuleID '38'. For example, plan 3 of class 12 is
    ''' ModelNumber '3-12'. Each row links to the ModifyClass action, and the returned string is the
    ''' finished form.
    ''' </summary>
    Public Function ADM_Classes_Manage() As String
        Dim TitleList As ArrayList
        Dim ScriptList As ArrayList
        Dim Level As Long
        Dim LevelSplit() As String
        Dim Indent As String
        Dim recurring As String
        Dim path As String
        Dim x As Integer
        Dim rst As DataSet
        Dim rstProduct As DataSet
        Dim StrSQL As String

        Dim sbTmp As New StringBlock
        x = 0
        recurring = ""
        Indent = ""
        LevelSplit = Nothing
        Level = 0
        StrSQL = ""
        path = ""

        TitleList = New ArrayList
        ScriptList = New ArrayList

        rst = New DataSet
        ' Every class is listed, sorted by name. Zero rows produce just the header row inside the
        ' form.
        rst = control.ExecuteSQL(1, "SELECT * FROM AccessClasses ORDER BY ClassName")

        ' The form posts back to the same admin page with the current portal, so the DeleteClasses
        ' action registered below receives the checked ClassID values.
        sbTmp.send(component.startForm("/cwadmin/admclasses.aspx?PortalID=" & component.intPortalID, "Classes"))

        ' TitleList and ScriptList are parallel lists: the title at index 0 is shown for the
        ' action name at index 0. Adding an action means adding to both lists in the same order.
        TitleList.Add("Delete Classes")
        ScriptList.Add("DeleteClasses")
        sbTmp.send(component.drawFilterTable(TitleList, ScriptList, "Classes"))

        sbTmp.send(component.startTable())
        ' The "7" passed here matches the seven columns drawn below: checkbox, name, private, and
        ' four plans. Change it whenever a column is added or removed.
        sbTmp.send(component.drawTitleBar("Manage Access Classes", "7"))
        sbTmp.send(component.startRow())
        ' The header checkbox passes its own checked state to the page script boxcheck for the
        ' whole form, so one click sets every row's ClassID box to match.
        sbTmp.send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
        sbTmp.send(component.drawColumn(2, 0, "Class Name", True))
        sbTmp.send(component.drawColumn(3, 0, "Private", True))

        sbTmp.send(component.drawColumn(4, 0, "Pricing Plan 1", True))
        sbTmp.send(component.drawColumn(5, 0, "Pricing Plan 2", True))
        sbTmp.send(component.drawColumn(6, 0, "Pricing Plan 3", True))
        sbTmp.send(component.drawColumn(7, 0, "Pricing Plan 4", True))

        sbTmp.send(component.endRow())


        rstProduct = New DataSet

        ' x counts data rows from 1 and is passed to startRow and drawColumn. The header row above
        ' uses 0 for the same argument.
        For Each r As DataRow In rst.Tables(0).Rows
            x = x + 1

            ' Each text cell links to this URL, which opens the ModifyClass editor for the row's
            ' class.
            path = "/cwadmin/admclasses.aspx?PortalID=" & component.intPortalID & "&ClassID=" & component.openNull(r("ID")) & "&DoAction=ModifyClass"

            sbTmp.send(component.startRow(x))

            ' Only classes with an ID above 2 get a delete checkbox. IDs 1 and 2 get an empty
            ' cell, which matches the ID > 2 check in ADM_Classes_Delete.
            If Val(component.openNull(r("ID"))) > 2 Then
                sbTmp.send(component.drawColumn(1, x, component.insCheckbox("ClassID", component.openNull(r("ID")), "", "", ""), False))
            Else
                sbTmp.send(component.drawColumn(1, x, "", False))
            End If

            sbTmp.send(component.drawColumn(2, x, component.openNull(r("ClassName")), False,,, path))
            ' IIf evaluates both LangText calls before choosing, so both translations are always
            ' looked up. The column shows Yes when PrivateClass is true.
            sbTmp.send(component.drawColumn(3, x, IIf(component.openBoolean(r("PrivateClass")), component.LangText("Yes"), component.LangText("No")), False,,, path))

            ' Plan 1 for this class is found by ModelNumber '1-<ID>'. If no product exists, the
            ' cell shows N/A, which is also what happens when both of the plan's prices were saved
            ' as zero.
            StrSQL = "SELECT * FROM ShopProducts WHERE ModelNumber='1-" & component.openNull(r("ID"), True) & "' AND ModuleID='38'"
            rstProduct = control.ExecuteSQL(1, StrSQL)
            If rstProduct.Tables(0).Rows.Count = 0 Then
                sbTmp.send(component.drawColumn(4, x, component.LangText("N/A"), False,,, path))
            Else
                ' The four cycle codes map to the word shown after "every". recurring is not
                ' cleared between plans or rows, so a cycle code other than 1m, 3m, 6m or 1y shows
                ' whatever word the previous plan set.
                If component.openNull(rstProduct.Tables(0).Rows(0)("RecurringCycle")) = "1m" Then
                    recurring = " month"
                End If

                If component.openNull(rstProduct.Tables(0).Rows(0)("RecurringCycle")) = "3m" Then
                    recurring = " 3 months"
                End If

                If component.openNull(rstProduct.Tables(0).Rows(0)("RecurringCycle")) = "6m" Then
                    recurring = " 6 months"
                End If

                If component.openNull(rstProduct.Tables(0).Rows(0)("RecurringCycle")) = "1y" Then
                    recurring = " year"
                End If

                ' Only the first matching product row is used. For UnitPrice 10, RecurringPrice 5
                ' and cycle 3m, the cell reads roughly "Setup: <10 formatted> Recurring: <5
                ' formatted> every  3 months". The double space comes from the extra " " joined
                ' before the leading space in recurring.
                sbTmp.send(component.drawColumn(4, x, component.LangText("Setup") & ": " & component.Format_Currency(component.openNull(rstProduct.Tables(0).Rows(0)("UnitPrice"))) & " " & component.LangText("Recurring") & ": " & component.Format_Currency(component.openNull(rstProduct.Tables(0).Rows(0)("RecurringPrice"))) & " " & component.LangText("every") & " " & recurring, False,,, path))
            End If

            ' The plan's DataSet is released before the variable is reused for the next plan
            ' query.
            rstProduct.Dispose()

            ' Same lookup and formatting as plan 1, using prefix '2-' and filling column 5.
            StrSQL = "SELECT * FROM ShopProducts WHERE ModelNumber='2-" & component.openNull(r("ID"), True) & "' AND ModuleID='38'"
            rstProduct = control.ExecuteSQL(1, StrSQL)
            If rstProduct.Tables(0).Rows.Count = 0 Then
                sbTmp.send(component.drawColumn(5, x, component.LangText("N/A"), False,,, path))
            Else
                If component.openNull(rstProduct.Tables(0).Rows(0)("RecurringCycle")) = "1m" Then
                    recurring = " month"
                End If

                If component.openNull(rstProduct.Tables(0).Rows(0)("RecurringCycle")) = "3m" Then
                    recurring = " 3 months"
                End If

                If component.openNull(rstProduct.Tables(0).Rows(0)("RecurringCycle")) = "6m" Then
                    recurring = " 6 months"
                End If

                If component.openNull(rstProduct.Tables(0).Rows(0)("RecurringCycle")) = "1y" Then
                    recurring = " year"
                End If

                sbTmp.send(component.drawColumn(5, x, component.LangText("Setup") & ": " & component.Format_Currency(component.openNull(rstProduct.Tables(0).Rows(0)("UnitPrice"))) & " " & component.LangText("Recurring") & ": " & component.Format_Currency(component.openNull(rstProduct.Tables(0).Rows(0)("RecurringPrice"))) & " " & component.LangText("every") & " " & recurring, False,,, path))
            End If

            rstProduct.Dispose()

            ' Same lookup as plan 1, using prefix '3-' and filling column 6.
            StrSQL = "SELECT * FROM ShopProducts WHERE ModelNumber='3-" & component.openNull(r("ID"), True) & "' AND ModuleID='38'"
            rstProduct = control.ExecuteSQL(1, StrSQL)
            If rstProduct.Tables(0).Rows.Count = 0 Then
                sbTmp.send(component.drawColumn(6, x, component.LangText("N/A"), False,,, path))
            Else
                If component.openNull(rstProduct.Tables(0).Rows(0)("RecurringCycle")) = "1m" Then
                    recurring = " month"
                End If

                If component.openNull(rstProduct.Tables(0).Rows(0)("RecurringCycle")) = "3m" Then
                    recurring = " 3 months"
                End If

                If component.openNull(rstProduct.Tables(0).Rows(0)("RecurringCycle")) = "6m" Then
                    recurring = " 6 months"
                End If

                If component.openNull(rstProduct.Tables(0).Rows(0)("RecurringCycle")) = "1y" Then
                    recurring = " year"
                End If

                sbTmp.send(component.drawColumn(6, x, component.LangText("Setup") & ": " & component.Format_Currency(component.openNull(rstProduct.Tables(0).Rows(0)("UnitPrice"))) & " " & component.LangText("Recurring") & ": " & component.Format_Currency(component.openNull(rstProduct.Tables(0).Rows(0)("RecurringPrice"))) & " " & component.LangText("every") & " " & recurring, False,,, path))
            End If

            rstProduct.Dispose()

            ' Same lookup as plan 1, using prefix '4-' and filling column 7.
            StrSQL = "SELECT * FROM ShopProducts WHERE ModelNumber='4-" & component.openNull(r("ID"), True) & "' AND ModuleID='38'"
            rstProduct = control.ExecuteSQL(1, StrSQL)
            If rstProduct.Tables(0).Rows.Count = 0 Then
                sbTmp.send(component.drawColumn(7, x, component.LangText("N/A"), False,,, path))
            Else
                If component.openNull(rstProduct.Tables(0).Rows(0)("RecurringCycle")) = "1m" Then
                    recurring = " month"
                End If

                If component.openNull(rstProduct.Tables(0).Rows(0)("RecurringCycle")) = "3m" Then
                    recurring = " 3 months"
                End If

                If component.openNull(rstProduct.Tables(0).Rows(0)("RecurringCycle")) = "6m" Then
                    recurring = " 6 months"
                End If

                If component.openNull(rstProduct.Tables(0).Rows(0)("RecurringCycle")) = "1y" Then
                    recurring = " year"
                End If

                sbTmp.send(component.drawColumn(7, x, component.LangText("Setup") & ": " & component.Format_Currency(component.openNull(rstProduct.Tables(0).Rows(0)("UnitPrice"))) & " " & component.LangText("Recurring") & ": " & component.Format_Currency(component.openNull(rstProduct.Tables(0).Rows(0)("RecurringPrice"))) & " " & component.LangText("every") & " " & recurring, False,,, path))
            End If

            rstProduct.Dispose()

            sbTmp.send(component.endRow())
        Next r

        sbTmp.send(component.endTable())

        sbTmp.send(component.endForm())
        ' The class list DataSet is released only after the loop, because the loop reads its rows
        ' throughout.
        rst.dispose()

        ' The accumulated StringBlock text is the whole page fragment, including the form and
        ' filter table.
        Return sbTmp.htmlsource

    End Function

    ''' <summary>
    ''' Builds the HTML list of access keys, one row per key, each showing the names of the classes
    ''' whose KeyIDs list contains that key. Rows link to the ModifyKey action, and keys above ID 4
    ''' can be checked for deletion.
    ''' </summary>
    Public Function ADM_Keys_Manage() As String
        Dim TitleList As ArrayList
        Dim ScriptList As ArrayList
        Dim ClassCount As Long
        Dim LevelSplit() As String
        Dim ListAccessClasses As String
        Dim Indent As String
        Dim path As String
        Dim x As Integer
        Dim rst As DataSet
        Dim rstClass As DataSet
        Dim sbTmp As New StringBlock
        x = 0
        Indent = ""
        ListAccessClasses = ""
        LevelSplit = Nothing
        ClassCount = 0
        TitleList = New ArrayList
        ScriptList = New ArrayList
        path = ""

        rst = New DataSet
        ' Every key is listed, sorted by name. With zero keys, only the header row is drawn.
        rst = control.ExecuteSQL(1, "SELECT * FROM AccessKeys ORDER BY KeyName")

        sbTmp.send(component.startForm("/cwadmin/admclasses.aspx?PortalID=" & component.intPortalID, "Keys"))


        TitleList.Add("Delete keys")
        ScriptList.Add("DeleteKeys")
        sbTmp.send(component.drawFilterTable(TitleList, ScriptList, "Keys"))

        sbTmp.send(component.startTable())
        ' The "3" matches the three columns: checkbox, key name and associated classes.
        sbTmp.send(component.drawTitleBar("Manage Access Keys", "3"))
        sbTmp.send(component.startRow())
        sbTmp.send(component.drawColumn(1, 0, component.insCheckbox("checkall", "1", "", "", " onclick=""var x=false;if(this.checked==true)x=true;boxcheck(this.form,x);"""), True))
        sbTmp.send(component.drawColumn(2, 0, "Key Name", True))
        sbTmp.send(component.drawColumn(3, 0, "Associated Classes", True))

        sbTmp.send(component.endRow())
        rstClass = New DataSet
        For Each r As DataRow In rst.Tables(0).Rows
            x = x + 1
            ' Count and list are reset for each key so class names from the previous key do not
            ' carry over.
            ClassCount = 0
            ListAccessClasses = ""

            path = "/cwadmin/admclasses.aspx?PortalID=" & component.intPortalID & "&KeyID=" & component.openNull(r("ID")) & "&DoAction=ModifyKey"
            sbTmp.send(component.startRow(x))

            ' Keys with ID 4 or below get no checkbox, which matches the ID > 4 check in
            ' ADM_Keys_Delete.
            If Val(component.openNull(r("ID"))) > 4 Then
                sbTmp.send(component.drawColumn(1, x, component.insCheckbox("KeyID", component.openNull(r("ID")), "", "", ""), False))
            Else
                sbTmp.send(component.drawColumn(1, x, "", False))
            End If

            sbTmp.send(component.drawColumn(2, x, component.openNull(r("KeyName")), False,,, path))


            ' KeyIDs is a comma-separated list, and the four patterns match the key as the whole
            ' list, the first item, the last item, or a middle item. For key 3, "3", "3,8", "1,3"
            ' and "1,3,4" all match, but "13,4" and "1,34" do not, because each pattern anchors
            ' the ID to commas or to the list ends.
            rstClass = control.ExecuteSQL(1, "SELECT ClassName,KeyIDs FROM AccessClasses WHERE KeyIDs LIKE '" & component.openNull(r("ID"), True) & "' OR KeyIDs LIKE '" & component.openNull(r("ID"), True) & ",%' OR KeyIDs LIKE '%," & component.openNull(r("ID"), True) & "' OR KeyIDs LIKE '%," & component.openNull(r("ID"), True) & ",%' ORDER BY ClassName")
            For Each r1 As DataRow In rstClass.Tables(0).Rows
                ' Builds a comma-joined list of class names in name order. ClassCount only decides
                ' whether a comma goes before the next name. A key used by no class shows an empty
                ' cell.
                ListAccessClasses = ListAccessClasses & IIf(ClassCount > 0, ",", "") & component.openNull(r1("ClassName"))
                ClassCount = ClassCount + 1
            Next r1
            rstClass.Dispose()

            ' The associated-classes cell links to the same ModifyKey URL as the name cell.
            sbTmp.send(component.drawColumn(3, x, ListAccessClasses, False,,, path))

            sbTmp.send(component.endRow())

        Next r
        sbTmp.send(component.endTable())

        sbTmp.send(component.endForm())
        rst.dispose()

        Return sbTmp.htmlsource

    End Function

    ''' <summary>
    ''' Builds the add or edit form for one class, based on the ClassID request value. The form
    ''' holds the name, access keys, private flag, two automatic class-switch rules, four pricing
    ''' plans, a description and optionally portals. It posts to SaveClass, where ADM_Classes_Save
    ''' reads these same field names, so any rename must be made in both places.
    ''' </summary>
    Public Function ADM_Classes_Modify() As String

        Dim sbTmp As New StringBlock
        Dim Title As String = ""
        Dim ClassName As String = ""
        Dim KeyList As String = ""
        Dim content As String = ""

        Dim LoggedDays As String = ""
        Dim LoggedSwitchTo As String = ""
        Dim InDays As String = ""
        Dim InSwitchTo As String = ""
        Dim fPrivate As String = ""
        Dim RecurringCycle1 As String = ""
        Dim RecurringCycle2 As String = ""
        Dim FPrice1 As String = ""
        Dim FPrice2 As String = ""
        Dim PPrice1 As String = ""
        Dim PPrice2 As String = ""

        Dim FPrice3 As String = ""
        Dim FPrice4 As String = ""
        Dim PPrice3 As String = ""
        Dim PPrice4 As String = ""
        Dim RecurringCycle3 As String = ""
        Dim RecurringCycle4 As String = ""

        Dim rst As DataSet
        Dim rstProduct As DataSet

        Dim cycle1_1 As String = ""
        Dim cycle3_1 As String = ""
        Dim cycle6_1 As String = ""
        Dim cycle12_1 As String = ""

        Dim PortalList As String = ""
        Dim StrSQL As String = ""

        ' Classes 1 and 2 (Everyone and Administrator, per the message) cannot be edited. The
        ' browser gets an alert, and the class list is returned in place of the form.
        If component.Request("ClassID", True) = "2" Or component.Request("ClassID", True) = "1" Then
            sbTmp.send("<script type=""text/javascript"" language=""JavaScript"">alert('" & component.LangText("The Everyone or Administrator class can not be modified.") & "')</script>")
            sbTmp.send(ADM_Classes_Manage())
            Return sbTmp.htmlsource
        End If

        rst = New DataSet
        rstProduct = New DataSet
        ' A ClassID that matches no row, including an empty one, puts the form in add mode. The
        ' hidden ClassID then carries that value, and ADM_Classes_Save inserts a new class when it
        ' is not a positive number.
        rst = control.ExecuteSQL(1, "SELECT * FROM AccessClasses WHERE ID='" & component.FixWord(component.Request("ClassID", True)) & "'")
        If rst.Tables(0).Rows.Count = 0 Then
            ' New classes start with keys 1, 3 and 4 preselected and every plan price at "0".
            Title = "Add Class"
            KeyList = "1,3,4"
            FPrice1 = "0"
            PPrice1 = "0"

            FPrice2 = "0"
            PPrice2 = "0"

            FPrice3 = "0"
            PPrice3 = "0"
            FPrice4 = "0"
            PPrice4 = "0"

            ' Default portal value for a new class. It is passed through unchanged, either to
            ' GetPortalList or to the hidden PortalIDs field.
            PortalList = "|-1|"

        Else
            Title = "Edit Class"

            ClassName = component.openNull(rst.Tables(0).Rows(0)("ClassName"))
            KeyList = component.openNull(rst.Tables(0).Rows(0)("KeyIDs"))
            LoggedDays = component.openNull(rst.Tables(0).Rows(0)("LoggedDays"))
            InDays = component.openNull(rst.Tables(0).Rows(0)("InDays"))
            InSwitchTo = component.openNull(rst.Tables(0).Rows(0)("InSwitchTo"))
            LoggedSwitchTo = component.openNull(rst.Tables(0).Rows(0)("LoggedSwitchTo"))
            content = component.openNull(rst.Tables(0).Rows(0)("Description"))
            ' fPrivate holds the attribute text placed inside the PrivateClass checkbox, so an
            ' unchecked box gets an empty string.
            If component.openBoolean(rst.Tables(0).Rows(0)("PrivateClass")) Then
                fPrivate = " checked=""checked"""
            End If

            ' Loads each of the four plans from ShopProducts by ModelNumber prefix. A missing plan
            ' shows prices of 0 and leaves its RecurringCycle empty, which later preselects "1
            ' Month".
            StrSQL = "SELECT * FROM ShopProducts WHERE ModelNumber='1-" & component.FixWord(component.Request("ClassID", True)) & "' AND ModuleID='38'"
            rstProduct = control.ExecuteSQL(1, StrSQL)
            If rstProduct.Tables(0).Rows.Count = 0 Then
                FPrice1 = "0"
                PPrice1 = "0"
            Else
                FPrice1 = component.openNull(rstProduct.Tables(0).Rows(0)("UnitPrice"))
                RecurringCycle1 = component.openNull(rstProduct.Tables(0).Rows(0)("RecurringCycle"))
                PPrice1 = component.openNull(rstProduct.Tables(0).Rows(0)("RecurringPrice"))
            End If
            rstProduct.Dispose()

            StrSQL = "SELECT * FROM ShopProducts WHERE ModelNumber='2-" & component.FixWord(component.Request("ClassID", True)) & "' AND ModuleID='38'"
            rstProduct = control.ExecuteSQL(1, StrSQL)
            If rstProduct.Tables(0).Rows.Count = 0 Then
                FPrice2 = "0"
                PPrice2 = "0"
            Else
                FPrice2 = component.openNull(rstProduct.Tables(0).Rows(0)("UnitPrice"))
                RecurringCycle2 = component.openNull(rstProduct.Tables(0).Rows(0)("RecurringCycle"))
                PPrice2 = component.openNull(rstProduct.Tables(0).Rows(0)("RecurringPrice"))
            End If
            rstProduct.Dispose()

            StrSQL = "SELECT * FROM ShopProducts WHERE ModelNumber='3-" & component.FixWord(component.Request("ClassID", True)) & "' AND ModuleID='38'"
            rstProduct = control.ExecuteSQL(1, StrSQL)
            If rstProduct.Tables(0).Rows.Count = 0 Then
                FPrice3 = "0"
                PPrice3 = "0"
            Else
                FPrice3 = component.openNull(rstProduct.Tables(0).Rows(0)("UnitPrice"))
                RecurringCycle3 = component.openNull(rstProduct.Tables(0).Rows(0)("RecurringCycle"))
                PPrice3 = component.openNull(rstProduct.Tables(0).Rows(0)("RecurringPrice"))
            End If
            rstProduct.Dispose()

            StrSQL = "SELECT * FROM ShopProducts WHERE ModelNumber='4-" & component.FixWord(component.Request("ClassID", True)) & "' AND ModuleID='38'"
            rstProduct = control.ExecuteSQL(1, StrSQL)
            If rstProduct.Tables(0).Rows.Count = 0 Then
                FPrice4 = "0"
                PPrice4 = "0"
            Else
                FPrice4 = component.openNull(rstProduct.Tables(0).Rows(0)("UnitPrice"))
                RecurringCycle4 = component.openNull(rstProduct.Tables(0).Rows(0)("RecurringCycle"))
                PPrice4 = component.openNull(rstProduct.Tables(0).Rows(0)("RecurringPrice"))
            End If
            rstProduct.Dispose()

            ' Portal list stored on the class, used when the portal selector or the hidden
            ' PortalIDs field is drawn.
            PortalList = component.openNull(rst.Tables(0).Rows(0)("PortalIDs"))

        End If
        ' rst is released here. Every value the form needs has already been copied into local
        ' strings.
        rst.Dispose()

        ' The Verify_Form calls build one client-side Verify routine for frmClasses. The first
        ' call passes START and the description call passes END, so new checks must go between
        ' them. This first call ties the Sel1 field to the SelItems1 selector through GatherIDs,
        ' and the save reads the chosen keys from Sel1.
        sbTmp.send(component.Verify_Form("frmClasses", "Sel1", "", "", "START", "SelItems1", "GatherIDs", "Verify"))

        sbTmp.send(component.Verify_Form("frmClasses", "ClassName", "Class Name", "String", "", "", "", "Verify"))

        ' Price fields are checked as "Integer" on the client. On the server, the save applies Val
        ' to them, so non-numeric text reaching it becomes 0.
        sbTmp.send(component.Verify_Form("frmClasses", "UnitPrice1", "Unit Price 1", "Integer", "", "", "", "Verify"))
        sbTmp.send(component.Verify_Form("frmClasses", "RecurringPrice1", "Recurring Price 1", "Integer", "", "", "", "Verify"))

        sbTmp.send(component.Verify_Form("frmClasses", "UnitPrice2", "Unit Price 2", "Integer", "", "", "", "Verify"))
        sbTmp.send(component.Verify_Form("frmClasses", "RecurringPrice2", "Recurring Price 2", "Integer", "", "", "", "Verify"))

        sbTmp.send(component.Verify_Form("frmClasses", "UnitPrice3", "Unit Price 3", "Integer", "", "", "", "Verify"))
        sbTmp.send(component.Verify_Form("frmClasses", "RecurringPrice3", "Recurring Price 3", "Integer", "", "", "", "Verify"))

        sbTmp.send(component.Verify_Form("frmClasses", "UnitPrice4", "Unit Price 4", "Integer", "", "", "", "Verify"))
        sbTmp.send(component.Verify_Form("frmClasses", "RecurringPrice4", "Recurring Price 4", "Integer", "", "", "", "Verify"))

        ' The portal selector is gathered into PortalIDs only when portals are enabled, which is
        ' the same condition used to draw it further down.
        If component.Setup(60, "PortalsEnable") = "Enable" Then
            sbTmp.send(component.Verify_Form("frmClasses", "PortalIDs", "", "", "", "SelPortals", "GatherIDs", "Verify"))
        End If

        sbTmp.send(component.Verify_Form("frmClasses", "ClassDescription", "Description", "WYSIWYG", "END", "", "", "Verify"))

        ' The fieldset form posts to the SaveClass action for the current portal.
        sbTmp.send(component.startFieldset("/cwadmin/admclasses.aspx?DoAction=SaveClass&PortalID=" & component.intPortalID, Title, "Classes"))

        ' Carries the requested ClassID to the save, which decides between UPDATE and INSERT from
        ' it.
        sbTmp.send(component.insHidden("ClassID", component.Request("ClassID", True)))
        sbTmp.send(component.makeLabel("Class Name"))
        sbTmp.send(component.insTextbox("ClassName", "150", "25", ClassName) & "<br/>")

        ' Draws the key selector with the class's current KeyList already selected.
        sbTmp.send(component.GetAccessKeyList("1", KeyList, "frmClasses") & "<br/>")

        sbTmp.send("<center><div style=""width:90%;text-align:left;"">")

        sbTmp.send(component.LangText("Mark class as private") & " " & component.insCheckbox("PrivateClass", "1", fPrivate) & "<br/>")
        ' First switch rule: after LoggedDays days without login, move the user to LoggedSwitchTo.
        ' The dropdown's first option is DeleteAccount, followed by every class.
        sbTmp.send(component.LangText("If user has not logged in for") & " " & component.insTextbox("LoggedDays", "50", "4", LoggedDays) & " " & component.LangText("days") & "<br/>" & component.LangText("then switch to class") & " <select name=""LoggedSwitchTo"" class=""Dropdown"">")
        ' DeleteAccount comes before any class option, so when no class matches the stored value
        ' the browser shows it as the default.
        sbTmp.send("<option value=""DeleteAccount"">" & component.LangText("Delete Account") & "</option>")

        StrSQL = "SELECT * FROM AccessClasses ORDER BY ClassName"
        rstProduct = control.ExecuteSQL(1, StrSQL)
        For Each r As DataRow In rstProduct.Tables(0).Rows
            ' Values are compared through Val, so a stored "7" matches class ID 7. For a new
            ' class, LoggedSwitchTo is "", which Val turns into 0, so no option is marked and
            ' DeleteAccount is shown.
            If Val(LoggedSwitchTo) = Val(component.openNull(r("ID"))) Then
                sbTmp.send("<option value=""" & component.openNull(r("ID")) & """ selected>" & component.openNull(r("ClassName")) & "</option>")
            Else
                sbTmp.send("<option value=""" & component.openNull(r("ID")) & """>" & component.openNull(r("ClassName")) & "</option>")
            End If
        Next r
        rstProduct.Dispose()
        sbTmp.send("</select><br/>")
        ' Second switch rule: after InDays days in this class, move the user to InSwitchTo. It is
        ' built exactly like the first, with a fresh class query.
        sbTmp.send(component.LangText("When user is in this class for") & " " & component.insTextbox("InDays", "50", "4", InDays) & " " & component.LangText("days") & "<br/>" & component.LangText("then switch to class") & " <select name=""InSwitchTo"" class=""Dropdown"">")
        sbTmp.send("<option value=""DeleteAccount"">" & component.LangText("Delete Account") & "</option>")

        StrSQL = "SELECT * FROM AccessClasses ORDER BY ClassName"
        rstProduct = control.ExecuteSQL(1, StrSQL)
        For Each r As DataRow In rstProduct.Tables(0).Rows
            If Val(InSwitchTo) = Val(component.openNull(r("ID"))) Then
                sbTmp.send("<option value=""" & component.openNull(r("ID")) & """ selected>" & component.openNull(r("ClassName")) & "</option>")
            Else
                sbTmp.send("<option value=""" & component.openNull(r("ID")) & """>" & component.openNull(r("ClassName")) & "</option>")
            End If
        Next r
        rstProduct.Dispose()
        sbTmp.send("</select><br/>")

        sbTmp.send("<hr height=""1"" width=""100%"">")

        sbTmp.send(component.LangText("Pricing Plan One") & "<br/>")
        ' Each plan has a one-time price (saved as UnitPrice) and a recurring price with a cycle.
        ' Plan fields are numbered 1 to 4, and those numbers must match the ModelNumber prefixes
        ' used by the save.
        sbTmp.send(component.LangText("One-time Price") & " " & component.insTextbox("UnitPrice1", "80", "25", FPrice1) & " ")
        sbTmp.send("<br/>")
        sbTmp.send(component.LangText("Recurring") & " " & component.insTextbox("RecurringPrice1", "80", "8", PPrice1) & " ")

        ' Exactly one option gets the selected attribute. Empty or unknown stored cycles fall
        ' through to "1 Month".
        If RecurringCycle1 = "3m" Then
            cycle3_1 = " selected=""selected"""
        ElseIf RecurringCycle1 = "6m" Then
            cycle6_1 = " selected=""selected"""
        ElseIf RecurringCycle1 = "1y" Then
            cycle12_1 = " selected=""selected"""
        Else
            cycle1_1 = " selected=""selected"""
        End If
        sbTmp.send(component.LangText("Recurring Cycle") & " <select name=""RecurringCycle1"" class=""Dropdown"">")
        sbTmp.send("<option value=""1m""" & cycle1_1 & ">" & component.LangText("1 Month") & "</option>")
        sbTmp.send("<option value=""3m""" & cycle3_1 & ">" & component.LangText("3 Months") & "</option>")
        sbTmp.send("<option value=""6m""" & cycle6_1 & ">" & component.LangText("6 Months") & "</option>")
        sbTmp.send("<option value=""1y""" & cycle12_1 & ">" & component.LangText("1 Year") & "</option>")
        sbTmp.send("</select><br/>")
        sbTmp.send("<br/>")

        sbTmp.send("<hr height=""1"" width=""100%"">")
        sbTmp.send(component.LangText("Pricing Plan Two") & "<br/>")
        sbTmp.send(component.LangText("One-time Price") & " " & component.insTextbox("UnitPrice2", "80", "25", FPrice2) & " ")
        sbTmp.send("<br/>")
        sbTmp.send(component.LangText("Recurring") & " " & component.insTextbox("RecurringPrice2", "80", "8", PPrice2) & " ")

        ' The selection flags are cleared before each later plan so a flag set for plan 1 does not
        ' also mark an option in plan 2.
        cycle1_1 = ""
        cycle3_1 = ""
        cycle6_1 = ""
        cycle12_1 = ""
        If RecurringCycle2 = "3m" Then
            cycle3_1 = " selected=""selected"""
        ElseIf RecurringCycle2 = "6m" Then
            cycle6_1 = " selected=""selected"""
        ElseIf RecurringCycle2 = "1y" Then
            cycle12_1 = " selected=""selected"""
        Else
            cycle1_1 = " selected=""selected"""
        End If
        sbTmp.send(component.LangText("Recurring Cycle") & " <select name=""RecurringCycle2"" class=""Dropdown"">")
        sbTmp.send("<option value=""1m""" & cycle1_1 & ">" & component.LangText("1 Month") & "</option>")
        sbTmp.send("<option value=""3m""" & cycle3_1 & ">" & component.LangText("3 Months") & "</option>")
        sbTmp.send("<option value=""6m""" & cycle6_1 & ">" & component.LangText("6 Months") & "</option>")
        sbTmp.send("<option value=""1y""" & cycle12_1 & ">" & component.LangText("1 Year") & "</option>")
        sbTmp.send("</select><br/>")
        sbTmp.send("<br/>")

        sbTmp.send("<hr height=""1"" width=""100%"">")
        sbTmp.send(component.LangText("Pricing Plan Three") & "<br/>")
        sbTmp.send(component.LangText("One-time Price") & " " & component.insTextbox("UnitPrice3", "80", "25", FPrice3) & " ")
        sbTmp.send("<br/>")
        sbTmp.send(component.LangText("Recurring") & " " & component.insTextbox("RecurringPrice3", "80", "8", PPrice3) & " ")

        ' Flags cleared again so plan 3 only shows its own stored cycle.
        cycle1_1 = ""
        cycle3_1 = ""
        cycle6_1 = ""
        cycle12_1 = ""
        If RecurringCycle3 = "3m" Then
            cycle3_1 = " selected=""selected"""
        ElseIf RecurringCycle3 = "6m" Then
            cycle6_1 = " selected=""selected"""
        ElseIf RecurringCycle3 = "1y" Then
            cycle12_1 = " selected=""selected"""
        Else
            cycle1_1 = " selected=""selected"""
        End If
        sbTmp.send(component.LangText("Recurring Cycle") & " <select name=""RecurringCycle3"" class=""Dropdown"">")
        sbTmp.send("<option value=""1m""" & cycle1_1 & ">" & component.LangText("1 Month") & "</option>")
        sbTmp.send("<option value=""3m""" & cycle3_1 & ">" & component.LangText("3 Months") & "</option>")
        sbTmp.send("<option value=""6m""" & cycle6_1 & ">" & component.LangText("6 Months") & "</option>")
        sbTmp.send("<option value=""1y""" & cycle12_1 & ">" & component.LangText("1 Year") & "</option>")
        sbTmp.send("</select><br/>")
        sbTmp.send("<br/>")


        sbTmp.send("<hr height=""1"" width=""100%"">")
        sbTmp.send(component.LangText("Pricing Plan Four") & "<br/>")
        sbTmp.send(component.LangText("One-time Price") & " " & component.insTextbox("UnitPrice4", "80", "25", FPrice4) & " ")
        sbTmp.send("<br/>")
        sbTmp.send(component.LangText("Recurring") & " " & component.insTextbox("RecurringPrice4", "80", "8", PPrice4) & " ")

        ' Flags cleared again for plan 4.
        cycle1_1 = ""
        cycle3_1 = ""
        cycle6_1 = ""
        cycle12_1 = ""
        If RecurringCycle4 = "3m" Then
            cycle3_1 = " selected=""selected"""
        ElseIf RecurringCycle4 = "6m" Then
            cycle6_1 = " selected=""selected"""
        ElseIf RecurringCycle4 = "1y" Then
            cycle12_1 = " selected=""selected"""
        Else
            cycle1_1 = " selected=""selected"""
        End If
        sbTmp.send(component.LangText("Recurring Cycle") & " <select name=""RecurringCycle4"" class=""Dropdown"">")
        sbTmp.send("<option value=""1m""" & cycle1_1 & ">" & component.LangText("1 Month") & "</option>")
        sbTmp.send("<option value=""3m""" & cycle3_1 & ">" & component.LangText("3 Months") & "</option>")
        sbTmp.send("<option value=""6m""" & cycle6_1 & ">" & component.LangText("6 Months") & "</option>")
        sbTmp.send("<option value=""1y""" & cycle12_1 & ">" & component.LangText("1 Year") & "</option>")
        sbTmp.send("</select><br/>")
        sbTmp.send("<br/>")

        sbTmp.send("</div></center>")
        ' The description editor posts as ClassDescription, which the END Verify_Form call above
        ' also names.
        sbTmp.send(component.insWYSIWYG("ClassDescription", "540", "300", "Classes", content, True) & "<br/>")

        ' The portal list is shown only when portals are enabled and at least one portal exists.
        ' Otherwise the stored PortalList is kept in a hidden PortalIDs field, so saving does not
        ' lose it.
        If component.Setup(60, "PortalsEnable") = "Enable" Then
            rstProduct = control.ExecuteSQL(1, "SELECT PortalID FROM Portals ORDER BY PortalTitle")
            If rstProduct.Tables(0).Rows.Count > 0 Then
                sbTmp.send(component.makeLabel("Make this access class available in the portals below", False, True, True, True))
                sbTmp.send(component.GetPortalList(PortalList, "frmClasses", True))
            Else
                sbTmp.send(component.insHidden("PortalIDs", PortalList))
            End If
            rstProduct.Dispose()
        Else
            sbTmp.send(component.insHidden("PortalIDs", PortalList))
        End If

        ' Save runs the client Verify routine built above rather than submitting directly.
        sbTmp.send(component.FieldsetButtons("javascript:Verify()", True, "Save"))

        sbTmp.send(component.endFieldset())

        Return sbTmp.htmlsource
    End Function

    ''' <summary>
    ''' Builds the add or edit form for one access key, based on KeyID. If no key matches, the form
    ''' is in add mode with an empty name. The form posts to SaveKey.
    ''' </summary>
    Public Function ADM_Keys_Modify() As String

        Dim sbTmp As New StringBlock
        Dim Title As String = ""
        Dim KeyName As String = ""

        Dim rst As DataSet
        rst = New DataSet
        ' Access_Key_Select builds the query for the given KeyID. Zero rows means add mode.
        rst = control.ExecuteSQL(1, component.Access_Key_Select(component.Request("KeyID", True)))
        If rst.Tables(0).Rows.Count = 0 Then
            Title = "Add Key"
        Else
            Title = "Edit Key"
            KeyName = component.openNull(rst.Tables(0).Rows(0)("KeyName"))
        End If
        rst.Dispose()


        ' Keys 1 and 2 are refused in the browser only: an alert and a redirect to the key list
        ' are written, and the form below is still built.
        If component.Request("KeyID", True) = "1" Then
            sbTmp.send("<script type=""text/javascript"" language=""JavaScript"">alert('" & component.LangText("You can not modify the Everyone key.") & "')</script>")
            sbTmp.send("<script type=""text/javascript"" language=""JavaScript"">document.location.href='/cwadmin/admclasses.aspx?DoAction=ManageKeys&PortalID=" & component.intPortalID & "'</script>")
        End If

        If component.Request("KeyID", True) = "2" Then
            sbTmp.send("<script type=""text/javascript"" language=""JavaScript"">alert('" & component.LangText("You can not modify the Administrator key.") & "')</script>")
            sbTmp.send("<script type=""text/javascript"" language=""JavaScript"">document.location.href='/cwadmin/admclasses.aspx?DoAction=ManageKeys&PortalID=" & component.intPortalID & "'</script>")
        End If

        ' START and END bracket the client Verify routine for frmKey, which checks only KeyName.
        sbTmp.send(component.Verify_Form("frmKey", "", "", "", "START", "", "", "Verify"))
        sbTmp.send(component.Verify_Form("frmKey", "KeyName", "Key Name", "String", "END", "", "", "Verify"))

        sbTmp.send(component.startForm("/cwadmin/admclasses.aspx?DoAction=SaveKey&PortalID=" & component.intPortalID, "frmKey"))

        ' The current DoAction is passed along as AddEdit, next to the KeyID being edited.
        sbTmp.send(component.insHidden("AddEdit", component.Request("DoAction", True)))
        sbTmp.send(component.insHidden("KeyID", component.Request("KeyID", True)))

        sbTmp.send("<table align=""center"" class=""Table"">")
        sbTmp.send("<tr class=""TableTitle"">")
        sbTmp.send("<td colspan=""2"" align=""center""><b>" & component.LangText(Title) & "</b></td>")
        sbTmp.send("</tr><tr class=""TableBody1"">")
        sbTmp.send("<td width=""100""><b>" & component.LangText("Key Name") & "</b></td>")
        sbTmp.send("<td>" & component.insTextbox("KeyName", "150", "25", KeyName) & "</td>")
        sbTmp.send("</tr><tr class=""TableBody1"">")
        ' Cancel goes back one page in history. Save runs the Verify routine.
        sbTmp.send("<td colspan=""2"" align=""center""><table border=""0""><tr><td>" & component.InsButton("Cancel", "javascript:history.back(1)") & "</td>")
        sbTmp.send("<td>" & component.InsButton("Save", "javascript:Verify()") & "</td></tr></table></td>")
        sbTmp.send("</tr>")
        sbTmp.send("</table>")

        sbTmp.send(component.endForm())


        Return sbTmp.htmlsource

    End Function

    ''' <summary>
    ''' Builds a form to move every member of one class into another, posting to SaveSwitch, which
    ''' ADM_Classes_Switch_Save handles. Both dropdowns list the classes in ID order.
    ''' </summary>
    Public Function ADM_Classes_Switch() As String
        Dim rstClasses As DataSet
        Dim sbTmp As New StringBlock
        rstClasses = New DataSet
        sbTmp.send(component.startForm("/cwadmin/admclasses.aspx?DoAction=SaveSwitch&PortalID=" & component.intPortalID, "frmSwitch"))
        sbTmp.send("<table align=""center"" class=""Table"">")
        sbTmp.send("<tr class=""TableTitle"">")
        sbTmp.send("<td colspan=""2"" align=""center""><b>" & component.LangText("Switch Users to Another Class") & "</td>")
        sbTmp.send("</tr><tr class=""TableBody1"">")
        sbTmp.send("<td width=""80""><b>" & component.LangText("From Class") & "</b></td>")
        sbTmp.send("<td><select name=""FromClass"" class=""Dropdown"">")
        rstClasses = control.ExecuteSQL(1, "SELECT ID,ClassName FROM AccessClasses ORDER BY ID")
        For Each r As DataRow In rstClasses.Tables(0).Rows
            ' Class 2 is left out of the source list, so its members cannot be moved by this form.
            If Val(component.openNull(r("ID"))) <> 2 Then
                sbTmp.send("<option value=""" & component.openNull(r("ID")) & """>" & component.openNull(r("ClassName")) & "</option>")
            End If
        Next r
        rstClasses.Dispose()
        sbTmp.send("</select></td>")
        sbTmp.send("</tr><tr class=""TableBody1"">")
        sbTmp.send("<td width=""80""><b>" & component.LangText("To Class") & "</b></td>")
        sbTmp.send("<td><select name=""ToClass"" class=""Dropdown"">")
        ' The classes are queried again for the target list, which also leaves out class 2, so
        ' nobody can be switched into it here.
        rstClasses = control.ExecuteSQL(1, "SELECT ID,ClassName FROM AccessClasses ORDER BY ID")
        For Each r As DataRow In rstClasses.Tables(0).Rows
            If Val(component.openNull(r("ID"))) <> 2 Then
                sbTmp.send("<option value=""" & component.openNull(r("ID")) & """>" & component.openNull(r("ClassName")) & "</option>")
            End If
        Next r
        rstClasses.Dispose()

        sbTmp.send("</select></td>")

        sbTmp.send("</tr><tr class=""TableBody1"">")
        ' The button submits frmSwitch directly, without a client check. Choosing the same class
        ' on both sides just rewrites those members' keys.
        sbTmp.send("<td colspan=""2"" align=""center"">" & component.InsButton("Switch Users", "javascript:frmSwitch.submit()") & "</td>")
        sbTmp.send("</tr></table>")
        sbTmp.send(component.endForm())

        Return sbTmp.htmlsource

    End Function

    ''' <summary>
    ''' Saves the posted class form. A positive ClassID updates the existing row. Otherwise a new
    ''' row is inserted and its ID is looked up. The class's four plan products are then always
    ''' deleted and recreated from the posted prices, so the stored plans exactly mirror the form.
    ''' </summary>
    Public Sub ADM_Classes_Save()
        Dim ClassID As String = ""
        Dim rst As DataSet
        Dim strSQL As String = ""
        ' ClassID stays "" when the request has no value, which sends the save down the insert
        ' branch.
        If component.Request("ClassID", True) <> "" Then
            ClassID = component.Request("ClassID", True)
        End If

        ' Val turns "", "0" and non-numeric text into 0, so all of these insert a new class
        ' instead of updating one.
        If Val(ClassID) > 0 Then

            ' The update writes every field from the form. Sel1 carries the selected key IDs, and
            ' SortGroup is always reset to '1'.
            control.ExecuteSQL(0, "UPDATE AccessClasses SET ClassName='" & component.FixWord(component.RemoveHTML(component.Request("ClassName", True))) & "', KeyIDs='" & component.FixWord(component.Request("Sel1", True)) & "', LoggedDays='" & component.FixWord(component.Request("LoggedDays", True)) & "', LoggedSwitchTo='" & component.FixWord(component.Request("LoggedSwitchTo", True)) & "', InDays='" & component.FixWord(component.Request("InDays", True)) & "', InSwitchTo='" & component.FixWord(component.Request("InSwitchTo", True)) & "', Privateclass='" & component.FixWord(component.Request("PrivateClass", True)) & "', Description='" & component.FixWord(component.Request("ClassDescription", True)) & "', PortalIDs='" & component.FixWord(component.Request("PortalIDs", True)) & "', SortGroup='1' WHERE ID='" & component.FixWord(component.Request("ClassID", True)) & "'")


        Else
            rst = New DataSet
            ' Insert stores the same fields in column order. PrivateClass receives the checkbox
            ' value "1", or an empty string when the box was unchecked.
            control.ExecuteSQL(0, "INSERT INTO AccessClasses (ClassName, KeyIDs, LoggedDays, LoggedSwitchTo, InDays, InSwitchTo, PrivateClass, PortalIDs, Description, SortGroup) VALUES('" & component.FixWord(component.RemoveHTML(component.Request("ClassName", True))) & "', '" & component.FixWord(component.Request("Sel1", True)) & "', '" & component.FixWord(component.Request("LoggedDays", True)) & "', '" & component.FixWord(component.Request("LoggedSwitchTo", True)) & "', '" & component.FixWord(component.Request("InDays", True)) & "', '" & component.FixWord(component.Request("InSwitchTo", True)) & "', '" & component.FixWord(component.Request("PrivateClass", True)) & "', '" & component.FixWord(component.Request("PortalIDs", True)) & "', '" & component.FixWord(component.Request("ClassDescription", True)) & "', '1')")
            ' The new ID is found by matching name, keys and portals, newest ID first. If several
            ' rows match, the first row returned is taken as the class just inserted.
            strSQL = "SELECT ID FROM AccessClasses WHERE ClassName=@p0 AND KeyIDs=@p1 AND PortalIDs=@p2 ORDER BY ID DESC"
            rst = control.ExecuteSQL(1, strSQL, component.RemoveHTML(component.Request("ClassName", True)), component.Request("Sel1", True), component.Request("PortalIDs", True))
            ' If no row matches, ClassID stays "". The plan rows below are then built with an
            ' ID-less ModelNumber such as '1-'.
            If rst.Tables(0).Rows.Count > 0 Then
                ClassID = component.openNull(rst.Tables(0).Rows(0)("ID"))
            End If
            rst.Dispose()
        End If

        ' Existing plan products are removed first, so a plan whose prices are now both zero
        ' simply disappears and is shown as N/A in the list.
        control.ExecuteSQL(0, "DELETE FROM ShopProducts WHERE ModelNumber='1-" & component.FixWord(ClassID) & "' AND ModuleID='38'")
        control.ExecuteSQL(0, "DELETE FROM ShopProducts WHERE ModelNumber='2-" & component.FixWord(ClassID) & "' AND ModuleID='38'")
        control.ExecuteSQL(0, "DELETE FROM ShopProducts WHERE ModelNumber='3-" & component.FixWord(ClassID) & "' AND ModuleID='38'")
        control.ExecuteSQL(0, "DELETE FROM ShopProducts WHERE ModelNumber='4-" & component.FixWord(ClassID) & "' AND ModuleID='38'")



        ' A plan is stored only if its one-time or recurring price is non-zero. For example,
        ' one-time "0" with recurring "9.95" is stored, while "0" and "" stores nothing.
        If Val(component.Request("UnitPrice1", True)) <> 0 Or Val(component.Request("RecurringPrice1", True)) <> 0 Then
            ' The plan becomes a ShopProducts row with ModelNumber '1-<ClassID>' and ModuleID
            ' '38', a fresh ProductID from modIdentity.GetIdentity, and a name prefixed "Class
            ' Name - ". Both prices are also copied into the affiliate price columns, the row is
            ' marked Active '1', and DatePosted is the server's current time.
            control.ExecuteSQL(0, "INSERT INTO ShopProducts (ProductID, AssocID, NewsletID, ModelNumber, CatID, ProductName, Description, UnitPrice, SalePrice, DatePosted, ItemWeight, WeightType, DimH, DimW, DimL, RecurringPrice, RecurringCycle, ModuleID, AffiliateUnitPrice, AffiliateRecurringPrice, ExcludeAffiliate, Active, Handling, PortalID) VALUES('" & modIdentity.GetIdentity & "', '', '', '1-" & component.FixWord(ClassID) & "', '0', 'Class Name - " & component.FixWord(component.RemoveHTML(component.Request("ClassName", True))) & "', '', '" & Val(component.Request("UnitPrice1", True)) & "', '', '" & Now() & "', '0', 'Pounds', '0', '0', '0', '" & Val(component.Request("RecurringPrice1", True)) & "', '" & component.FixWord(component.Request("RecurringCycle1", True)) & "', '38', '" & Val(component.Request("UnitPrice1", True)) & "', '" & Val(component.Request("RecurringPrice1", True)) & "', '0', '1', '0', '0')")

        End If

        ' Same as plan 1, using the fields suffixed 2 and ModelNumber prefix '2-'.
        If Val(component.Request("UnitPrice2", True)) <> 0 Or Val(component.Request("RecurringPrice2", True)) <> 0 Then
            control.ExecuteSQL(0, "INSERT INTO ShopProducts (ProductID, AssocID, NewsletID, ModelNumber, CatID, ProductName, Description, UnitPrice, SalePrice, DatePosted, ItemWeight, WeightType, DimH, DimW, DimL, RecurringPrice, RecurringCycle, ModuleID, AffiliateUnitPrice, AffiliateRecurringPrice, ExcludeAffiliate, Active, Handling, PortalID) VALUES('" & modIdentity.GetIdentity & "', '', '', '2-" & component.FixWord(ClassID) & "', '0', 'Class Name - " & component.FixWord(component.RemoveHTML(component.Request("ClassName", True))) & "', '', '" & Val(component.Request("UnitPrice2", True)) & "', '', '" & Now() & "', '0', 'Pounds', '0', '0', '0', '" & Val(component.Request("RecurringPrice2", True)) & "', '" & component.FixWord(component.Request("RecurringCycle2", True)) & "', '38', '" & Val(component.Request("UnitPrice2", True)) & "', '" & Val(component.Request("RecurringPrice2", True)) & "', '0', '1', '0', '0')")

        End If

        ' Same as plan 1, using the fields suffixed 3 and ModelNumber prefix '3-'.
        If Val(component.Request("UnitPrice3", True)) <> 0 Or Val(component.Request("RecurringPrice3", True)) <> 0 Then
            control.ExecuteSQL(0, "INSERT INTO ShopProducts (ProductID, AssocID, NewsletID, ModelNumber, CatID, ProductName, Description, UnitPrice, SalePrice, DatePosted, ItemWeight, WeightType, DimH, DimW, DimL, RecurringPrice, RecurringCycle, ModuleID, AffiliateUnitPrice, AffiliateRecurringPrice, ExcludeAffiliate, Active, Handling, PortalID) VALUES('" & modIdentity.GetIdentity & "', '', '', '3-" & component.FixWord(ClassID) & "', '0', 'Class Name - " & component.FixWord(component.RemoveHTML(component.Request("ClassName", True))) & "', '', '" & Val(component.Request("UnitPrice3", True)) & "', '', '" & Now() & "', '0', 'Pounds', '0', '0', '0', '" & Val(component.Request("RecurringPrice3", True)) & "', '" & component.FixWord(component.Request("RecurringCycle3", True)) & "', '38', '" & Val(component.Request("UnitPrice3", True)) & "', '" & Val(component.Request("RecurringPrice3", True)) & "', '0', '1', '0', '0')")

        End If


        ' Same as plan 1, using the fields suffixed 4 and ModelNumber prefix '4-'.
        If Val(component.Request("UnitPrice4", True)) <> 0 Or Val(component.Request("RecurringPrice4", True)) <> 0 Then
            control.ExecuteSQL(0, "INSERT INTO ShopProducts (ProductID, AssocID, NewsletID, ModelNumber, CatID, ProductName, Description, UnitPrice, SalePrice, DatePosted, ItemWeight, WeightType, DimH, DimW, DimL, RecurringPrice, RecurringCycle, ModuleID, AffiliateUnitPrice, AffiliateRecurringPrice, ExcludeAffiliate, Active, Handling, PortalID) VALUES('" & modIdentity.GetIdentity & "', '', '', '4-" & component.FixWord(ClassID) & "', '0', 'Class Name - " & component.FixWord(component.RemoveHTML(component.Request("ClassName", True))) & "', '', '" & Val(component.Request("UnitPrice4", True)) & "', '', '" & Now() & "', '0', 'Pounds', '0', '0', '0', '" & Val(component.Request("RecurringPrice4", True)) & "', '" & component.FixWord(component.Request("RecurringCycle4", True)) & "', '38', '" & Val(component.Request("UnitPrice4", True)) & "', '" & Val(component.Request("RecurringPrice4", True)) & "', '0', '1', '0', '0')")

        End If

    End Sub

    ''' <summary>
    ''' Deletes every checked class, taken from the comma-separated ClassID values, skipping IDs 1
    ''' and 2. For each deleted class, it also removes the class's plan products, moves its members
    ''' to class 1, and points the setup script's startup class back to 1.
    ''' </summary>
    Public Sub ADM_Classes_Delete()
        Dim ClassID() As String
        Dim rst As New DataSet
        Dim x As Integer

        ClassID = Nothing
        ' Split on an empty request gives one empty item. Val turns it into 0, which the ID check
        ' then skips.
        ClassID = Split(component.Request("ClassID", True), ",")
        For x = 0 To UBound(ClassID)
            ' Val guards the built-in classes. For example, "1,7,2,9" deletes only 7 and 9.
            If Val(ClassID(x)) > 2 Then
                control.ExecuteSQL(0, "DELETE FROM ShopProducts WHERE ModelNumber='1-" & component.FixWord(ClassID(x)) & "' AND ModuleID='38'")
                control.ExecuteSQL(0, "DELETE FROM ShopProducts WHERE ModelNumber='2-" & component.FixWord(ClassID(x)) & "' AND ModuleID='38'")
                control.ExecuteSQL(0, "DELETE FROM ShopProducts WHERE ModelNumber='3-" & component.FixWord(ClassID(x)) & "' AND ModuleID='38'")
                control.ExecuteSQL(0, "DELETE FROM ShopProducts WHERE ModelNumber='4-" & component.FixWord(ClassID(x)) & "' AND ModuleID='38'")

                ' The class row is deleted after its plan products, then members are reassigned,
                ' so nobody is left pointing at a missing class.
                control.ExecuteSQL(0, "DELETE FROM AccessClasses WHERE ID='" & component.FixWord(ClassID(x)) & "'")
                control.ExecuteSQL(0, "UPDATE Members SET AccessClass='1' WHERE AccessClass='" & component.FixWord(ClassID(x)) & "'")
                ' Only the setup script row with ScriptType 'SETUP' and UserID '0' is read and
                ' rewritten.
                rst = control.ExecuteSQL(1, "SELECT ScriptText FROM Scripts WHERE ScriptType='SETUP' AND UserID='0'")
                If rst.Tables(0).Rows.Count > 0 Then
                    ' Replace matches the exact tag text. With ClassID 7,
                    ' "<StartupClass>7</StartupClass>" becomes "<StartupClass>1</StartupClass>",
                    ' and a script naming any other class is written back unchanged.
                    control.ExecuteSQL(0, "UPDATE Scripts SET ScriptText='" & component.FixWord(Replace(component.openNull(rst.Tables(0).Rows(0)("ScriptText")), "<StartupClass>" & ClassID(x) & "</StartupClass>", "<StartupClass>1</StartupClass>")) & "' WHERE ScriptType='SETUP' AND UserID='0'")
                End If
                rst.Dispose()

            End If
        Next x

    End Sub

    ''' <summary>
    ''' Deletes the checked keys from the comma-separated KeyID values. Only IDs above 4 are
    ''' removed, so "3,5" deletes only key 5. Class KeyIDs lists are not changed here.
    ''' </summary>
    Public Sub ADM_Keys_Delete()
        Dim KeyID() As String = Nothing
        Dim x As Integer
        KeyID = Split(component.Request("KeyID", True), ",")
        For x = 0 To UBound(KeyID)
            If Val(KeyID(x)) > 4 Then
                control.ExecuteSQL(0, "DELETE FROM AccessKeys WHERE ID='" & component.FixWord(KeyID(x)) & "'")
            End If
        Next x
    End Sub

    ''' <summary>
    ''' Saves KeyName into AccessKeys for the row whose ID is the posted KeyID, through the shared
    ''' UpdateRecord helper.
    ''' </summary>
    Public Sub ADM_Keys_Save()
        component.UpdateRecord("KeyName", "AccessKeys", "ID", component.Request("KeyID", True), "", "")
    End Sub

    ''' <summary>
    ''' Moves every member in FromClass into ToClass and gives them ToClass's key list. It returns a
    ''' success message for the page.
    ''' </summary>
    Public Function ADM_Classes_Switch_Save() As String
        Dim KeyList As String = ""
        Dim rst As New DataSet
        ' ToClass must name an existing class. If no row is returned, reading Rows(0) on the next
        ' statement throws.
        rst = control.ExecuteSQL(1, "SELECT KeyIDs FROM AccessClasses WHERE ID='" & component.FixWord(component.Request("ToClass", True)) & "'")
        KeyList = component.openNull(rst.Tables(0).Rows(0)("KeyIDs"))
        rst.Dispose()
        ' AccessKeys is overwritten with the target class's KeyIDs, so keys a member had from the
        ' old class are replaced, not merged.
        control.ExecuteSQL(0, "UPDATE Members SET Accessclass='" & component.FixWord(component.Request("ToClass", True)) & "', AccessKeys='" & component.FixWord(KeyList) & "' WHERE Accessclass='" & component.FixWord(component.Request("FromClass", True)) & "'")
        Return "<p class=""successMsg"">" & component.LangText("You have successfully switch users into another class.") & "</p>"

    End Function

End Class
