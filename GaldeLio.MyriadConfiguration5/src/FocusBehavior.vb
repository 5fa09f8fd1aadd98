' Defines an attached FocusFirst property that moves keyboard focus to the first focusable element
' inside a control once the control has loaded. The change callback subscribes a Loaded handler.
' That handler sends MoveFocus through the dispatcher at ContextIdle priority, so it runs after
' work queued at higher priority, such as layout and rendering.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Public NotInheritable Class FocusBehavior
    Private Sub New()
    End Sub
    Public Shared ReadOnly FocusFirstProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("FocusFirst", GetType(Boolean), GetType(FocusBehavior),
                    New PropertyMetadata(False, AddressOf OnFocusFirstPropertyChanged))
    Public Shared Function GetFocusFirst(control As System.Windows.Controls.Control) As Boolean
        Return control.GetValue(FocusFirstProperty)
    End Function
    Public Shared Sub SetFocusFirst(control As System.Windows.Controls.Control, value As Boolean)
        control.SetValue(FocusFirstProperty, value)
    End Sub
    Private Shared Sub OnFocusFirstPropertyChanged(obj As DependencyObject, args As DependencyPropertyChangedEventArgs)
        Dim control As System.Windows.Controls.Control = TryCast(obj, System.Windows.Controls.Control)
        ' Only a change to True subscribes. The handler stays attached, so it runs on every Loaded
        ' event the control raises.
        If control IsNot Nothing AndAlso TypeOf args.NewValue Is Boolean AndAlso args.NewValue Then
            AddHandler control.Loaded, Sub(sender As Object, e As RoutedEventArgs)
                                           Try
                                               ' Execute at idle priority to give the view a chance to render before we attempt to focus.
                                               control.Dispatcher.Invoke(Sub()
                                                                             control.MoveFocus(New TraversalRequest(FocusNavigationDirection.First))
                                                                         End Sub,
                                            DispatcherPriority.ContextIdle)
                                           Catch ex As Exception

                                           End Try
                                       End Sub
        End If
    End Sub
End Class
