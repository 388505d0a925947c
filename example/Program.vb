' The export screens' part: opens the practice database, connects to Xero, checks the setup, then
' hands each report to its export and prints what each job logged. Run it from the folder that
' holds bpaxerokey.pfx.
Module Program

    Function Main(args As String()) As Integer
        ' Exit codes: 2 for a wrong argument count, 1 when the Xero setup logs errors, and 0 once
        ' the four exports have run, whatever errors those exports log.
        If args.Length <> 5 Then
            Console.WriteLine("Usage: Example <connection string> <user id> <start yyyy-MM-dd> <end yyyy-MM-dd> <export all: true|false>")
            Return 2
        End If
        ' A date or flag that does not parse throws instead of printing the usage line.
        ' Boolean.Parse accepts True or false in any case.
        Dim startDate = Date.Parse(args(2), CultureInfo.InvariantCulture), endDate = Date.Parse(args(3), CultureInfo.InvariantCulture)
        Dim exportAll = Boolean.Parse(args(4))

        Using connection As New MySqlConnection(args(0))
            connection.Open()
            ' Settings and reports in src run their commands on this data layer's connection, so
            ' the layer must be set before anything below reads one.
            XpoDefault.DataLayer = XpoDefault.GetDataLayer(connection, AutoCreateOption.None)

            Dim api As New XeroAPI(CInt(args(1)))
            api.Connect()
            ' Each setup step runs only while ErrorList is still empty, so a failed Connect skips
            ' both initialisations.
            If api.ErrorList = "" Then api.InitialiseTrackingCategories()
            If api.ErrorList = "" Then api.InitialiseAccounts()
            Console.Write(api.LogMessage)
            If api.ErrorList <> "" Then
                Console.Write("Errors:" & Environment.NewLine & api.ErrorList)
                Return 1
            End If

            Export(api, "Contacts", XeroAPI.GetCustomers, Sub(dv) api.ExportContacts(dv, exportAll))
            Export(api, "Items", XeroAPI.GetItems, Sub(dv) api.ExportItems(dv, exportAll))
            Export(api, "Invoices", XeroAPI.GetItemSales(startDate, endDate), Sub(dv) api.ExportInvoices(dv, startDate, endDate))
            Export(api, "Payments", XeroAPI.GetPayments(startDate, endDate), Sub(dv) api.ExportPaymentsRefundsAndAllocations(dv, startDate, endDate))
        End Using
        Return 0
    End Function

    Private Sub Export(api As XeroAPI, name As String, report As DataTable, job As Action(Of DataView))
        ' The log's length is kept so that only what this job adds gets printed. With 120
        ' characters logged before, Substring(120) prints just the rest.
        Dim logged = api.LogMessage.Length
        Console.WriteLine($"{name} report: {report.Rows.Count} rows")
        job(report.DefaultView)
        Console.Write(api.LogMessage.Substring(logged))
        If api.ErrorList <> "" Then Console.Write("Errors:" & Environment.NewLine & api.ErrorList)
    End Sub

End Module
