' Top-level navbar entry rendered as a dropdown toggle labelled with Text. The page parser places
' the entries written inside its markup tag into Children.
Imports System.ComponentModel
Imports System.Web.UI

<ParseChildren(True, "Children")>
Public Class NavItemDropDown
  Inherits NavItemRoot
  <DefaultValue("")>
  Public Property Text As String = String.Empty
  Private _Children As New List(Of NavItemChild)
  <PersistenceMode(PersistenceMode.InnerDefaultProperty)>
  Public ReadOnly Property Children As List(Of NavItemChild)
    Get
      Return _Children
    End Get
  End Property

End Class
