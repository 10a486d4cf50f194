/*
 * Shows two Windows services named in configuration with a status icon and description, re-checks
 * their state every second, and lets the user start, stop, install or uninstall the selected one,
 * view its last day of Application event-log entries, and switch the login-available flag that is
 * saved through DBFunctions. The constructor builds the list view in code. Load fills ServiceList
 * and adds one row per service. Shown starts the polling timer, and FormClosing disposes it. The
 * button handlers read the selected row's ImageIndex as the service's last known status: 0 not
 * installed, 1 running, 2 installed but stopped.
 */
using ObraBex;
using CalreNia;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace ValdaLor
{

    public partial class frmService : baseForm
    {
        /// <summary>
        /// The last login-available value the user confirmed and saved. The checkbox is set back to
        /// it when a change is cancelled, and LoginAvailable lets the caller read it after the form
        /// closes.
        /// </summary>
        private bool _loginavailable = false;
        public bool LoginAvailable { get { return _loginavailable; } }
        string _appname = modSystem.myResource.GetString("General", "MSG_Title");

        /// <summary>
        /// Created in frmService_Shown and disposed and set to null in frmService_FormClosing.
        /// TimerUp checks it for null so ticks still queued after closing do nothing.
        /// </summary>
        System.Threading.Timer threadTimer = null;

        /// <summary>
        /// Each item's key and Text is the service name, ImageIndex is the status code 0/1/2, and
        /// SubItems[1] holds the status sentence. TimerUpdateStatus and every button handler depend
        /// on this layout.
        /// </summary>
        private DoubleBufferListView listView2;

        /// <summary>
        /// Maps a service name to its folder path. The path is joined directly to file names such
        /// as "install.cmd", so it must end with a path separator.
        /// </summary>
        Dictionary<string, string> ServiceList = new Dictionary<string, string>();

        public frmService(bool bLoginAvailable)
        {
            InitializeComponent();

            // Setting Checked from code does not raise Click, so chkSetAvailable_Click does not
            // run here.
            _loginavailable = bLoginAvailable;
            chkSetAvailable.Checked = _loginavailable;

            //Create ListView object      
            listView2 = new DoubleBufferListView();

            //Create ColumnHeader    
            ColumnHeader columnHeader1 = new ColumnHeader();
            columnHeader1.Text = "Window Service";
            columnHeader1.Width = 200;
            //Create ColumnHeader
            ColumnHeader columnHeader2 = new ColumnHeader();
            columnHeader2.Text = "Description";
            columnHeader2.Width = 380;

            //Add  ColumnHeader to Columns collection of ListView
            this.listView2.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] { columnHeader1, columnHeader2 });

            // 
            // listView2
            // 
            this.listView2.Font = new System.Drawing.Font("Times New Roman", 11.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.listView2.FullRowSelect = true;
            this.listView2.GridLines = true;
            this.listView2.Location = new System.Drawing.Point(6, 57);
            this.listView2.MultiSelect = false;
            this.listView2.Name = "listView2";
            this.listView2.Size = new System.Drawing.Size(586, 194);
            // The icon for each row is chosen by its ImageIndex from imageList1, whose slots 0, 1
            // and 2 are the offline, run and stop images.
            this.listView2.SmallImageList = this.imageList1;
            this.listView2.TabIndex = 0;
            this.listView2.UseCompatibleStateImageBehavior = false;
            this.listView2.View = System.Windows.Forms.View.Details;
            this.listView2.ShowItemToolTips = true;

            // The list sits inside groupBox2. grbEventLog has the same location, so when it is
            // visible it covers the list and the buttons.
            groupBox2.Controls.Add(this.listView2);

            // Runs after InitializeComponent so the resource strings replace the designer's fixed
            // texts.
            SetUILanguage();
        }

        private void SetUILanguage()
        {
            Text = modSystem.myResource.GetString("FORM_Service", "FRM_Text");
            chkSetAvailable.Text = modSystem.myResource.GetString("FORM_Service", "CHK_SetAvailable");
            btnCancel.Text = modSystem.myResource.GetString("FORM_Service", "BTN_Cancel");
        }

        private void frmService_Load(object sender, EventArgs e)
        {
            // 產生固定大小的視窗
            this.MaximumSize = this.Size;
            this.MinimumSize = this.Size;

            // Dictionary.Add throws on a duplicate key, so the two configured service names must
            // differ.
            ServiceList.Add(modSystem.myConfig.sOWinServiceName, modSystem.myConfig.sExamServicePath);
            // The executable's file version becomes the row's tooltip; see LoadWSList.
            LoadWSList(modSystem.myConfig.sOWinServiceName, FileVersionInfo.GetVersionInfo(modSystem.myConfig.sExamServicePath + "BELVIFENExamService.exe").FileVersion.ToString());

            ServiceList.Add(modSystem.myConfig.sScoreServiceName, modSystem.myConfig.sScoreServicePath);
            LoadWSList(modSystem.myConfig.sScoreServiceName, FileVersionInfo.GetVersionInfo(modSystem.myConfig.sScoreServicePath + "RalnoVexProcessService.exe").FileVersion.ToString());

            // Selects the first row so the buttons have a target without a click first.
            if (this.listView2.Items.Count > 0)
            {
                this.listView2.Items[0].Selected = true;
            }
            modSystem.myLog.WriteLog("frmService_Load()");
        }

        private void frmService_Shown(object sender, EventArgs e)
        {
            // The first tick comes after 1000 ms and then every 1000 ms, on a thread-pool thread
            // rather than the UI thread.
            threadTimer = new System.Threading.Timer(new TimerCallback(TimerUp), null, 1000, 1000);
        }

        private void frmService_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (threadTimer != null)
            {
                threadTimer.Dispose();
                threadTimer = null;
            }
        }

        private delegate void SetControlValue(object value);
        /// <summary>
        /// Runs on a thread-pool thread, so it uses Invoke to run TimerUpdateStatus synchronously
        /// on the UI thread. The two caught exceptions cover a tick that races with the form
        /// closing or its handle being destroyed.
        /// </summary>
        private void TimerUp(Object value)
        {
            if (threadTimer != null && !this.IsDisposed)
            {
                try
                {
                    this.Invoke(new SetControlValue(TimerUpdateStatus), listView2);
                }
                catch (ObjectDisposedException) { }
                catch (InvalidOperationException) { }
            }
        }

        /// <summary>
        /// Classifies the service and adds one row. A service that is not found gives 0, one that
        /// exists and is running gives 1, and one that exists but is not running gives 2. The row's
        /// key is the service name, so the Items[ServiceName] lookups below find it.
        /// </summary>
        private void LoadWSList(string ServiceName, string ServiceVersion)
        {
            int status = 0; // not installed
            string description = ServiceName + " is not installed.";

            if (WSFunctions.IsServiceExisted(ServiceName))
            {
                if (WSFunctions.IsServiceRunning(ServiceName))
                {
                    status = 1;
                    description = ServiceName + " is running.";
                }
                else
                {
                    status = 2;
                    description = ServiceName + " is out of service.";
                }
            }

            this.listView2.BeginUpdate();
            this.listView2.Items.Add(ServiceName, ServiceName, status);
            this.listView2.Items[ServiceName].SubItems.Add(description);
            this.listView2.Items[ServiceName].ToolTipText = "v" + ServiceVersion.Substring(0, ServiceVersion.LastIndexOf("."));
            this.listView2.EndUpdate();

        }

        /// <summary>
        /// Reapplies LoadWSList's classification to every existing row in place. Because it runs on
        /// the UI thread, the service queries for both rows happen there on every tick.
        /// </summary>
        private void TimerUpdateStatus(Object obj)
        {
            System.Windows.Forms.ListView lv = (ListView)obj;
            lv.BeginUpdate();
            foreach (System.Windows.Forms.ListViewItem item in lv.Items)
            {
                string ServiceName = item.Text;
                int status = 0; // not installed
                string description = ServiceName + " is not installed.";

                if (WSFunctions.IsServiceExisted(ServiceName))
                {
                    if (WSFunctions.IsServiceRunning(ServiceName))
                    {
                        status = 1;
                        description = ServiceName + " is running.";
                    }
                    else
                    {
                        status = 2;
                        description = ServiceName + " is out of service.";
                    }
                }

                // Updates only the icon and description. SubItems[1] exists because LoadWSList
                // added it.
                item.ImageIndex = status;
                item.SubItems[1].Text = description;
            }
            lv.EndUpdate();
        }


        private void btnCancel_Click(object sender, EventArgs e)
        {
            Close();
        }

        /// <summary>
        /// Uses the cached ImageIndex, which can be up to about a second old, to refuse a service
        /// that is not installed or already running. Only status 2 reaches the confirmation prompt.
        /// The row's icon changes on the next timer tick, not here.
        /// </summary>
        private async void btnStart_Click(object sender, EventArgs e)
        {
            string description = "";
            if (this.listView2.SelectedItems.Count == 0)
            {
                return;
            }
            string ServiceName = this.listView2.SelectedItems[0].Text;
            if (this.listView2.SelectedItems[0].ImageIndex == 0)
            {
                description = ServiceName + " is not installed." + Environment.NewLine +
                    "Please press [Intall] button to install " + ServiceName + ".";
            }
            if (this.listView2.SelectedItems[0].ImageIndex == 1)
            {
                description = ServiceName + " is running.";
            }

            if (description != "")
            {
                System.Windows.Forms.MessageBox.Show(description, _appname, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }

            if (System.Windows.Forms.MessageBox.Show("Start " + ServiceName + " ?", _appname, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
            {
                return;
            }
            this.Cursor = Cursors.WaitCursor;
            try
            {
                modSystem.myLog.WriteLog("frmService.btnStart_Click(): ready to Start " + ServiceName);

                // StartService runs on a pool thread so the UI keeps painting, and timer ticks
                // keep running, while the service starts.
                await Task.Run(() =>
                {
                    WSFunctions.StartService(ServiceName);
                });

                modSystem.myLog.WriteLog("frmService.btnStart_Click(): success to Start " + ServiceName);
                this.Cursor = Cursors.Default;
            }
            catch (Exception ex)
            {
                this.Cursor = Cursors.Default;
                System.Windows.Forms.MessageBox.Show(ex.Message, _appname, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Mirrors btnStart_Click. It refuses status 0 (not installed) and status 2 (already
        /// stopped), so only a running service is offered for stopping.
        /// </summary>
        private async void btnStop_Click(object sender, EventArgs e)
        {
            string description = "";
            if (this.listView2.SelectedItems.Count == 0)
            {
                return;
            }
            string ServiceName = this.listView2.SelectedItems[0].Text;
            if (this.listView2.SelectedItems[0].ImageIndex == 0)
            {
                description = ServiceName + " is not installed." + Environment.NewLine +
                    "Please press [Intall] button to install " + ServiceName + ".";
            }
            if (this.listView2.SelectedItems[0].ImageIndex == 2)
            {
                description = ServiceName + " is out of Service.";
            }

            if (description != "")
            {
                System.Windows.Forms.MessageBox.Show(description, _appname, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }

            if (System.Windows.Forms.MessageBox.Show("Stop " + ServiceName + " ?", _appname, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
            {
                return;
            }
            this.Cursor = Cursors.WaitCursor;
            try
            {
                modSystem.myLog.WriteLog("frmService.btnStop_Click(): ready to Stop " + ServiceName);

                await Task.Run(() =>
                {
                    WSFunctions.StopService(ServiceName);
                });

                modSystem.myLog.WriteLog("frmService.btnStop_Click(): success to Stop " + ServiceName);
                this.Cursor = Cursors.Default;
            }
            catch (Exception ex)
            {
                this.Cursor = Cursors.Default;
                System.Windows.Forms.MessageBox.Show(ex.Message, _appname, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Does no status check before asking for confirmation. A running service is stopped first,
        /// and then the folder's uninstall.cmd is launched.
        /// </summary>
        private async void btnUninstall_Click(object sender, EventArgs e)
        {
            if (this.listView2.SelectedItems.Count == 0)
            {
                return;
            }
            string ServiceName = this.listView2.SelectedItems[0].Text;

            if (System.Windows.Forms.MessageBox.Show("Uninstall " + ServiceName + " ?", _appname, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
            {
                return;
            }

            this.Cursor = Cursors.WaitCursor;
            try
            {
                if (WSFunctions.IsServiceRunning(ServiceName))
                {
                    await Task.Run(() =>
                    {
                        WSFunctions.StopService(ServiceName);
                    });
                }

                // A name missing from ServiceList throws KeyNotFoundException here, inside the
                // try, so it ends in the warning box.
                string cmdPath = ServiceList[ServiceName] + "uninstall.cmd";
                modSystem.myLog.WriteLog("frmService.btnUninstall_Click(): ready to unintall " + ServiceName + " by " + cmdPath);
                // Process.Start returns without waiting for the script, so the loop below judges
                // success by the service disappearing rather than by the process exiting.
                Process.Start(cmdPath);
                // Polls once a second. For example, if the service is still present at the 60th
                // check, i is 59 by then and the handler throws. That gives about 60 seconds
                // before failure.
                int i = 0;
                while (true)
                {
                    await Task.Delay(1000);

                    if (!WSFunctions.IsServiceExisted(ServiceName))
                    {
                        break;
                    }

                    if (i == 59)
                    {
                        throw new Exception("Fail to uninstall " + ServiceName + ".");
                    }

                    i++;
                }
                modSystem.myLog.WriteLog("frmService.btnUninstall_Click(): success to unintall " + ServiceName);
                this.Cursor = Cursors.Default;
            }
            catch (Exception ex)
            {
                this.Cursor = Cursors.Default;
                modSystem.myLog.WriteLog("frmService.btnUninstall_Click(): " + ex.Message);
                System.Windows.Forms.MessageBox.Show(ex.Message, _appname, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Returns without a message if the service already exists. Otherwise it runs the folder's
        /// install.cmd, waits up to about 60 one-second checks for the service to appear, and then
        /// starts it.
        /// </summary>
        private async void btnInstall_Click(object sender, EventArgs e)
        {
            if (this.listView2.SelectedItems.Count == 0)
            {
                return;
            }
            string ServiceName = this.listView2.SelectedItems[0].Text;

            if (WSFunctions.IsServiceExisted(ServiceName))
            {
                return;
            }

            if (System.Windows.Forms.MessageBox.Show("Install " + ServiceName + "?", _appname, MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
            {
                return;
            }

            this.Cursor = Cursors.WaitCursor;
            try
            {
                string cmdPath = ServiceList[ServiceName] + "install.cmd";
                modSystem.myLog.WriteLog("frmService.btnInstall_Click(): ready to intall " + ServiceName + " by " + cmdPath);
                Process.Start(cmdPath);
                int i = 0;
                while (true)
                {
                    await Task.Delay(1000);

                    if (WSFunctions.IsServiceExisted(ServiceName))
                    {
                        break;
                    }

                    if (i == 59)
                    {
                        throw new Exception("Fail to install " + ServiceName + ".");
                    }

                    i++;
                }

                // The cursor is reset before the start call, so StartService runs with the normal
                // cursor. A failure there still reaches the catch block below.
                this.Cursor = Cursors.Default;

                await Task.Run(() =>
                {
                    WSFunctions.StartService(ServiceName);
                });

                modSystem.myLog.WriteLog("frmService.btnInstall_Click(): success to intall " + ServiceName);
            }
            catch (Exception ex)
            {
                this.Cursor = Cursors.Default;
                modSystem.myLog.WriteLog("frmService.btnInstall_Click(): " + ex.Message);
                System.Windows.Forms.MessageBox.Show(ex.Message, _appname, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }

        }

        /// <summary>
        /// When Click fires, the checkbox has already toggled, so Checked holds the new value and
        /// _loginavailable the old one. Turning the flag off needs only confirmation. Turning it on
        /// also requires the service named sOWinServiceName to be running. Each refusal path puts
        /// Checked back to the old value and does not save anything.
        /// </summary>
        private void chkSetAvailable_Click(object sender, EventArgs e)
        {
            if (_loginavailable)
            {
                if (System.Windows.Forms.MessageBox.Show(modSystem.myResource.GetString("FORM_Service", "MSG_tsSetAvailableNone"), modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
                {
                    chkSetAvailable.Checked = _loginavailable;
                    return;
                }
            }
            else
            {
                if (WSFunctions.IsServiceRunning(modSystem.myConfig.sOWinServiceName) == false)
                {
                    chkSetAvailable.Checked = _loginavailable;
                    System.Windows.Forms.MessageBox.Show(modSystem.myResource.GetString("FORM_Service", "MSG_tsLostOwinService"), modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    return;
                }
                if (System.Windows.Forms.MessageBox.Show(modSystem.myResource.GetString("FORM_Service", "MSG_tsSetAvailable"), modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.No)
                {
                    chkSetAvailable.Checked = _loginavailable;
                    return;
                }
            }

            try
            {
                // The field is set before SetLoginAvailable is called.
                _loginavailable = chkSetAvailable.Checked;
                DBFunctions.SetLoginAvailable(_loginavailable);
            }
            catch (Exception ex)
            {
                modSystem.myLog.WriteLog("x chkSetAvailable_Click(): " + ex.Message);
                System.Windows.Forms.MessageBox.Show(ex.Message, modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Refuses only a service that is not installed; a stopped one can still show its history.
        /// It reads the Application log and keeps entries whose Source equals the service name and
        /// that were written within the past 24 hours, up to now.
        /// </summary>
        private void btnEventLog_Click(object sender, EventArgs e)
        {
            string description = "";
            if (this.listView2.SelectedItems.Count == 0)
            {
                return;
            }
            string ServiceName = this.listView2.SelectedItems[0].Text;
            if (this.listView2.SelectedItems[0].ImageIndex == 0)
            {
                description = ServiceName + " is not installed." + Environment.NewLine +
                    "Please press [Intall] button to install " + ServiceName + ".";
            }

            if (description != "")
            {
                System.Windows.Forms.MessageBox.Show(description, _appname, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return;
            }

            this.Cursor = System.Windows.Forms.Cursors.WaitCursor;
            EventLog evLog = new EventLog();
            evLog.Log = "Application";
            try
            {
                // The grid builds its columns from the tuple's properties, so they appear as Item1
                // to Item4: source, message, time and entry type.
                IEnumerable<Tuple<string, string, DateTime, EventLogEntryType>> all =
                   from EventLogEntry e2 in evLog.Entries.Cast<EventLogEntry>()
                   where e2.Source == ServiceName &&
                   e2.TimeGenerated > DateTime.Now.AddDays(-1) &&
                   e2.TimeGenerated < DateTime.Now
                   select new Tuple<string, string, DateTime, EventLogEntryType>(e2.Source, e2.Message, e2.TimeGenerated, e2.EntryType);

                // ToList forces the whole query to run here, inside the try, so any error while
                // reading the log is caught below.
                dgvEventLog.DataSource = all.ToList();
                this.Cursor = System.Windows.Forms.Cursors.Default;
                // Showing grbEventLog covers groupBox2 and the list until Close is pressed.
                grbEventLog.Visible = true;

            }
            catch (System.Exception ex)
            {
                this.Cursor = System.Windows.Forms.Cursors.Default;
                modSystem.myLog.WriteLog("x btnEventLog_Click(): " + ex.Message);
                System.Windows.Forms.MessageBox.Show(ex.Message, modSystem.myResource.GetString("General", "MSG_Title"), MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
            finally
            {
                // Runs on both the success and the error path, so the EventLog object is always
                // released.
                evLog.Close();
                evLog.Dispose();
            }

        }

        private void btnCloseLog_Click(object sender, EventArgs e)
        {
            // Hiding the overlay reveals the service list and buttons again. The grid keeps its
            // last data until the next load.
            grbEventLog.Visible = false;
        }

        /// <summary>
        /// SetStyle is protected, so a subclass is needed to turn on double buffering. This cuts
        /// flicker from the once-a-second row updates.
        /// </summary>
        private class DoubleBufferListView : System.Windows.Forms.ListView
        {
            public DoubleBufferListView()
            {
                this.SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.DoubleBuffer | ControlStyles.OptimizedDoubleBuffer, true);
                this.UpdateStyles();
            }
        }
    }
}
