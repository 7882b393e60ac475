Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering

Namespace Data.Objects
    ''' <summary>
    ''' Finds the vendor service products the PRITETRO sale import writes into: the product marked
    ''' with the matching PRITETROProductType, or Nothing when none is marked.
    ''' </summary>
    Public Class VendorProductHelper

        Public Shared Function GetPRITETROOemVendorServiceProduct(session As Session) As VendorServiceProduct
            Return GetProduct(session, VendorServiceProduct.PRITETROProductTypeEnum.Oem)
        End Function

        Public Shared Function GetPRITETROSaleVendorServiceProduct(session As Session) As VendorServiceProduct
            Return GetProduct(session, VendorServiceProduct.PRITETROProductTypeEnum.Sale)
        End Function

        Public Shared Function GetPRITETROInstallVendorServiceProduct(session As Session) As VendorServiceProduct
            Return GetProduct(session, VendorServiceProduct.PRITETROProductTypeEnum.Install)
        End Function

        Private Shared Function GetProduct(session As Session, productType As VendorServiceProduct.PRITETROProductTypeEnum) As VendorServiceProduct
            Return session.FindObject(Of VendorServiceProduct)(New BinaryOperator(VendorServiceProduct.Fields.PRITETROProductType, New OperandValue(productType), BinaryOperatorType.Equal))
        End Function
    End Class
End Namespace
