' Stand-in for the Xero .NET SDK (Xero.Api.*): the members that MPXero calls. Every call is signed
' by the caller's authenticator (OAuth 1.0a, RSA-SHA1) and handed to the organisation in
' XeroOrganisation.vb, which checks the signature and keeps the records.

Namespace Xero.Api.Infrastructure.Interfaces

    Public Interface IConsumer
        ReadOnly Property ConsumerKey As String
        ReadOnly Property ConsumerSecret As String
    End Interface

    Public Interface IUser
    End Interface

    Public Interface IToken
    End Interface

    Public Interface IAuthenticator
        Property Certificate As X509Certificate
        Property Consumer As OAuth.Consumer
        Property User As IUser
        Function GetSignature(consumer As IConsumer, user As IUser, uri As Uri, verb As String, consumer1 As IConsumer) As String
        Function GetToken(consumer As IConsumer, user As IUser) As IToken
    End Interface

End Namespace

Namespace Xero.Api.Infrastructure.OAuth

    Public Class Consumer
        Implements IConsumer

        Public ReadOnly Property ConsumerKey As String Implements IConsumer.ConsumerKey
        Public ReadOnly Property ConsumerSecret As String Implements IConsumer.ConsumerSecret

        Public Sub New(consumerKey As String, consumerSecret As String)
            Me.ConsumerKey = consumerKey
            Me.ConsumerSecret = consumerSecret
        End Sub

    End Class

    Public Class Token
        Implements IToken

        Public Property ConsumerKey As String
        Public Property ConsumerSecret As String
        Public Property TokenKey As String

        Public Sub New(consumerKey As String, consumerSecret As String)
            Me.ConsumerKey = consumerKey
            Me.ConsumerSecret = consumerSecret
        End Sub

    End Class

End Namespace

