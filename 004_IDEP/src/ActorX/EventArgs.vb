' Carries the EventType that ActorBase.TriggerEvent passes to ViewAction handlers, fixed at
' construction and exposed read-only.
Namespace ActorX

    Public Class EventArgs
        Inherits System.EventArgs

        Private _eventType As EventType

        Public Sub New(ByVal eventType As EventType)
            MyBase.New()
            _eventType = eventType
        End Sub

        Public ReadOnly Property EventType As EventType
            Get
                Return _eventType
            End Get
        End Property

    End Class

End Namespace
