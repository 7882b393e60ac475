Imports DevExpress.Xpo

Namespace Data.Objects
    Partial Public Class Dealer

        <Association("Dealer")>
        Public ReadOnly Property Multipliers As XPCollection(Of DealerMultiplier)
            Get
                Return GetCollection(Of DealerMultiplier)(NameOf(Multipliers))
            End Get
        End Property

        ''' <summary>
        ''' The dealer's sale commission multiplier for the product and tier on the given date: the
        ''' multiplier row whose date range holds the date (the latest starting one when several
        ''' do), or 1 (the commission unchanged) when the dealer has none.
        ''' </summary>
        Public Function GetMultiplier(product As VendorServiceProduct, submissionDate As Date, tier As Integer) As Decimal
            Dim row = (From m In Multipliers
                       Where m.Product Is product AndAlso m.Tier = tier AndAlso m.StartDate <= submissionDate AndAlso (Not m.EndDate.HasValue OrElse m.EndDate.Value >= submissionDate)
                       Order By m.StartDate Descending).FirstOrDefault
            If row Is Nothing Then Return 1D
            Return row.Multiplier
        End Function
    End Class
End Namespace
