Namespace Data.Objects
    ''' <summary>How a vendor service commission is paid.</summary>
    Public Enum PaymentTypeEnum
        ''' <summary>Paid in full at once.</summary>
        FullyPaid
    End Enum
End Namespace
