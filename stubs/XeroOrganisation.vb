' Stand-in for the Xero service behind the SDK: one organisation per consumer key, kept in memory for
' the life of the process. It checks each call's signature with the public key of the certificate
' that it first saw for that key, and keeps the records under the rules that the callers rely on.

Namespace Xero.Api.Core

    Friend Class Organisation

        ''' <summary>
        ''' Organisations live only in this shared dictionary, so every record is lost when the
        ''' process ends. The Xero service keeps an organisation's data between sessions.
        ''' </summary>
        Private Shared ReadOnly _all As New Dictionary(Of String, Organisation)
        Private Shared ReadOnly _bankCodes As String() = {"090"}
        Private ReadOnly _consumerKey As String, _publicKey As RSA
        Private ReadOnly _records As New Dictionary(Of Type, IList)
        ' Each prepayment's Id and total.
        Private ReadOnly _prepayments As New Dictionary(Of Guid, Decimal)

        Private Sub New(consumerKey As String, certificate As X509Certificate)
            _consumerKey = consumerKey
            _publicKey = RSA.Create
            _publicKey.ImportRSAPublicKey(certificate.GetPublicKey, Nothing)
            ' A bank account, sales, other revenue, accounts receivable and accounts payable.
            For Each code In {"090", "200", "260", "610", "800"}
                Records(Of Account).Add(New Account With {.Id = Guid.NewGuid, .Code = code})
            Next
        End Sub

        Friend Shared Function ForKey(consumerKey As String, certificate As X509Certificate) As Organisation
            If String.IsNullOrEmpty(consumerKey) Then Throw New UnauthorizedAccessException("oauth_problem=consumer_key_unknown")
            SyncLock _all
                If Not _all.ContainsKey(consumerKey) Then _all(consumerKey) = New Organisation(consumerKey, certificate)
                Return _all(consumerKey)
            End SyncLock
        End Function

        ''' <summary>
        ''' Neither oauth_timestamp nor oauth_nonce is checked, so an old or repeated signed request
        ''' passes here. Xero refuses such requests with timestamp_refused or nonce_used.
        ''' </summary>
        Friend Sub Verify(authorization As String, uri As Uri, verb As String)
            Dim p = Regex.Matches(If(authorization, ""), "(\w+)=""([^""]*)""").ToDictionary(Function(m) m.Groups(1).Value, Function(m) System.Uri.UnescapeDataString(m.Groups(2).Value))
            If Not authorization.StartsWith("OAuth ") OrElse p.GetValueOrDefault("oauth_consumer_key") <> _consumerKey OrElse p.GetValueOrDefault("oauth_signature_method") <> "RSA-SHA1" OrElse
                Not _publicKey.VerifyData(Infrastructure.OAuth.Signing.RsaSha1Signer.BaseString(verb, uri, p), Convert.FromBase64String(p.GetValueOrDefault("oauth_signature", "")), HashAlgorithmName.SHA1, RSASignaturePadding.Pkcs1) Then
                Throw New UnauthorizedAccessException("oauth_problem=signature_invalid")
            End If
        End Sub

        Friend Function Records(Of T)() As List(Of T)
            Return ListOf(GetType(T))
        End Function

        Private Function ListOf(type As Type) As IList
            If Not _records.ContainsKey(type) Then _records(type) = Activator.CreateInstance(GetType(List(Of )).MakeGenericType(type))
            Return _records(type)
        End Function

        Friend Shared Function Copy(Of T)(record As T) As T
            Return JsonSerializer.Deserialize(JsonSerializer.Serialize(record, record.GetType), record.GetType)
        End Function

