' Extends ServiceHost so every host gets a shared error handler at construction and can have its
' throttling set from code before it opens. Each SetThrottle overload ends in the three-argument
' form. That form replaces a throttling behaviour already in the description, for example one from
' configuration, only when asked to.
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher

Namespace Communication
Public Class ServiceHostEx
    Inherits ServiceHost

    Public Sub New(ByVal serviceType As Type, ByVal ParamArray BaseAddresses As Uri())
        MyBase.New(serviceType, BaseAddresses)
        SetupErrorHandler()
    End Sub

    Public Sub New(ByVal serviceInstance As Object)
        MyBase.New(serviceInstance)
        SetupErrorHandler()
    End Sub

    ''' <summary>
    ''' One handler instance goes in as a service behaviour, which puts it on every channel
    ''' dispatcher when the host opens (the host has none before).
    ''' </summary>
    Private Sub SetupErrorHandler()
        Dim handler As New ServiceErrorHandler()
        Me.Description.Behaviors.Add(handler)
    End Sub

    ''' <summary>
    ''' Builds a throttle from the three limits and goes through the non-overriding overload, so an
    ''' existing throttle wins and these values are then ignored.
    ''' </summary>
    Public Sub SetThrottle(ByVal maxCalls As Integer, ByVal maxSessions As Integer, ByVal maxInstances As Integer)
        Dim throttle As New ServiceThrottlingBehavior()
        throttle.MaxConcurrentCalls = maxCalls
        throttle.MaxConcurrentSessions = maxSessions
        throttle.MaxConcurrentInstances = maxInstances
        SetThrottle(throttle)
    End Sub

    Public Sub SetThrottle(ByVal serviceThrottle As ServiceThrottlingBehavior)
        SetThrottle(serviceThrottle, False)
    End Sub

    ''' <summary>
    ''' Only an Opened host is rejected; other states fall through. With overrideConfig False and a
    ''' throttle already present, nothing changes.
    ''' </summary>
    Public Sub SetThrottle(ByVal serviceThrottle As ServiceThrottlingBehavior, ByVal overrideConfig As Boolean)
        If Me.State = CommunicationState.Opened Then
            Throw New InvalidOperationException("Host is already opened")
        End If
        Dim throttle As ServiceThrottlingBehavior = Me.Description.Behaviors.Find(Of ServiceThrottlingBehavior)()
        If throttle Is Nothing OrElse overrideConfig Then
            If throttle IsNot Nothing Then
                Me.Description.Behaviors.Remove(throttle)
            End If
            Me.Description.Behaviors.Add(serviceThrottle)
        End If
    End Sub

    ''' <summary>
    ''' Nothing until a throttle has been added to the description.
    ''' </summary>
    Public ReadOnly Property ThrottleBehavior As ServiceThrottlingBehavior
        Get
            Return Me.Description.Behaviors.Find(Of ServiceThrottlingBehavior)()
        End Get
    End Property

End Class
End Namespace
