''' <summary>
''' The jobs of XeroAPI as the example joins them, each test on a new database made from
''' src/schema.sql and a new Xero organisation (a new API key), with a certificate made here.
''' </summary>
Public Class ExportTests
    Implements IDisposable

    ''' <summary>
    ''' The connection string has no database in it; the constructor drops and recreates mpxero_test
    ''' through it, and then appends that database name for _db.
    ''' </summary>
    Private Shared ReadOnly Server As String = If(Environment.GetEnvironmentVariable("MPXERO_TEST_SERVER"), "Server=localhost;User ID=mpxero;Password=mpxero")
    ''' <summary>
    ''' Open for the whole test and closed in Dispose; the constructor's last step hands this same
    ''' connection to the XPO data layer.
    ''' </summary>
    Private ReadOnly _db As MySqlConnection
    ''' <summary>
    ''' xUnit constructs a new instance for each test, so these keys, and the database built in the
    ''' constructor, are new for every test.
    ''' </summary>
    Private ReadOnly ClientJane As Guid = Guid.NewGuid, ClientJohn As Guid = Guid.NewGuid, ItemConsult As Guid = Guid.NewGuid, ItemDressing As Guid = Guid.NewGuid
    Private ReadOnly GLInvoice1 As Guid = Guid.NewGuid, GLInvoice2 As Guid = Guid.NewGuid, GLInvoice3 As Guid = Guid.NewGuid
    Private ReadOnly GLPayment1 As Guid = Guid.NewGuid, GLRefund1 As Guid = Guid.NewGuid, GLPayment2 As Guid = Guid.NewGuid, GLPayment3 As Guid = Guid.NewGuid

    Public Sub New()
        Using admin As New MySqlConnection(Server)
            admin.Open()
            ' Dropping the database first lets a test start clean even when an earlier test left
            ' its database behind, since Dispose only closes the connection.
            Call New MySqlCommand("DROP DATABASE IF EXISTS mpxero_test; CREATE DATABASE mpxero_test", admin).ExecuteNonQuery()
        End Using
        _db = New MySqlConnection(Server & ";Database=mpxero_test")
        _db.Open()
        ' schema.sql is read from the working directory, so it has to sit beside the test
        ' binaries.
        Exec(File.ReadAllText("schema.sql"))

        ' The certificate password must equal the one the .pfx is exported with at the end of the
        ' constructor; the Connect test changes this setting to make authentication fail.
        For Each setting In {("Country", "Australia"), ("XeroAPIKey", Guid.NewGuid.ToString), ("XeroDepositAccNo", "090"), ("XeroCertificatePassword", "secret")}
            Insert("Settings", setting.Item1, setting.Item2)
        Next
        ' The fourth value enables the user. User 3 is disabled, so the tracking-category test
        ' expects options for users 1 and 2 only, and a null XeroGUID for user 3.
        Insert("Users", 1, "Ann", "Lee", True, Nothing)
        Insert("Users", 2, "Bob", "Ray", True, Nothing)
        Insert("Users", 3, "Cy", "Dee", False, Nothing)
        Dim sales = Guid.NewGuid, gst = Guid.NewGuid, free = Guid.NewGuid, eftpos = Guid.NewGuid, bulkBill = Guid.NewGuid
        ' The code "200" is the sales account that ExportItems expects on the consultation in
        ' Xero; InitialiseAccounts_NeedsTheBank... changes it to "201" so that it is not found.
        Insert("Account", sales, "200")
        Insert("GSTCode", gst, "GST")
        Insert("GSTCode", free, "FRE")
        ' The consultation sells for 80 under the FRE code, and
        ' ExportItems_InsertsAdoptsByCodeAndUpdates expects that to reach Xero as tax type
        ' EXEMPTOUTPUT at account 200.
        Insert("Items", ItemConsult, "CON", "Consultation", "CON-1", sales, free, 80, Nothing)
        Insert("Items", ItemDressing, "DRS", "Dressing", "DRS-1", sales, gst, 20, Nothing)
        ' The friendly IDs 101 and 102 head the names the exports are expected to use, such as the
        ' contact name ending "(101)" and invoice number 101-1. The second client has no email
        ' address.
        Insert("Client", ClientJane, 101, "Jane", "Doe", "jane@example.com", Nothing)
        Insert("Client", ClientJohn, 102, "John", "Roe", Nothing, Nothing)
        Insert("PaymentTypes", eftpos, "EFTPOS", True)
        Insert("PaymentTypes", bulkBill, "BulkBill", True)
        ' Types: 1 payment, 2 invoice, 3 refund; invoice 3 was voided before it was exported.
        For Each gl In {(GLInvoice1, 1, ClientJane, #3/10/2026 3:00 PM#, 2, 2, 96.5D, 1, Guid.Empty), (GLInvoice2, 2, ClientJohn, #3/11/2026 9:00 AM#, 2, 2, 80D, 2, Guid.Empty),
                        (GLPayment1, 3, ClientJane, #3/10/2026 3:05 PM#, 1, 1, 150D, 1, eftpos), (GLRefund1, 4, ClientJane, #3/11/2026 12:00 PM#, 3, 1, 53.5D, 1, Guid.Empty),
                        (GLPayment2, 5, ClientJohn, #3/11/2026 9:05 AM#, 1, 1, 80D, 2, bulkBill), (GLInvoice3, 6, ClientJohn, #3/11/2026 10:00 AM#, 2, 5, 80D, 2, Guid.Empty),
                        (GLPayment3, 7, ClientJohn, #3/11/2026 9:10 AM#, 1, 1, 30D, 2, eftpos)}
            ' Each tuple holds the key, a number that follows the client ID in names such as
            ' 102-6, the client, the time, the type, a status (5 is the voided invoice 3), the
            ' amount, the user and a payment type (Guid.Empty for none). The last two columns
            ' start null. Because the inserts give no column list, the values must follow the
            ' table's column order.
            Insert("GeneralLedger", gl.Item1, gl.Item2, gl.Item3, gl.Item4, gl.Item5, gl.Item6, gl.Item7, gl.Item8, gl.Item9, Nothing, Nothing)
        Next
        Insert("InvoicesItems", Guid.NewGuid, GLInvoice1, ItemConsult, "Consultation", 1, 80, 0, 0)
        ' On the dressing line, 5 off the price of 20 is what the invoice test expects as a
        ' discount rate of 25. The sum 80 + 20 − 5 + 1.5 = 96.5 gives invoice 1's amount.
        Insert("InvoicesItems", Guid.NewGuid, GLInvoice1, ItemDressing, "Dressing", 1, 20, 5, 1.5D)
        Insert("InvoicesItems", Guid.NewGuid, GLInvoice2, ItemConsult, "Consultation", 1, 80, 0, 0)
        Insert("InvoicesItems", Guid.NewGuid, GLInvoice3, ItemConsult, "Consultation", 1, 80, 0, 0)
        ' Payment 1 pays invoice 1 and refund 1; payment 3 is given more of invoice 2 than it holds.
        Insert("GeneralLedgerPayment", Guid.NewGuid, GLPayment1, GLInvoice1, 96.5D, Nothing, Nothing)
        Insert("GeneralLedgerPayment", Guid.NewGuid, GLPayment1, GLRefund1, 53.5D, Nothing, Nothing)
        ' Payment 2's 80 covers all of invoice 2. Payment 3 then adds 50 more against only 30, and
        ' that is the allocation the pending-claims test expects Xero to refuse.
        Insert("GeneralLedgerPayment", Guid.NewGuid, GLPayment2, GLInvoice2, 80, Nothing, Nothing)
        Insert("GeneralLedgerPayment", Guid.NewGuid, GLPayment3, GLInvoice2, 50, Nothing, Nothing)
        ' Because this claim is pending, ExportPaymentsRefundsAndAllocations leaves payment 2 out,
        ' and its XeroGUID stays null.
        Insert("MedicareClaimHistory", Guid.NewGuid, GLPayment2, "Pending")

        ' The validity starts a day back, so the certificate is already valid when it is used.
        Using key = RSA.Create(2048), certificate = New CertificateRequest("CN=MPXero test", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1).CreateSelfSigned(Date.Now.AddDays(-1), Date.Now.AddYears(1))
            ' The file goes to the working directory under the name that the Connect test deletes
            ' in order to make authentication fail.
            File.WriteAllBytes("bpaxerokey.pfx", certificate.Export(X509ContentType.Pfx, "secret"))
        End Using
        ' This is a shared property, and each test's constructor points it at that test's own
        ' connection. The stub never creates tables, so schema.sql must already have made them.
        XpoDefault.DataLayer = XpoDefault.GetDataLayer(_db, AutoCreateOption.None)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _db.Dispose()
    End Sub

#Region "Reports"

    <Fact>
    Public Sub GetCustomers_ReturnsEveryClientWithItsEmailAddress()
        ' An empty filter keeps every row, and sorting on FriendlyClientID puts client 101 before
        ' 102.
        Dim rows = XeroAPI.GetCustomers.Select("", "FriendlyClientID")
        Assert.Equal({ClientJane, ClientJohn}, rows.Select(Function(r) CType(r("ClientGUID"), Guid)))
        Assert.Equal("jane@example.com", CStr(rows(0)("Email Address")))
    End Sub

    <Fact>
    Public Sub GetItems_ReturnsEveryItem()
        ' Sorting on ItemCode puts CON before DRS.
        Assert.Equal({ItemConsult, ItemDressing}, XeroAPI.GetItems.Select("", "ItemCode").Select(Function(r) CType(r("ItemGUID"), Guid)))
    End Sub

    <Fact>
    Public Sub GetItemSales_ReturnsTheInvoiceLinesUpToTheEndOfTheLastDay()
        ' Invoice 1 falls in the afternoon of the first day. A range of that single day still
        ' returns both of its lines, so the end date must be taken to the end of that day. Invoice
        ' 2, the next morning, stays out.
        Assert.Equal({GLInvoice1, GLInvoice1}, GLGUIDs(XeroAPI.GetItemSales(#3/10/2026#, #3/10/2026#)))
    End Sub

    <Fact>
    Public Sub GetPayments_ReturnsThePaymentsAndRefundsOfTheDates()
        ' Only types 1 and 3 on the second day are returned, in time order: payment 2 at 9:05,
        ' payment 3 at 9:10, then the refund at noon. Payment 1, on the first day, and the
        ' invoices are left out.
        Assert.Equal({GLPayment2, GLPayment3, GLRefund1}, GLGUIDs(XeroAPI.GetPayments(#3/11/2026#, #3/11/2026#)))
    End Sub

#End Region

#Region "Connection and initialisation"

    <Fact>
    Public Sub Connect_SignsWithTheCertificate_AndLogsFailures()
        ' An empty ErrorList means the connection succeeded.
        Assert.Equal("", Connected().ErrorList)
        ' Connect writes one audit row under the user ID given to the XeroAPI constructor, which
        ' is 1 in Connected.
        Assert.Equal(1L, Scalar("SELECT COUNT(*) FROM Audit WHERE AuditedRecord = @0 AND UserID = @1", "XeroAPI:Tracking Categories", 1))

        Exec("UPDATE Settings SET SettingValue = @0 WHERE SettingName = @1", "wrong", "XeroCertificatePassword")
        Assert.StartsWith("Xero Authentication Error", Connected().ErrorList)
        File.Delete("bpaxerokey.pfx")
        ' With the right password restored and the file gone, the second failure can come only
        ' from the missing certificate.
        Exec("UPDATE Settings SET SettingValue = @0 WHERE SettingName = @1", "secret", "XeroCertificatePassword")
        Assert.StartsWith("Xero Authentication Error", Connected().ErrorList)
    End Sub

    <Fact>
    Public Sub InitialiseTrackingCategories_LinksAnOptionToEachEnabledUser()
        Ready()
        ' This is a Xero API where-filter; Single also checks that only one such category exists.
        Dim category = Organisation.TrackingCategories.Where("Name = ""Practitioner""").Find.Single
        ' The names are compared sorted, since the option order in Xero is not relied on; disabled
        ' user 3 gets no option.
        Assert.Equal({"Ann Lee", "Bob Ray"}, category.Options.Select(Function(o) o.Name).Order)
        ' The Xero ID of each option is stored back in that user's XeroGUID.
        Assert.Equal(category.Options.Single(Function(o) o.Name = "Ann Lee").Id, Scalar("SELECT XeroGUID FROM Users WHERE UserID = @0", 1))
        Assert.Equal(DBNull.Value, Scalar("SELECT XeroGUID FROM Users WHERE UserID = @0", 3))

        ' The next run finds the category and renames the option of a renamed user.
        Exec("UPDATE Users SET UserLastName = @0 WHERE UserID = @1", "Rae", 2)
        ' After Ready runs again, Single on the unfiltered list shows that no second category was
        ' made.
        Ready()
        Assert.Equal({"Ann Lee", "Bob Rae"}, Organisation.TrackingCategories.Find.Single.Options.Select(Function(o) o.Name).Order)
    End Sub

    <Fact>
    Public Sub InitialiseTrackingCategories_LogsDuplicateUserNamesAndARefusedCategory()
        ' Once the trailing space is ignored, this user's name matches user 1's. The message names
        ' both IDs, and no category is created.
        Insert("Users", 4, "Ann ", "Lee", True, Nothing)
        Dim api = Connected()
        api.InitialiseTrackingCategories()
        Assert.Equal("Duplicate user Ann Lee found. Id's: 1 and 4" & Environment.NewLine, api.ErrorList)
        Assert.Empty(Organisation.TrackingCategories.Find)

        ' Connect's lookup misses a category named in other case, and Xero refuses to create it again.
        Exec("DELETE FROM Users WHERE UserID = @0", 4)
        Organisation.Create(New TrackingCategory With {.Name = "PRACTITIONER"})
        api = Connected()
        api.InitialiseTrackingCategories()
        ' EndsWith is used because Connect may already have put a line into ErrorList before this
        ' one.
        Assert.EndsWith("The tracking category 'Practitioner' already exists." & Environment.NewLine, api.ErrorList)
        Assert.False(api.TrackingCategoriesInitialised)
    End Sub

    <Fact>
    Public Sub InitialiseAccounts_NeedsTheBankAndEverySalesAccountInXero()
        Dim api = Connected()
        api.InitialiseAccounts()
        Assert.True(api.AccountsInitialised)

        ' Clearing the deposit account and moving the sales account to a code not found in Xero
        ' should log both errors, with the bank error first.
        Exec("UPDATE Settings SET SettingValue = @0 WHERE SettingName = @1", "", "XeroDepositAccNo")
        Exec("UPDATE Account SET AccountAbbreviation = @0", "201")
        api = Connected()
        api.InitialiseAccounts()
        Assert.Equal("Bank Account not set." & Environment.NewLine & "Sales Account ""201"" not found." & Environment.NewLine, api.ErrorList)
        ' The same object is reused, and the assertion below expects the new message first, so the
        ' earlier errors are not kept ahead of it.
        Exec("UPDATE Settings SET SettingValue = @0 WHERE SettingName = @1", "999", "XeroDepositAccNo")
        api.InitialiseAccounts()
        Assert.StartsWith("Bank Account ""999"" not found.", api.ErrorList)
    End Sub

#End Region

#Region "Exports"

    <Fact>
    Public Sub ExportContacts_InsertsAdoptsByNameAndUpdates()
        Dim api = Ready()
        ' A contact already named as the export would name client 102 should be adopted: its Id is
        ' written to that client's XeroGUID, and no second contact is created.
        Dim existing = Organisation.Create({New Contact With {.Name = "John Roe (102)"}}).Single
        api.ExportContacts(XeroAPI.GetCustomers.DefaultView, False)
        Assert.Equal("", api.ErrorList)
        Dim jane = Organisation.Contacts.Where("Name = ""Jane Doe (101)""").Find.Single
        Assert.Equal("jane@example.com", jane.EmailAddress)
        Assert.Equal(jane.Id, Scalar("SELECT XeroGUID FROM Client WHERE ClientGUID = @0", ClientJane))
        Assert.Equal(existing.Id, Scalar("SELECT XeroGUID FROM Client WHERE ClientGUID = @0", ClientJohn))

        Exec("UPDATE Client SET EmailAddress = @0 WHERE ClientGUID = @1", "jane@doe.example", ClientJane)
        ' With True, contacts that are already linked are updated, so the changed email address
        ' reaches Xero.
        api.ExportContacts(XeroAPI.GetCustomers.DefaultView, True)
        Assert.Equal("", api.ErrorList)
        Assert.Equal("jane@doe.example", Organisation.Contacts.Where("Name = ""Jane Doe (101)""").Find.Single.EmailAddress)
    End Sub

    <Fact>
    Public Sub ExportItems_InsertsAdoptsByCodeAndUpdates()
        Dim api = Ready()
        ' An item already holding code DRS-1 should be adopted rather than duplicated.
        Dim existing = Organisation.Create({New Item With {.Code = "DRS-1"}}).Single
        api.ExportItems(XeroAPI.GetItems.DefaultView, False)
        Assert.Equal("", api.ErrorList)
        Dim consult = Organisation.Items.Where("Code = ""CON-1""").Find.Single
        Assert.Equal(("200", 80D, "EXEMPTOUTPUT"), (consult.SalesDetails.AccountCode, consult.SalesDetails.UnitPrice, consult.SalesDetails.TaxType))
        Assert.Equal(consult.Id, Scalar("SELECT XeroGUID FROM Items WHERE ItemGUID = @0", ItemConsult))
        Assert.Equal(existing.Id, Scalar("SELECT XeroGUID FROM Items WHERE ItemGUID = @0", ItemDressing))

        Exec("UPDATE Items SET ItemSellPrice = @0 WHERE ItemGUID = @1", 85, ItemConsult)
        ' A new object is used here, and it is not initialised again before the update.
        api = Connected()
        api.ExportItems(XeroAPI.GetItems.DefaultView, True)
        Assert.Equal("", api.ErrorList)
        Assert.Equal(85D, Organisation.Items.Where("Code = ""CON-1""").Find.Single.SalesDetails.UnitPrice)
    End Sub

    <Fact>
    Public Sub ExportInvoices_InsertsAndAdoptsNumbersAlreadyInXero()
        Dim api = Ready()
        api.ExportContacts(XeroAPI.GetCustomers.DefaultView, False)
        ' A contact carrying only its Id is enough to attach the invoice to client 102's linked
        ' contact.
        Dim john As New Contact With {.Id = Scalar("SELECT XeroGUID FROM Client WHERE ClientGUID = @0", ClientJohn)}
        ' Number 102-2 is client 102 followed by invoice 2's number, so the export should link
        ' GLInvoice2 to this invoice rather than create another.
        Dim existing = Organisation.Create({New Invoice With {.Number = "102-2", .Contact = john}}).Single
        api.ExportInvoices(XeroAPI.GetItemSales(#3/10/2026#, #3/11/2026#).DefaultView, #3/10/2026#, #3/11/2026#)
        Assert.Equal("", api.ErrorList)

        Dim invoice = Organisation.Invoices.Where("InvoiceNumber = ""101-1""").Find.Single
        Assert.Equal(Scalar("SELECT XeroGUID FROM Client WHERE ClientGUID = @0", ClientJane), invoice.Contact.Id)
        ' The two lines of invoice 1 become discount rates 0 and 25, and both are tracked under
        ' user 1's option.
        Assert.Equal({(0D, "Ann Lee"), (25D, "Ann Lee")}, invoice.LineItems.Select(Function(l) (l.DiscountRate, l.Tracking.Single.Option)).Order)
        Assert.Equal(invoice.Id, Scalar("SELECT XeroGUID FROM GeneralLedger WHERE GLGUID = @0", GLInvoice1))
        Assert.EndsWith("Exported to Xero", Scalar("SELECT GLHistory FROM GeneralLedger WHERE GLGUID = @0", GLInvoice1))
        Assert.Equal(existing.Id, Scalar("SELECT XeroGUID FROM GeneralLedger WHERE GLGUID = @0", GLInvoice2))
    End Sub

    <Fact>
    Public Sub ExportInvoices_SkipsExportedInvoicesAndVoidsVoidedOnes()
        ' Invoice 3 (102-6) has status 5 and has never been exported, so it is logged and not
        ' created in Xero.
        Dim api = ExportedInvoices()
        Assert.Contains("Invoice 102-6 for John Roe voided or deleted", api.LogMessage)
        Assert.Empty(Organisation.Invoices.Where("InvoiceNumber = ""102-6""").Find)
        api.ExportInvoices(XeroAPI.GetItemSales(#3/10/2026#, #3/11/2026#).DefaultView, #3/10/2026#, #3/11/2026#)
        Assert.Contains("Invoice 101-1 for Jane Doe already exported", api.LogMessage)

        ' Voided in the practice after its export, the invoice is voided in Xero by the next run.
        Exec("UPDATE GeneralLedger SET InvoiceStatus = 5, GLHistory = CONCAT(@0, GLHistory) WHERE GLGUID = @1", "Voided" & Environment.NewLine, GLInvoice1)
        api = Connected()
        api.ExportInvoices(XeroAPI.GetItemSales(#3/10/2026#, #3/11/2026#).DefaultView, #3/10/2026#, #3/11/2026#)
        Assert.Equal("", api.ErrorList)
        Assert.Equal(Status.InvoiceStatus.Voided, Organisation.Invoices.Where("InvoiceNumber = ""101-1""").Find.Single.Status)
    End Sub

    <Fact>
    Public Sub ExportPaymentsRefundsAndAllocations_ExportsAPaymentItsRefundAndItsAllocation()
        Dim api = ExportedInvoices()
        ' Payment 1 becomes a prepayment. Its XeroGUID is expected in the XeroPrepaymentGUID of
        ' invoice 1's allocation row, and the refund's own XeroGUID in the refund row's
        ' XeroInvoiceGUID.
        api.ExportPaymentsRefundsAndAllocations(XeroAPI.GetPayments(#3/10/2026#, #3/11/2026#).DefaultView, #3/10/2026#, #3/11/2026#)
        Dim prepayment = Scalar("SELECT XeroGUID FROM GeneralLedger WHERE GLGUID = @0", GLPayment1)
        Dim refund = Scalar("SELECT XeroGUID FROM GeneralLedger WHERE GLGUID = @0", GLRefund1)
        Assert.Equal(refund, Scalar("SELECT XeroInvoiceGUID FROM GeneralLedgerPayment WHERE GLPaymentForGLGUID = @0", GLRefund1))
        Assert.Equal(Scalar("SELECT XeroGUID FROM GeneralLedger WHERE GLGUID = @0", GLInvoice1), Scalar("SELECT XeroInvoiceGUID FROM GeneralLedgerPayment WHERE GLPaymentForGLGUID = @0", GLInvoice1))
        Assert.Equal(prepayment, Scalar("SELECT XeroPrepaymentGUID FROM GeneralLedgerPayment WHERE GLPaymentForGLGUID = @0", GLInvoice1))

        ' The prepayment of 150.00, less the refund of 53.50 and the allocation of 96.50, has nothing left.
        Dim invoice2 As New Invoice With {.Id = Scalar("SELECT XeroGUID FROM GeneralLedger WHERE GLGUID = @0", GLInvoice2)}
        ' A cent more must fail, which proves that the allocation and the refund were both applied
        ' to the prepayment.
        Assert.Throws(Of Xero.Api.Infrastructure.Exceptions.ValidationException)(Function() Organisation.Allocations.Add(New PrepaymentAllocation With {.Invoice = invoice2, .Prepayment = New Prepayment With {.Id = prepayment}, .AppliedAmount = 0.01D}))
    End Sub

    <Fact>
    Public Sub ExportPaymentsRefundsAndAllocations_LeavesOutPendingClaimsAndLogsRefusedAllocations()
        Dim api = ExportedInvoices()
        api.ExportPaymentsRefundsAndAllocations(XeroAPI.GetPayments(#3/10/2026#, #3/11/2026#).DefaultView, #3/10/2026#, #3/11/2026#)
        ' The number 102-5 is client 102 followed by GL number 5, which is GLPayment2, the payment
        ' with the pending claim.
        Assert.Contains("Payment 102-5 for John Roe excluded due to claim", api.LogMessage)
        Assert.Equal(DBNull.Value, Scalar("SELECT XeroGUID FROM GeneralLedger WHERE GLGUID = @0", GLPayment2))
        ' This message uses the plain GL numbers: payment 3's number is 7, and invoice 2's is 2.
        Assert.StartsWith("Allocation of payment 7 to invoice 2 for John Roe insert failed", api.ErrorList)
        ' The refused allocation leaves its row with no Xero invoice ID.
        Assert.Equal(DBNull.Value, Scalar("SELECT XeroInvoiceGUID FROM GeneralLedgerPayment WHERE GLGUID = @0", GLPayment3))
    End Sub

#End Region

#Region "Helpers"

    Private Function Connected() As XeroAPI
        ' User 1 is the ID that the audit row in the Connect test is checked against.
        Dim api As New XeroAPI(1)
        api.Connect()
        Return api
    End Function

    Private Function Ready() As XeroAPI
        Dim api = Connected()
        api.InitialiseTrackingCategories()
        api.InitialiseAccounts()
        ' Every test built on Ready fails here first if initialisation logged anything.
        Assert.Equal("", api.ErrorList)
        Return api
    End Function

    Private Function ExportedInvoices() As XeroAPI
        Dim api = Ready()
        ' Contacts are exported first because the invoices are expected to carry the client's
        ' XeroGUID as their contact.
        api.ExportContacts(XeroAPI.GetCustomers.DefaultView, False)
        api.ExportInvoices(XeroAPI.GetItemSales(#3/10/2026#, #3/11/2026#).DefaultView, #3/10/2026#, #3/11/2026#)
        Return api
    End Function

    ''' <summary>
    ''' The organisation of this test's API key, called as XeroAPI calls it.
    ''' </summary>
    Private Function Organisation() As XeroCoreApi
        ' The API key setting selects this test's organisation; the certificate used is the one
        ' written in the constructor.
        Dim authentication As New XeroAuthenticationData(Scalar("SELECT SettingValue FROM Settings WHERE SettingName = @0", "XeroAPIKey"))
        Dim authenticator As New XeroCertificateAuthenticator(authentication)
        Return New XeroCoreApi(authentication.EndPoint, authenticator, authenticator.Consumer, Nothing)
    End Function

    Private Shared Function GLGUIDs(report As DataTable) As Guid()
        Return report.Rows.Cast(Of DataRow).Select(Function(r) CType(r("GLGUID"), Guid)).ToArray
    End Function

    Private Function Command(sql As String, values As Object()) As MySqlCommand
        Dim cmd As New MySqlCommand(sql, _db)
        For i = 0 To values.Length - 1
            ' Parameters are named @0, @1 and so on by position, and Nothing is sent as DBNull so
            ' that SQL stores null.
            cmd.Parameters.AddWithValue("@" & i, If(values(i), DBNull.Value))
        Next
        Return cmd
    End Function

    Private Sub Exec(sql As String, ParamArray values As Object())
        Command(sql, values).ExecuteNonQuery()
    End Sub

    Private Function Scalar(sql As String, ParamArray values As Object()) As Object
        Return Command(sql, values).ExecuteScalar
    End Function

    Private Sub Insert(table As String, ParamArray values As Object())
        ' No column list is given, so the values must come in the table's column order; a change
        ' to the column order in schema.sql would break every Insert call in the constructor.
        Exec($"INSERT INTO {table} VALUES ({String.Join(", ", values.Select(Function(v, i) "@" & i))})", values)
    End Sub

#End Region

End Class
