' Health check that reports as JSON whether the Config set can be read from the database. Any
' exception yields false.
Imports System.Web.Http

Public Class TestApiController
  Inherits System.Web.Http.ApiController

  <Route("api/test")>
  <HttpGet>
  Function Test() As IHttpActionResult

    Try
      Database.Instance.Config.ToList()
      Return Json(True)

    Catch ex As Exception
      Return Json(False)
    End Try
  End Function

End Class
