// Stand-in for WPF's PresentationFramework (no WPF on Mono), loaded in the tests in its place so that 018's
// classes that show a message or the progress window run: MessageBox.Show prints the message, a Window shows
// nothing, Application.LoadComponent makes the window's named elements, ProgressBar keeps its value.
// WindowsBase (DependencyObject, Dispatcher) and System.Xaml are Mono's own.
using System;
using System.Reflection;
using System.Windows.Markup;

[assembly: AssemblyVersion("4.0.0.0")]

namespace System.Windows
{
    public enum MessageBoxResult { None = 0, OK = 1, Cancel = 2, Yes = 6, No = 7 }

    public static class MessageBox
    {
        public static MessageBoxResult Show(string messageBoxText)
        {
            Console.WriteLine(messageBoxText);
            return MessageBoxResult.OK;
        }
    }

    public class Window : DependencyObject
    {
        public void Show() { }
        public void Close() { }
    }

    public class Application
    {
        // No markup is read: each named element field of the component is made from its type, numbered in field order
        // as the markup compiler numbers the connections of a window without event handlers.
        public static void LoadComponent(object component, Uri resourceLocator)
        {
            int connectionId = 1;
            foreach (FieldInfo field in component.GetType().GetFields(BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
                if (typeof(DependencyObject).IsAssignableFrom(field.FieldType))
                    ((IComponentConnector)component).Connect(connectionId++, Activator.CreateInstance(field.FieldType));
        }
    }
}

namespace System.Windows.Controls.Primitives
{
    public class RangeBase : DependencyObject
    {
        public static readonly DependencyProperty ValueProperty = DependencyProperty.Register("Value", typeof(double), typeof(RangeBase));

        public double Minimum { get; set; }
        public double Maximum { get; set; }
        public double Value
        {
            get { return (double)GetValue(ValueProperty); }
            set { SetValue(ValueProperty, value); }
        }
    }
}

namespace System.Windows.Controls
{
    public class ProgressBar : Primitives.RangeBase { }
}
