Partial Public Class Display
    Inherits System.Web.UI.Page

End Class
