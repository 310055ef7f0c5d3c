' Web control that renders a Bootstrap navigation bar from brand settings and top-level items
' declared as inner markup. RenderControl writes the outer nav, the brand link and the collapse
' toggle. RenderMenu then splits the visible items into left and right lists, and RenderNavItems
' writes each item by its concrete type, handing dropdown contents to RenderNavItemChildren.
' GetVisibleState filters both levels by the Visible flag and by the current login state from
' SessionManager. Brand settings live in ViewState, while MenuItems is a plain list filled by the
' page parser.
Imports System.ComponentModel
Imports System.Web.UI

<ToolboxData("<{0}:Navbar runat=""server"" brand=""My Brand""></{0}:Navbar>")>
<ParseChildren(True, "MenuItems")>
Public Class Navbar
  Inherits System.Web.UI.WebControls.WebControl

  Public Property Brand As String
    Get
      ' A missing ViewState key yields Nothing, which falls back to an empty string, so the brand
      ' text is never null.
      Return If(ViewState("Brand"), String.Empty)
    End Get
    Set(value As String)
      ViewState("Brand") = value
    End Set
  End Property

  <UrlProperty>
  <DefaultValue("#")>
  Public Property BrandUrl As String
    Get
      ' When unset, the brand links to "#", matching the DefaultValue attribute.
      Return If(ViewState("BrandUrl"), "#")
    End Get
    Set(value As String)
      ViewState("BrandUrl") = value
    End Set
  End Property

  <UrlProperty>
  Public Property BrandImageUrl As String
    Get
      ' An empty value means no logo image is rendered.
      Return If(ViewState("BrandImageUrl"), String.Empty)
    End Get
    Set(value As String)
      ViewState("BrandImageUrl") = value
    End Set
  End Property

  ''' <summary>
  ''' Not kept in ViewState; ParseChildren directs the inner markup elements here.
  ''' </summary>
  Private _MenuItems As New List(Of NavItemRoot)
  Public ReadOnly Property MenuItems As List(Of NavItemRoot)
    Get
      Return _MenuItems
    End Get
  End Property

  ''' <summary>
  ''' Writes all of the markup itself instead of using the base rendering. Each AddAttribute call
  ''' queues an attribute for the next RenderBeginTag, so every attribute group must come directly
  ''' before its tag.
  ''' </summary>
  Public Overrides Sub RenderControl(writer As HtmlTextWriter)
    writer.AddAttribute(HtmlTextWriterAttribute.Class, "navbar navbar-expand-lg navbar-light bg-light")

    writer.RenderBeginTag("nav")
    writer.AddAttribute(HtmlTextWriterAttribute.Class, "container-fluid")

    writer.RenderBeginTag(HtmlTextWriterTag.Div)
    writer.AddAttribute(HtmlTextWriterAttribute.Class, "navbar-brand")
    ' ResolveClientUrl turns app-relative paths such as "~/home" into URLs the browser can use
    ' from the current page.
    writer.AddAttribute(HtmlTextWriterAttribute.Href, ResolveClientUrl(BrandUrl))
    writer.RenderBeginTag(HtmlTextWriterTag.A)

    If Not String.IsNullOrEmpty(BrandImageUrl) Then 'Write Logo Image if Url set
      writer.AddAttribute(HtmlTextWriterAttribute.Src, ResolveClientUrl(BrandImageUrl))
      writer.AddAttribute(HtmlTextWriterAttribute.Alt, "Brand Logo")
      writer.AddAttribute(HtmlTextWriterAttribute.Width, "40")
      writer.AddAttribute(HtmlTextWriterAttribute.Height, "40")
      writer.RenderBeginTag(HtmlTextWriterTag.Img)
      writer.RenderEndTag()
    End If
    ' WriteEncodedText HTML-encodes the brand, so markup characters in it appear as plain text.
    writer.WriteEncodedText(Brand)
    writer.RenderEndTag()

    writer.AddAttribute(HtmlTextWriterAttribute.Class, "navbar-toggler")
    writer.AddAttribute(HtmlTextWriterAttribute.Type, "button")
    writer.AddAttribute("data-bs-toggle", "collapse")
    ' The target and aria-controls must match the fixed id given to the collapsible div below.
    writer.AddAttribute("data-bs-target", "#navbar")
    writer.AddAttribute("aria-controls", "navbar")
    writer.AddAttribute("aria-expanded", "false")
    writer.AddAttribute("aria-label", "Toggle navigation")
    writer.RenderBeginTag(HtmlTextWriterTag.Button)
    writer.AddAttribute(HtmlTextWriterAttribute.Class, "navbar-toggler-icon")
    writer.RenderBeginTag(HtmlTextWriterTag.Span)
    writer.RenderEndTag() 'navbar-toggler-icon
    writer.RenderEndTag() 'button

    writer.AddAttribute(HtmlTextWriterAttribute.Id, "navbar")
    writer.AddAttribute(HtmlTextWriterAttribute.Class, "collapse navbar-collapse")
    writer.RenderBeginTag(HtmlTextWriterTag.Div)
    ' The menu lists sit inside the collapsible div, so on narrow screens they fold behind the
    ' toggler.
    RenderMenu(writer)
    writer.RenderEndTag() 'div child
    writer.RenderEndTag() 'div container-fluid
    writer.RenderEndTag() 'nav
  End Sub

  ''' <summary>
  ''' Drops hidden items first, then splits the rest while keeping their declared order. Example:
  ''' items A (Left), B (Right) and C (Left, LoggedInOnly), with nobody logged in, give a left list
  ''' of [A] and a right list of [B]. An empty group writes no ul at all.
  ''' </summary>
  Private Sub RenderMenu(writer As HtmlTextWriter)
    Dim lstLeft As New List(Of NavItemRoot)
    Dim lstRight As New List(Of NavItemRoot)

    For Each nir As NavItemRoot In Me.MenuItems.Where(Function(n) GetVisibleState(n))
      If nir.Position = NavPosition.Right Then
        lstRight.Add(nir)
      Else
        lstLeft.Add(nir)
      End If
    Next

    'Left
    If lstLeft.Count > 0 Then
      ' me-auto pushes the left list away from the right one, and ms-auto on the right list pushes
      ' that list to the far edge.
      writer.AddAttribute(HtmlTextWriterAttribute.Class, "navbar-nav me-auto mb-2 mb-lg-0")
      writer.RenderBeginTag(HtmlTextWriterTag.Ul)

      RenderNavItems(writer, lstLeft)

      writer.RenderEndTag() 'navbar-nav
    End If

    'Right
    If lstRight.Count > 0 Then
      writer.AddAttribute(HtmlTextWriterAttribute.Class, "navbar-nav ms-auto mb-2 mb-lg-0")
      writer.RenderBeginTag(HtmlTextWriterTag.Ul)

      RenderNavItems(writer, lstRight)

      writer.RenderEndTag() 'navbar-nav
    End If
  End Sub

  ''' <summary>
  ''' Items arrive already filtered for visibility, so they are not checked again. The method
  ''' branches on each item's concrete type, and a root item of any other type produces no output.
  ''' </summary>
  Private Sub RenderNavItems(writer As HtmlTextWriter, lstItems As List(Of NavItemRoot))
    For Each nir As NavItemRoot In lstItems
      If TypeOf nir Is NavItemLink Then
        Dim nil As NavItemLink = nir
        writer.AddAttribute(HtmlTextWriterAttribute.Class, "nav-item")
        writer.RenderBeginTag(HtmlTextWriterTag.Li)
        writer.AddAttribute(HtmlTextWriterAttribute.Href, ResolveClientUrl(nil.Url))
        writer.AddAttribute(HtmlTextWriterAttribute.Class, "nav-link")
        ' Text serves as both the tooltip and the encoded link text.
        writer.AddAttribute(HtmlTextWriterAttribute.Title, nil.Text)
        writer.RenderBeginTag(HtmlTextWriterTag.A)
        writer.WriteEncodedText(nil.Text)
        writer.RenderEndTag() 'a
        writer.RenderEndTag() 'li
      ElseIf TypeOf nir Is NavItemDropDown Then
        Dim nidd As NavItemDropDown = nir
        writer.AddAttribute(HtmlTextWriterAttribute.Class, "nav-item dropdown")
        writer.RenderBeginTag(HtmlTextWriterTag.Li)
        ' The toggle anchor points to "#" and uses data-bs-toggle to open the dropdown instead of
        ' navigating.
        writer.AddAttribute(HtmlTextWriterAttribute.Href, "#")
        writer.AddAttribute(HtmlTextWriterAttribute.Class, "nav-link dropdown-toggle")
        writer.AddAttribute("role", "button")
        writer.AddAttribute("data-bs-toggle", "dropdown")
        writer.AddAttribute("aria-haspopup", "true")
        writer.AddAttribute("aria-expanded", "false")
        writer.RenderBeginTag(HtmlTextWriterTag.A)
        writer.WriteEncodedText(nidd.Text)
        writer.RenderEndTag() 'a

        writer.AddAttribute(HtmlTextWriterAttribute.Class, "dropdown-menu")
        writer.RenderBeginTag(HtmlTextWriterTag.Ul)

        ' Children are filtered inside RenderNavItemChildren, so a dropdown whose children are all
        ' hidden still renders an empty menu.
        RenderNavItemChildren(writer, nidd.Children)

        writer.RenderEndTag() 'ul
        writer.RenderEndTag() 'li
      ElseIf TypeOf nir Is NavItemUserProfile Then
        Dim niup As NavItemUserProfile = nir
        ' The user is looked up on each render. With no user the label is empty, but the image and
        ' menu still render.
        Dim dbu As DBUser = SessionManager.GetLoggedInUser()
        writer.AddAttribute(HtmlTextWriterAttribute.Class, "nav-item dropdown")
        writer.RenderBeginTag(HtmlTextWriterTag.Li)
        writer.AddAttribute(HtmlTextWriterAttribute.Href, "#")
        writer.AddAttribute(HtmlTextWriterAttribute.Class, "nav-link dropdown-toggle")
        writer.AddAttribute("role", "button")
        writer.AddAttribute("data-bs-toggle", "dropdown")
        writer.AddAttribute("aria-haspopup", "true")
        writer.AddAttribute("aria-expanded", "false")
        writer.RenderBeginTag(HtmlTextWriterTag.A)
        ' The name is written before the image, so it sits to the left of the avatar, with ms-2
        ' adding the gap.
        writer.WriteEncodedText(If(dbu?.Username, String.Empty))
        writer.AddAttribute(HtmlTextWriterAttribute.Class, "ms-2 profile-image rounded-pill")
        ' Every user gets the same default image path.
        writer.AddAttribute(HtmlTextWriterAttribute.Src, ResolveClientUrl("~/img/UserProfileDefault.png"))
        writer.RenderBeginTag(HtmlTextWriterTag.Img)
        writer.RenderEndTag() 'img
        writer.RenderEndTag() 'a

        ' dropdown-menu-end aligns the menu with the toggle's right edge, which keeps a right-side
        ' profile menu on screen.
        writer.AddAttribute(HtmlTextWriterAttribute.Class, "dropdown-menu dropdown-menu-end")

        writer.RenderBeginTag(HtmlTextWriterTag.Ul)

        RenderNavItemChildren(writer, niup.Children)

        writer.RenderEndTag() 'ul
        writer.RenderEndTag() 'li
      End If

    Next

  End Sub

  ''' <summary>
  ''' Applies the same visibility rules as the top-level items. Entries of any other child type are
  ''' skipped.
  ''' </summary>
  Private Sub RenderNavItemChildren(writer As HtmlTextWriter, lstChildren As List(Of NavItemChild))
    For Each nic As NavItemChild In lstChildren.Where(Function(c) GetVisibleState(c))
      If TypeOf nic Is NavItemChildLink Then
        Dim nicl As NavItemChildLink = nic
        ' Unlike the top-level items, the li gets no class.
        writer.RenderBeginTag(HtmlTextWriterTag.Li)
        writer.AddAttribute(HtmlTextWriterAttribute.Href, ResolveClientUrl(nicl.Url))
        writer.AddAttribute(HtmlTextWriterAttribute.Class, "nav-link dropdown-item")
        writer.AddAttribute(HtmlTextWriterAttribute.Title, nicl.Text)
        writer.RenderBeginTag(HtmlTextWriterTag.A)
        writer.WriteEncodedText(nicl.Text)
        writer.RenderEndTag()
        writer.RenderEndTag()
      ElseIf TypeOf nic Is NavItemChildDivider Then
        writer.RenderBeginTag(HtmlTextWriterTag.Li)
        ' The class goes on the hr, not the li, because queued attributes attach to the next tag
        ' begun.
        writer.AddAttribute(HtmlTextWriterAttribute.Class, "dropdown-divider")
        writer.RenderBeginTag(HtmlTextWriterTag.Hr)
        writer.RenderEndTag()
        writer.RenderEndTag()
      End If
    Next
  End Sub

  ''' <summary>
  ''' Visible False hides the entry whatever its login state. LoggedInOnly and LoggedOutOnly ask
  ''' SessionManager on each call, while DontCare or any other value shows the entry. Example:
  ''' Visible True and LoggedOutOnly with a user signed in returns False.
  ''' </summary>
  Private Function GetVisibleState(niEntry As NavItem) As Boolean
    If Not niEntry.Visible Then
      Return False
    Else
      Select Case niEntry.LoginState
        Case NavLoginState.LoggedInOnly
          Return SessionManager.IsLoggedIn()
        Case NavLoginState.LoggedOutOnly
          Return Not SessionManager.IsLoggedIn()
        Case Else
          Return True
      End Select
    End If
  End Function

End Class
