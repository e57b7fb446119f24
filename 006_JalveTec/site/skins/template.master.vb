' The plain predefined template: a master page with the module's content between the site menus.
Partial Class template
    Inherits System.Web.UI.MasterPage
End Class
