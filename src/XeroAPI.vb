' Exports clients, items, invoices, payments, refunds and payment allocations from the local
' practice database to Xero, and writes the returned Xero ids back onto local rows so later runs
' update instead of duplicating. Connect builds the shared API client and reads the "Practitioner"
' tracking category. InitialiseTrackingCategories and InitialiseAccounts check or prepare what the
' exports point at: practitioner options, the deposit bank account and the sales accounts. Every
' Xero request goes through APICall, which pauses, writes an audit row and commits the shared unit
' of work. Each public step clears ErrorList and writes to it through Log, so callers read
' ErrorList after each step to see whether that step failed.
Imports System.IO
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo
Imports DevExpress.Xpo.DB
Imports MPLicense
Imports myPractice.MPPresenter
Imports myPractice.Data
Imports Xero.Api.Common
Imports Xero.Api.Core
Imports Xero.Api.Core.Endpoints
Imports Xero.Api.Core.Endpoints.Base
Imports Xero.Api.Core.Model
Imports Xero.Api.Core.Request
Imports Xero.Api.Core.Response
Imports Xero.Api.Infrastructure.Exceptions

''' <summary>
''' One instance holds a single unit of work and a single API client across all steps. LogMessage
''' keeps growing over every call, while ErrorList holds only the errors of the most recent public
''' step.
''' </summary>
Public Class XeroAPI

#Region "Class variables"

    ''' <summary>
    ''' Stamped on every audit row written by APICall, and used to find the user named in "Exported
    ''' to Xero" history entries.
    ''' </summary>
    Dim _userId As Integer
    ''' <summary>
    ''' Read once in the constructor; "Australia" selects one pair of tax type codes and any other
    ''' value selects the other pair.
    ''' </summary>
    Dim _country As String = ""
    ''' <summary>
    ''' Shared by every query, audit row and Xero id write-back. Each CommitChanges persists
    ''' everything pending on it, including audit rows added since the last commit.
    ''' </summary>
    Dim _uow As UOWBPA
    ''' <summary>
    ''' Stays Nothing until Connect succeeds, so APICall returns Nothing and every export call fails
    ''' before then.
    ''' </summary>
    Dim _xeroAPI As XeroCoreApi

    ''' <summary>
    ''' Set by InitialiseAccounts and copied into each payment and refund, so InitialiseAccounts
    ''' must run before ExportPaymentsRefundsAndAllocations.
    ''' </summary>
    Dim _xeroBankAccount As Xero.Api.Core.Model.Account = Nothing
    ''' <summary>
    ''' Set by Connect. It is created and re-read in InitialiseTrackingCategories, whose options
    ''' carry the practitioner names used on invoice and payment lines.
    ''' </summary>
    Private _xeroTrackingCategory As TrackingCategory = Nothing

    ''' <summary>
    ''' Each flag is true only when its initialise step finished with an empty ErrorList. Once true,
    ''' a later call to that step skips its work.
    ''' </summary>
    Public Property TrackingCategoriesInitialised As Boolean
    Public Property AccountsInitialised As Boolean

    ''' <summary>
    ''' Timestamped lines, built up by Log over the object's lifetime.
    ''' </summary>
    Public Property LogMessage As String
    ''' <summary>
    ''' Error text only, without timestamps, cleared at the start of each public step.
    ''' </summary>
    Public Property ErrorList As String

    ''' <summary>
    ''' Runs the customer SQL stored in the project resources and returns the rows unchanged.
    ''' </summary>
    Public Shared Function GetCustomers() As DataTable
        Dim db As New DataTableBuilder
        Return db.GetDataTableReport(My.Resources.XeroCustomerSQL)
    End Function

    ''' <summary>
    ''' Runs the item SQL stored in the project resources and returns the rows unchanged.
    ''' </summary>
    Public Shared Function GetItems() As DataTable
        Dim db As New DataTableBuilder
        Return db.GetDataTableReport(My.Resources.XeroItemsSQL)
    End Function

    ''' <summary>
    ''' Passes start and finish into the resource SQL as placeholders {0} and {1}, written as ODBC
    ''' timestamp escapes.
    ''' </summary>
    Public Shared Function GetItemSales(StartDate As DateTime, EndDate As DateTime) As DataTable
        Dim db As New DataTableBuilder
        ' The doubled braces in the format string produce literal braces, giving {ts '...'} around
        ' an invariant-culture timestamp, so the result does not depend on regional settings.
        Dim start As String = String.Format("{{ts '{0}'}}", StartDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
        ' The finish is one day after EndDate; a midnight EndDate becomes the next midnight, so
        ' the query range reaches the end of the last day.
        Dim finish As String = String.Format("{{ts '{0}'}}", DateAdd(DateInterval.Day, 1, EndDate).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
        Return db.GetDataTableReport(String.Format(My.Resources.XeroItemSalesSQL, start, finish))
    End Function

    ''' <summary>
    ''' Builds the same two timestamp escapes as GetItemSales, with the finish one day after
    ''' EndDate, and feeds them to the payments SQL.
    ''' </summary>
    Public Shared Function GetPayments(StartDate As DateTime, EndDate As DateTime) As DataTable
        Dim db As New DataTableBuilder
        Dim start As String = String.Format("{{ts '{0}'}}", StartDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
        Dim finish As String = String.Format("{{ts '{0}'}}", DateAdd(DateInterval.Day, 1, EndDate).ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
        Return db.GetDataTableReport(String.Format(My.Resources.XeroPaymentsSQL, start, finish))
    End Function

#End Region

    ''' <summary>
    ''' Starts both initialise flags as false and empty logs, so Connect and the initialise steps
    ''' must run before any export.
    ''' </summary>
    Public Sub New(userId As Integer)

        TrackingCategoriesInitialised = False
        AccountsInitialised = False

        LogMessage = ""
        ErrorList = ""

        _userId = userId

        ' Fixes the tax type choice for this instance's lifetime.
        _country = myPractice.Data.Utils.GetCountry

        ' Uses the default XPO data layer, so reads and writes go to the application's current
        ' database.
        _uow = New UOWBPA(XpoDefault.DataLayer)

    End Sub

#Region "API call"

    ''' <summary>
    ''' Every Xero request is written as APICall(...).Endpoint, so each one is throttled and audited
    ''' first. The auditAction and message only label the audit row; the endpoint and the operation
    ''' come from the code that follows the call.
    ''' </summary>
    Private Function APICall(auditAction As Action, message As String) As XeroCoreApi

        ' Waits one second before every request. A run with 120 new contacts, in three batches,
        ' spends at least three seconds here.
        Threading.Thread.Sleep(1000)

        ' One audit row per Xero request, with no record key or client, and "XeroAPI:" followed by
        ' the message as its text.
        Dim aud As New Audit(_uow)

        With aud
            .UserID = _userId
            .AuditDate = Date.Now
            .Action = auditAction
            .AuditedRecord = "XeroAPI:" & message
            .RecordKey = Nothing
            .Client = Nothing
        End With

        ' Commits the audit row at once. This also commits any other pending changes on the shared
        ' unit of work.
        _uow.CommitChanges()

        ' Returns the client created by Connect; no new connection is made here.
        Return _xeroAPI

    End Function

