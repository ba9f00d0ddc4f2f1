' Stand-in for the Composite UI Application Block (Microsoft.Practices.CompositeUI): the event
' broker's attributes and options.
Namespace EventBroker

    ''' <summary>
    ''' The Composite UI Application Block also offers a Background option, but this stub has only
    ''' Publisher and UserInterface.
    ''' </summary>
    Public Enum ThreadOption
        Publisher
        UserInterface
    End Enum

    Public Enum PublicationScope
        [Global]
        WorkItem
    End Enum

    <AttributeUsage(AttributeTargets.Event, AllowMultiple:=True)>
    Public NotInheritable Class EventPublicationAttribute
        Inherits Attribute

        Public ReadOnly Topic As String
        Public ReadOnly Scope As PublicationScope

        Public Sub New(ByVal topic As String)
            Me.New(topic, PublicationScope.Global)
        End Sub

        Public Sub New(ByVal topic As String, ByVal scope As PublicationScope)
            Me.Topic = topic
            Me.Scope = scope
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public NotInheritable Class EventSubscriptionAttribute
        Inherits Attribute

        Public ReadOnly Topic As String
        Public Property Thread As ThreadOption

        Public Sub New(ByVal topic As String)
            Me.Topic = topic
        End Sub

        Public Sub New(ByVal topic As String, ByVal thread As ThreadOption)
            Me.Topic = topic
            Me.Thread = thread
        End Sub
    End Class

End Namespace