Namespace Xero.Api.Infrastructure.OAuth.Signing

    Public Class RsaSha1Signer

        ''' <summary>
        ''' The OAuth 1.0a Authorization value of the request, signed with the certificate's private key.
        ''' </summary>
        Public Function CreateSignature(certificate As X509Certificate2, token As Token, uri As Uri, verb As String) As String
            Dim parameters As New Dictionary(Of String, String) From {
                {"oauth_consumer_key", token.ConsumerKey}, {"oauth_nonce", Guid.NewGuid.ToString("N")}, {"oauth_signature_method", "RSA-SHA1"},
                {"oauth_timestamp", DateTimeOffset.UtcNow.ToUnixTimeSeconds.ToString}, {"oauth_token", token.TokenKey}, {"oauth_version", "1.0"}}
            Dim signature = certificate.GetRSAPrivateKey.SignData(BaseString(verb, uri, parameters), HashAlgorithmName.SHA1, RSASignaturePadding.Pkcs1)
            parameters("oauth_signature") = Convert.ToBase64String(signature)
            Return "OAuth " & String.Join(", ", parameters.Select(Function(p) $"{p.Key}=""{System.Uri.EscapeDataString(p.Value)}"""))
        End Function

        ''' <summary>
        ''' The signature base string: the verb, the URI without its query, and every parameter but
        ''' the signature, encoded and sorted.
        ''' </summary>
        Friend Shared Function BaseString(verb As String, uri As Uri, parameters As IDictionary(Of String, String)) As Byte()
            ' The base string leaves out the URI's query. OAuth 1.0a adds query parameters to the
            ' signed pairs, so the SDK would sign a request with a query differently.
            Dim pairs = parameters.Where(Function(p) p.Key <> "oauth_signature").Select(Function(p) System.Uri.EscapeDataString(p.Key) & "=" & System.Uri.EscapeDataString(If(p.Value, ""))).OrderBy(Function(pair) pair, StringComparer.Ordinal)
            Dim text = verb.ToUpperInvariant & "&" & System.Uri.EscapeDataString(uri.GetLeftPart(UriPartial.Path)) & "&" & System.Uri.EscapeDataString(String.Join("&", pairs))
            Return Encoding.ASCII.GetBytes(text)
        End Function

    End Class

End Namespace

Namespace Xero.Api.Infrastructure.Exceptions

    Public Class ValidationException
        Inherits Exception

        Public ReadOnly Property ValidationErrors As List(Of ValidationError)

        Public Sub New(messages As IEnumerable(Of String))
            MyBase.New("A validation exception occurred")
            ValidationErrors = messages.Select(Function(m) New ValidationError With {.Message = m}).ToList
        End Sub

    End Class

    Public Class NotFoundException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

    End Class

End Namespace

Namespace Xero.Api.Core

    Public Class XeroCoreApi

        Private ReadOnly _baseUri As String, _authenticator As IAuthenticator, _consumer As IConsumer, _user As IUser
        Private _summarizeErrors As Boolean = True

        Public Property UserAgent As String

        Public Sub New(baseUri As String, authenticator As IAuthenticator, consumer As IConsumer, user As IUser)
            _baseUri = baseUri
            _authenticator = authenticator
            _consumer = consumer
            _user = user
        End Sub

        ''' <summary>
        ''' False: a batch returns every record, a refused one with its Errors. True: a batch with a
        ''' refused record throws and stores nothing.
        ''' </summary>
        Public Sub SummarizeErrors(summarize As Boolean)
            _summarizeErrors = summarize
        End Sub

        Public ReadOnly Property Accounts As New XeroEndpoint(Of Account)(Me)
        Public ReadOnly Property Contacts As New XeroEndpoint(Of Contact)(Me)
        Public ReadOnly Property Items As New XeroEndpoint(Of Item)(Me)
        Public ReadOnly Property Invoices As New XeroEndpoint(Of Invoice)(Me)
        Public ReadOnly Property TrackingCategories As New TrackingCategoriesEndpoint(Me)
        Public ReadOnly Property Allocations As New AllocationsEndpoint(Me)

        Public Function Create(category As TrackingCategory) As TrackingCategory
            Return [Call]("PUT", "TrackingCategories").CreateCategory(category)
        End Function

        Public Function Create(Of T As CoreData)(records As IEnumerable(Of T)) As IEnumerable(Of T)
            Return Save(records, False)
        End Function

        Friend Function Save(Of T As CoreData)(records As IEnumerable(Of T), update As Boolean) As IEnumerable(Of T)
            Dim org = [Call](If(update, "POST", "PUT"), ResourceOf(GetType(T)))
            Dim copies = records.Select(AddressOf Organisation.Copy).ToList
            If _summarizeErrors Then
                Dim errors = copies.SelectMany(Function(r) org.Validate(r, update)).ToList
                If errors.Count > 0 Then Throw New ValidationException(errors)
            End If
            For Each record In copies
                Dim errors = org.Validate(record, update)
                If errors.Count = 0 Then
                    org.Keep(record, update)
                Else
                    If Not update Then record.Id = Guid.Empty
                    record.Errors = errors.Select(Function(m) New ValidationError With {.Message = m}).ToList
                End If
            Next
            Return copies
        End Function

        Friend Shared Function ResourceOf(type As Type) As String
            Return If(type.Name.EndsWith("y"), type.Name.TrimEnd("y"c) & "ies", type.Name & "s")
        End Function

        ''' <summary>
        ''' Signs the request for the resource and has the organisation check it; returns the organisation.
        ''' </summary>
        Friend Function [Call](verb As String, resource As String) As Organisation
            Dim uri As New Uri(_baseUri & resource)
            Dim org = Organisation.ForKey(_consumer.ConsumerKey, _authenticator.Certificate)
            org.Verify(_authenticator.GetSignature(_consumer, _user, uri, verb, _consumer), uri, verb)
            Return org
        End Function

    End Class

End Namespace

