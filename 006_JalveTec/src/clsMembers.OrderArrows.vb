' Builds the pair of sort-arrow links shown beside a column on a members admin page. Both links
' point back to the given page and carry over the current request's filter and search values, so
' re-sorting keeps the list's state and changes only Order and OrderBy.
Imports System.Data.SqlClient
Imports System.Web.HttpContext

Imports System.Web.Security
Imports System.Net.Mail

Partial Public Class clsMembers

#Region "--[ GENERAL ADMIN FUNCTIONS ]-------------------------------------"

#Region "--[ GET SORT ORDER ARROWS ]---------------------------------------"
''' <summary>
''' strPageName is joined straight before "class=", so it must end with "?". For example,
''' "members.aspx?" with strOrder "Username" gives
''' "/cwadmin/members.aspx?class=...&amp;Order=Username&amp;OrderBy=ASC...".
''' </summary>
Public Function ADM_Members_Order_Arrows(ByVal strOrder As String, ByVal strPageName As String) As String
  Dim strTemp As String = ""

  ' The down arrow sorts ascending and the up arrow descending. Both are 10x10 images from the
  ' admin folder under ImageDir.
  strTemp = component.insHref("/cwadmin/" & strPageName & "class=" & component.Request("Class", True) & "&Key=" & component.Request("Key", True) & "&Portal=" & component.Request("Portal", True) & "&Active=" & component.Request("Active", True) & "&Order=" & strOrder & "&OrderBy=ASC&Letter=" & component.Request("Letter", True) & "&SearchFor=" & component.Request("SearchFor", True) & "&SearchIn=" & component.Request("SearchIn", True) & "&GoToUsername=" & component.Request("GoToUsername", True), component.insImage(component.GetDirValue("ImageDir", True) & "admin/arrow_down.gif", "Sort Asc", "", "", True, "", " width=""10"" height=""10"""), "", False, "", "", "", "", "", True, "") & component.insHref("/cwadmin/" & strPageName & "class=" & component.Request("Class", True) & "&Key=" & component.Request("Key", True) & "&Portal=" & component.Request("Portal", True) & "&Active=" & component.Request("Active", True) & "&Order=" & strOrder & "&OrderBy=DESC&Letter=" & component.Request("Letter", True) & "&SearchFor=" & component.Request("SearchFor", True) & "&SearchIn=" & component.Request("SearchIn", True) & "&GoToUsername=" & component.Request("GoToUsername", True), component.insImage(component.GetDirValue("ImageDir", True) & "admin/arrow_up.gif", "Sort Desc", "", "", True, "", " width=""10"" height=""10"""), "", False, "", "", "", "", "", True, "")

  ' The two anchors are returned joined with nothing between them.
  Return strTemp

End Function
#End Region


#End Region

End Class
