Namespace Global.myPractice.Data

#Region "Unit of work and audit"

    ''' <summary>
    ''' A unit of work bound to the given data layer that adds nothing to UnitOfWork. Objects
    ''' created in it are written together when it commits.
    ''' </summary>
    Public Class UOWBPA
        Inherits UnitOfWork

        Public Sub New(layer As IDataLayer)
            MyBase.New(layer)
        End Sub

    End Class

    ''' <summary>
    ''' Stored as its integer value, Read 0 and Insert 1, so reordering the members changes the
    ''' meaning of rows already saved.
    ''' </summary>
    Public Enum Action
        Read
        Insert
    End Enum

    ''' <summary>
    ''' Like every class here, it derives from XPLiteObject, which adds no optimistic-locking or
    ''' deferred-deletion columns. Its properties therefore map the table's columns as they stand.
    ''' </summary>
    Public Class Audit
        Inherits XPLiteObject

        Public Sub New(session As UnitOfWork)
            MyBase.New(session)
        End Sub

        ''' <summary>
        ''' XPO does not generate a Guid key that is marked only with &lt;Key&gt;. A new Audit needs
        ''' its AuditGUID set before commit, or it is saved as Guid.Empty. The same holds for each
        ''' Guid key in this file.
        ''' </summary>
        <Key> Public Property AuditGUID As Guid
        Public Property UserID As Integer
        Public Property AuditDate As Date
        Public Property Action As Action
        Public Property AuditedRecord As String
        Public Property RecordKey As String
        ''' <summary>
        ''' Persistent names the column ClientGUID, which holds the referenced Client's key.
        ''' GeneralLedger.Client uses the same mapping.
        ''' </summary>
        <Persistent("ClientGUID")> Public Property Client As Client

    End Class

#End Region

#Region "Users, clients, accounts and items"

    Public Class Users
        Inherits XPLiteObject

        Public Sub New(session As UnitOfWork)
            MyBase.New(session)
        End Sub

        ''' <summary>
        ''' An Integer key marked only with &lt;Key&gt; is not generated either, so the ID must come
        ''' from the caller or from the existing row.
        ''' </summary>
        <Key> Public Property UserID As Integer
        Public Property UserFirstName As String
        Public Property UserLastName As String
        Public Property UserEnabled As Boolean
        Public Property XeroGUID As Guid

        ''' <summary>
        ''' The trimmed "First Last" that names the user's tracking option in Xero.
        ''' </summary>
        Public ReadOnly Property UserFirstLastName As String
            Get
                ' A null first or last name makes Trim throw. With " Ann " and "Lee " the result
                ' is "Ann Lee".
                Return UserFirstName.Trim & " " & UserLastName.Trim
            End Get
        End Property

        ''' <summary>
        ''' Shared criteria operands let a query write Users.Fields.UserID = 5 instead of a
        ''' property-name string. The other Fields classes here work the same way.
        ''' </summary>
        Public Class Fields
            Public Shared ReadOnly UserID As New OperandProperty("UserID")
        End Class

    End Class

    Public Class Client
        Inherits XPLiteObject

        Public Sub New(session As UnitOfWork)
            MyBase.New(session)
        End Sub

        <Key> Public Property ClientGUID As Guid
        Public Property FriendlyClientID As Integer
        Public Property FirstName As String
        Public Property LastName As String
        Public Property XeroGUID As Guid

        Public ReadOnly Property ClientFirstLastName As String
            Get
                ' The same rule as UserFirstLastName applies: both names must be non-null, or Trim
                ' throws.
                Return FirstName.Trim & " " & LastName.Trim
            End Get
        End Property

    End Class

    Public Class Account
        Inherits XPLiteObject

        Public Sub New(session As UnitOfWork)
            MyBase.New(session)
        End Sub

        <Key> Public Property AccountGUID As Guid
        Public Property AccountAbbreviation As String

        Public Class Fields
            Public Shared ReadOnly AccountGUID As New OperandProperty("AccountGUID")
        End Class

    End Class

    Public Class GSTCode
        Inherits XPLiteObject

        Public Sub New(session As UnitOfWork)
            MyBase.New(session)
        End Sub

        <Key> Public Property GSTCodeGUID As Guid
        ''' <summary>
        ''' Persistent maps this property to the GSTCode column, so the trailing underscore never
        ''' reaches the database.
        ''' </summary>
        <Persistent("GSTCode")> Public Property GSTCode_ As String

        Public Class Fields
            Public Shared ReadOnly GSTCodeGUID As New OperandProperty("GSTCodeGUID")
        End Class

    End Class

    Public Class Items
        Inherits XPLiteObject

        Public Sub New(session As UnitOfWork)
            MyBase.New(session)
        End Sub

        <Key> Public Property ItemGUID As Guid
        Public Property ItemCode As String
        Public Property ItemDescription As String
        Public Property AccountingItemCode As String
        ''' <summary>
        ''' The account and GST code are kept as plain Guids, not references. Finding them takes a
        ''' criteria such as Account.Fields.AccountGUID = AccountGUID.
        ''' </summary>
        Public Property AccountGUID As Guid
        Public Property GSTCodeGUID As Guid
        Public Property ItemSellPrice As Decimal
        Public Property XeroGUID As Guid

        Public Class Fields
            Public Shared ReadOnly ItemGUID As New OperandProperty("ItemGUID")
            Public Shared ReadOnly AccountingItemCode As New OperandProperty("AccountingItemCode")
            Public Shared ReadOnly AccountGUID As New OperandProperty("AccountGUID")
        End Class

    End Class