Namespace Xero.Api.Core.Endpoints

    Public Class XeroEndpoint(Of T As CoreData)

        Protected ReadOnly Api As XeroCoreApi
        Private _filter As Func(Of T, Boolean) = Function(r) True

        Public Sub New(api As XeroCoreApi)
            Me.Api = api
        End Sub

        ''' <summary>
        ''' The endpoint's records that meet one equality, Field = "value", the field in any case;
        ''' InvoiceNumber is the invoice's Number. The endpoint itself stays unfiltered.
        ''' </summary>
        Public Function Where(filter As String) As XeroEndpoint(Of T)
            ' Only a single equality is understood here. The SDK hands the whole expression to
            ' Xero, which also accepts And, Or and calls such as Name.Contains("x"); this stub
            ' refuses all of those.
            Dim m = Regex.Match(filter, "^\s*(\w+)\s*==?\s*""(.*)""\s*$")
            Dim field = If(m.Groups(1).Value.Equals("InvoiceNumber", StringComparison.OrdinalIgnoreCase), "Number", m.Groups(1).Value)
            Dim member = GetType(T).GetProperty(field, BindingFlags.IgnoreCase Or BindingFlags.Public Or BindingFlags.Instance)
            If Not m.Success OrElse member Is Nothing Then Throw New ValidationException({$"Invalid filter: {filter}"})
            Return New XeroEndpoint(Of T)(Api) With {._filter = Function(r) CStr(member.GetValue(r)) = m.Groups(2).Value}
        End Function

        Public Function Find() As IEnumerable(Of T)
            Return Api.Call("GET", XeroCoreApi.ResourceOf(GetType(T))).Records(Of T).Where(_filter).Select(AddressOf Organisation.Copy).ToList
        End Function

        Public Function Update(records As IEnumerable(Of T)) As IEnumerable(Of T)
            Return Api.Save(records, True)
        End Function

    End Class

    Public Class TrackingCategoriesEndpoint
        Inherits XeroEndpoint(Of TrackingCategory)

        Public Sub New(api As XeroCoreApi)
            MyBase.New(api)
        End Sub

        Public Function Item(id As Guid) As TrackingCategoryOptions
            Return New TrackingCategoryOptions(Api, id)
        End Function

    End Class

    Public Class TrackingCategoryOptions

        Private ReadOnly _api As XeroCoreApi, _categoryId As Guid

        Public Sub New(api As XeroCoreApi, categoryId As Guid)
            _api = api
            _categoryId = categoryId
        End Sub

        Public Function Add(options As IEnumerable(Of [Option])) As IEnumerable(Of [Option])
            Return _api.Call("PUT", $"TrackingCategories/{_categoryId}/Options").AddOptions(_categoryId, options.Select(AddressOf Organisation.Copy).ToList)
        End Function

        Public Function UpdateOption([option] As [Option]) As [Option]
            Return _api.Call("POST", $"TrackingCategories/{_categoryId}/Options/{[option].Id}").UpdateOption(_categoryId, Organisation.Copy([option]))
        End Function

    End Class

    Public Class AllocationsEndpoint

        Private ReadOnly _api As XeroCoreApi

        Public Sub New(api As XeroCoreApi)
            _api = api
        End Sub

        Public Function Add(allocation As PrepaymentAllocation) As PrepaymentAllocation
            Return _api.Call("PUT", $"Prepayments/{allocation.Prepayment?.Id}/Allocations").Allocate(Organisation.Copy(allocation))
        End Function

    End Class

End Namespace

