' Entity for the Config table, holding one text value per key, which AppConfig reads and writes.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

<Table("Config")>
Public Class DBConfig

    <Key>
    Public Property Key As String

    <MaxLength(100)>
    Public Property Value As String

End Class
