Option Strict On
Option Explicit On


Partial Public Class Display
End Class
