Imports DevExpress.Xpo

Namespace Data.Objects
    ''' <summary>
    ''' A commission invoice of a supplier (Telstra). Its attached file is imported by
    ''' ProcessTelstraInvoiceImport, which locks the invoice while the import runs.
    ''' </summary>
    <Persistent("tblSupplierCommissionInvoice")>
    Public Class SupplierCommissionInvoice
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        ''' <summary>The invoice file.</summary>
        Public Property InvoiceAttachment As Attachment
        Public Property ImportInProgress As Boolean
        Public Property ImportSucceeded As Boolean
    End Class
End Namespace
