' SMS delivery outcomes: failed, undelivered, accepted or invalid mobile number.
Namespace Communication.SMS
    Public Enum SMSStatusEnum
        [Failed]
        UnDelivered
        Accepted
        InvalidMobileNumber
    End Enum
End Namespace
