' Entity Framework context that exposes the application's tables and keeps one instance per HTTP
' request in HttpContext.Current.Items under "DbContext". Instance creates it on first use, and
' RequestEnd disposes it and clears the slot, so RequestEnd must run at the end of each request.
Imports System.Data.Entity

Public Class Database
    Inherits DbContext

    Public Property QueueRecords As DbSet(Of DBQueueRecord)
    Public Property Config As DbSet(Of DBConfig)
    Public Property AuthenticatedClients As DbSet(Of DBAuthenticatedClient)
    Public Property Users As DbSet(Of DBUser)
    Public Property Adverts As DbSet(Of DBAdvert)
    Public Property Sessions As DbSet(Of DBSession)

    Public Shared ReadOnly Property Instance As Database
        Get
            Dim objInstance = TryCast(Web.HttpContext.Current.Items("DbContext"), Database)
            If objInstance Is Nothing Then
                objInstance = New Database()
                Web.HttpContext.Current.Items("DbContext") = objInstance
            End If
            Return objInstance
        End Get
    End Property

    Public Sub New()
        MyBase.New(My.Settings.ConnectionString)
        ' Passing Nothing turns off Entity Framework's database initializer, so no database is
        ' created or checked and the schema must already exist.
        System.Data.Entity.Database.SetInitializer(Of Database)(Nothing)
    End Sub
    Public Shared Sub RequestEnd()
        Dim objInstance = TryCast(Web.HttpContext.Current.Items("DbContext"), Database)
        If objInstance IsNot Nothing Then
            objInstance.Dispose()
            Web.HttpContext.Current.Items("DbContext") = Nothing
        End If
    End Sub

End Class
