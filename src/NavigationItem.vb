' Options for showing a navigation item by login state and side.
Imports System.Web.UI.WebControls

Public Enum NavLoginState
    DontCare
    LoggedInOnly
    LoggedOutOnly
End Enum

Public Enum NavPosition
    Left
    Right
End Enum
