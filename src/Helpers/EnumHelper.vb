Imports System.ComponentModel

Namespace Helpers
    Public NotInheritable Class EnumHelper

        ''' <summary>
        ''' The text of the value's Description attribute, or the value's name when it has none.
        ''' </summary>
        Public Shared Function GetEnumDescription(Value As [Enum]) As String
            Dim fField = Value.GetType.GetField(Value.ToString)
            If fField IsNot Nothing Then
                Dim fAttribute = CType(Attribute.GetCustomAttribute(fField, GetType(DescriptionAttribute)), DescriptionAttribute)
                If fAttribute IsNot Nothing Then Return fAttribute.Description
            End If
            Return Value.ToString
        End Function

    End Class
End Namespace
