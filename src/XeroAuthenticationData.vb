' Collects settings for calling the Xero API: a fixed user agent and endpoint, the raw certificate
' bytes, the caller's key and the configured certificate password.
Imports MPData
Imports MPLicense


Public Class XeroAuthenticationData

    Public Property UserAgent As String
    Public Property EndPoint As String
    Public Property Certificate As Byte()
    Public Property Password As String
    Public Property Key As String
    Public Property Secret As String

    Public Sub New(xeroAPIKey As String)
        UserAgent = "BPA"
        EndPoint = "https://api.xero.com/api.xro/2.0/"
        ' The path is relative, so it is resolved against the current working directory.
        Certificate = System.IO.File.ReadAllBytes("bpaxerokey.pfx")
        Key = xeroAPIKey
        Password =Config.getXeroCertificatePassword()
    End Sub
End Class
