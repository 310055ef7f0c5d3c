Imports System.Text.RegularExpressions

Public Class DisplayTests
    <Fact>
    Public Sub StartPageIsTheDisplayWithItsScripts()
        Dim strPage = Send("GET", "").Content.ReadAsStringAsync().Result
        ' Collects every root-relative script src; the two library files are matched by suffix, so
        ' their folder may vary.
        Dim astrScripts = Regex.Matches(strPage, "<script src=""/([^""]+)""").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
        Assert.Contains("signalr/hubs", astrScripts)
        Assert.Contains("js/display.js", astrScripts)
        Assert.Contains(astrScripts, Function(s) s.EndsWith("jquery.signalR.min.js"))
        Assert.Contains(astrScripts, Function(s) s.EndsWith("jquery.min.js"))
        ' Each referenced script, including the generated signalr/hubs proxy, must be served with
        ' 200.
        For Each strScript In astrScripts
            Assert.Equal(HttpStatusCode.OK, Send("GET", strScript).StatusCode)
        Next
    End Sub
End Class
