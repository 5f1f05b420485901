' Stand-in for MahApps.Metro, which no package registry here serves: a plain replacement with only
' the controls the CyroVan client uses, built on WPF's own controls. It is not the MahApps library.
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls

<Assembly: Markup.XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/controls", "MahApps.Metro.Controls")>

Namespace Controls
    ''' <summary>A DatePicker whose SelectedDate keeps its time of day; a new time raises SelectedTimeChanged.</summary>
    Public Class DateTimePicker
        Inherits DatePicker

        Public Event SelectedTimeChanged As RoutedEventHandler

        Protected Overrides Sub OnSelectedDateChanged(e As SelectionChangedEventArgs)
            MyBase.OnSelectedDateChanged(e)
            Dim before = e.RemovedItems.OfType(Of Date).Select(Function(d) d.TimeOfDay).FirstOrDefault
            If SelectedDate.HasValue AndAlso SelectedDate.Value.TimeOfDay <> before Then RaiseEvent SelectedTimeChanged(Me, e)
        End Sub
    End Class

    ''' <summary>A text box for a number: Value is its number, at least Minimum, or Nothing while it holds none.</summary>
    Public Class NumericUpDown
        Inherits TextBox

        Public Property Minimum As Double = Double.MinValue

        Public Property Value As Double?
            Get
                Dim number As Double
                If Double.TryParse(Text, number) Then Return Math.Max(number, Minimum)
                Return Nothing
            End Get
            Set(value As Double?)
                Text = If(value.HasValue, value.Value.ToString, "")
            End Set
        End Property
    End Class

    Public Class MetroContentControl
        Inherits ContentControl
    End Class

    Public Class MetroProgressBar
        Inherits ProgressBar
    End Class

    ''' <summary>TextBoxHelper.Watermark: the hint of a text box, shown here as its tooltip.</summary>
    Public NotInheritable Class TextBoxHelper
        Public Shared ReadOnly WatermarkProperty As DependencyProperty = DependencyProperty.RegisterAttached("Watermark", GetType(String), GetType(TextBoxHelper),
            New PropertyMetadata(Nothing, Sub(d, e) CType(d, FrameworkElement).ToolTip = e.NewValue))

        Public Shared Function GetWatermark(element As DependencyObject) As String
            Return CStr(element.GetValue(WatermarkProperty))
        End Function

        Public Shared Sub SetWatermark(element As DependencyObject, value As String)
            element.SetValue(WatermarkProperty, value)
        End Sub
    End Class
End Namespace

Namespace Controls.Dialogs
    Public Module DialogManager
        ''' <summary>Asks for a text in a small dialog over the window; Nothing when it is cancelled.</summary>
        <Extension>
        Public Function ShowInputAsync(window As Window, title As String, message As String) As Task(Of String)
            Dim input As New TextBox With {.Margin = New Thickness(0, 5, 0, 5)}
            Dim ok As New Button With {.Content = "OK", .IsDefault = True, .Width = 80, .HorizontalAlignment = HorizontalAlignment.Right}
            Dim panel As New StackPanel With {.Margin = New Thickness(10)}
            panel.Children.Add(New TextBlock With {.Text = message})
            panel.Children.Add(input)
            panel.Children.Add(ok)
            Dim dialog As New Window With {.Title = title, .Content = panel, .Owner = window, .SizeToContent = SizeToContent.WidthAndHeight, .MinWidth = 300, .WindowStartupLocation = WindowStartupLocation.CenterOwner}
            AddHandler ok.Click, Sub() dialog.DialogResult = True
            Return Task.FromResult(If(dialog.ShowDialog() = True, input.Text, Nothing))
        End Function
    End Module
End Namespace
