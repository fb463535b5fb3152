Imports System.Web


Module modSettings

    'Cookie Setting (Register one cookie class and name it using constant once)
    Friend Sub SaveCookieSetting(ModuleName As String, Key As String, Data As String, Optional DaysToExpiry As Integer = 100)
        Dim oCook As HttpCookie = Nothing

        ' Starting from the cookie already set in this response, else the incoming one, keeps the module's
        ' other keys when one key is saved (Mono does not copy response cookies into the request's).
        If Array.IndexOf(HttpContext.Current.Response.Cookies.AllKeys, ModuleName) >= 0 Then
            oCook = HttpContext.Current.Response.Cookies(ModuleName)
        ElseIf HttpContext.Current.Request.Cookies(ModuleName) IsNot Nothing Then
            oCook = HttpContext.Current.Request.Cookies(ModuleName)
        End If

        If oCook Is Nothing Then
            oCook = New HttpCookie(ModuleName)
        End If

        oCook(Key) = Data
        ' A negative day count gives a fixed far-off expiry date.
        If DaysToExpiry < 0 Then
            oCook.Expires = CDate("17 Jan 2038")
        Else
            oCook.Expires = Date.Now.AddDays(DaysToExpiry)
        End If

        ' The cookie is marked secure only when the request came over HTTPS.
        oCook.Secure = HttpContext.Current.Request.IsSecureConnection

        HttpContext.Current.Response.Cookies.Set(oCook)
    End Sub

    Friend Function GetCookieSetting(ModuleName As String, Key As String, Optional DefaultIfBlank As String = "") As String
        ' The default is returned when the cookie or just the key is absent.
        If HttpContext.Current.Request.Cookies(ModuleName) IsNot Nothing Then
            Dim oCook As HttpCookie = HttpContext.Current.Request.Cookies(ModuleName)
            Return NZStr(oCook(Key), DefaultIfBlank)
        Else
            Return DefaultIfBlank
        End If
    End Function

    Friend Function GetCookie(ModuleName As String) As HttpCookie
        If HttpContext.Current.Request.Cookies(ModuleName) IsNot Nothing Then
            Return HttpContext.Current.Request.Cookies(ModuleName)
        Else
            Return Nothing
        End If
    End Function

End Module
