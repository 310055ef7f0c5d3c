Imports Microsoft.Owin
Imports Owin

Public Class Startup
	''' <summary>
	''' Registers every hub, including LineQueueTicketing, under the default signalr route.
	''' </summary>
	Public Sub Configuration(app As IAppBuilder)
		' Any connection or hub wire up and configuration should go here
		app.MapSignalR()
	End Sub
End Class
