' Base for top-level entries. A Position of Right puts the entry in the right group; any other
' value puts it in the left group.
Imports System.ComponentModel

Public MustInherit Class NavItemRoot
  Inherits NavItem

  <DefaultValue(GetType(NavPosition), "Left")>
  Property Position As NavPosition = NavPosition.Left
End Class
