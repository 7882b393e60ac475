Imports System.ComponentModel
Imports DevExpress.Xpo

Namespace Data.Objects
    ''' <summary>
    ''' A service qualification (SQ) for a sale: whether the vendor's service can be delivered at a
    ''' site of the sale's client, what it costs up front and what approval those costs have.
    ''' Sent to users by NoteNotificationExtension.SendNotification.
    ''' </summary>
    <Persistent("tblVendorServiceQualification")>
    Public Class VendorServiceQualification
        Inherits BaseObject

        Public Enum StatusEnum
            <Description("Not Started")>
            NotStarted
            <Description("Requested")>
            Requested
            <Description("In Progress")>
            InProgress
            <Description("Qualified")>
            Qualified
            <Description("Not Qualified")>
            NotQualified
            <Description("Cancelled")>
            Cancelled
        End Enum

        Public Enum CostApprovalEnum
            <Description("Not Required")>
            NotRequired
            <Description("Awaiting Approval")>
            AwaitingApproval
            <Description("Approved")>
            Approved
            <Description("Declined")>
            Declined
        End Enum

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        Public Property Sale As Sale
        ''' <summary>The site qualified: a client, usually the sale's own client.</summary>
        Public Property Site As Client
        Public Property Category As String
        Public Property Status As StatusEnum
        Public Property StatusLastChanged As Date
        Public Property UpfrontCosts As Decimal
        Public Property EPCosts As Decimal
        Public Property CostApproval As CostApprovalEnum
        Public Property Comments As String
        Public Property ConnectionDetail As String
        Public Property ResultDetails As String
    End Class
End Namespace
