' Stand-in for the AccountRight SDK (not served by any registry here): the records and links the
' services send and receive as JSON, with the members the callers use.
Imports MYOB.AccountRight.SDK.Contracts.Version2.Contact
Imports MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger
Imports MYOB.AccountRight.SDK.Contracts.Version2.Inventory
Imports MYOB.AccountRight.SDK.Contracts.Version2.Sale

Namespace MYOB.AccountRight.SDK.Contracts

    Public Class CompanyFile
        Public Property Id As Guid
        Public Property Name As String
        Public Property Country As String
        Public Property ProductVersion As String
        ''' <summary>The file's address: the server address plus "/" and Id.</summary>
        Public Property Uri As Uri
    End Class

    ''' <summary>One page of a list; NextPageLink is Nothing on the last page.</summary>
    Public Class PagedCollection(Of T)
        Public Property Items As T()
        Public Property NextPageLink As Uri
        Public Property Count As Integer
    End Class

    ''' <summary>A record kept in a company file: its UID and its address.</summary>
    Public MustInherit Class RecordBase
        Public Property UID As Guid
        Public Property URI As Uri
    End Class

End Namespace

Namespace MYOB.AccountRight.SDK.Contracts.Version2

    Public Class AccountingProperties
        Inherits RecordBase
        Public Property CurrentFinancialYear As Integer
        ''' <summary>The month (1 to 12) the financial year ends in.</summary>
        Public Property LastMonthFinancialYear As Integer
    End Class

    Public Class CompanyPreferences
        Inherits RecordBase
        Public Property System As CompanyPreferencesSystem
    End Class

    Public Class CompanyPreferencesSystem
        Public Property LockPeriodPriorTo As Date?
        Public Property TransactionsCannotBeChangedMustBeReversed As Boolean
    End Class

End Namespace

Namespace MYOB.AccountRight.SDK.Contracts.Version2.Contact

    Public Enum ContactType
        ''' <summary>
        ''' Only Employee is declared, while the SDK's ContactType also has Customer, Supplier and
        ''' Personal. With the StringEnumConverter the services use, reading a record whose Type is
        ''' one of those throws here instead of giving the value.
        ''' </summary>
        Employee
    End Enum

    Public Enum PaymentMethod
        Cash
        Cheque
        Electronic
    End Enum

    Public Class Customer
        Inherits RecordBase
        Public Property DisplayID As String
        Public Property IsIndividual As Boolean
        Public Property LastName As String
        Public Property FirstName As String
        Public Property Addresses As Address()
        Public Property SellingDetails As CustomerSellingDetails
    End Class

    Public Class CustomerSellingDetails
        Public Property SaleLayout As InvoiceLayoutType
        Public Property InvoiceDelivery As DocumentAction
        Public Property ItemPriceLevel As String
        Public Property TaxCode As TaxCodeLink
        Public Property FreightTaxCode As TaxCodeLink
    End Class

    Public Class Address
        Public Property Street As String
        Public Property City As String
        Public Property State As String
        Public Property PostCode As String
        Public Property Email As String
        Public Property Phone1 As String
        Public Property Phone2 As String
        Public Property Phone3 As String
    End Class

    Public Class CustomerLink
        Public Property UID As Guid
        Public Property DisplayID As String
        Public Property Name As String
    End Class

    Public Class Employee
        Inherits RecordBase
        Public Property DisplayID As String
        Public Property IsIndividual As Boolean
        Public Property Type As ContactType
        Public Property LastName As String
        Public Property FirstName As String
        Public Property EmployeePaymentDetails As EmployeePaymentDetailsLink
    End Class

    Public Class EmployeeLink
        Public Property UID As Guid
        Public Property DisplayID As String
        Public Property Name As String
    End Class

    Public Class EmployeePaymentDetails
        Inherits RecordBase
        Public Property PaymentMethod As PaymentMethod
    End Class

    Public Class EmployeePaymentDetailsLink
        Public Property UID As Guid
    End Class

End Namespace

Namespace MYOB.AccountRight.SDK.Contracts.Version2.GeneralLedger

    Public Class Account
        Inherits RecordBase
        ''' <summary>The account number shown in the file, for example 1-1110.</summary>
        Public Property DisplayID As String
        Public Property Name As String
    End Class

    Public Class AccountLink
        Public Property UID As Guid
        Public Property DisplayID As String
        Public Property Name As String
    End Class

    Public Class TaxCode
        Inherits RecordBase
        Public Property Code As String
    End Class

    Public Class TaxCodeLink
        Public Property UID As Guid
        Public Property URI As Uri
        Public Property Code As String
    End Class