#End Region

#Region "Logging"

    ''' <summary>
    ''' Every line goes to LogMessage. When isError is true the message is also added to ErrorList,
    ''' and callers use that to decide success.
    ''' </summary>
    Private Sub Log(ByVal message As String, Optional isError As Boolean = False)

        ' The timestamp comes from the current time in a fixed pattern, followed by the message
        ' and a newline.
        LogMessage &= DateTime.Now.ToString("yyyyMMdd hh:mm:ss:ttt") & " " & message & Environment.NewLine
        ' An empty ErrorList at the end of a step is the only success signal the initialise flags
        ' use.
        If isError Then ErrorList &= message & Environment.NewLine

    End Sub

#End Region

#Region "Initialisation"

    ''' <summary>
    ''' A failure here is only logged. The client may be left unset, or set while the tracking
    ''' category stays Nothing.
    ''' </summary>
    Public Sub Connect()

        ' Clears errors left over from an earlier step, so ErrorList reflects only this connection
        ' attempt.
        ErrorList = ""

        Log("Connect")

        Try

            ' The API key setting feeds the authentication data, which supplies the endpoint, the
            ' certificate authenticator and the user agent used below.
            Dim Authentication = New XeroAuthenticationData(myPractice.Data.Utils.GetXeroAPIKey())
            Dim Authenticator = New XeroCertificateAuthenticator(Authentication)

            _xeroAPI = New XeroCoreApi(Authentication.EndPoint, Authenticator, Authenticator.Consumer, Nothing)
            _xeroAPI.UserAgent = Authentication.UserAgent
            ' With error summarising off, batch create and update calls return each element with
            ' its own Errors list. The per-element error checks in the export methods depend on
            ' that.
            _xeroAPI.SummarizeErrors(False)

            ' Leaves _xeroTrackingCategory as Nothing when no "Practitioner" category exists;
            ' InitialiseTrackingCategories then creates it.
            _xeroTrackingCategory = APICall(Action.Read, "Tracking Categories").TrackingCategories.Where("name = ""Practitioner""").Find.FirstOrDefault

        Catch ex As Exception

            ' Only the first line is marked as an error; the exception text goes into LogMessage
            ' only.
            Log("Xero Authentication Error", True)

            Log(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Keeps one "Practitioner" tracking option per enabled user, named "First Last" after
    ''' trimming. The option id is stored in the user's XeroGUID, and later runs rename options by
    ''' that id.
    ''' </summary>
    Public Sub InitialiseTrackingCategories()

        ' Errors are reset before the duplicate check, because that check uses a non-empty
        ' ErrorList to stop the run.
        ErrorList = ""
        Log("Tracking Categories")

        ' After one clean run the step does nothing, until a new instance is created.
        If Not TrackingCategoriesInitialised Then

            Dim allUsers As New XPCollection(Of Users)(_uow)

            ' Groups enabled users by their trimmed "First Last" name. Two enabled users named the
            ' same would map to one option, so each group of two or more gives a message such as
            ' "Duplicate user A B found. Id's: 3 and 7".
            Dim duplicates = (From u In allUsers Where u.UserEnabled Group By g = u.UserFirstName.Trim & " " & u.UserLastName.Trim Into gby = Group Where gby.Count >= 2 Select $"Duplicate user {g} found. Id's: {String.Join(" and ", (From x In gby Select x.UserID))}").ToList
            Dim notunique As String = String.Join(Environment.NewLine, duplicates)
            ' Joining an empty list gives "", so an error is logged only when at least one
            ' duplicate group exists.
            If notunique <> "" Then Log(notunique, True)

            ' Any duplicate stops the whole sync, and the flag below stays false.
            If Len(ErrorList) = 0 Then

                ' A category that has just been created has no options yet, so every enabled user
                ' then falls through to the "add new users" block.
                If _xeroTrackingCategory Is Nothing Then

                    Dim newcat As New TrackingCategory With {.Name = "Practitioner"}

                    Log("Tracking Category ""Practitioner"" inserted")

                    Try

                        ' On a validation failure the step ends early, with both messages logged
                        ' as errors, so the flag stays false.
                        _xeroTrackingCategory = APICall(Action.Insert, "Tracking Category").Create(newcat)

                    Catch ex As Xero.Api.Infrastructure.Exceptions.ValidationException

                        Log(ex.Message, True)
                        Log(String.Join(Environment.NewLine, (From ve In ex.ValidationErrors Select ve.Message)), True)
                        Exit Sub

                    End Try

                End If

                Try

                    ' Walks the options currently in Xero. It first pushes local name changes for
                    ' users already linked by id, then links unlinked users whose name matches an
                    ' existing option.
                    For Each opt In _xeroTrackingCategory.Options

                        'Check names
                        For Each usr In allUsers.Where(Function(u) u.XeroGUID = opt.Id)
                            Dim name = usr.UserFirstName.Trim & " " & usr.UserLastName.Trim
                            ' A changed local name is written to the Xero option. Because of this
                            ' a user rename carries over, rather than creating a second option.
                            If name <> opt.Name Then
                                opt.Name = name
                                APICall(Action.Read, "Tracking Category Option").TrackingCategories.Item(_xeroTrackingCategory.Id).UpdateOption(opt)
                                Log("Tracking Category Option " & ControlChars.Quote & opt.Name & ControlChars.Quote & " updated")
                            End If
                        Next

                        'Check Xero GUID
                        For Each usr In allUsers.Where(Function(u) u.XeroGUID = Guid.Empty And u.UserFirstName.Trim & " " & u.UserLastName.Trim = opt.Name)
                            ' Links by name any user with no id whether or not that user is
                            ' enabled, so re-enabling a user later does not create a second
                            ' option.
                            usr.XeroGUID = opt.Id
                            _uow.CommitChanges()
                            Log("Tracking Category Option " & ControlChars.Quote & opt.Name & ControlChars.Quote & " found")
                        Next

                    Next

                    'Add new users
                    Dim newUsers = allUsers.Where(Function(u) u.UserEnabled = True And u.XeroGUID = Guid.Empty)
                    ' Whatever enabled users are still unlinked after the matching above need new
                    ' options.
                    If newUsers.Count > 0 Then
                        Dim newOpts = (From q In newUsers Select New [Option] With {.Name = q.UserFirstName.Trim & " " & q.UserLastName.Trim}).ToList
                        ' All new options are sent in a single request. Each returned option is
                        ' tied back to local users by name, since the response carries no local
                        ' key.
                        For Each newOpt In APICall(Action.Insert, "Tracking Category Option").TrackingCategories.Item(_xeroTrackingCategory.Id).Add(newOpts)
                            'Update database 
                            For Each usr In allUsers.Where(Function(u) u.UserFirstName.Trim & " " & u.UserLastName.Trim = newOpt.Name)
                                ' Every user with that trimmed name gets the id, disabled ones
                                ' included. The duplicate check above covers only enabled users.
                                usr.XeroGUID = newOpt.Id
                                _uow.CommitChanges()
                                Log("Tracking Category Option " & ControlChars.Quote & newOpt.Name & ControlChars.Quote & " inserted")
                            Next
                        Next
                        ' Reloads the category so that its Options list includes the options just
                        ' added.
                        _xeroTrackingCategory = APICall(Action.Read, "Tracking Categories").TrackingCategories.Where("name = ""Practitioner""").Find.FirstOrDefault
                    End If

                Catch ex As ValidationException

                    Log(ex.Message, True)
                    Log(String.Join(Environment.NewLine, (From ve In ex.ValidationErrors Select ve.Message)), True)

                End Try

            End If

        End If

        ' A true value here lets later calls skip this step entirely.
        TrackingCategoriesInitialised = (ErrorList = "")

    End Sub

    ''' <summary>
    ''' Only checks that the Xero accounts the exports will reference exist; it creates nothing. A
    ''' missing one is logged as an error and the flag stays false.
    ''' </summary>
    Public Sub InitialiseAccounts()

        ErrorList = ""
        Log("Accounts")

        ' When the flag is already true, nothing is re-read and _xeroBankAccount keeps its earlier
        ' value.
        If Not AccountsInitialised Then

            'Get current accounts
            Dim accounts = APICall(Action.Read, "Accounts").Accounts.Find.ToList

            'Bank Account
            Dim bankAccNo = myPractice.Data.Utils.GetXeroDepositAccNo

            ' An empty deposit account setting is logged as an error, and _xeroBankAccount stays
            ' as it was.
            If bankAccNo = "" Then
                Log("Bank Account not set.", True)
            Else
                ' Matches the configured setting against account Code, so the setting must be the
                ' Xero account code and not its name.
                _xeroBankAccount = accounts.Find(Function(a) a.Code = bankAccNo)
                If _xeroBankAccount Is Nothing Then
                    Log($"Bank Account {ControlChars.Quote}{bankAccNo}{ControlChars.Quote} not found.", True)
                End If
            End If

            'Sales accounts
            Dim itms As New XPCollection(Of Items)(_uow, CriteriaOperator.And(Items.Fields.AccountingItemCode.IsNotNull, Items.Fields.AccountGUID <> Guid.Empty))
            ' Considers only items that carry an accounting code and a linked local account, the
            ' same fields ExportItems reads.
            If itms.Count > 0 Then
                ' Distinct account GUIDs, so an account shared by many items is checked and
                ' reported once.
                For Each acc In itms.Select(Function(itm) itm.AccountGUID).Distinct.ToList
                    Dim bpaAcc = _uow.FindObject(Of myPractice.Data.Account)(myPractice.Data.Account.Fields.AccountGUID = acc)
                    ' Each local account's abbreviation must equal a Xero account code, because
                    ' items and invoice lines send that abbreviation as AccountCode.
                    If accounts.Find(Function(a) a.Code = bpaAcc.AccountAbbreviation) Is Nothing Then
                        Log($"Sales Account {ControlChars.Quote}{bpaAcc.AccountAbbreviation}{ControlChars.Quote} not found.", True)
                    End If
                Next
            End If

        End If

        ' True only when both the bank account and every sales account were found.
        AccountsInitialised = (ErrorList = "")

    End Sub

#End Region

#Region "Export contacts"

    ''' <summary>
    ''' Creates Xero contacts for clients not yet linked. When exportAll is true it also resends
    ''' linked clients as updates. The view must have "ClientGUID" and "Email Address" columns.
    ''' </summary>
    Public Sub ExportContacts(dv As DataView, exportAll As Boolean)

        ErrorList = ""
        Log("Contacts")

        Try

            ' Loads every client once, and the per-row lookups and the name matching after insert
            ' filter this collection in memory.
            Dim clients As New XPCollection(Of Client)(_uow)

            Dim toinsert As New List(Of Xero.Api.Core.Model.Contact)
            Dim toupdate As New List(Of Xero.Api.Core.Model.Contact)

            ' ToTable copies the view, so its filter and sort decide which clients are sent.
            For Each r As DataRow In dv.ToTable.Rows

                For Each bpa In clients.Where(Function(c) c.ClientGUID = r.Item("ClientGUID"))

                    ' The name has the form "First Last (FriendlyID)", for example "Ann Lee
                    ' (1042)". It is also the key used to match insert results back to clients,
                    ' because the results carry no local id.
                    Dim c_name = bpa.FirstName.Trim & " " & bpa.LastName.Trim & " (" & bpa.FriendlyClientID & ")"
                    ' A null email becomes "", so the contact is still sent without an address.
                    Dim c_email = If(r.IsNull("Email Address"), "", r.Item("Email Address"))

                    ' A client with no Xero id is always inserted. A linked client is resent only
                    ' when exportAll is true; otherwise it is skipped.
                    If bpa.XeroGUID = Guid.Empty Then
                        toinsert.Add(New Xero.Api.Core.Model.Contact With {.Name = c_name, .FirstName = bpa.FirstName.Trim, .LastName = bpa.LastName.Trim, .AccountNumber = bpa.FriendlyClientID, .EmailAddress = c_email})
                        Log($"Contact ""{c_name}"" created to insert")
                    ElseIf exportAll Then
                        toupdate.Add(New Xero.Api.Core.Model.Contact With {.Id = bpa.XeroGUID, .Name = c_name, .FirstName = bpa.FirstName.Trim, .LastName = bpa.LastName.Trim, .AccountNumber = bpa.FriendlyClientID, .EmailAddress = c_email})
                        Log($"Contact ""{c_name}"" created to update")
                    End If

                Next

            Next

            If toinsert.Count > 0 Then

                Dim inserts As New List(Of List(Of Xero.Api.Core.Model.Contact))
                ' Splits the list into chunks of at most 50 per request: 120 contacts give starts
                ' 0, 50 and 100, and batches of 50, 50 and 20.
                For i As Integer = 0 To toinsert.Count - 1 Step 50
                    inserts.Add((From a In toinsert Skip i Take 50).ToList)
                Next

                For Each batch In inserts

                    ' Each returned contact reports its own result, because error summarising was
                    ' turned off in Connect.
                    For Each cont In APICall(Action.Insert, "Contacts").Create(batch)

                        ' An empty Id means this element was not created. Xero is then searched by
                        ' the same name, in case the contact already exists there.
                        If cont.Id = Guid.Empty Then

                            ' The name is placed inside double quotes in a Xero where-expression.
                            Dim xcont = APICall(Action.Read, "Contacts").Contacts.Where("Name = " & ControlChars.Quote & cont.Name & ControlChars.Quote).Find.FirstOrDefault

                            If xcont Is Nothing Then
                                Log($"Contact ""{cont.Name}"" insert failed", True)
                                If cont.Errors IsNot Nothing Then Log(String.Join(Environment.NewLine, (From e In cont.Errors Select e.Message)), True)
                            Else
                                'Update client update db with guid
                                For Each bpa In clients.Where(Function(c) c.FirstName.Trim & " " & c.LastName.Trim & " (" & c.FriendlyClientID & ")" = cont.Name)
                                    ' Links the existing Xero contact to every client whose built
                                    ' name matches, so later runs treat it as an update and not a
                                    ' new insert.
                                    bpa.XeroGUID = xcont.Id
                                    _uow.CommitChanges()
                                    Log($"Contact ""{cont.Name}"" found")
                                Next
                            End If

                        Else
                            'Update client update db with guid
                            For Each bpa In clients.Where(Function(c) c.FirstName.Trim & " " & c.LastName.Trim & " (" & c.FriendlyClientID & ")" = cont.Name)
                                ' Commits after each match, so ids already stored survive if a
                                ' later batch fails.
                                bpa.XeroGUID = cont.Id
                                _uow.CommitChanges()
                                Log($"Contact ""{cont.Name}"" inserted")
                            Next
                        End If

                    Next

                Next

            End If

            ' Updates go out in batches of 50 as well, keyed by the Id set when each update
            ' payload was built.
            If toupdate.Count > 0 Then

                Dim updates As New List(Of List(Of Xero.Api.Core.Model.Contact))
                For i As Integer = 0 To toupdate.Count - 1 Step 50
                    updates.Add((From a In toupdate Skip i Take 50).ToList)
                Next

                For Each batch In updates

                    ' The Read audit action only labels the audit row; the call itself is an
                    ' update.
                    For Each cont In APICall(Action.Read, "Contacts").Contacts.Update(batch)
                        ' A null or empty Errors list counts as success. Otherwise every message
                        ' is logged as an error.
                        If cont.Errors Is Nothing OrElse cont.Errors.Count = 0 Then
                            Log($"Contact ""{cont.Name}"" updated")
                        Else
                            Log($"Contact ""{cont.Name}"" update failed", True)
                            Log(String.Join(Environment.NewLine, (From e In cont.Errors Select e.Message)), True)
                        End If
                    Next

                Next

            End If

        Catch ex As ValidationException

            ' A validation exception ends the whole export, and batches after the one that failed
            ' are not sent. Ids committed before it stay linked.
            Log(ex.Message, True)
            Log(String.Join(Environment.NewLine, (From ve In ex.ValidationErrors Select ve.Message)), True)

        End Try

    End Sub

#End Region

#Region "Export items"

    ''' <summary>
    ''' Mirrors ExportContacts for sale items. Items are matched by "ItemGUID" from the view and
    ''' linked back through their trimmed AccountingItemCode.
    ''' </summary>
    Public Sub ExportItems(dv As DataView, exportAll As Boolean)

        ErrorList = ""
        Log("Items")

        Try

            Dim itms As New XPCollection(Of Items)(_uow)

            Dim toinsert As New List(Of Xero.Api.Core.Model.Item)
            Dim toupdate As New List(Of Xero.Api.Core.Model.Item)

            For Each r As DataRow In dv.ToTable.Rows

                ' Looks each view row up in every loaded local item and matches on ItemGUID.
                For Each bpa In itms.Where(Function(i) i.ItemGUID = r.Item("ItemGUID"))

                    ' A payload is built only when the item is new or exportAll is true; the
                    ' branch below then decides between insert and update.
                    If (bpa.XeroGUID = Guid.Empty) Or exportAll Then

                        ' Code is the accounting code used for matching later. Name joins the
                        ' local item code and description, for example "C1 Consult".
                        Dim newItem As New Xero.Api.Core.Model.Item With {.Code = bpa.AccountingItemCode, .Name = bpa.ItemCode & " " & bpa.ItemDescription, .Description = bpa.ItemDescription}

                        ' Both lookups assume the item's GST code and account exist locally. The
                        ' account abbreviation must be a Xero account code, which
                        ' InitialiseAccounts checks.
                        Dim gst = _uow.FindObject(Of GSTCode)(GSTCode.Fields.GSTCodeGUID = bpa.GSTCodeGUID)
                        Dim bpaacc = _uow.FindObject(Of myPractice.Data.Account)(myPractice.Data.Account.Fields.AccountGUID = bpa.AccountGUID)
                        ' Tax type: when the country is "Australia", GST gives "OUTPUT" and any
                        ' other code gives "EXEMPTOUTPUT"; in any other country GST gives
                        ' "OUTPUT2" and anything else gives "NONE".
                        newItem.SalesDetails = New Xero.Api.Core.Model.SalesDetails With {.AccountCode = bpaacc.AccountAbbreviation, .UnitPrice = bpa.ItemSellPrice, .TaxType = If(_country = "Australia", If(gst.GSTCode_ = "GST", "OUTPUT", "EXEMPTOUTPUT"), If(gst.GSTCode_ = "GST", "OUTPUT2", "NONE"))}

                        ' New items are marked sold and not purchased. Updates keep those flags
                        ' unset and carry the stored Xero id.
                        If bpa.XeroGUID = Guid.Empty Then
                            newItem.IsPurchased = False
                            newItem.IsSold = True
                            toinsert.Add(newItem)
                            Log($"Item ""{bpa.AccountingItemCode}"" created to insert")
                        ElseIf exportAll Then
                            newItem.Id = bpa.XeroGUID
                            toupdate.Add(newItem)
                            Log($"Item ""{bpa.AccountingItemCode}"" created to update")
                        End If

                    End If

                Next

            Next

            ' Inserts go in batches of 50, in the same pattern as contacts.
            If toinsert.Count > 0 Then

                Dim inserts As New List(Of List(Of Xero.Api.Core.Model.Item))
                For i As Integer = 0 To toinsert.Count - 1 Step 50
                    inserts.Add((From a In toinsert Skip i Take 50).ToList)
                Next

                For Each batch In inserts

                    For Each itm In APICall(Action.Insert, "Items").Create(batch)

                        ' When the item was not created, the code searches Xero for an item with
                        ' the same Code before it treats the insert as failed.
                        If itm.Id = Guid.Empty Then

                            Dim xitm = APICall(Action.Read, "Items").Items.Where("Code = " & ControlChars.Quote & itm.Code & ControlChars.Quote).Find.FirstOrDefault

                            If xitm Is Nothing Then
                                Log($"Item ""{itm.Code}"" insert failed", True)
                                If itm.Errors IsNot Nothing Then Log(String.Join(Environment.NewLine, (From e In itm.Errors Select e.Message)), True)
                            Else
                                'Update database
                                For Each bpa In itms.Where(Function(i) i.AccountingItemCode.Trim = itm.Code)
                                    ' Every local item whose trimmed accounting code equals the
                                    ' returned code gets the Xero id.
                                    bpa.XeroGUID = xitm.Id
                                    _uow.CommitChanges()
                                    Log($"Item ""{itm.Code}"" found")
                                Next
                            End If

                        Else
                            ' Matching uses the trimmed local code, while the code sent on insert
                            ' was not trimmed.
                            For Each bpa In itms.Where(Function(i) i.AccountingItemCode.Trim = itm.Code)
                                bpa.XeroGUID = itm.Id
                                _uow.CommitChanges()
                                Log($"Item ""{itm.Code}"" inserted")
                            Next
                        End If

                    Next

                Next

            End If

            If toupdate.Count > 0 Then

                Dim updates As New List(Of List(Of Xero.Api.Core.Model.Item))
                For i As Integer = 0 To toupdate.Count - 1 Step 50
                    updates.Add((From a In toupdate Skip i Take 50).ToList)
                Next

                For Each batch In updates

                    ' Per-item errors decide whether each item is logged as updated or failed. The
                    ' Read audit action only labels the audit row.
                    For Each itm In APICall(Action.Read, "Items").Items.Update(batch)
                        If itm.Errors Is Nothing OrElse itm.Errors.Count = 0 Then
                            Log($"Item ""{itm.Code}"" updated")
                        Else
                            Log($"Item ""{itm.Code}"" update failed", True)
                            Log(String.Join(Environment.NewLine, (From e In itm.Errors Select e.Message)), True)
                        End If
                    Next

                Next

            End If

        Catch ex As ValidationException

            ' Ends the export on a validation exception. Links committed before it remain.
            Log(ex.Message, True)
            Log(String.Join(Environment.NewLine, (From ve In ex.ValidationErrors Select ve.Message)), True)

        End Try

    End Sub

#End Region

#Region "Export invoices"

    ''' <summary>
    ''' Sends invoices whose ledger rows appear in the view and fall in the date range. New ones are
    ''' inserted and previously exported ones updated, and each success writes an "Exported to Xero"
    ''' history entry.
    ''' </summary>
    Public Sub ExportInvoices(dv As DataView, startDate As DateTime, endDate As DateTime)

        ErrorList = ""
        Log("Invoices")

        ' The current user whose name is written into the history entries.
        Dim updater = _uow.FindObject(Of Users)(Users.Fields.UserID = _userId)

        Dim toinsert As New List(Of Xero.Api.Core.Model.Invoice)
        Dim toupdate As New List(Of Xero.Api.Core.Model.Invoice)

        're-write datatable with one row per GL transaction
        Dim gllist As New List(Of Guid)
        ' The view may hold several rows per ledger entry, so the distinct GLGUIDs are collected
        ' in first-seen order.
        For Each row As DataRow In dv.ToTable.Rows
            If Not gllist.Contains(row.Item("GLGUID")) Then gllist.Add(row.Item("GLGUID"))
        Next

        ' The date range runs from startDate up to, but not including, the day after endDate, so
        ' all of endDate counts. Only ledger rows of transaction type 2 with invoice status above
        ' 1 qualify, and view rows outside this set are skipped without a message.
        Dim gls As New XPCollection(Of GeneralLedger)(_uow, CriteriaOperator.And(GeneralLedger.Fields.GLTransactionDateTime >= startDate, GeneralLedger.Fields.GLTransactionDateTime < endDate.AddDays(1), GeneralLedger.Fields.GLTransactionTypeID = 2, GeneralLedger.Fields.InvoiceStatus > 1))

        For Each glguid In gllist

            ' Finds the row by key in the collection loaded above; a GLGUID from the view that is
            ' not in that set gives Nothing.
            Dim glitem = gls.Lookup(glguid)
            If glitem IsNot Nothing Then

                Dim export As Boolean = True

                Dim trnum = glitem.Client.FriendlyClientID & "-" & glitem.GLID
                Dim cltName = glitem.Client.ClientFirstLastName
                Dim desc = "Invoice " & trnum & " for " & cltName

                ' An invoice never sent before is skipped when its status is above 4, the range
                ' the payload below sends as Voided.
                If glitem.XeroGUID = Guid.Empty Then
                    If glitem.InvoiceStatus > 4 Then
                        export = False
                        Log(desc & " voided or deleted")
                    End If
                ElseIf glitem.GLHistory IsNot Nothing Then
                    Dim firstline = glitem.GLHistory.Split(Environment.NewLine)(0)
                    If firstline.Contains("Xero") Then
                        export = False
                        Log(desc & " already exported")
                    ElseIf firstline.Contains("Medicare Payment Failed") Then
                        export = False
                        Log(desc & " already exported")
                    End If
                End If

                If export Then

                    ' The practitioner whose name is used as the tracking option on every line.
                    ' The option must exist in Xero, which InitialiseTrackingCategories takes care
                    ' of.
                    Dim author = _uow.FindObject(Of Users)(Users.Fields.UserID = glitem.GLPractitionerID)

                    ' The invoice number "FriendlyID-GLID", such as "1042-877", is the key used to
                    ' match results back to ledger rows. The contact reference needs the client
                    ' already exported by ExportContacts.
                    Dim trans As New Xero.Api.Core.Model.Invoice With {
                        .Number = trnum,
                        .Date = glitem.GLTransactionDateTime,
                        .DueDate = glitem.GLTransactionDateTime,
                        .Status = If(glitem.InvoiceStatus > 4, Xero.Api.Core.Model.Status.InvoiceStatus.Voided, Xero.Api.Core.Model.Status.InvoiceStatus.Authorised),
                        .Contact = New Xero.Api.Core.Model.Contact With {.Id = glitem.Client.XeroGUID},
                        .Type = Xero.Api.Core.Model.Types.InvoiceType.AccountsReceivable,
                        .LineAmountTypes = Xero.Api.Core.Model.Types.LineAmountType.Exclusive,
                        .LineItems = New List(Of Xero.Api.Core.Model.LineItem)}

                    For Each invitm In glitem.InvoicesItems

                        Dim itm = _uow.FindObject(Of Items)(Items.Fields.ItemGUID = invitm.ItemGUID)
                        Dim itmacc = _uow.FindObject(Of myPractice.Data.Account)(myPractice.Data.Account.Fields.AccountGUID = itm.AccountGUID)
                        Dim gst = _uow.FindObject(Of GSTCode)(GSTCode.Fields.GSTCodeGUID = itm.GSTCodeGUID)

                        ' Quantity and unit price are rounded to 2 decimal places, and line
                        ' amounts are sent tax-exclusive.
                        Dim invLine As New Xero.Api.Core.Model.LineItem With {.AccountCode = itmacc.AccountAbbreviation, .ItemCode = itm.AccountingItemCode, .Description = itm.ItemCode & " " & invitm.InvoiceItemDescription, .Quantity = Math.Round(invitm.ItemQuantity, 2), .UnitAmount = Math.Round(invitm.InvoiceItemSellPrice, 2), .DiscountRate = 0D}
                        ' A zero price keeps the discount rate at 0, which avoids dividing by
                        ' zero.
                        If invitm.InvoiceItemSellPrice > 0 Then
                            ' The discount is a percentage of the sell price; a 20.00 discount on
                            ' an 80.00 price gives 25.00.
                            invLine.DiscountRate = Math.Round(Math.Round(invitm.ItemDiscount, 2) / Math.Round(invitm.InvoiceItemSellPrice, 2) * 100, 2, MidpointRounding.AwayFromZero)
                        End If
                        invLine.TaxType = If(_country = "Australia", If(gst.GSTCode_ = "GST", "OUTPUT", "EXEMPTOUTPUT"), If(gst.GSTCode_ = "GST", "OUTPUT2", "NONE"))
                        ' The GST per unit times the quantity: 1.50 GST at quantity 2 gives a
                        ' TaxAmount of 3.00.
                        invLine.TaxAmount = Math.Round(invitm.ItemGSTAmount * invitm.ItemQuantity, 2)
                        invLine.Tracking = New ItemTracking
                        invLine.Tracking.Add(New ItemTrackingCategory With {.Name = "Practitioner", .Option = author.UserFirstLastName})

                        trans.LineItems.Add(invLine)

                    Next

                    ' The stored Xero id decides between insert and update. An update carries that
                    ' id.
                    If glitem.XeroGUID = Guid.Empty Then
                        toinsert.Add(trans)
                        Log($"Invoice {trans.Number} created to insert")
                    Else
                        trans.Id = glitem.XeroGUID
                        toupdate.Add(trans)
                        Log($"Invoice {trans.Number} created to update")
                    End If

                End If

            End If

        Next

        If toinsert.Count > 0 Then

            Dim inserts As New List(Of List(Of Xero.Api.Core.Model.Invoice))
            ' Batches of 50. Each batch has its own Try, so one failing request does not stop the
            ' batches after it.
            For i As Integer = 0 To toinsert.Count - 1 Step 50
                inserts.Add((From a In toinsert Skip i Take 50).ToList)
            Next

            For Each batch In inserts
                Try
                    For Each ret In APICall(Action.Insert, "Invoices").Create(batch)

                        ' Each result is matched to its ledger row through the "FriendlyID-GLID"
                        ' number. A result that matches no row is ignored.
                        Dim gl = (From glt In gls Where (glt.Client.FriendlyClientID & "-" & glt.GLID) = ret.Number).FirstOrDefault

                        If gl IsNot Nothing Then

                            Dim trnum = gl.Client.FriendlyClientID & "-" & gl.GLID
                            Dim cltName = gl.Client.ClientFirstLastName
                            Dim desc = "Invoice " & trnum & " for " & cltName

                            ' No errors together with a non-empty Id is treated as success: the id
                            ' is stored and the history entry is written.
                            If ret.Errors Is Nothing Then
                                If ret.Id = Guid.Empty Then
                                    Log(desc & " insert failed", True)
                                Else
                                    gl.XeroGUID = ret.Id
                                    gl.GLHistory = TransactionHistoryFormatter.TransactionEdited(gl.GLHistory, updater.UserFirstLastName, "", "Exported to Xero")
                                    _uow.CommitChanges()
                                    Log(desc & " inserted")
                                End If
                            Else
                                ' A duplicate-number error means Xero already holds this invoice.
                                ' It is looked up by number and linked, so it is treated as found
                                ' and not as a failure.
                                If ret.Errors.Select(Function(e) e.Message).Contains("Invoice # must be unique.") Then
                                    ' This is a read, even though the audit row is labelled as an
                                    ' insert.
                                    Dim inv = APICall(Action.Insert, "Invoices").Invoices.Where("InvoiceNumber = """ & ret.Number & """").Find.FirstOrDefault
                                    If inv Is Nothing Then
                                        Log(desc & " insert failed, number not unique but invoice not found in Xero", True)
                                        Log(String.Join(Environment.NewLine, (From e In ret.Errors Select e.Message)), True)
                                    Else
                                        ' Links every ledger row with that number, each with its
                                        ' own commit and history entry.
                                        For Each glt In gls.Where(Function(g) (g.Client.FriendlyClientID & "-" & g.GLID) = ret.Number)
                                            glt.XeroGUID = inv.Id
                                            glt.GLHistory = TransactionHistoryFormatter.TransactionEdited(glt.GLHistory, updater.UserFirstLastName, "", "Exported to Xero")
                                            _uow.CommitChanges()
                                            Log(desc & " insert failed, number not unique, invoice found and database updated")
                                        Next
                                    End If
                                Else
                                    Log(desc & " insert failed", True)
                                    Log(String.Join(Environment.NewLine, (From e In ret.Errors Select e.Message)), True)
                                End If
                            End If

                        End If

                    Next

                Catch ex As Exception
                    ' The batch header goes only to the log; the exception text is what gets
                    ' recorded as the error.
                    Log("Invoice Insert Batch Exception")
                    Log(ex.Message, True)
                End Try

            Next

        End If

        If toupdate.Count > 0 Then

            Dim updates As New List(Of List(Of Xero.Api.Core.Model.Invoice))
            For i As Integer = 0 To toupdate.Count - 1 Step 50
                updates.Add((From a In toupdate Skip i Take 50).ToList)
            Next

            For Each batch In updates
                Try
                    ' Updates use the same batching and the same number matching as inserts.
                    For Each ret In APICall(Action.Read, "Invoices").Invoices.Update(batch)

                        Dim gl = (From glt In gls Where (glt.Client.FriendlyClientID & "-" & glt.GLID) = ret.Number).FirstOrDefault
                        If gl IsNot Nothing Then

                            Dim trnum = gl.Client.FriendlyClientID & "-" & gl.GLID
                            Dim cltName = gl.Client.ClientFirstLastName
                            Dim desc = "Invoice " & trnum & " for " & cltName

                            ' A clean result gets a new history entry. From then on the first-line
                            ' check above skips the invoice until another history line is added on
                            ' top.
                            If ret.Errors Is Nothing Then
                                gl.GLHistory = TransactionHistoryFormatter.TransactionEdited(gl.GLHistory, updater.UserFirstLastName, "", "Exported to Xero")
                                _uow.CommitChanges()
                                Log(desc & " updated")
                            ElseIf ret.Status = Xero.Api.Core.Model.Status.InvoiceStatus.Voided And gl.InvoiceStatus > 4 Then
                                gl.GLHistory = TransactionHistoryFormatter.TransactionEdited(gl.GLHistory, updater.UserFirstLastName, "", "Exported to Xero")
                                _uow.CommitChanges()
                                Log(desc & " updated")
                            Else
                                Log(desc & " update failed", True)
                                Log(String.Join(Environment.NewLine, (From e In ret.Errors Select e.Message)), True)
                            End If
                        End If
                    Next

                Catch ex As Exception
                    Log("Invoice Update Batch Exception")
                    Log(ex.Message, True)
                End Try

            Next

        End If

    End Sub

#End Region

#Region "Export payments, refunds and allocations"

    ''' <summary>
    ''' Runs three stages in this order. Payments are sent as prepayments, refunds are paid out of
    ''' those prepayments, and then local payment allocations are applied from prepayments to
    ''' invoices. The later stages need the prepayment ids stored by the first.
    ''' </summary>
    Public Sub ExportPaymentsRefundsAndAllocations(dv As DataView, startDate As DateTime, endDate As DateTime)


        ErrorList = ""
        Log("Payments")

        ' Picks out system payment types whose name starts with "BulkBill" or "DVA". Payments of
        ' these types go through the claim check below.
        Dim claimPaymentTypes As IEnumerable(Of Guid) = (New XPCollection(Of PaymentTypes)(_uow).Where(Function(pt) pt.SystemValue = True And (pt.PaymentType.StartsWith("BulkBill") Or pt.PaymentType.StartsWith("DVA"))).Select(Function(pt) pt.PaymentTypeGUID))

        ' The current user named in the history entries.
        Dim updater = _uow.FindObject(Of Users)(Users.Fields.UserID = _userId)

        Dim toinsert As New List(Of Xero.Api.Core.Model.BankTransaction)

        ' Covers ledger rows of type 1 with a positive amount and status below 5, from startDate
        ' to the end of endDate.
        Dim paymentGLs As New XPCollection(Of GeneralLedger)(_uow, CriteriaOperator.And(GeneralLedger.Fields.GLTransactionDateTime >= startDate, GeneralLedger.Fields.GLTransactionDateTime < endDate.AddDays(1), GeneralLedger.Fields.GLTransactionTypeID = 1, GeneralLedger.Fields.GLAmount > 0, GeneralLedger.Fields.InvoiceStatus < 5))

        For Each r As DataRow In dv.ToTable.Rows

            ' Rows in the view that are not in this set, or that already have a Xero id, are
            ' skipped, so each payment is sent only once.
            Dim glitem = paymentGLs.Lookup(r.Item("GLGUID"))

            'Only items not previously exported
            If glitem IsNot Nothing AndAlso glitem.XeroGUID = Guid.Empty Then

                ' A payment with no claim records, or of another payment type, stays exportable.
                Dim export As Boolean = True

                Dim trnum = glitem.Client.FriendlyClientID & "-" & glitem.GLID
                Dim cltName = glitem.Client.ClientFirstLastName
                Dim desc = "Payment " & trnum & " for " & cltName

                'Don't export bulk bill and dva payments if claim is not exported
                If claimPaymentTypes.Contains(glitem.GLPaymentTypeGUID) Then
                    'Check claim status 
                    Dim bb_claims = New XPCollection(Of MedicareClaimHistory)(_uow, MedicareClaimHistory.Fields.Payment = glitem.GLGUID)
                    ' Any linked claim whose status is not PROCESSED or COMPLETE
                    ' (case-insensitive) holds the payment back. It can go in a later run once the
                    ' claim completes.
                    For Each bb_claim In bb_claims
                        Select Case bb_claim.ClaimStatus.ToUpper
                            Case "PROCESSED", "COMPLETE"
                            Case Else
                                'Pending, error, failed
                                export = False
                                Log(desc & " excluded due to claim")
                        End Select
                    Next
                End If


                If export Then

                    Dim author = _uow.FindObject(Of Users)(Users.Fields.UserID = glitem.GLPractitionerID)

                    ' The payment goes in as a receive-prepayment bank transaction into the
                    ' deposit account set by InitialiseAccounts. The Reference ends in ":
                    ' FriendlyID-GLID", which is how results are matched back.
                    Dim trans As New Xero.Api.Core.Model.BankTransaction With {
                        .Type = Xero.Api.Core.Model.Types.BankTransactionType.ReceivePrepayment,
                        .Date = glitem.GLTransactionDateTime,
                        .Reference = "BP Allied Payment No: " & trnum,
                        .Contact = New Xero.Api.Core.Model.Contact With {.Id = glitem.Client.XeroGUID},
                        .LineAmountTypes = Xero.Api.Core.Model.Types.LineAmountType.NoTax,
                        .LineItems = New List(Of Xero.Api.Core.Model.LineItem),
                        .BankAccount = _xeroBankAccount}

                    ' One line for the full amount: quantity 1 and no tax, with account code "610"
                    ' as written. The description repeats the reference.
                    Dim payLine As New Xero.Api.Core.Model.LineItem With {.AccountCode = "610", .Description = trans.Reference, .Quantity = 1, .UnitAmount = Math.Round(glitem.GLAmount, 2), .TaxType = If(_country = "Australia", "EXEMPTOUTPUT", "NONE")}
                    payLine.Tracking = New Xero.Api.Core.Model.ItemTracking
                    ' The practitioner tracking option, the same as on invoice lines.
                    payLine.Tracking.Add(New Xero.Api.Core.Model.ItemTrackingCategory With {.Name = "Practitioner", .Option = author.UserFirstLastName})
                    trans.LineItems.Add(payLine)

                    toinsert.Add(trans)
                    Log(desc & " created to insert")

                End If

            End If

        Next

        If toinsert.Count > 0 Then

            Dim inserts As New List(Of List(Of Xero.Api.Core.Model.BankTransaction))
            For i As Integer = 0 To toinsert.Count - 1 Step 50
                inserts.Add((From a In toinsert Skip i Take 50).ToList)
            Next

            For Each batch In inserts

                Try

                    ' Each batch of up to 50 goes out in one request, with its own Try.
                    For Each ret In APICall(Action.Insert, "Payments").Create(batch)

                        ' Matching uses the first line's description. For "BP Allied Payment No:
                        ' 1042-901", the text after the colon, trimmed, is "1042-901".
                        Dim des = ret.LineItems(0).Description
                        Dim glitem = (From g In paymentGLs Where (g.Client.FriendlyClientID & "-" & g.GLID) = des.Substring(des.IndexOf(":") + 1).Trim).FirstOrDefault

                        If glitem IsNot Nothing Then

                            Dim trnum = glitem.Client.FriendlyClientID & "-" & glitem.GLID
                            Dim cltName = glitem.Client.ClientFirstLastName
                            Dim desc = "Payment " & trnum & " for " & cltName

                            ' An empty Id counts as a failure, and its element errors are logged
                            ' when present.
                            If ret.Id = Guid.Empty Then
                                Log(desc & " insert failed", True)
                                If ret.Errors IsNot Nothing Then Log(String.Join(Environment.NewLine, (From e In ret.Errors Select e.Message)), True)
                            Else
                                ' Stores the prepayment id, not the bank transaction id. Refunds
                                ' and allocations below use this stored id to refer to the
                                ' prepayment.
                                glitem.XeroGUID = ret.PrepaymentID
                                glitem.GLHistory = TransactionHistoryFormatter.TransactionEdited(glitem.GLHistory, updater.UserFirstLastName, "", "Exported to Xero")
                                _uow.CommitChanges()
                                Log(desc & " inserted")
                            End If

                        End If

                    Next

                Catch ex As Exception
                    Log("Payment Insert Batch Exception")
                    Log(ex.Message, True)
                End Try

            Next

        End If

        Log("Refunds")

        Dim ptoinsert As New List(Of Xero.Api.Core.Model.Payment)

        ' Covers ledger rows of type 3 with status below 5 in the same date window.
        Dim refundGLs As New XPCollection(Of GeneralLedger)(_uow, CriteriaOperator.And(GeneralLedger.Fields.GLTransactionDateTime >= startDate, GeneralLedger.Fields.GLTransactionDateTime < endDate.AddDays(1), GeneralLedger.Fields.GLTransactionTypeID = 3, GeneralLedger.Fields.InvoiceStatus < 5))

        For Each r As DataRow In dv.ToTable.Rows
            Dim glitem = refundGLs.Lookup(r.Item("GLGUID"))
            ' Each refund not yet exported, as long as its row is in the view.
            If glitem IsNot Nothing AndAlso glitem.XeroGUID = Guid.Empty Then
                '2 records, original and void
                For Each record In glitem.GeneralLedgerPayments
                    ' A payment record qualifies only when it is not yet linked in Xero, has a
                    ' positive amount, and its source payment has already been exported as a
                    ' prepayment.
                    If record.XeroInvoiceGUID = Guid.Empty And record.XeroPrepaymentGUID = Guid.Empty And record.AmountPaid > 0 AndAlso record.GLGUID.XeroGUID <> Guid.Empty Then

                        Dim trnum = glitem.Client.FriendlyClientID & "-" & glitem.GLID
                        Dim cltName = glitem.Client.ClientFirstLastName
                        Dim desc = "Refund " & trnum & " for " & cltName

                        ' A payment out of the prepayment using the stored prepayment id. Its
                        ' Reference ends in ": FriendlyID-GLID", which is used to match the
                        ' result.
                        Dim trans As New Xero.Api.Core.Model.Payment With {.Date = glitem.GLTransactionDateTime, .Account = _xeroBankAccount, .Amount = record.AmountPaid, .Reference = "BP Allied Refund No: " & trnum, .Prepayment = New Xero.Api.Core.Model.Prepayment With {.Id = record.GLGUID.XeroGUID}}

                        ptoinsert.Add(trans)
                        Log(desc & " created to insert")

                    End If
                Next
            End If
        Next


        If ptoinsert.Count > 0 Then

            Dim inserts As New List(Of List(Of Xero.Api.Core.Model.Payment))
            For i As Integer = 0 To ptoinsert.Count - 1 Step 50
                inserts.Add((From a In ptoinsert Skip i Take 50).ToList)
            Next

            For Each batch In inserts
                Try
                    ' Batches of up to 50, sent in the same way as payments.
                    For Each ret In APICall(Action.Insert, "Refunds").Create(batch)

                        ' The reference text after the colon gives the ledger number; the type-3
                        ' test keeps the match on refund rows.
                        Dim glitem = (From g In refundGLs Where (g.Client.FriendlyClientID & "-" & g.GLID) = ret.Reference.Substring(ret.Reference.IndexOf(":") + 1).Trim And g.GLTransactionTypeID = 3).FirstOrDefault
                        If glitem IsNot Nothing Then

                            Dim trnum = glitem.Client.FriendlyClientID & "-" & glitem.GLID
                            Dim cltName = glitem.Client.ClientFirstLastName
                            Dim desc = "Refund " & trnum & " for " & cltName

                            If ret.Id = Guid.Empty Then
                                Log(desc & " insert failed", True)
                                If ret.Errors IsNot Nothing Then Log(String.Join(Environment.NewLine, (From e In ret.Errors Select e.Message)), True)
                            Else
                                ' Every payment record pointing at this refund gets the refund's
                                ' Xero id in both fields, so the allocation scan below passes over
                                ' them.
                                For Each glp In New XPCollection(Of GeneralLedgerPayment)(_uow, GeneralLedgerPayment.Fields.GLPaymentForGLGUID = glitem.GLGUID)
                                    glp.XeroInvoiceGUID = ret.Id
                                    glp.XeroPrepaymentGUID = ret.Id
                                Next
                                ' The refund's own row is marked exported, so later runs skip it.
                                glitem.XeroGUID = ret.Id
                                glitem.GLHistory = TransactionHistoryFormatter.TransactionEdited(glitem.GLHistory, updater.UserFirstLastName, "", "Exported to Xero")
                                _uow.CommitChanges()
                                Log(desc & " inserted")
                            End If
                        End If
                    Next

                Catch ex As Exception
                    Log("Refund Insert Batch Exception")
                    Log(ex.Message, True)
                End Try

            Next

        End If

        'ALLOCATIONS
        Log("Allocations")

        ' Each local payment record is kept paired with its allocation, so a success can write the
        ' Xero ids back to the right record.
        Dim toallocate As New List(Of Tuple(Of GeneralLedgerPayment, Xero.Api.Core.Model.PrepaymentAllocation))

        ' Goes through every payment record in the database, not only those in the view or the
        ' date range.
        For Each glPayment As GeneralLedgerPayment In New XPCollection(Of GeneralLedgerPayment)(_uow)

            ' A record is allocated only when it is not yet linked, has a positive amount, comes
            ' from an exported prepayment with status below 5, and targets an exported type-2 row
            ' with status below 5.
            If (glPayment.XeroInvoiceGUID = Guid.Empty And glPayment.XeroPrepaymentGUID = Guid.Empty And glPayment.AmountPaid > 0) AndAlso (glPayment.GLGUID.XeroGUID <> Guid.Empty And glPayment.GLGUID.InvoiceStatus < 5) AndAlso (glPayment.GLPaymentForGLGUID.XeroGUID <> Guid.Empty And glPayment.GLPaymentForGLGUID.InvoiceStatus < 5) AndAlso glPayment.GLPaymentForGLGUID.GLTransactionTypeID = 2 Then

                ' Dated now, for the record's full amount, pointing at the prepayment id and the
                ' invoice id stored by the earlier exports.
                Dim alloc As New Xero.Api.Core.Model.PrepaymentAllocation With {.Date = Date.Now, .Invoice = New Xero.Api.Core.Model.Invoice With {.Id = glPayment.GLPaymentForGLGUID.XeroGUID}, .Prepayment = New Xero.Api.Core.Model.Prepayment With {.Id = glPayment.GLGUID.XeroGUID}, .AppliedAmount = glPayment.AmountPaid}

                toallocate.Add(New Tuple(Of GeneralLedgerPayment, Xero.Api.Core.Model.PrepaymentAllocation)(glPayment, alloc))

                Log("Allocation of payment " & glPayment.GLGUID.GLID.ToString & " to invoice " & glPayment.GLPaymentForGLGUID.GLID.ToString & " for " & glPayment.GLPaymentForGLGUID.Client.ClientFirstLastName & " created to insert")

            End If
        Next

        'ALLOCATE PREPAYMENTS
        If toallocate.Count > 0 Then

            ' Allocations are sent one request each, so an error on one does not stop the rest.
            For Each pair In toallocate

                Dim glpay = pair.Item1
                Dim allo = pair.Item2

                Dim desc = "Allocation of payment " & glpay.GLGUID.GLID.ToString & " to invoice " & glpay.GLPaymentForGLGUID.GLID.ToString & " for " & glpay.GLPaymentForGLGUID.Client.ClientFirstLastName

                Try
                    ' Audited as an insert. The result carries back the invoice and prepayment
                    ' references.
                    Dim ret = APICall(Action.Insert, "Allocations").Allocations.Add(allo)
                    ' Either id coming back empty counts as a failure.
                    If ret.Invoice.Id = Guid.Empty Or ret.Prepayment.Id = Guid.Empty Then
                        Log(desc & " insert failed", True)
                        If ret.Errors IsNot Nothing Then Log(String.Join(Environment.NewLine, (From e In ret.Errors Select e.Message)), True)
                    Else
                        ' Storing both ids removes the record from future allocation scans.
                        glpay.XeroInvoiceGUID = ret.Invoice.Id
                        glpay.XeroPrepaymentGUID = ret.Prepayment.Id
                        _uow.CommitChanges()
                        Log($"{desc} inserted")
                    End If
                Catch ex As NotFoundException

                    ' The not-found and validation exceptions are logged and the loop moves on.
                    ' Any other exception ends the method.
                    Log(desc & " insert failed", True)
                    Log(ex.Message, True)

                Catch ex As ValidationException

                    Log(desc & " insert failed", True)
                    Log(ex.Message, True)
                    Log(String.Join(Environment.NewLine, (From ve In ex.ValidationErrors Select ve.Message)), True)

                End Try

            Next

        End If

    End Sub

#End Region

End Class
