Imports System.ComponentModel
Imports System.Web.UI

Public Class NavItemLink
  Inherits NavItemRoot

  ''' <summary>
  ''' Each DefaultValue matches its initializer, so designers skip serializing unchanged values.
  ''' </summary>
  <DefaultValue("")>
  Public Property Text As String = String.Empty
  ''' <summary>
  ''' UrlProperty marks Url for URL editing in designers.
  ''' </summary>
  <UrlProperty>
  <DefaultValue("#")>
  Public Property Url As String = "#"

End Class
