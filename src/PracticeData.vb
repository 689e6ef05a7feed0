Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

' The practice's persistent records, with the members the accounting export uses. Each class is
' the table of its name; a property typed as another class holds that row's key.
Namespace Global.myPractice.Data

    ''' <summary>
    ''' XPLiteObject maps the class without the optimistic-locking and deferred-deletion columns
    ''' that XPObject adds, so deleting a Client removes its row.
    ''' </summary>
    Public Class Client
        Inherits XPLiteObject
        ''' <summary>
        ''' XPO builds each loaded object through this constructor. The object then belongs to that
        ''' session and is read and saved through it.
        ''' </summary>
        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub
        ''' <summary>
        ''' Key has no AutoGenerate, so a new Client must be given its GUID before it is saved.
        ''' </summary>
        <Key> Public Property ClientGUID As Guid
        Public Property FriendlyClientID As String
        Public Property FirstName As String
        Public Property LastName As String
        Public Property ClientEntryTypeID As Integer
        Public Property MYOBGUID As Guid
        ''' <summary>
        ''' The association name must match the one on Address.Client, and the string given to
        ''' GetCollection must be this property's name. XPO fills the collection from the Address
        ''' rows whose Client key is this client.
        ''' </summary>
        <Association("Client-Addresses")> Public ReadOnly Property Addresses As XPCollection(Of Address)
            Get
                Return GetCollection(Of Address)("Addresses")
            End Get
        End Property
        <Association("Client-Emails")> Public ReadOnly Property Emails As XPCollection(Of Email)
            Get
                Return GetCollection(Of Email)("Emails")
            End Get
        End Property
        <Association("Client-Phones")> Public ReadOnly Property Phones As XPCollection(Of Phone)
            Get
                Return GetCollection(Of Phone)("Phones")
            End Get
        End Property
        ''' <summary>
        ''' Shared criteria operands let callers write filters such as
        ''' Client.Fields.ClientEntryTypeID = 1 without spelling the column name. Each string must
        ''' stay equal to its property's name.
        ''' </summary>
        Public Shared ReadOnly Property Fields As New FieldsClass
        Public Class FieldsClass
            Public ReadOnly Property ClientEntryTypeID As New OperandProperty("ClientEntryTypeID")
        End Class
    End Class

    Public Class Address
        Inherits XPLiteObject
        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub
        <Key> Public Property AddressGUID As Guid
        ''' <summary>
        ''' The other end of Client-Addresses. The row stores the client's ClientGUID key in this
        ''' column.
        ''' </summary>
        <Association("Client-Addresses")> Public Property Client As Client
        Public Property AddressLine1 As String
        Public Property AddressLine2 As String
        ''' <summary>
        ''' A plain reference with no association, so a Postcode keeps no collection of its
        ''' addresses. The row holds the postcode's PostcodeGUID.
        ''' </summary>
        Public Property Postcode As Postcode
    End Class

    Public Class Postcode
        Inherits XPLiteObject
        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub
        <Key> Public Property PostcodeGUID As Guid
        ''' <summary>
        ''' XPO names the column after the property, so the column is Postcode_ as written.
        ''' </summary>
        Public Property Postcode_ As String
        Public Property Suburb As String
        ''' <summary>
        ''' Typed as State, so it holds a State row's key. The region's text is that row's
        ''' StateRegion.
        ''' </summary>
        Public Property StateRegion As State
    End Class

    Public Class State
        Inherits XPLiteObject
        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub
        <Key> Public Property StateGUID As Guid
        Public Property StateRegion As String
    End Class

    Public Class Email
        Inherits XPLiteObject
        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub
        <Key> Public Property EmailGUID As Guid
        <Association("Client-Emails")> Public Property Client As Client
        Public Property EmailAddress As String
    End Class

    Public Class Phone
        Inherits XPLiteObject
        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub
        <Key> Public Property PhoneGUID As Guid
        <Association("Client-Phones")> Public Property Client As Client
        Public Property PhoneNo As String
    End Class

    Public Class Items
        Inherits XPLiteObject
        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub
        <Key> Public Property ItemGUID As Guid
        Public Property AccountingItemCode As String
        Public Property ItemDescription As String
        Public Property ItemLongDescription As String
        ''' <summary>
        ''' AccountGUID and GSTCodeGUID are plain Guid columns, unlike the typed references
        ''' elsewhere, so XPO loads no related object for them.
        ''' </summary>
        Public Property AccountGUID As Guid
        Public Property GSTCodeGUID As Guid
        Public Property ItemSellPrice As Decimal
        Public Property IsSaleable As Boolean
        Public Property SellPriceIncludesGST As Boolean
        Public Property MYOBGUID As Guid
    End Class

    Public Class Users
        Inherits XPLiteObject
        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub
        ''' <summary>
        ''' An Integer key with no AutoGenerate, so XPO does not produce its value and a new row
        ''' needs one set before saving.
        ''' </summary>
        <Key> Public Property UserID As Integer
        Public Property UserFirstName As String
        Public Property UserLastName As String
        Public Property MYOBGUID As Guid
        ''' <summary>
        ''' Get-only, so XPO does not map it to a column. It is worked out on each read.
        ''' </summary>
        Public ReadOnly Property UserFirstLastName As String
            Get
                ' Trim drops the joining space when a part is empty: "Ann" and "" give "Ann", and
                ' two Nothing names give "".
                Return $"{UserFirstName} {UserLastName}".Trim
            End Get
        End Property
    End Class

    Public Class GeneralLedger
        Inherits XPLiteObject
        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub
        <Key> Public Property GLGUID As Guid
        Public Property GLID As Integer
        Public Property GLTransactionTypeID As Integer
        Public Property GLTransactionDateTime As Date
        ''' <summary>
        ''' A reference without an association, so a Client has no collection of its ledger rows.
        ''' The row stores the ClientGUID.
        ''' </summary>
        Public Property Client As Client
        Public Property GLAmount As Decimal
        Public Property InvoiceGrandTotal As Decimal
        Public Property InvoiceStatus As Integer
        Public Property GLPractitionerID As Integer
        Public Property GLPaymentTypeGUID As Guid
        Public Property GLHistory As String
        Public Property MYOBGUID As Guid
        ''' <summary>
        ''' Filled from the InvoicesItems rows whose GLGUID is this transaction, through the
        ''' GeneralLedger-InvoicesItems association.
        ''' </summary>
        <Association("GeneralLedger-InvoicesItems")> Public ReadOnly Property InvoicesItems As XPCollection(Of InvoicesItems)
            Get
                Return GetCollection(Of InvoicesItems)("InvoicesItems")
            End Get
        End Property
        ''' <summary>A payment's allocations to the invoices and refunds it pays.</summary>
        <Association("GeneralLedger-GeneralLedgerInvoices")> Public ReadOnly Property GeneralLedgerInvoices As XPCollection(Of GeneralLedgerPayment)
            Get
                ' The string is the property's name, GeneralLedgerInvoices, not the element type's
                ' name GeneralLedgerPayment. XPO finds the collection by property.
                Return GetCollection(Of GeneralLedgerPayment)("GeneralLedgerInvoices")
            End Get
        End Property
        ''' <summary>
        ''' Criteria operands for date and transaction-type filters, as on Client. The strings must
        ''' match the property names.
        ''' </summary>
        Public Shared ReadOnly Property Fields As New FieldsClass
        Public Class FieldsClass
            Public ReadOnly Property GLTransactionDateTime As New OperandProperty("GLTransactionDateTime")
            Public ReadOnly Property GLTransactionTypeID As New OperandProperty("GLTransactionTypeID")
        End Class
    End Class

    Public Class InvoicesItems
        Inherits XPLiteObject
        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub
        <Key> Public Property InvoiceItemGUID As Guid
        ''' <summary>
        ''' Despite its name, this holds the GeneralLedger object, and the column stores that
        ''' transaction's GLGUID key.
        ''' </summary>
        <Association("GeneralLedger-InvoicesItems")> Public Property GLGUID As GeneralLedger
        Public Property ItemGUID As Guid
        Public Property InvoiceItemCode As String
        Public Property InvoiceItemDescription As String
        Public Property ItemQuantity As Decimal
        Public Property InvoiceItemSellPrice As Decimal
        Public Property ItemDiscount As Decimal
        Public Property ItemGSTAmount As Decimal
        Public Property InvoiceItemGSTTotal As Decimal
        ''' <summary>
        ''' An Integer, so a new item line starts at 0 until a row number is set.
        ''' </summary>
        Public Property InvoiceItemMYOBRowID As Integer
    End Class

    Public Class GeneralLedgerPayment
        Inherits XPLiteObject
        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub
        <Key> Public Property GLPaymentGUID As Guid
        ''' <summary>
        ''' The paying transaction. As the association end, it makes this allocation appear in that
        ''' payment's GeneralLedgerInvoices.
        ''' </summary>
        <Association("GeneralLedger-GeneralLedgerInvoices")> Public Property GLPaymentGLGUID As GeneralLedger
        ''' <summary>
        ''' The invoice or refund being paid. It has no association, so the paid transaction keeps
        ''' no collection of its payments.
        ''' </summary>
        Public Property GLPaymentForGLGUID As GeneralLedger
        Public Property AmountPaid As Decimal
        Public Property GeneralLedgerPaymentMYOBRowID As Integer
    End Class

    Public Class GSTCode
        Inherits XPLiteObject
        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub
        <Key> Public Property GSTCodeGUID As Guid
        ''' <summary>
        ''' The column is GSTCode_, named after the property as with Postcode_.
        ''' </summary>
        Public Property GSTCode_ As String
    End Class

    Public Class Account
        Inherits XPLiteObject
        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub
        <Key> Public Property AccountGUID As Guid
        Public Property AccountAbbreviation As String
    End Class

    Public Class PaymentTypes
        Inherits XPLiteObject
        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub
        <Key> Public Property PaymentTypeGUID As Guid
        Public Property PaymentType As String
    End Class

End Namespace
