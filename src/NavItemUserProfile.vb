' Top-level dropdown labelled with the logged-in user's name and a profile image. Entries inside
' its markup tag become Children.
Imports System.ComponentModel
Imports System.Web.UI

<ParseChildren(True, "Children")>
Public Class NavItemUserProfile
  Inherits NavItemRoot
  Private _Children As New List(Of NavItemChild)
  <PersistenceMode(PersistenceMode.InnerDefaultProperty)>
  Public ReadOnly Property Children As List(Of NavItemChild)
    Get
      Return _Children
    End Get
  End Property
End Class