#End Region

#Region "Transactions"

    ''' <summary>
    ''' GLTransactionTypeID: 1 payment, 2 invoice, 3 refund. InvoiceStatus above 4: voided or deleted.
    ''' </summary>
    Public Class GeneralLedger
        Inherits XPLiteObject

        Public Sub New(session As UnitOfWork)
            MyBase.New(session)
        End Sub

        <Key> Public Property GLGUID As Guid
        Public Property GLID As Integer
        <Persistent("ClientGUID")> Public Property Client As Client
        Public Property GLTransactionDateTime As Date
        Public Property GLTransactionTypeID As Integer
        Public Property InvoiceStatus As Integer
        Public Property GLAmount As Decimal
        Public Property GLPractitionerID As Integer
        Public Property GLPaymentTypeGUID As Guid
        Public Property GLHistory As String
        Public Property XeroGUID As Guid

        Public ReadOnly Property InvoicesItems As XPCollection(Of InvoicesItems)
            Get
                ' Each get builds a new collection of the lines whose GLGUID column equals this
                ' key. An XPCollection loads when first enumerated, so every get that is
                ' enumerated queries the database again.
                Return New XPCollection(Of InvoicesItems)(Session, New OperandProperty("GLGUID") = GLGUID)
            End Get
        End Property

        ''' <summary>
        ''' The payment rows that pay this invoice or refund.
        ''' </summary>
        Public ReadOnly Property GeneralLedgerPayments As XPCollection(Of GeneralLedgerPayment)
            Get
                ' The criteria compares the GLPaymentForGLGUID reference with this row's key. An
                ' invoice paid in two parts gives two rows.
                Return New XPCollection(Of GeneralLedgerPayment)(Session, GeneralLedgerPayment.Fields.GLPaymentForGLGUID = GLGUID)
            End Get
        End Property

        ''' <summary>
        ''' These operands filter ledger rows by date, type, status and amount; their values follow
        ''' the meanings given in the class summary.
        ''' </summary>
        Public Class Fields
            Public Shared ReadOnly GLTransactionDateTime As New OperandProperty("GLTransactionDateTime")
            Public Shared ReadOnly GLTransactionTypeID As New OperandProperty("GLTransactionTypeID")
            Public Shared ReadOnly InvoiceStatus As New OperandProperty("InvoiceStatus")
            Public Shared ReadOnly GLAmount As New OperandProperty("GLAmount")
        End Class

    End Class

    Public Class InvoicesItems
        Inherits XPLiteObject

        Public Sub New(session As UnitOfWork)
            MyBase.New(session)
        End Sub

        <Key> Public Property InvoiceItemGUID As Guid
        ''' <summary>
        ''' This is the invoice's GLGUID as a plain Guid, not a reference, which is why
        ''' GeneralLedger.InvoicesItems filters on the column by value.
        ''' </summary>
        Public Property GLGUID As Guid
        Public Property ItemGUID As Guid
        Public Property InvoiceItemDescription As String
        Public Property ItemQuantity As Decimal
        Public Property InvoiceItemSellPrice As Decimal
        Public Property ItemDiscount As Decimal
        Public Property ItemGSTAmount As Decimal

    End Class

    ''' <summary>
    ''' The payment GLGUID pays AmountPaid of the invoice or refund GLPaymentForGLGUID.
    ''' </summary>
    Public Class GeneralLedgerPayment
        Inherits XPLiteObject

        Public Sub New(session As UnitOfWork)
            MyBase.New(session)
        End Sub

        <Key> Public Property GeneralLedgerPaymentGUID As Guid
        ''' <summary>
        ''' Both references point at GeneralLedger rows. A payment of 100 that settles invoices of
        ''' 60 and 40 gives two rows with the same GLGUID and AmountPaid 60 and 40.
        ''' </summary>
        Public Property GLGUID As GeneralLedger
        Public Property GLPaymentForGLGUID As GeneralLedger
        Public Property AmountPaid As Decimal
        Public Property XeroInvoiceGUID As Guid
        Public Property XeroPrepaymentGUID As Guid

        Public Class Fields
            Public Shared ReadOnly GLPaymentForGLGUID As New OperandProperty("GLPaymentForGLGUID")
        End Class

    End Class

    Public Class PaymentTypes
        Inherits XPLiteObject

        Public Sub New(session As UnitOfWork)
            MyBase.New(session)
        End Sub

        <Key> Public Property PaymentTypeGUID As Guid
        Public Property PaymentType As String
        Public Property SystemValue As Boolean

    End Class

    Public Class MedicareClaimHistory
        Inherits XPLiteObject

        Public Sub New(session As UnitOfWork)
            MyBase.New(session)
        End Sub

        <Key> Public Property MedicareClaimHistoryGUID As Guid
        ''' <summary>
        ''' The GLGUID of the claimed payment.
        ''' </summary>
        Public Property Payment As Guid
        Public Property ClaimStatus As String

        ''' <summary>
        ''' Payment is a plain Guid, so this operand is compared with the payment's GLGUID value, as
        ''' in Fields.Payment = payment.GLGUID.
        ''' </summary>
        Public Class Fields
            Public Shared ReadOnly Payment As New OperandProperty("Payment")
        End Class

    End Class

