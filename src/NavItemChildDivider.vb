''' <summary>
''' Dropdown entry that Navbar renders as a divider line with no text.
''' </summary>
Public Class NavItemChildDivider
  Inherits NavItemChild

End Class