End Namespace

Namespace MYOB.AccountRight.SDK.Contracts.Version2.Inventory

    Public Class Item
        Inherits RecordBase
        Public Property Number As String
        Public Property Name As String
        Public Property Description As String
        Public Property IsActive As Boolean
        Public Property IsSold As Boolean
        Public Property IncomeAccount As AccountLink
        Public Property SellingDetails As ItemSellingDetails
    End Class

    Public Class ItemSellingDetails
        Public Property BaseSellingPrice As Decimal
        Public Property IsTaxInclusive As Boolean
        Public Property TaxCode As TaxCodeLink
    End Class

    Public Class ItemLink
        Public Property UID As Guid
        Public Property Number As String
        Public Property Name As String
    End Class

End Namespace

Namespace MYOB.AccountRight.SDK.Contracts.Version2.Sale

    ''' <summary>
    ''' Only Item is declared, while the SDK's layout enum also has Service and others. A customer
    ''' or invoice carrying another layout fails to read in this stub.
    ''' </summary>
    Public Enum InvoiceLayoutType
        Item
    End Enum

    ''' <summary>
    ''' The SDK also has Header and Subtotal lines, and an invoice holding one fails to read here.
    ''' </summary>
    Public Enum InvoiceLineType
        Transaction
    End Enum

    ''' <summary>
    ''' The SDK also has Nothing, Email and PrintAndEmail, which this stub cannot read.
    ''' </summary>
    Public Enum DocumentAction
        Print
    End Enum

    ''' <summary>
    ''' The SDK also has UndepositedFunds, which this stub cannot read.
    ''' </summary>
    Public Enum DepositTo
        Account
    End Enum

    ''' <summary>
    ''' The SDK also has Order, which this stub cannot read.
    ''' </summary>
    Public Enum CustomerPaymentLineType
        Invoice
    End Enum

    ''' <summary>What item and service invoices share; read as itself through InvoiceService.</summary>
    Public Class Invoice
        Inherits RecordBase
        Public Property Number As String
        Public Property [Date] As Date
        Public Property Customer As CustomerLink
        Public Property Salesperson As EmployeeLink
        Public Property IsTaxInclusive As Boolean
        Public Property Subtotal As Decimal
        Public Property TotalTax As Decimal
        Public Property TotalAmount As Decimal
    End Class

    Public Class ItemInvoice
        Inherits Invoice
        Public Property InvoiceType As InvoiceLayoutType
        Public Property Lines As ItemInvoiceLine()
        ''' <summary>Nothing while the invoice has no payment.</summary>
        Public Property LastPaymentDate As Date?
    End Class

    Public Class ItemInvoiceLine
        Public Property RowID As Integer
        Public Property Type As InvoiceLineType
        Public Property Description As String
        Public Property Item As ItemLink
        Public Property ShipQuantity As Decimal
        Public Property UnitPrice As Decimal
        Public Property DiscountPercent As Decimal
        Public Property Total As Decimal
        Public Property TaxCode As TaxCodeLink
    End Class

    Public Class ServiceInvoice
        Inherits Invoice
        Public Property Lines As ServiceInvoiceLine()
    End Class

    Public Class ServiceInvoiceLine
        Public Property RowID As Integer
        Public Property Description As String
        Public Property Account As AccountLink
        Public Property Total As Decimal
        Public Property TaxCode As TaxCodeLink
    End Class

    Public Class InvoiceLink
        Public Property UID As Guid
        Public Property Number As String
    End Class

    Public Class CustomerPayment
        Inherits RecordBase
        Public Property ReceiptNumber As String
        Public Property [Date] As Date
        Public Property DepositTo As DepositTo
        Public Property Account As AccountLink
        Public Property Customer As CustomerLink
        Public Property PaymentMethod As String
        Public Property AmountReceived As Decimal
        Public Property Invoices As CustomerPaymentLine()
    End Class

    Public Class CustomerPaymentLine
        Public Property RowID As Integer
        ''' <summary>The UID of the invoice paid.</summary>
        Public Property UID As Guid
        Public Property Number As String
        Public Property Type As CustomerPaymentLineType
        Public Property AmountApplied As Decimal
    End Class

    Public Class CreditRefund
        Inherits RecordBase
        Public Property Number As String
        Public Property [Date] As Date
        Public Property Amount As Decimal
        Public Property Memo As String
        Public Property Account As AccountLink
        Public Property Customer As CustomerLink
        Public Property Invoice As InvoiceLink
    End Class

End Namespace