#End Region

#Region "Settings"

    ''' <summary>
    ''' The practice's settings, rows of the Settings table; one that is not set reads as "".
    ''' </summary>
    Public Class Utils

        ''' <summary>
        ''' Each of these getters reads one named row through GetSetting.
        ''' </summary>
        Public Shared Function GetCountry() As String
            Return GetSetting("Country")
        End Function

        Public Shared Function GetXeroAPIKey() As String
            Return GetSetting("XeroAPIKey")
        End Function

        Public Shared Function GetXeroDepositAccNo() As String
            Return GetSetting("XeroDepositAccNo")
        End Function

        ''' <summary>
        ''' Every setting is read this way, on the connection behind XpoDefault.DataLayer. That
        ''' layer must already be set, as Program does right after opening the connection.
        ''' </summary>
        Friend Shared Function GetSetting(name As String) As String
            Using cmd = XpoDefault.DataLayer.Connection.CreateCommand
                ' There is no ORDER BY, so if two rows share a name, ExecuteScalar returns the
                ' first column of whichever row the database yields first.
                cmd.CommandText = "SELECT SettingValue FROM Settings WHERE SettingName = @name"
                Dim p = cmd.CreateParameter
                ' The name is passed as a parameter, so quotes in it cannot change the SQL text.
                p.ParameterName = "@name"
                p.Value = name
                cmd.Parameters.Add(p)
                ' Convert.ToString gives "" for a missing row, where ExecuteScalar returns
                ' Nothing. It also gives "" for a NULL SettingValue, which comes back as DBNull.
                Return Convert.ToString(cmd.ExecuteScalar)
            End Using
        End Function

    End Class

#End Region

End Namespace
