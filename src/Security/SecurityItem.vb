Namespace Security
    ''' <summary>
    ''' One thing the security system guards, e.g. SecuritySystem.Structure.User.Admin. The item
    ''' holds the rule that decides which users it allows.
    ''' </summary>
    Public Class SecurityItem

        Private ReadOnly fRule As Func(Of UserSecurityInfo, Boolean)

        Public Sub New(Rule As Func(Of UserSecurityInfo, Boolean))
            fRule = Rule
        End Sub

        ''' <summary>
        ''' True when the user is allowed this item. Nothing (an unknown user) is allowed nothing.
        ''' </summary>
        Public Function Allowed(User As UserSecurityInfo) As Boolean
            If User Is Nothing Then Return False
            Return fRule(User)
        End Function

        ''' <summary>
        ''' The item's value for the user: 1 when the item allows the user, otherwise 0.
        ''' </summary>
        Public Function Value(User As UserSecurityInfo) As Integer
            Return If(Allowed(User), 1, 0)
        End Function

    End Class
End Namespace
