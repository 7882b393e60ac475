Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

Namespace Data.Objects
    ''' <summary>
    ''' A sale of a dealer to a client. Its status drives the status-change notifications, its
    ''' PRITETRO link lets the parts and commission figures be imported from the external sales
    ''' system (BmsClient.UpdateSale).
    ''' </summary>
    <Persistent("tblSale")>
    Public Class Sale
        Inherits BaseObject
        Implements IActivitiesObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        Public Property Dealer As Dealer
        Public Property Client As Client
        Public Property Status As SaleStatus
        Public Property Category As SaleCategory
        ''' <summary>The dealer assignment whose sales person is named in notifications.</summary>
        Public Property PrimaryDealerAssignment As SaleDealerAssignment
        Public Property SaleDate As Date
        ''' <summary>The sale's description; the PRITETRO import appends the goods description.</summary>
        Public Property Comments As String

        ''' <summary>The PRITETRO client (and with it the PRITETRO database) the sale is linked to.</summary>
        Public Property PRITETROClientLink As PRITETROClientLink
        ''' <summary>The site id within the PRITETRO database; 0 when not linked.</summary>
        Public Property PRITETROSite As Integer

        <Association("Sale")>
        Public ReadOnly Property Notes As XPCollection(Of Note)
            Get
                Return GetCollection(Of Note)(NameOf(Notes))
            End Get
        End Property

        ''' <summary>Users waiting for the sale's edit lock.</summary>
        <Association("Sale")>
        Public ReadOnly Property Activities As XPCollection(Of UserActivity) Implements IActivitiesObject.Activities
            Get
                Return GetCollection(Of UserActivity)(NameOf(Activities))
            End Get
        End Property

        <Association("Sale")>
        Public ReadOnly Property Materials As XPCollection(Of Material)
            Get
                Return GetCollection(Of Material)(NameOf(Materials))
            End Get
        End Property

        <Association("Sale")>
        Public ReadOnly Property VendorServices As XPCollection(Of VendorService)
            Get
                Return GetCollection(Of VendorService)(NameOf(VendorServices))
            End Get
        End Property
    End Class
End Namespace
