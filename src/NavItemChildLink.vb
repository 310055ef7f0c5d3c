' Dropdown entry with link text and a URL that defaults to "#" when unset.
Imports System.ComponentModel
Imports System.Web.UI

Public Class NavItemChildLink
  Inherits NavItemChild

  <DefaultValue("")>
  Public Property Text As String = String.Empty
  <UrlProperty>
  <DefaultValue("#")>
  Public Property Url As String = "#"

End Class
