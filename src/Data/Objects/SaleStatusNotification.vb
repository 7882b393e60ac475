Imports DevExpress.Xpo

Namespace Data.Objects
    ''' <summary>
    ''' One notification of a sale status: which of the sale's dealer users, partner support users
    ''' and the account manager are told when a sale enters the status, whether a follow-up reminder
    ''' note is created for them, and the message they get.
    ''' </summary>
    <Persistent("tblSaleStatusNotification")>
    Public Class SaleStatusNotification
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        Public Property SaleStatus As SaleStatus

        Public Property ToDealerAccountsOfficer As Boolean
        Public Property ToDealerPrincipal As Boolean
        Public Property ToDealerSalesCoordinator As Boolean
        Public Property ToPartnerSupportAccounts As Boolean
        Public Property ToPartnerSupportManager As Boolean
        Public Property ToSalesPerson As Boolean

        ''' <summary>Creates a reminder note for each recipient, due in ReminderDays days.</summary>
        Public Property SetReminder As Boolean
        Public Property ReminderDays As Integer

        ''' <summary>
        ''' The message template. Placeholders are replaced by the sale's fields:
        ''' {SaleId}, {SaleDate}, {Dealer}, {Client}, {SalePerson}, {Status}, {Category}, {Comments}.
        ''' </summary>
        Public Property Message As String

        ''' <summary>The message with its placeholders replaced by the fields of the sale.</summary>
        Public Function GetProcessedMessage(sale As Sale) As String
            Dim text As String = If(Message, String.Empty)
            text = text.Replace("{SaleId}", sale.ID.ToString)
            text = text.Replace("{SaleDate}", sale.SaleDate.ToString("dd-MMM-yy"))
            text = text.Replace("{Dealer}", If(sale.Dealer?.TradingName, String.Empty))
            text = text.Replace("{Client}", If(sale.Client?.DisplayName, String.Empty))
            text = text.Replace("{SalePerson}", If(sale.PrimaryDealerAssignment?.SalePerson?.Fullname, String.Empty))
            text = text.Replace("{Status}", If(sale.Status?.Title, String.Empty))
            text = text.Replace("{Category}", If(sale.Category?.Title, String.Empty))
            text = text.Replace("{Comments}", If(sale.Comments, String.Empty))
            Return text
        End Function
    End Class
End Namespace
