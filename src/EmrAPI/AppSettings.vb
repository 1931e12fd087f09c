Namespace EmrAPI

    Public Class AppSettings

        ''' <summary>
        ''' True when the request came by a public address: its host is neither a loopback nor a
        ''' private (10.x, 172.16-31.x, 192.168.x) address nor a plain machine name.
        ''' </summary>
        Public Function IsPublicNetwork() As Boolean
            Dim sHost As String = ""
            If System.Web.HttpContext.Current IsNot Nothing Then sHost = System.Web.HttpContext.Current.Request.Url.Host
            Dim oAddress As System.Net.IPAddress = Nothing
            If Not System.Net.IPAddress.TryParse(sHost, oAddress) Then Return sHost.Contains(".")
            If System.Net.IPAddress.IsLoopback(oAddress) Then Return False
            Dim b() As Byte = oAddress.GetAddressBytes()
            If b.Length <> 4 Then Return True
            Return Not (b(0) = 10 OrElse (b(0) = 172 AndAlso b(1) >= 16 AndAlso b(1) <= 31) OrElse (b(0) = 192 AndAlso b(1) = 168))
        End Function

    End Class

End Namespace
