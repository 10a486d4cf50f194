/*
 * Shows a progress bar running from 0 to max. ExportDataTableToExcel advances it through Process
 * after each column it writes.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace Eng_Score_Converge
{
    /// <summary>
    /// showprogressbar.xaml 的互動邏輯
    /// </summary>
    public partial class ShowProgressBar : Window
    {
        private delegate void UpdateProgressBarDelegate(DependencyProperty dp, Object value); //建立委派
        public ShowProgressBar(double max)
        {
            InitializeComponent();
            this.progressBar1.Minimum = 0;
            this.progressBar1.Maximum = max;
            this.progressBar1.Value = 0;
        }
        public void Process(double value)
        {
            UpdateProgressBarDelegate updProgress = new UpdateProgressBarDelegate(this.progressBar1.SetValue);
            // Invoking at Background priority from the UI thread lets higher-priority pending
            // work, such as rendering, run first, so the bar repaints during the export loop.
            Dispatcher.Invoke(updProgress, System.Windows.Threading.DispatcherPriority.Background, ProgressBar.ValueProperty, 
                value);
        }
    }
}
