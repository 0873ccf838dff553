' Extends WebClient so that every request it builds carries JSON headers and the bearer key from
' _Token. Get_Dane_Sklepu sets the key before downloading.
Imports System.Net

Public Class WebClientExtended
    Inherits WebClient

    ''' <summary>
    ''' Read each time a request is built, so it must be set before the download call.
    ''' </summary>
    Public _Token As String
    Protected Overrides Function GetWebRequest(address As System.Uri) As System.Net.WebRequest

        Dim _request As Net.HttpWebRequest = DirectCast(MyBase.GetWebRequest(address), Net.HttpWebRequest)

        _request.UserAgent = "SuperShop v8.8 (marketplace-plugin v1.2)"
        _request.Accept = "application/json"
        _request.ContentType = "application/json"
        _request.KeepAlive = True
        _request.Method = "GET"
        _request.Headers.Add("20", "application/json")
        _request.Headers.Add("24", "Bearer " + _Token)
        _request.Headers.Add("Authorization", "Bearer " + _Token)
        _request.AuthenticationLevel = Net.Security.AuthenticationLevel.MutualAuthRequested
        Return _request

    End Function

End Class
