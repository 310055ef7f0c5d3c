''' <summary>
''' Issues, checks and renews access tokens for named clients and stores them in
''' AuthenticatedClients through the request's shared Database context. Authenticate registers or
''' reuses a client only when the supplied key equals the configured access key. Validate and
''' Refresh look clients up by token, delete records whose expiry has passed and return Nothing for
''' them. A single shared lock serializes each lookup, change and save within the process, and token
''' lifetime comes from AppConfig.TokenExpiry.
''' </summary>
Public Class AuthManager
    Private Shared ReadOnly ms_objSyncRoot As New Object

    ''' <summary>
    ''' Authenticate and automatically register a client on the service.
    ''' </summary>
    Public Shared Function Authenticate(strClientName As String, strKey As String) As DBAuthenticatedClient
        Dim cClient As DBAuthenticatedClient = Nothing
        Dim dtmNow = DateTime.UtcNow

        ' A wrong key returns Nothing without touching the database.
        If strKey = My.Settings.AccessKey Then
            'Found matching access key
            'Register the client
            SyncLock ms_objSyncRoot
                ' Lookup is by name, so authenticating the same name again replaces its token and
                ' the earlier token stops validating.
                cClient = Database.Instance.AuthenticatedClients.FirstOrDefault(Function(e) e.ClientName = strClientName)

                If cClient Is Nothing Then
                    'New client
                    cClient = New DBAuthenticatedClient With {
                        .ClientName = strClientName
                        }
                    Database.Instance.AuthenticatedClients.Add(cClient)
                End If

                'Update (or insert) the database record
                cClient.ClientName = strClientName
                cClient.AccessToken = Security.GenerateAccessToken()
                ' With the default five-minute expiry, a client authenticated at 12:00:00 UTC
                ' expires at 12:05:00 UTC.
                cClient.ExpiresUTC = dtmNow + AppConfig.Instance.TokenExpiry
                Database.Instance.SaveChanges()
            End SyncLock
        End If

        Return cClient
    End Function

    ''' <summary>
    ''' Validate an existing client token.
    ''' </summary>
    Public Shared Function Validate(strAccessToken As String) As DBAuthenticatedClient
        Dim cClient As DBAuthenticatedClient
        Dim dtmNow = DateTime.UtcNow

        SyncLock ms_objSyncRoot
            cClient = Database.Instance.AuthenticatedClients.FirstOrDefault(Function(c) c.AccessToken = strAccessToken)

            If cClient IsNot Nothing Then
                ' Expiry is inclusive: a token whose expiry equals the current time is treated as
                ' expired and its record is deleted.
                If cClient.ExpiresUTC <= dtmNow Then
                    'Found a client, but the token has expired
                    Database.Instance.AuthenticatedClients.Remove(cClient)
                    Database.Instance.SaveChanges()
                    cClient = Nothing
                End If
            End If
        End SyncLock

        Return cClient
    End Function

    ''' <summary>
    ''' Refresh an existing token
    ''' </summary>
    Public Shared Function Refresh(strAccessToken As String) As DBAuthenticatedClient
        Dim cClient As DBAuthenticatedClient
        Dim dtmNow = DateTime.UtcNow

        SyncLock ms_objSyncRoot
            cClient = Database.Instance.AuthenticatedClients.FirstOrDefault(Function(c) c.AccessToken = strAccessToken)

            If cClient IsNot Nothing Then
                If cClient.ExpiresUTC <= dtmNow Then
                    'Found a client, but the token has expired
                    Database.Instance.AuthenticatedClients.Remove(cClient)
                    Database.Instance.SaveChanges()
                    cClient = Nothing
                Else
                    'Update the token
                    cClient.AccessToken = Security.GenerateAccessToken()
                    cClient.ExpiresUTC = dtmNow + AppConfig.Instance.TokenExpiry
                    Database.Instance.SaveChanges()
                End If
            End If
        End SyncLock

        Return cClient
    End Function

End Class
