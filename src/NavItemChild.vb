''' <summary>
''' Base for entries that can appear inside a dropdown or user profile menu.
''' </summary>
Public MustInherit Class NavItemChild
  Inherits NavItem

End Class
