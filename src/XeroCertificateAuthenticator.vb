' Signs Xero API requests with a certificate. The constructor turns the PFX bytes and password
' into an X509Certificate2, and the key and secret into a Consumer. GetSignature then signs each
' request with RSA-SHA1 using that certificate. The properties share their backing fields, so
' replacing one changes later signatures.
Imports Xero.Api.Infrastructure.Interfaces
Imports System.Security.Cryptography.X509Certificates

Public Class XeroCertificateAuthenticator

    Implements IAuthenticator

    Public Property Certificate As X509Certificate Implements IAuthenticator.Certificate
        Get
            Return _certificate
        End Get
        Set(value As X509Certificate)
            ' The field is typed X509Certificate2, so a plain X509Certificate value fails the
            ' implicit cast when assigned.
            _certificate = value
        End Set
    End Property
    Private _certificate As X509Certificate2

    Public Property Consumer As Xero.Api.Infrastructure.OAuth.Consumer Implements IAuthenticator.Consumer
        Get
            Return _consumer
        End Get
        Set(value As Xero.Api.Infrastructure.OAuth.Consumer)
            _consumer = value
        End Set
    End Property
    Private _consumer As Xero.Api.Infrastructure.OAuth.Consumer

    Public Property User As IUser Implements IAuthenticator.User
        Get
            Return _user
        End Get
        Set(value As IUser)
            _user = value
        End Set
    End Property
    Private _user As IUser

    Public Sub New(authentication As XeroAuthenticationData)
        ' The password decrypts the PFX; a wrong password makes construction throw.
        _certificate = New X509Certificate2(authentication.Certificate, authentication.Password)

        _consumer = New Xero.Api.Infrastructure.OAuth.Consumer(authentication.Key, authentication.Secret)

    End Sub

    Public Function GetSignature(consumer As IConsumer, user As IUser, uri As System.Uri, verb As String, ByVal consumer1 As IConsumer) As String Implements IAuthenticator.GetSignature
        Dim token As New Xero.Api.Infrastructure.OAuth.Token(consumer.ConsumerKey, consumer.ConsumerSecret)
        ' The token key is the consumer key itself, so signing needs no separately issued user
        ' token.
        token.TokenKey = consumer.ConsumerKey
        Dim signer = New Xero.Api.Infrastructure.OAuth.Signing.RsaSha1Signer()

        Return signer.CreateSignature(_certificate, token, uri, verb)
    End Function

    Public Function GetToken(consumer As IConsumer, user As IUser) As IToken Implements IAuthenticator.GetToken
        Return Nothing
    End Function

End Class
