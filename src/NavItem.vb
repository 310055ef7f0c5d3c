' Base for navbar entries, setting whether an entry is shown and for which login state.
Imports System.ComponentModel

Public MustInherit Class NavItem
  <DefaultValue(GetType(NavLoginState), "DontCare")>
  Property LoginState As NavLoginState = NavLoginState.DontCare
  <DefaultValue(True)>
  Property Visible As Boolean = True
End Class
