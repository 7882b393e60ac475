Imports Expand.Security

Namespace Data
    ''' <summary>
    ''' Security checks for a user given by id.
    ''' </summary>
    Public Module DataExtensions

        ''' <summary>
        ''' True when the user's security info allows the item.
        ''' </summary>
        <Runtime.CompilerServices.Extension>
        Public Function Allowed(item As SecurityItem, userId As Integer) As Boolean
            Return item.Allowed(SecuritySystem.GetInfo(userId, False))
        End Function

        ''' <summary>
        ''' The item's value for the user (e.g. a permitted level or limit).
        ''' </summary>
        <Runtime.CompilerServices.Extension>
        Public Function Value(item As SecurityItem, userId As Integer) As Integer
            Return item.Value(SecuritySystem.GetInfo(userId, False))
        End Function

    End Module
End Namespace
