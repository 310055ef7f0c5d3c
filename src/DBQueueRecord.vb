' Partial entity for queue records; its constructor gives each new record a fresh Guid ID, and
' IssuedUTC is required.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

Partial Public Class DBQueueRecord

    Sub New()
        ID = Guid.NewGuid()
    End Sub

#Region "Required Properties"
    <Required>
    Public Property IssuedUTC As DateTime
#End Region
End Class