#Region "Contacts, items, invoices, prepayments and refunds"

        ''' <summary>
        ''' Why the organisation refuses a new record, or with update a changed one; empty when it
        ''' may be kept.
        ''' </summary>
        Friend Function Validate(record As CoreData, update As Boolean) As List(Of String)
            Dim errors As New List(Of String)
            Dim stored = ListOf(record.GetType).Cast(Of CoreData).FirstOrDefault(Function(r) r.Id = record.Id)
            If update AndAlso stored Is Nothing Then Return New List(Of String) From {$"{record.GetType.Name} {record.Id} not found."}
            Dim others = ListOf(record.GetType).Cast(Of CoreData).Where(Function(r) r IsNot stored).ToList
            Select Case True
                Case TypeOf record Is Contact
                    Dim name = CType(record, Contact).Name
                    If String.IsNullOrWhiteSpace(name) Then errors.Add("The contact name is required.")
                    ' Every stored contact counts in this check. Xero, as the message says,
                    ' compares only active contacts, so an archived contact's name can be used
                    ' again there.
                    If others.Cast(Of Contact).Any(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase)) Then errors.Add($"The contact name {name} is already assigned to another contact. The contact name must be unique across all active contacts.")
                Case TypeOf record Is Item
                    Dim code = CType(record, Item).Code
                    If String.IsNullOrWhiteSpace(code) Then errors.Add("The item code is required.")
                    If others.Cast(Of Item).Any(Function(i) String.Equals(i.Code, code, StringComparison.OrdinalIgnoreCase)) Then errors.Add($"Item code '{code}' already exists.")
                Case TypeOf record Is Invoice
                    Dim inv As Invoice = record
                    If update AndAlso CType(stored, Invoice).Status = Model.Status.InvoiceStatus.Voided Then
                        inv.Status = Model.Status.InvoiceStatus.Voided
                        errors.Add("This document cannot be edited as it has a status of Voided.")
                    End If
                    If others.Cast(Of Invoice).Any(Function(i) i.Number = inv.Number) Then errors.Add("Invoice # must be unique.")
                    errors.AddRange(CheckContact(inv.Contact).Concat(CheckLines(inv.LineItems)))
                Case TypeOf record Is BankTransaction
                    Dim bt As BankTransaction = record
                    errors.AddRange(CheckContact(bt.Contact).Concat(CheckBank(bt.BankAccount)).Concat(CheckLines(bt.LineItems)))
                Case TypeOf record Is Payment
                    Dim pay As Payment = record
                    errors.AddRange(CheckBank(pay.Account))
                    If pay.Prepayment Is Nothing OrElse Not _prepayments.ContainsKey(pay.Prepayment.Id) Then
                        errors.Add("The prepayment was not found.")
                    ElseIf pay.Amount <= 0 OrElse pay.Amount > Credit(pay.Prepayment.Id) Then
                        errors.Add("Payment amount exceeds the amount outstanding on this document.")
                    End If
            End Select
            Return errors
        End Function

        ''' <summary>
        ''' Stores a record that Validate took: a new one gets its Id, and a received prepayment makes
        ''' a prepayment of its total, whose Id comes back in PrepaymentID.
        ''' </summary>
        Friend Sub Keep(record As CoreData, update As Boolean)
            Dim list = ListOf(record.GetType)
            If update Then
                list(list.Cast(Of CoreData).ToList.FindIndex(Function(r) r.Id = record.Id)) = Copy(record)
                Return
            End If
            record.Id = Guid.NewGuid
            If TypeOf record Is BankTransaction Then
                Dim bt As BankTransaction = record
                bt.PrepaymentID = Guid.NewGuid
                _prepayments(bt.PrepaymentID) = Total(bt.LineItems, bt.LineAmountTypes)
            End If
            list.Add(Copy(record))
        End Sub

        Private Function CheckContact(contact As Contact) As IEnumerable(Of String)
            If contact IsNot Nothing AndAlso Records(Of Contact).Any(Function(c) c.Id = contact.Id) Then Return {}
            Return {"A valid contact is required."}
        End Function

        Private Function CheckBank(account As Account) As IEnumerable(Of String)
            ' Only an account whose code is in _bankCodes counts as a bank here. Xero goes by the
            ' account's type, BANK, whatever its code.
            If account IsNot Nothing AndAlso Records(Of Account).Any(Function(a) a.Id = account.Id AndAlso _bankCodes.Contains(a.Code)) Then Return {}
            Return {"A valid bank account is required."}
        End Function

        Private Function CheckLines(lines As List(Of LineItem)) As IEnumerable(Of String)
            Dim errors As New List(Of String)
            For Each line In If(lines, New List(Of LineItem))
                If Not Records(Of Account).Any(Function(a) a.Code = line.AccountCode) Then errors.Add($"Account code '{line.AccountCode}' is not a valid code for this document.")
                For Each t In If(line.Tracking, New ItemTracking)
                    Dim category = Records(Of TrackingCategory).FirstOrDefault(Function(c) c.Name = t.Name)
                    If category Is Nothing OrElse Not category.Options.Any(Function(o) o.Name = t.Option) Then errors.Add($"The tracking option '{t.Option}' of the category '{t.Name}' does not exist.")
                Next
            Next
            Return errors
        End Function

        Private Shared Function Total(lines As List(Of LineItem), amounts As Model.Types.LineAmountType) As Decimal
            Return If(lines, New List(Of LineItem)).Sum(Function(l) Math.Round(l.Quantity * l.UnitAmount * (1 - l.DiscountRate / 100), 2) + If(amounts = Model.Types.LineAmountType.Exclusive, l.TaxAmount, 0))
        End Function

        ''' <summary>
        ''' What remains of a prepayment after its refunds and allocations.
        ''' </summary>
        Private Function Credit(prepaymentId As Guid) As Decimal
            Return _prepayments(prepaymentId) - Records(Of Payment).Where(Function(p) p.Prepayment.Id = prepaymentId).Sum(Function(p) p.Amount) - Records(Of PrepaymentAllocation).Where(Function(a) a.Prepayment.Id = prepaymentId).Sum(Function(a) a.AppliedAmount)
        End Function

#End Region

#Region "Tracking categories and allocations"

        Friend Function CreateCategory(category As TrackingCategory) As TrackingCategory
            If String.IsNullOrWhiteSpace(category.Name) Then Throw New ValidationException({"The tracking category name is required."})
            If Records(Of TrackingCategory).Any(Function(c) String.Equals(c.Name, category.Name, StringComparison.OrdinalIgnoreCase)) Then Throw New ValidationException({$"The tracking category '{category.Name}' already exists."})
            category.Id = Guid.NewGuid
            category.Options = New List(Of [Option])
            Records(Of TrackingCategory).Add(Copy(category))
            Return category
        End Function

        Friend Function AddOptions(categoryId As Guid, options As List(Of [Option])) As IEnumerable(Of [Option])
            Dim category = CategoryOf(categoryId)
            Dim names = category.Options.Concat(options).Select(Function(o) If(o.Name, "").Trim.ToUpperInvariant).ToList
            If names.Contains("") OrElse names.Distinct.Count < names.Count Then Throw New ValidationException({"Each tracking option needs a name that no other option of the category has."})
            For Each opt In options
                opt.Id = Guid.NewGuid
                category.Options.Add(Copy(opt))
            Next
            Return options
        End Function

        Friend Function UpdateOption(categoryId As Guid, [option] As [Option]) As [Option]
            Dim category = CategoryOf(categoryId)
            Dim index = category.Options.FindIndex(Function(o) o.Id = [option].Id)
            If index < 0 Then Throw New NotFoundException($"The tracking option {[option].Id} was not found.")
            If category.Options.Any(Function(o) o.Id <> [option].Id AndAlso String.Equals(o.Name, [option].Name, StringComparison.OrdinalIgnoreCase)) Then Throw New ValidationException({$"The tracking option '{[option].Name}' already exists."})
            category.Options(index) = Copy([option])
            Return [option]
        End Function

        Private Function CategoryOf(id As Guid) As TrackingCategory
            Dim category = Records(Of TrackingCategory).FirstOrDefault(Function(c) c.Id = id)
            If category Is Nothing Then Throw New NotFoundException($"The tracking category {id} was not found.")
            Return category
        End Function

        ''' <summary>
        ''' Applies part of a prepayment's remaining credit to an invoice, no more than is due on it.
        ''' </summary>
        Friend Function Allocate(allocation As PrepaymentAllocation) As PrepaymentAllocation
            Dim invoice = Records(Of Invoice).FirstOrDefault(Function(i) allocation.Invoice IsNot Nothing AndAlso i.Id = allocation.Invoice.Id)
            If invoice Is Nothing Then Throw New NotFoundException("The invoice was not found.")
            If allocation.Prepayment Is Nothing OrElse Not _prepayments.ContainsKey(allocation.Prepayment.Id) Then Throw New NotFoundException("The prepayment was not found.")
            Dim due = If(invoice.Status = Model.Status.InvoiceStatus.Voided, 0, Total(invoice.LineItems, invoice.LineAmountTypes) - Records(Of PrepaymentAllocation).Where(Function(a) a.Invoice.Id = invoice.Id).Sum(Function(a) a.AppliedAmount))
            If allocation.AppliedAmount <= 0 OrElse allocation.AppliedAmount > Credit(allocation.Prepayment.Id) Then Throw New ValidationException({"The amount applied must be positive and no more than the remaining credit of the prepayment."})
            If allocation.AppliedAmount > due Then Throw New ValidationException({"The amount applied is more than the amount due on the invoice."})
            Records(Of PrepaymentAllocation).Add(Copy(allocation))
            Return allocation
        End Function

#End Region

    End Class

End Namespace
