Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

Namespace Data.Objects
    ''' <summary>
    ''' A service product sold on a sale. Its commissions (one per payment of the vendor) carry the
    ''' base amounts; UpdateCommissions works the amounts out from them, the quantity and the
    ''' multipliers.
    ''' </summary>
    <Persistent("tblVendorService")>
    Public Class VendorService
        Inherits BaseObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        Public Property Sale As Sale
        Public Property Product As VendorServiceProduct
        Public Property Quantity As Decimal
        ''' <summary>The dealer's multiplier applied to the sale commission (Dealer.GetMultiplier).</summary>
        Public Property SaleCommissionMultiplier As Decimal
        ''' <summary>The commissions were entered by hand (or imported) rather than taken from the product.</summary>
        Public Property IsManualCommission As Boolean
        ''' <summary>The date the service was submitted to the vendor, when known.</summary>
        Public Property SubmissionDate As Date?

        <Association("VendorService")>
        Public ReadOnly Property Commissions As XPCollection(Of VendorServiceCommission)
            Get
                Return GetCollection(Of VendorServiceCommission)(NameOf(Commissions))
            End Get
        End Property

        ''' <summary>
        ''' The date that decides the rates of the service: its submission date, else the date of
        ''' its sale, else today.
        ''' </summary>
        Public Function GetBestSubmissionDate() As Date
            If SubmissionDate.HasValue Then Return SubmissionDate.Value
            If Sale IsNot Nothing AndAlso Sale.SaleDate <> Date.MinValue Then Return Sale.SaleDate
            Return Date.Today
        End Function

        ''' <summary>
        ''' Brings the commission amounts in line with the service. With deleting = True (the
        ''' service is about to be deleted) its commissions and their sale commissions are deleted
        ''' with it; otherwise each commission's vendor amount becomes base vendor commission x
        ''' vendor multiplier x quantity, its sale amount base sale commission x the service's sale
        ''' multiplier x quantity, shared equally by its sale commissions.
        ''' </summary>
        Public Sub UpdateCommissions(deleting As Boolean)
            For Each commission In Commissions.ToList
                If deleting Then
                    For Each saleCommission In commission.SaleCommissions.ToList
                        saleCommission.Delete()
                    Next
                    commission.Delete()
                Else
                    commission.VendorCommissionAmount = commission.BaseVendorCommission * commission.VendorCommissionMultiplier * Quantity
                    commission.SaleCommissionAmount = commission.BaseSaleCommission * SaleCommissionMultiplier * Quantity
                    Dim count = commission.SaleCommissions.Count
                    For Each saleCommission In commission.SaleCommissions
                        saleCommission.Amount = commission.SaleCommissionAmount / count
                    Next
                End If
            Next
        End Sub

        Public Shadows Class FieldsClass
            Inherits BaseObject.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property Product As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName(NameOf(Product)))
                End Get
            End Property
        End Class
        Public Shared Shadows ReadOnly Property Fields As New FieldsClass()
    End Class
End Namespace
