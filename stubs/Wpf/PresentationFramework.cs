// Stand-in for WPF's PresentationFramework (no WPF on Mono), loaded in the tests in its place so that 018's classes
// that may show a message run: DbCommon's connections report a failure with MessageBox.Show, which prints it here.
using System;
using System.Reflection;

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
}
