' STUB: stand-in for System.Windows.Interactivity (event triggers and the call-method action used in XAML).
Imports System.Collections.Specialized
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.microsoft.com/expression/2010/interactivity", "System.Windows.Interactivity")>

Namespace System.Windows.Interactivity

    ''' <summary>
    ''' Holds the attached <c>Interaction.Triggers</c> collection of an element.
    ''' </summary>
    Public NotInheritable Class Interaction

        Private Shared ReadOnly TriggersStoreProperty As DependencyProperty = DependencyProperty.RegisterAttached("TriggersStore", GetType(TriggerCollection), GetType(Interaction))

        Private Sub New()
        End Sub

        ''' <summary>The triggers of the element; created (and bound to the element) on first use.</summary>
        Public Shared Function GetTriggers(element As DependencyObject) As TriggerCollection
            Dim triggers = CType(element.GetValue(TriggersStoreProperty), TriggerCollection)
            If triggers Is Nothing Then
                triggers = New TriggerCollection With {.Owner = element}
                element.SetValue(TriggersStoreProperty, triggers)
            End If
            Return triggers
        End Function

    End Class

    ''' <summary>
    ''' The triggers of one element; every trigger added listens to that element.
    ''' A Freezable held in a property of the element, so bindings inside it see the element's DataContext.
    ''' </summary>
    Public Class TriggerCollection
        Inherits FreezableCollection(Of EventTrigger)

        Private m_Owner As DependencyObject

        Public Sub New()
            AddHandler DirectCast(Me, INotifyCollectionChanged).CollectionChanged, AddressOf OnItemsChanged
        End Sub

        Friend Property Owner As DependencyObject
            Get
                Return m_Owner
            End Get
            Set(value As DependencyObject)
                m_Owner = value
                For Each trigger In Me
                    trigger.Attach(value)
                Next
            End Set
        End Property

        Private Sub OnItemsChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            If m_Owner Is Nothing OrElse e.NewItems Is Nothing Then Return
            For Each trigger As EventTrigger In e.NewItems
                trigger.Attach(m_Owner)
            Next
        End Sub

        Protected Overrides Function CreateInstanceCore() As Freezable
            Return New TriggerCollection()
        End Function

    End Class

    ''' <summary>
    ''' The actions of a trigger.
    ''' </summary>
    Public Class ActionCollection
        Inherits FreezableCollection(Of CallMethodAction)

        Protected Overrides Function CreateInstanceCore() As Freezable
            Return New ActionCollection()
        End Function

    End Class

    ''' <summary>
    ''' Runs its actions each time the named event of its element is raised.
    ''' </summary>
    <ContentProperty("Actions")>
    Public Class EventTrigger
        Inherits Freezable

        Private Shared ReadOnly ActionsProperty As DependencyProperty = DependencyProperty.Register("Actions", GetType(ActionCollection), GetType(EventTrigger))

        Private m_EventName As String
        Private m_Source As DependencyObject
        Private m_Hooked As Boolean

        ''' <summary>The name of the element's event, e.g. "Click".</summary>
        Public Property EventName As String
            Get
                Return m_EventName
            End Get
            Set(value As String)
                m_EventName = value
                Hook()
            End Set
        End Property

        Public ReadOnly Property Actions As ActionCollection
            Get
                Dim list = CType(GetValue(ActionsProperty), ActionCollection)
                If list Is Nothing Then
                    list = New ActionCollection()
                    SetValue(ActionsProperty, list)
                End If
                Return list
            End Get
        End Property

        Friend Sub Attach(source As DependencyObject)
            m_Source = source
            Hook()
        End Sub

        ''' <summary>Subscribes to the event once both the element and the event name are known.</summary>
        Private Sub Hook()
            If m_Hooked OrElse m_Source Is Nothing OrElse String.IsNullOrEmpty(m_EventName) Then Return
            Dim info = m_Source.GetType().GetEvent(m_EventName)
            Dim handler = [Delegate].CreateDelegate(info.EventHandlerType, Me, GetType(EventTrigger).GetMethod("OnEvent", BindingFlags.NonPublic Or BindingFlags.Instance))
            info.AddEventHandler(m_Source, handler)
            m_Hooked = True
        End Sub

        Private Sub OnEvent(sender As Object, e As EventArgs)
            For Each action In Actions
                action.Invoke()
            Next
        End Sub

        Protected Overrides Function CreateInstanceCore() As Freezable
            Return New EventTrigger()
        End Function

    End Class

    ''' <summary>
    ''' Calls the public parameterless method MethodName on TargetObject.
    ''' </summary>
    Public Class CallMethodAction
        Inherits Freezable

        Public Shared ReadOnly MethodNameProperty As DependencyProperty = DependencyProperty.Register("MethodName", GetType(String), GetType(CallMethodAction))
        Public Shared ReadOnly TargetObjectProperty As DependencyProperty = DependencyProperty.Register("TargetObject", GetType(Object), GetType(CallMethodAction))

        Public Property MethodName As String
            Get
                Return CStr(GetValue(MethodNameProperty))
            End Get
            Set(value As String)
                SetValue(MethodNameProperty, value)
            End Set
        End Property

        Public Property TargetObject As Object
            Get
                Return GetValue(TargetObjectProperty)
            End Get
            Set(value As Object)
                SetValue(TargetObjectProperty, value)
            End Set
        End Property

        ''' <summary>Calls the method; does nothing when the target has no such method.</summary>
        Friend Sub Invoke()
            Dim target = TargetObject
            If target Is Nothing OrElse String.IsNullOrEmpty(MethodName) Then Return
            Dim method = target.GetType().GetMethod(MethodName, Type.EmptyTypes)
            If method IsNot Nothing Then method.Invoke(target, Nothing)
        End Sub

        Protected Overrides Function CreateInstanceCore() As Freezable
            Return New CallMethodAction()
        End Function

    End Class

End Namespace
