Namespace Core.Setting
    ''' <summary>
    ''' What BindingHelper needs to build a binding: the largest message in KB.
    ''' </summary>
    Public Interface IServiceSetting
        ReadOnly Property ServiceMaxDataSize As Integer
    End Interface
End Namespace