Namespace Xero.Api.Core.Model

    ''' <summary>
    ''' Errors stays Nothing on a record that the organisation took.
    ''' </summary>
    Public MustInherit Class CoreData
        Public Property Id As Guid
        Public Property Errors As List(Of ValidationError)
    End Class

    Public Class ValidationError
        Public Property Message As String
    End Class

    Public Class Account
        Inherits CoreData
        Public Property Code As String
    End Class

    Public Class TrackingCategory
        Inherits CoreData
        Public Property Name As String
        Public Property Options As List(Of [Option])
    End Class

    Public Class [Option]
        Inherits CoreData
        Public Property Name As String
    End Class

    Public Class Contact
        Inherits CoreData
        Public Property Name As String
        Public Property FirstName As String
        Public Property LastName As String
        Public Property AccountNumber As String
        Public Property EmailAddress As String
    End Class

    Public Class Item
        Inherits CoreData
        Public Property Code As String
        Public Property Name As String
        Public Property Description As String
        Public Property IsSold As Boolean
        Public Property IsPurchased As Boolean
        Public Property SalesDetails As SalesDetails
    End Class

    Public Class SalesDetails
        Public Property AccountCode As String
        Public Property UnitPrice As Decimal
        Public Property TaxType As String
    End Class

    Public Class Invoice
        Inherits CoreData
        Public Property Number As String
        Public Property Type As Types.InvoiceType
        Public Property Status As Status.InvoiceStatus
        Public Property Contact As Contact
        Public Property [Date] As Date
        Public Property DueDate As Date
        Public Property LineAmountTypes As Types.LineAmountType
        Public Property LineItems As List(Of LineItem)
    End Class

    Public Class LineItem
        Public Property Description As String
        Public Property ItemCode As String
        Public Property AccountCode As String
        Public Property Quantity As Decimal
        Public Property UnitAmount As Decimal
        Public Property DiscountRate As Decimal
        Public Property TaxType As String
        Public Property TaxAmount As Decimal
        Public Property Tracking As ItemTracking
    End Class

    Public Class ItemTracking
        Inherits List(Of ItemTrackingCategory)
    End Class

    Public Class ItemTrackingCategory
        Public Property Name As String
        Public Property [Option] As String
    End Class

    Public Class BankTransaction
        Inherits CoreData
        Public Property Type As Types.BankTransactionType
        Public Property Contact As Contact
        Public Property BankAccount As Account
        Public Property [Date] As Date
        Public Property Reference As String
        Public Property LineAmountTypes As Types.LineAmountType
        Public Property LineItems As List(Of LineItem)
        Public Property PrepaymentID As Guid
    End Class

    Public Class Prepayment
        Inherits CoreData
    End Class

    Public Class Payment
        Inherits CoreData
        Public Property Prepayment As Prepayment
        Public Property Account As Account
        Public Property [Date] As Date
        Public Property Amount As Decimal
        Public Property Reference As String
    End Class

    Public Class PrepaymentAllocation
        Inherits CoreData
        Public Property Prepayment As Prepayment
        Public Property Invoice As Invoice
        Public Property [Date] As Date
        Public Property AppliedAmount As Decimal
    End Class

End Namespace

Namespace Xero.Api.Core.Model.Types

    ''' <summary>
    ''' Only sales invoices exist here; Xero also has bills, its accounts payable type.
    ''' </summary>
    Public Enum InvoiceType
        AccountsReceivable
    End Enum

    ''' <summary>
    ''' Xero also accepts Inclusive line amounts, which have no value in this stub.
    ''' </summary>
    Public Enum LineAmountType
        Exclusive
        NoTax
    End Enum

    ''' <summary>
    ''' Xero has more bank transaction types, such as plain Receive and Spend; only receiving a
    ''' prepayment exists here.
    ''' </summary>
    Public Enum BankTransactionType
        ReceivePrepayment
    End Enum

End Namespace

Namespace Xero.Api.Core.Model.Status

    ''' <summary>
    ''' Xero also has Draft, Submitted, Deleted and Paid statuses. Here an invoice whose Status is
    ''' never set is Authorised, the enum's zero value.
    ''' </summary>
    Public Enum InvoiceStatus
        Authorised
        Voided
    End Enum

End Namespace
