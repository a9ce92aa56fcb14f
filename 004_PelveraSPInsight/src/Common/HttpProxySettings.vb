Imports System.Net
Imports System.Xml.Serialization

Namespace Common
    ''' <summary>
    ''' Proxy used for web requests, read from ProxySettings.XML in the configuration folder.
    ''' </summary>
    <XmlType("HttpProxySettings")>
    Public Class HttpProxySettings
        <XmlAttribute> Public Address As String = ""
        <XmlAttribute> Public BypassOnLocal As Boolean = True
        <XmlAttribute> Public UserName As String = ""
        <XmlAttribute> Public Password As String = ""
        <XmlAttribute> Public Domain As String = ""

        ''' <summary>
        ''' The proxy at Address with the given account, or the default credentials when none is set.
        ''' </summary>
        Public Function GetWebProxy() As IWebProxy
            Dim proxy As New WebProxy(Address, BypassOnLocal)
            If String.IsNullOrEmpty(UserName) Then
                proxy.Credentials = CredentialCache.DefaultNetworkCredentials
            Else
                proxy.Credentials = New NetworkCredential(UserName, Password, Domain)
            End If
            Return proxy
        End Function
    End Class
End Namespace
