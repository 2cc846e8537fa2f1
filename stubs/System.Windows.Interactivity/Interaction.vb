' A stand-in for System.Windows.Interactivity (the Blend SDK's XAML triggers), which is not to be had
' here. It holds only what 006 ReportTreesControl.xaml uses: Interaction.Triggers with an
' EventTrigger (EventName) that runs an InvokeCommandAction (Command, CommandParameter).

Imports System.Collections.Specialized
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.microsoft.com/expression/2010/interactivity", "System.Windows.Interactivity")>

Namespace System.Windows.Interactivity

    ''' <summary>
    ''' Removing a trigger from the collection leaves it subscribed in this stub. The library
    ''' detaches a removed trigger.
    ''' </summary>
    Public NotInheritable Class Interaction
        Private Shared ReadOnly TriggersProperty As DependencyProperty = DependencyProperty.RegisterAttached(
            "ShadowTriggers", GetType(TriggerCollection), GetType(Interaction), New PropertyMetadata(Nothing))

        Public Shared Function GetTriggers(obj As DependencyObject) As TriggerCollection
            Dim triggers = CType(obj.GetValue(TriggersProperty), TriggerCollection)
            If triggers Is Nothing Then
                triggers = New TriggerCollection(obj)
                obj.SetValue(TriggersProperty, triggers)
            End If
            Return triggers
        End Function
    End Class

    ''' <summary>
    ''' Attaches each trigger to the element that holds the collection when it is added.
    ''' </summary>
    Public Class TriggerCollection
        Inherits FreezableCollection(Of EventTrigger)

        Private ReadOnly _host As DependencyObject

        Friend Sub New(host As DependencyObject)
            _host = host
            AddHandler CType(Me, INotifyCollectionChanged).CollectionChanged, AddressOf OnCollectionChanged
        End Sub

        Private Sub OnCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            If e.NewItems Is Nothing Then Exit Sub
            For Each trigger As EventTrigger In e.NewItems
                trigger.Attach(_host)
            Next
        End Sub

        Protected Overrides Function CreateInstanceCore() As Freezable
            Return New TriggerCollection(_host)
        End Function
    End Class

    <ContentProperty("Actions")>
    Public Class EventTrigger
        Inherits Freezable

        Private Shared ReadOnly ActionsProperty As DependencyProperty = DependencyProperty.Register(
            "Actions", GetType(FreezableCollection(Of InvokeCommandAction)), GetType(EventTrigger), New PropertyMetadata(Nothing))

        Public Sub New()
            SetValue(ActionsProperty, New FreezableCollection(Of InvokeCommandAction)())
        End Sub

        Public Property EventName As String

        Public ReadOnly Property Actions As FreezableCollection(Of InvokeCommandAction)
            Get
                Return CType(GetValue(ActionsProperty), FreezableCollection(Of InvokeCommandAction))
            End Get
        End Property

        ''' <summary>
        ''' Subscribes to the host's event named EventName; an unknown name attaches nothing.
        ''' </summary>
        Friend Sub Attach(host As DependencyObject)
            Dim evt As EventInfo = host.GetType().GetEvent(EventName)
            ' In this stub, an EventName that the host does not have leaves the trigger silent.
            ' The library throws an ArgumentException instead.
            If evt Is Nothing Then Exit Sub
            Dim handler = [Delegate].CreateDelegate(evt.EventHandlerType, Me, GetType(EventTrigger).GetMethod(NameOf(OnEvent), BindingFlags.Instance Or BindingFlags.NonPublic))
            evt.AddEventHandler(host, handler)
        End Sub

        Private Sub OnEvent(sender As Object, e As EventArgs)
            For Each action In Actions
                action.Invoke(e)
            Next
        End Sub

        Protected Overrides Function CreateInstanceCore() As Freezable
            Return New EventTrigger()
        End Function
    End Class

    Public Class InvokeCommandAction
        Inherits Freezable

        Public Shared ReadOnly CommandProperty As DependencyProperty = DependencyProperty.Register(
            "Command", GetType(ICommand), GetType(InvokeCommandAction), New PropertyMetadata(Nothing))
        Public Shared ReadOnly CommandParameterProperty As DependencyProperty = DependencyProperty.Register(
            "CommandParameter", GetType(Object), GetType(InvokeCommandAction), New PropertyMetadata(Nothing))

        Public Property Command As ICommand
            Get
                Return CType(GetValue(CommandProperty), ICommand)
            End Get
            Set(value As ICommand)
                SetValue(CommandProperty, value)
            End Set
        End Property

        Public Property CommandParameter As Object
            Get
                Return GetValue(CommandParameterProperty)
            End Get
            Set(value As Object)
                SetValue(CommandParameterProperty, value)
            End Set
        End Property

        Friend Sub Invoke(e As EventArgs)
            If Command IsNot Nothing AndAlso Command.CanExecute(CommandParameter) Then Command.Execute(CommandParameter)
        End Sub

        Protected Overrides Function CreateInstanceCore() As Freezable
            Return New InvokeCommandAction()
        End Function
    End Class

End Namespace
