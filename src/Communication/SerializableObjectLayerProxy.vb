' Supplies DevExpress XPO with a SerializableObjectLayer over the ThreadSafeDataLayer passed in at
' construction.
Imports DevExpress.Xpo.DB

Namespace Communication
Public Class SerializableObjectLayerProxy
    Inherits SerializableObjectLayerProxyBase

    Private fDatalayer As DevExpress.Xpo.ThreadSafeDataLayer

    Public Sub New(DataLayer As DevExpress.Xpo.ThreadSafeDataLayer)
        Me.fDatalayer = DataLayer
    End Sub

    ''' <summary>
    ''' Each call wraps a new UnitOfWork, so calls share no session.
    ''' </summary>
    Protected Overrides Function GetObjectLayer() As DevExpress.Xpo.SerializableObjectLayer
        Return New DevExpress.Xpo.SerializableObjectLayer(New DevExpress.Xpo.UnitOfWork(fDatalayer), True)
    End Function

End Class
End Namespace
