' Holds application settings as public properties and loads them from the Config table, matching
' each row's key to a property name without regard to case and converting the stored text to that
' property's type. Instance keeps one object per HTTP request in HttpContext.Current.Items, so the
' table is read once per request. The constructor opens its own Database context rather than the
' shared one. Save writes every public property back as text, and RequestEnd must run at the end
' of the request to dispose the object and its context.
Imports System.ComponentModel.DataAnnotations
Imports System.Reflection
Imports System.Drawing
Public Class AppConfig
    Implements IDisposable
#Region "Properties"

    ''' <summary>
    ''' These initial values stay in effect when no row matches a property or when the stored text
    ''' fails to convert.
    ''' </summary>
    Public Property NextTicketNumber As Integer = 1
    Public Property TokenExpiry As TimeSpan = TimeSpan.FromMinutes(5)
    Public Property AdvertStoragePath As String = String.Empty


#End Region
#Region "Singelton Implementation"

    ''' <summary>
    ''' Lazily creates one instance per request and needs HttpContext.Current; outside a request,
    ''' reading Items throws NullReferenceException.
    ''' </summary>
    Public Shared ReadOnly Property Instance As AppConfig
        Get
            Dim objInstance = TryCast(Web.HttpContext.Current.Items("AppConfig"), AppConfig)
            If objInstance Is Nothing Then
                objInstance = New AppConfig()
                Web.HttpContext.Current.Items("AppConfig") = objInstance
            End If
            Return objInstance
        End Get
    End Property

    Public Sub New()
        'Load config values from database
        m_dDatabase = New Database()

        ' Names are lowercased so keys match case-insensitively; ToDictionary throws if two public
        ' properties differ only in case.
        Dim dctProps = Me.GetType.GetProperties(BindingFlags.Instance Or BindingFlags.Public).ToDictionary(Function(pi) pi.Name.ToLower)

        ' Rows with no matching property are ignored; for example, key "tokenexpiry" with value
        ' "00:10:00" sets TokenExpiry to ten minutes.
        For Each cConfig In m_dDatabase.Config
            'Find matching property.
            If dctProps.ContainsKey(cConfig.Key.ToLower) Then
                Dim pi = dctProps(cConfig.Key.ToLower)
                Dim objValue As Object = Nothing
                ' When conversion fails, the property keeps its initial value instead of being
                ' cleared.
                If TryDeserialize(pi.PropertyType, cConfig.Value, objValue) Then
                    pi.SetValue(Me, objValue)
                End If
            End If
        Next
    End Sub

    Public Sub Save()
        ' Lowercased keys mirror the constructor's matching; two rows whose keys differ only in
        ' case make ToDictionary throw.
        Dim dctConfig = m_dDatabase.Config.ToDictionary(Function(c) c.Key.ToLower)

        ' Every public instance property is written, so a property whose type Serialize does not
        ' handle makes Save throw.
        For Each piProp In Me.GetType.GetProperties(BindingFlags.Instance Or BindingFlags.Public)
            Dim strValue = Serialize(piProp.PropertyType, piProp.GetValue(Me))

            Dim cConfig As DBConfig
            If dctConfig.ContainsKey(piProp.Name.ToLower) Then
                cConfig = dctConfig(piProp.Name.ToLower)
                cConfig.Value = strValue
            Else
                ' New rows use the property's exact name as the key, and the constructor's
                ' case-insensitive lookup still finds them.
                cConfig = New DBConfig With {.Key = piProp.Name, .Value = strValue}
                m_dDatabase.Config.Add(cConfig)
            End If
        Next

        ' A single SaveChanges commits all updates and inserts together.
        m_dDatabase.SaveChanges()
    End Sub


    ''' <summary>
    ''' Converts stored text to the requested type and returns False when it cannot, including for
    ''' any type not listed below.
    ''' </summary>
    Private Shared Function TryDeserialize(tType As Type, strValue As String, ByRef objValue As Object) As Boolean
        objValue = Nothing

        If tType.IsEnum Then
            'Standard enum
            Try
                ' Accepts member names or numeric text and is case-sensitive; any parse exception
                ' becomes a False result.
                objValue = [Enum].Parse(tType, strValue)
                Return True
            Catch
                Return False
            End Try
        End If

        Select Case tType
            Case GetType(String)
                objValue = strValue
                Return True

            Case GetType(Boolean)
                ' Any other text, including empty, becomes False, yet the method still reports
                ' success: "yes" gives True and "no" gives False.
                objValue = strValue.ToUpper = "TRUE" OrElse strValue.ToUpper = "YES" OrElse strValue.ToUpper = "Y" OrElse strValue.ToUpper = "1"
                Return True

            Case GetType(Integer)
                ' VB copies the parsed Integer back into the Object argument, so objValue receives
                ' the boxed result.
                Return Integer.TryParse(strValue, objValue)

            Case GetType(Long)
                Return Long.TryParse(strValue, objValue)

            Case GetType(Decimal)
                Return Decimal.TryParse(strValue, objValue)

            Case GetType(TimeSpan)
                Return TimeSpan.TryParse(strValue, objValue)

            Case GetType(List(Of String))
                ' Items are not trimmed: "a, b" gives "a" and " b", and empty text gives a list
                ' holding one empty string.
                objValue = New List(Of String)(strValue.Split(","c))
                Return True

            Case GetType(List(Of Integer))
                Dim lstValues As New List(Of Integer)
                Dim intValue As Integer
                Dim strItems = strValue.Split(","c)
                For i = 0 To strItems.Length - 1
                    ' Items that fail to parse are dropped silently, so "1,x,3" yields 1 and 3 and
                    ' the method still returns True.
                    If Integer.TryParse(strItems(i), intValue) Then lstValues.Add(intValue)
                Next
                objValue = lstValues
                Return True

            Case GetType(List(Of Long))
                Dim lstValues As New List(Of Long)
                Dim lngValue As Long
                Dim strItems = strValue.Split(","c)
                For i = 0 To strItems.Length - 1
                    If Long.TryParse(strItems(i), lngValue) Then lstValues.Add(lngValue)
                Next
                objValue = lstValues
                Return True

            Case GetType(Color)
                Dim intColor As Integer
                ' Expects bare hex digits with no "#" prefix, and the alpha byte is forced opaque:
                ' "FF0000" becomes opaque red.
                If Integer.TryParse(strValue.ToUpper(), Globalization.NumberStyles.HexNumber, Nothing, intColor) Then
                    objValue = Color.FromArgb(intColor Or &HFF000000)
                    Return True
                Else
                    Return False
                End If

            Case Else
                Return False

        End Select

    End Function


    ''' <summary>
    ''' Reverses TryDeserialize for each supported type and throws for any other type, which aborts
    ''' Save.
    ''' </summary>
    Private Shared Function Serialize(tType As Type, objValue As Object) As String
        If tType.IsEnum Then
            Return [Enum].GetName(tType, objValue)
        End If

        Select Case tType
            Case GetType(String)
                Return CStr(objValue)

            Case GetType(Boolean)
                ' Produces "True" or "False", which TryDeserialize reads back through its
                ' uppercase "TRUE" test.
                Return objValue.ToString

            Case GetType(Integer)
                Return objValue.ToString

            Case GetType(Long)
                Return objValue.ToString

            Case GetType(Decimal)
                Return objValue.ToString

            Case GetType(TimeSpan)
                ' Five minutes is written as "00:05:00", which TimeSpan.TryParse accepts on
                ' reload.
                Return objValue.ToString

            Case GetType(List(Of String))
                Return String.Join(",", CType(objValue, List(Of String)))

            Case GetType(List(Of Integer))
                Return String.Join(",", CType(objValue, List(Of Integer)))

            Case GetType(List(Of Long))
                Return String.Join(",", CType(objValue, List(Of Long)))

            Case GetType(Color)
                ' Opaque red has ARGB FFFF0000, which is masked to FF0000 and written as "FF0000";
                ' reloading restores the FF alpha byte.
                Return (CType(objValue, Color).ToArgb() And &HFFFFFF).ToString("X6")  'Strip the alpha channel

            Case Else
                Throw New Exception
        End Select
    End Function

    ''' <summary>
    ''' Disposes this request's instance and clears the slot, so a later Instance call in the same
    ''' request builds a new one.
    ''' </summary>
    Public Shared Sub RequestEnd()
        Dim objInstance = TryCast(Web.HttpContext.Current.Items("AppConfig"), AppConfig)
        If objInstance IsNot Nothing Then
            objInstance.Dispose()
            Web.HttpContext.Current.Items("AppConfig") = Nothing
        End If
    End Sub
#End Region
#Region "IDisposable Support"
    Private m_blnDisposed As Boolean
    Private m_dDatabase As Database
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes repeated Dispose calls harmless, since the context is released only once.
        If Not m_blnDisposed Then
            If disposing AndAlso m_dDatabase IsNot Nothing Then
                m_dDatabase.Dispose()
                m_dDatabase = Nothing
            End If
            m_blnDisposed = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
