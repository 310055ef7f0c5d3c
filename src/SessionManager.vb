' Keeps a per-browser login session in the database, keyed by a random string in an HttpOnly
' "SessionKey" cookie, with sync and async twins of each public call. GetOrCreateSession resolves
' the cookie to a DBSession row once per request and caches it in HttpContext.Items. Expired rows
' are deleted and replaced, and live ones get their expiry pushed forward. The signed-in user is
' the session's UserID, loaded lazily and also cached in Items. Every call needs
' HttpContext.Current and shares Database.Instance, saving through it after each change.
Imports System.Web
Imports System.Data.Entity

Public Class SessionManager

    ''' <summary>
    ''' Sliding lifetime: the first session lookup in each request resets expiry to 60 minutes from
    ''' now, so a session lapses only after an hour with no requests.
    ''' </summary>
    Private Const DEFAULT_SESSION_EXPIRY_MINUTES As Integer = 60

    Public Shared Function IsLoggedIn() As Boolean
        ' Even an anonymous check creates a session row and sets a cookie when none exists.
        Return GetOrCreateSession.UserID IsNot Nothing
    End Function

    Public Shared Sub SetLoggedInUser(uUser As DBUser)
        Dim objSession As DBSession = GetOrCreateSession()
        ' Passing Nothing clears UserID, signing out, and keeps the current key.
        objSession.UserID = uUser?.ID
        ' The key is changed before the save, so the new key and the UserID are stored in the same
        ' SaveChanges.
        If uUser IsNot Nothing Then RenewSessionKey(objSession)
        Database.Instance.SaveChanges()
    End Sub

    Public Shared Function GetLoggedInUser() As DBUser
        ' The cache lasts one request. A Nothing user is not held, so an anonymous caller
        ' re-enters here, but the cached session means no further query.
        Dim objUser As DBUser = TryCast(HttpContext.Current.Items("User"), DBUser)

        If objUser Is Nothing Then
            Dim objSession As DBSession = GetOrCreateSession()
            If objSession.UserID IsNot Nothing Then
                ' Find looks up by primary key and may return an already tracked entity without a
                ' query.
                objUser = Database.Instance.Users.Find(objSession.UserID)

                If objUser Is Nothing Then
                    ' The User ID doesn't exist, so wipe it from the session.
                    objSession.UserID = Nothing
                    Database.Instance.SaveChanges()
                End If
            End If

            HttpContext.Current.Items("User") = objUser
        End If

        Return objUser
    End Function

    Public Shared Function GetOrCreateSession() As DBSession
        Dim objSession As DBSession = TryCast(HttpContext.Current.Items("Session"), DBSession)

        If objSession Is Nothing Then
            Dim strSessionKey As String = GetSessionCookie()

            If strSessionKey IsNot Nothing Then
                ' The key filter runs in the database, and the first match is taken.
                objSession = Database.Instance.Sessions.Where(Function(e) e.SessionKey = strSessionKey).ToList.FirstOrDefault()

                ' A Nothing expiry means the session never lapses. Expiry equal to now counts as
                ' expired; for example, expiry 12:00 and now 12:00 means the row is deleted and
                ' replaced.
                If objSession IsNot Nothing AndAlso objSession.SessionExpiryUTC IsNot Nothing AndAlso objSession.SessionExpiryUTC.Value <= Date.UtcNow Then
                    Database.Instance.Sessions.Remove(objSession)
                    Database.Instance.SaveChanges()
                    objSession = Nothing
                End If
            End If

            If objSession Is Nothing Then
                ' This branch is reached with no cookie, an unknown key, or an expired session;
                ' each case issues a fresh key and cookie.
                strSessionKey = Security.GenerateSessionKey()
                SetSessionCookie(strSessionKey)

                objSession = New DBSession()
                objSession.SessionKey = strSessionKey
                ' For example, created at 09:15 UTC, it expires at 10:15 UTC unless renewed.
                objSession.SessionExpiryUTC = Date.UtcNow + TimeSpan.FromMinutes(DEFAULT_SESSION_EXPIRY_MINUTES)
                Database.Instance.Sessions.Add(objSession)
                Database.Instance.SaveChanges()
            ElseIf objSession.SessionExpiryUTC IsNot Nothing Then
                objSession.SessionExpiryUTC = Date.UtcNow + TimeSpan.FromMinutes(DEFAULT_SESSION_EXPIRY_MINUTES)
                Database.Instance.SaveChanges()
            End If

            ' Caching here limits the lookup, deletion and renewal to once per request.
            HttpContext.Current.Items("Session") = objSession
        End If

        Return objSession
    End Function

    Private Shared Function GetSessionCookie() As String
        If HttpContext.Current.Request.Cookies.AllKeys.Contains("SessionKey") Then
            Return HttpContext.Current.Request.Cookies.Get("SessionKey").Value
        Else
            ' Nothing tells GetOrCreateSession to start a new session.
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Signing in gives the session a new key and cookie, so a key known before the sign-in
    ''' never becomes a signed-in session.
    ''' </summary>
    Private Shared Sub RenewSessionKey(objSession As DBSession)
        ' Overwriting the key in the row means the old cookie value no longer matches any session.
        objSession.SessionKey = Security.GenerateSessionKey()
        SetSessionCookie(objSession.SessionKey)
    End Sub

    Private Shared Sub SetSessionCookie(strSessionKey As String)
        Dim objCookie As New HttpCookie("SessionKey", strSessionKey)
        ' The browser keeps the cookie indefinitely; lifetime is enforced only by SessionExpiryUTC
        ' on the server.
        objCookie.Expires = Date.MaxValue
        objCookie.HttpOnly = True
        ' The Secure flag follows the current request, so a cookie issued over plain HTTP is also
        ' sent back over plain HTTP.
        objCookie.Secure = HttpContext.Current.Request.IsSecureConnection
        HttpContext.Current.Response.Cookies.Add(objCookie)
    End Sub

    ' Async functions

    Public Shared Async Function IsLoggedInAsync() As Task(Of Boolean)
        ' Same steps and rules as IsLoggedIn, with the database calls awaited.
        Return (Await GetOrCreateSessionAsync()).UserID IsNot Nothing
    End Function

    Public Shared Async Function SetLoggedInUserAsync(uUser As DBUser) As Task
        Dim objSession As DBSession = Await GetOrCreateSessionAsync()
        objSession.UserID = uUser?.ID
        If uUser IsNot Nothing Then RenewSessionKey(objSession)
        Await Database.Instance.SaveChangesAsync()
    End Function

    Public Shared Async Function GetLoggedInUserAsync() As Task(Of DBUser)
        Dim objUser As DBUser = TryCast(HttpContext.Current.Items("User"), DBUser)

        If objUser Is Nothing Then
            Dim objSession As DBSession = Await GetOrCreateSessionAsync()
            If objSession.UserID IsNot Nothing Then
                objUser = Await Database.Instance.Users.FindAsync(objSession.UserID)

                If objUser Is Nothing Then
                    ' The User ID doesn't exist, so wipe it from the session.
                    objSession.UserID = Nothing
                    Await Database.Instance.SaveChangesAsync()
                End If
            End If

            HttpContext.Current.Items("User") = objUser
        End If

        Return objUser
    End Function

    Public Shared Async Function GetOrCreateSessionAsync() As Task(Of DBSession)
        Dim objSession As DBSession = TryCast(HttpContext.Current.Items("Session"), DBSession)

        If objSession Is Nothing Then
            Dim strSessionKey As String = GetSessionCookie()

            If strSessionKey IsNot Nothing Then
                ' Same lookup as the sync path, with the query materialized asynchronously before
                ' the first match is taken.
                objSession = (Await Database.Instance.Sessions.Where(Function(e) e.SessionKey = strSessionKey).ToListAsync).FirstOrDefault()

                If objSession IsNot Nothing AndAlso objSession.SessionExpiryUTC IsNot Nothing AndAlso objSession.SessionExpiryUTC.Value <= Date.UtcNow Then
                    Database.Instance.Sessions.Remove(objSession)
                    Await Database.Instance.SaveChangesAsync()
                    objSession = Nothing
                End If
            End If

            If objSession Is Nothing Then
                strSessionKey = Security.GenerateSessionKey()
                SetSessionCookie(strSessionKey)

                objSession = New DBSession()
                objSession.SessionKey = strSessionKey
                objSession.SessionExpiryUTC = Date.UtcNow + TimeSpan.FromMinutes(DEFAULT_SESSION_EXPIRY_MINUTES)
                Database.Instance.Sessions.Add(objSession)
                Await Database.Instance.SaveChangesAsync()
            ElseIf objSession.SessionExpiryUTC IsNot Nothing Then
                objSession.SessionExpiryUTC = Date.UtcNow + TimeSpan.FromMinutes(DEFAULT_SESSION_EXPIRY_MINUTES)
                Await Database.Instance.SaveChangesAsync()
            End If

            ' This shares the Items slot with the sync version, so mixing both in one request
            ' still resolves the session only once.
            HttpContext.Current.Items("Session") = objSession
        End If

        Return objSession
    End Function

End Class
