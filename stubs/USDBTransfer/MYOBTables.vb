' Stand-in for USDBTransfer's MYOB table classes (outside code that can't be had): one class a
' file type, each with a few plausible import fields. Their import tables are in myob_schema.sql.
Namespace USDBTransfer.Tables.MYOB

    Public Class Account
        Inherits MYOB_Table
        Public Sub New(ByVal sTable As String, ByVal sKeyField As String, ByVal sImportTable As String)
            MyBase.New(sTable, sKeyField, sImportTable)
        End Sub
        Public Property AccountNumber As String
        Public Property AccountName As String
        Public Property AccountType As String
    End Class

    Public Class Activities
        Inherits MYOB_Table
        Public Sub New()
            MyBase.New("MYOB.Activities", "ActivityID", "MYOB.Import_Activities")
        End Sub
        Public Property ActivityID As String
        Public Property ActivityName As String
        Public Property Rate As String
    End Class

    ''' <summary>
    ''' The import fields every kind of card shares.
    ''' </summary>
    Public MustInherit Class Card
        Inherits MYOB_Table
        Protected Sub New(ByVal sTable As String, ByVal sKeyField As String, ByVal sImportTable As String)
            MyBase.New(sTable, sKeyField, sImportTable)
        End Sub
        Public Property CoLastName As String
        Public Property FirstName As String
        Public Property CardID As String
        Public Property CardRecordID As String
    End Class

    Public Class CustomerCard
        Inherits Card
        Public Sub New(ByVal sTable As String, ByVal sKeyField As String, ByVal sImportTable As String)
            MyBase.New(sTable, sKeyField, sImportTable)
        End Sub
    End Class

    Public Class EmployeeCard
        Inherits Card
        Public Sub New(ByVal sTable As String, ByVal sKeyField As String, ByVal sImportTable As String)
            MyBase.New(sTable, sKeyField, sImportTable)
        End Sub
    End Class

    Public Class PersonalCard
        Inherits Card
        Public Sub New(ByVal sTable As String, ByVal sKeyField As String, ByVal sImportTable As String)
            MyBase.New(sTable, sKeyField, sImportTable)
        End Sub
    End Class

    Public Class SupplierCard
        Inherits Card
        Public Sub New()
            MyBase.New("MYOB.Suppliers", "CardRecordID", "MYOB.Import_Supplier_Cards")
        End Sub
    End Class

    Public Class Item
        Inherits MYOB_Table
        Public Sub New(ByVal sTable As String, ByVal sKeyField As String, ByVal sImportTable As String)
            MyBase.New(sTable, sKeyField, sImportTable)
        End Sub
        Public Property ItemNumber As String
        Public Property ItemName As String
        Public Property SellingPrice As String
    End Class

    Public Class Job
        Inherits MYOB_Table
        Public Sub New()
            MyBase.New("MYOB.Jobs", "JobNumber", "MYOB.Import_Jobs")
        End Sub
        Public Property JobNumber As String
        Public Property JobName As String
    End Class

    Public Class PayBill
        Inherits MYOB_Table
        Public Sub New()
            MyBase.New("MYOB.SupplierPayments", "SupplierPaymentID", "MYOB.Import_Pay_Bills")
        End Sub
        Public Property CoLastName As String
        Public Property PurchaseNumber As String
        Public Property AmountApplied As String
    End Class

    Public Class Payment
        Inherits MYOB_Table
        Public Sub New()
            MyBase.New("MYOB.CustomerPayments", "CustomerPaymentID", "MYOB.Import_Receive_Payments")
        End Sub
        Public Property CoLastName As String
        Public Property InvoiceNumber As String
        Public Property AmountApplied As String
    End Class

    Public Class ReceiveMoney
        Inherits MYOB_Table
        Public Sub New()
            MyBase.New("MYOB.ReceiveMoney", "ReceiveMoneyID", "MYOB.Import_Receive_Money")
        End Sub
        Public Property DepositAccount As String
        Public Property ReceiptDate As String
        Public Property AccountNumber As String
        Public Property Amount As String
    End Class

    Public Class SpendMoney
        Inherits MYOB_Table
        Public Sub New()
            MyBase.New("MYOB.SpendMoney", "SpendMoneyID", "MYOB.Import_Spend_Money")
        End Sub
        Public Property PaymentAccount As String
        Public Property PaymentDate As String
        Public Property AccountNumber As String
        Public Property Amount As String
    End Class

    Public Class ServicePurchaseLine
        Inherits MYOB_Table
        Public Sub New()
            MyBase.New("MYOB.ServicePurchaseLines", "ServicePurchaseLineID", "MYOB.Import_Service_Purchases")
        End Sub
        Public Property CoLastName As String
        Public Property PurchaseNumber As String
        Public Property PurchaseDate As String
        Public Property AccountNumber As String
        Public Property Amount As String
    End Class

    Public Class GeneralJournalLine
        Inherits MYOB_Table
        Public Sub New()
            MyBase.New("MYOB.JournalRecords", "JournalRecordID", "MYOB.Import_General_Journals")
        End Sub
        Public Property JournalNumber As String
        Public Property JournalDate As String
        Public Property Memo As String
        Public Property GSTReporting As String
        Public Property AccountNumber As String
        Public Property DebitExTaxAmount As String
        Public Property DebitIncTaxAmount As String
        Public Property CreditExTaxAmount As String
        Public Property CreditIncTaxAmount As String
        Public Property TaxCode As String

        ''' <summary>
        ''' Journal lines gather into one journal entry.
        ''' </summary>
        Public Overrides Function getParent() As ML_MYOB_Table
            Return New ML_MYOB_Table
        End Function
    End Class

End Namespace

' The line tables of MYOB version 19.
Namespace USDBTransfer.Tables.MYOB.MYOB_19

    Public Class ItemPurchaseLine
        Inherits MYOB_Table
        Public Sub New(ByVal sTable As String, ByVal sKeyField As String, ByVal sImportTable As String)
            MyBase.New(sTable, sKeyField, sImportTable)
        End Sub
        Public Property CoLastName As String
        Public Property PurchaseNumber As String
        Public Property PurchaseDate As String
        Public Property ItemNumber As String
        Public Property Quantity As String
    End Class

    Public Class ItemSaleLine
        Inherits MYOB_Table
        Public Sub New(ByVal sTable As String, ByVal sKeyField As String, ByVal sImportTable As String)
            MyBase.New(sTable, sKeyField, sImportTable)
        End Sub
        Public Property CoLastName As String
        Public Property InvoiceNumber As String
        Public Property SaleDate As String
        Public Property ItemNumber As String
        Public Property Quantity As String
    End Class

    Public Class ServiceSaleLine
        Inherits MYOB_Table
        Public Sub New(ByVal sTable As String, ByVal sKeyField As String, ByVal sImportTable As String)
            MyBase.New(sTable, sKeyField, sImportTable)
        End Sub
        Public Property CoLastName As String
        Public Property InvoiceNumber As String
        Public Property SaleDate As String
        Public Property AccountNumber As String
        Public Property Amount As String
    End Class

End Namespace
