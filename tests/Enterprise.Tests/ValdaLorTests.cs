/*
 * Runs the ValdaLor WinForms screens inside the xunit process and checks them through their
 * controls, the database and the settings files. The constructor copies the program's output into
 * a folder for the test, writes a service config, rewrites the built settings ini to point at that
 * folder, seeds five examinee rows, installs a context bound to the current thread, starts a timer
 * that answers modal dialogs, and calls the program's Init. Tests then log in, show forms, set
 * control values and raise their events by reflection. They compare _seen (the dialogs the timer
 * closed), Sql results or ini contents with expected values. WaitFor pumps messages until a
 * condition holds, which lets the timer and posted callbacks run; xunit runs tests in the same
 * collection one at a time, so the shared ini is never written by two tests at once.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using ObraBex;
using ObraBex.Model;
using Xunit;

namespace Enterprise.Tests
{
    /// <summary>
    /// ValdaLor's screens in this process, started as its Main starts them (settings ini beside the tests, an Examinee.mdb of
    /// each test's own), driven through their controls and the handlers their Designer code joins.
    /// </summary>
    [Collection("Settings ini")]
    public partial class ValdaLorTests : IDisposable
    {
        /// <summary>
        /// _dir is the folder the output was copied into, and _db is the examinee database inside
        /// it.
        /// </summary>
        private readonly string _dir, _db;
        /// <summary>
        /// Only CloseModals adds to this; tests clear it before a step so that each assertion
        /// covers just that step's dialogs.
        /// </summary>
        private readonly List<string> _seen = new List<string>();   // message box texts and the dialogs that opened
        /// <summary>
        /// A WinForms timer ticks only while this thread pumps messages: during DoEvents, or inside
        /// a modal dialog's own loop. That is why a PerformClick that opens a dialog still returns,
        /// since the tick closes it.
        /// </summary>
        private readonly System.Windows.Forms.Timer _closer = new System.Windows.Forms.Timer { Interval = 50 };
        /// <summary>
        /// The program's private types, such as Program and modSystem, are looked up by name in
        /// this assembly.
        /// </summary>
        private static readonly Assembly ValdaLor = typeof(ValdaLor.frmMain).Assembly;

        /// <summary>
        /// xunit builds a new instance for each test, so each test gets its own folder, rows and
        /// login state.
        /// </summary>
        public ValdaLorTests()
        {
            // The program's base folder ends with its separator, as ValdaLor's paths (base folder + file name) need; the test host's doesn't.
            var setup = (AppDomainSetup)typeof(AppDomain).GetProperty("SetupInformationNoCopy", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(AppDomain.CurrentDomain);
            if (!setup.ApplicationBase.EndsWith("/"))
                setup.ApplicationBase += "/";
            _dir = ProgramRunner.CopyOutput("DATA/Examinee.mdb");
            _db = Path.Combine(_dir, "DATA", "Examinee.mdb");
            // The ini paths are redirected to these three folders below, and the config test
            // expects ini copies in svc and score.
            foreach (string sub in new[] { "SCR", "svc", "score" })
                Directory.CreateDirectory(Path.Combine(_dir, sub));
            // The config test waits for this file to read value="8081" after a save, so it starts
            // at 8080.
            File.WriteAllText(Path.Combine(_dir, "svc", "BELVIFENExamService.exe.config"),
                "<configuration><appSettings><add key=\"Port\" value=\"8080\" /></appSettings></configuration>");
            // The settings ini the build made beside ValdaLor, its folders moved into this test's own.
            string bin = Path.Combine(Repo, "011_ValdaLor/src/bin/Debug/net48/"), ini = Common.StringDecrypt(File.ReadAllText(bin + "BELVIFENExam.ini"));
            // The order of the replacements matters: bin + "SCRCenter" must become _dir/SCR before
            // bin alone is replaced, or it would end up as _dir/SCRCenter. The last Replace
            // matches only the literal text with a bare \n, and adds one online entry with
            // SubjectNo S1.
            ini = ini.Replace(bin + "SCRCenter", _dir + "/SCR").Replace(bin, _dir + "/").Replace(Path.Combine(Repo, "013_SydeRio/host/bin/Debug/net48/"), _dir + "/svc/")
                .Replace(Path.Combine(Repo, "016_RalnoVex/service/bin/Debug/net48/"), _dir + "/score/").Replace("[SkillExamOnline]\nCount=0",
                    "[SkillExamOnline]\nCount=1\n[SkillExamOnline1]\nItemClassNo=TQC\nSubjectNo=S1\nDisplayName=App\nExamPath=http://127.0.0.1/exam");
            // The file goes to the test host's base folder, which every test shares, hence the
            // collection attribute.
            File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BELVIFENExam.ini"), Common.StringEncrypt(ini), Encoding.ASCII);
            // Placeholders: {0} EXAMNO, {1} SUBNAME, {2} SEATNO, {3} ID, {4} NAME, {5} inside
            // DIRADD, {6} BGNTIME, {7} ENDTIME. Every row has the encoded card W1 and password
            // 1234, the login the tests use.
            string row = "('P1', 'Centre', '{0}', '{1}', '{2}', '{3}', '{4}', '" + Enc("W1") + "', '" + Enc("1234") + "', '\\TQC\\{5}', 'TQC', 'Office', 'S1', '{6}', '{7}', 30, 60, 'R1', '1', '20261215', '0')";
            // Seats run from 1 to 5. ID A1 has three rows: E1 from 0900 to 1000, E3 from 0900 to
            // 1000, and E4 from 1000 to 1100.
            Sql("insert into Examinee (EXAMPLCNO, EXAMPLCNAME, EXAMNO, SUBNAME, SEATNO, ID, NAME, CARDID, CARDPASS, DIRADD, ITEMCLASSNAME, ITEMNAME, SubjectNo, BGNTIME, ENDTIME, COURSETIME, SKILLTIME, CLASSROOMNAME, CLASSROOMNO, EXAMDATE, ISABSET) values " +
                string.Join(", ", new[] {
                    string.Format(row, "E1", "Word", 1, Enc("A1"), Enc("Amy"), "P01-1", "0900", "1000"),
                    string.Format(row, "E2", "Word", 2, Enc("D4"), Enc("Dan"), "P01-1", "1000", "1100"),
                    string.Format(row, "E3", "Excel", 3, Enc("B2"), Enc("Bob"), "P02-1", "0900", "1000"),
                    string.Format(row, "E3", "Excel", 4, Enc("A1"), Enc("Amy"), "P02-1", "0900", "1000"),
                    string.Format(row, "E4", "Excel", 5, Enc("A1"), Enc("Amy"), "P02-1", "1000", "1100") }));

            WindowsFormsSynchronizationContext.AutoInstall = false;   // else the next Control made puts Mono's back
            // The context is made on the thread running this constructor, so callbacks posted to
            // it come back to the thread the test pumps.
            SynchronizationContext.SetSynchronizationContext(new ThisThreadContext());
            _closer.Tick += CloseModals;
            _closer.Start();
            ValdaLor.GetType("ValdaLor.Program").GetMethod("Init", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, null);
            // UserInfo is static, so the user logged in by a previous test in this process would
            // otherwise remain; the first test expects it to be null after a refused login.
            ValdaLor.GetType("ValdaLor.modSystem").GetField("UserInfo").SetValue(null, null);
        }

        public void Dispose()
        {
            // The timer is disposed first so that no tick touches forms that are being disposed.
            // OpenForms is copied to a list, because disposing a form removes it from that
            // collection.
            _closer.Dispose();
            foreach (Form form in Application.OpenForms.Cast<Form>().ToList())
                form.Dispose();
        }

        /// <summary>Posts to the thread that made it, as WinForms' context does on a program's one UI thread. Mono's
        /// WindowsFormsSynchronizationContext posts to the first thread that made one, and xunit may run the next test on another.</summary>
        private sealed class ThisThreadContext : SynchronizationContext
        {
            /// <summary>
            /// The handle is created on the constructing thread, so BeginInvoke queues each
            /// callback to that thread; it runs only when that thread pumps messages.
            /// </summary>
            private readonly Control _control = new Control();
            public ThisThreadContext() { _control.CreateControl(); }
            public override void Post(SendOrPostCallback d, object state) { _control.BeginInvoke(d, new[] { state }); }
        }

        /// <summary>
        /// The database stores IDs, names, card IDs and passwords encoded, so rows are seeded and
        /// queried with these values.
        /// </summary>
        private static string Enc(string s) { return ExamServiceHost.Enc(s); }

        /// <summary>
        /// The tests compare its result as column values joined by "|".
        /// </summary>
        private string Sql(string sql) { return ExamServiceHost.Sql(_db, sql); }

        /// <summary>
        /// Reads public static fields of modSystem by name: UserInfo, examinees and myResource.
        /// </summary>
        private static object Mod(string field) { return ValdaLor.GetType("ValdaLor.modSystem").GetField(field).GetValue(null); }

        /// <summary>Answers each message box (Yes or OK) and closes each dialog that opens, noting them.</summary>
        private void CloseModals(object sender, EventArgs e)
        {
            // Only modal forms are handled; forms opened with Show stay open.
            foreach (Form form in Application.OpenForms.Cast<Form>().Where(f => f.Modal).ToList())
            {
                // A form with the private msgbox_text field counts as a message box and is
                // recorded by its text. Any other form is recorded by its type name, e.g.
                // "frmConfig", and closed.
                FieldInfo text = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
                _seen.Add(text == null ? form.GetType().Name : (string)text.GetValue(form));
                if (text == null)
                    form.Close();
                else
                    form.DialogResult = (MessageBoxButtons)form.GetType().GetField("msgbox_buttons", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form)
                        == MessageBoxButtons.YesNo ? DialogResult.Yes : DialogResult.OK;
            }
        }

        private void WaitFor(Func<bool> done)
        {
            var watch = Stopwatch.StartNew();
            // Pumps every 20 ms for up to 30 seconds. On a timeout the failure message lists every
            // dialog seen, joined by " | ".
            while (!done() && watch.ElapsedMilliseconds < 30000)
            {
                Application.DoEvents();
                Thread.Sleep(20);
            }
            Assert.True(done(), string.Join(" | ", _seen));
        }

        /// <summary>
        /// Single throws when the name matches no control or more than one, anywhere in the tree.
        /// </summary>
        private static T Find<T>(Control form, string name) where T : Control { return (T)form.Controls.Find(name, true).Single(); }

        /// <summary>Raises a control's event (Leave, SelectionChangeCommitted) as the user's action does.</summary>
        private static void Raise(Control control, string onEvent)
        {
            // The protected On method is invoked because setting SelectedItem or Text in code
            // doesn't raise SelectionChangeCommitted or Leave.
            control.GetType().GetMethod(onEvent, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(control, new object[] { EventArgs.Empty });
        }

        private static T Shown<T>(T form) where T : Form
        {
            // Show, not ShowDialog, so that the test keeps control; DoEvents lets the form's load
            // and layout messages run.
            form.Show();
            Application.DoEvents();
            return form;
        }

        private DialogResult LogIn(string id, string password)
        {
            var login = Shown(new ValdaLor.frmLogin());
            Find<TextBox>(login, "txtLoginID").Text = id;
            Find<TextBox>(login, "txtPassword").Text = password;
            Find<Button>(login, "btnOK").PerformClick();
            Application.DoEvents();
            // A refused login leaves the result not OK; the forms stay open until Dispose.
            return login.DialogResult;
        }

        [Fact]
        public void Login_RefusesAWrongPassword_TheMainWindowListsTheExaminees_AndOpensEachDialog()
        {
            Assert.NotEqual(DialogResult.OK, LogIn("W1", "9999"));
            Assert.Equal(new[] { "The card ID or the password is wrong." }, _seen);
            Assert.Null(Mod("UserInfo"));
            // admin/admin gives privilege 99, while the seeded card W1/1234 gives 0.
            Assert.Equal(DialogResult.OK, LogIn("admin", "admin"));
            Assert.Equal(99, ((ExamWorker)Mod("UserInfo")).mPrivilege);
            Assert.Equal(DialogResult.OK, LogIn("W1", "1234"));
            Assert.Equal(0, ((ExamWorker)Mod("UserInfo")).mPrivilege);

            var main = Shown(new ValdaLor.frmMain());
            var grid = Find<DataGridView>(main, "dgvExaminee");
            // The expected order puts the three 0900 rows (seats 1, 3 and 4) before the two 1000
            // rows (seats 2 and 5).
            Assert.Equal(new[] { "Amy", "Bob", "Amy", "Dan", "Amy" }, grid.Rows.Cast<DataGridViewRow>().Select(r => ((Examinee)r.DataBoundItem).NAME));
            _seen.Clear();
            // Each button opens a modal form that the timer closes; both Add and Edit open
            // frmExaminee.
            foreach (string button in new[] { "btnConfig", "btnDecodeCSV", "btnAddExaminee", "btnEditExaminee", "btnExportANS" })
                Find<Button>(main, button).PerformClick();
            Assert.Equal(new[] { "frmConfig", "frmDecodeCSV", "frmExaminee", "frmExaminee", "frmExportANS" }, _seen);
        }

        private string Settings()
        {
            // Carriage returns are dropped, so expected lines written with \n match whatever line
            // ends the file uses.
            return Common.StringDecrypt(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BELVIFENExam.ini"))).Replace("\r", "");
        }

        [Fact]
        public void Config_SavesTheSettingsEncrypted_DeploysThem_AndWritesAPortChangeToTheExamService()
        {
            LogIn("admin", "admin");
            var config = Shown(new ValdaLor.frmConfig());
            Assert.Equal("127.0.0.1:8080", Find<TextBox>(config, "txtServerName").Text);
            // S1 comes from the online entry added to the ini in the constructor.
            Assert.Equal("S1", Find<TextBox>(config, "txtSettingValue_1_2").Text);   // the administrator's tab
            Find<ComboBox>(config, "cmbRunProtect").SelectedIndex = 0;
            var itemClass = Find<ComboBox>(config, "cmbItemClass");
            itemClass.SelectedItem = "ITE";
            // Each change is committed through its event, as a user's pick would be; S9 is applied
            // on Leave.
            Raise(itemClass, "OnSelectionChangeCommitted");
            var scorePaper = Find<ComboBox>(config, "cmbScorePaper");
            scorePaper.SelectedIndex = 2;
            Raise(scorePaper, "OnSelectionChangeCommitted");
            var subject = Find<TextBox>(config, "txtSettingValue_1_2");
            subject.Text = "S9";
            Raise(subject, "OnLeave");

            Find<Button>(config, "btnDeploy").PerformClick();
            WaitFor(() => _seen.Contains("The settings have been saved and deployed."));
            string ini = Settings();
            foreach (string line in new[] { "RunProtect=YES", "[ITE]\nPrintScorePaper=2", "[SkillExamOnline1]\nItemClassNo=TQC\nSubjectNo=S9", "UILanguage=en-us" })
                Assert.Contains(line, ini);
            // The deployed copies must match the base folder's ini exactly once decrypted.
            foreach (string copy in new[] { "DATA/UPDATE", "svc", "score" })
                Assert.Equal(ini, Common.StringDecrypt(File.ReadAllText(Path.Combine(_dir, copy, "BELVIFENExam.ini"))).Replace("\r", ""));

            _seen.Clear();
            Find<TextBox>(config, "txtServerName").Text = "127.0.0.1:8081";
            Find<Button>(config, "btnSave").PerformClick();
            // Waits for both a message and the port rewrite in the service config; MainURL then
            // carries the new port.
            WaitFor(() => _seen.Count > 0 && File.ReadAllText(Path.Combine(_dir, "svc", "BELVIFENExamService.exe.config")).Contains("value=\"8081\""));
            Assert.Contains("MainURL=http://127.0.0.1:8081/", Settings());
        }

        [Fact]
        public void DecodeCSV_EncodesOneExamPaperCSV_AndDecodesAFolderOfThem()
        {
            string csv = Path.Combine(_dir, "SCR", "E1", "P01-1110.csv");
            Directory.CreateDirectory(Path.GetDirectoryName(csv));
            File.WriteAllText(csv, "1,A,10\r\n2,B,20\r\n");
            var form = Shown(new ValdaLor.frmDecodeCSV());
            Find<TextBox>(form, "txtSCRCenter").Text = csv;
            Find<Button>(form, "btnEncode").PerformClick();
            WaitFor(() => _seen.Contains("Done."));
            // The file is encoded in place, and its text equals Enc of the original content.
            Assert.Equal(Enc("1,A,10\r\n2,B,20\r\n"), File.ReadAllText(csv));

            _seen.Clear();
            Find<TextBox>(form, "txtSCRCenter").Text = Path.Combine(_dir, "SCR");
            Find<Button>(form, "btnDecode").PerformClick();
            WaitFor(() => _seen.Contains("Done."));
            Assert.Equal(Encoding.ASCII.GetBytes("1,A,10\r\n2,B,20\r\n"), File.ReadAllBytes(csv));   // the bytes encoded, no BOM added
        }

        [Fact]
        public void Examinee_AddsAWalkIn_AnEditOfOnlyTheExamNumberIsMasked_AndTheTimesAreChecked()
        {
            LogIn("W1", "1234");
            var main = Shown(new ValdaLor.frmMain());
            // Passing null opens the form for a new examinee.
            var add = Shown(new ValdaLor.frmExaminee(null));
            Find<TextBox>(add, "txtLoginID").Text = "C3";
            Find<TextBox>(add, "txtName").Text = "Cat";
            foreach (var pick in new[] { Tuple.Create("cmbSubject", "Word"), Tuple.Create("cmbExamPaperNo", "P01-1"), Tuple.Create("cmbExamNo", "E1"), Tuple.Create("cmbClassroom", "R1") })
            {
                var combo = Find<ComboBox>(add, pick.Item1);
                combo.SelectedItem = pick.Item2;
                Raise(combo, "OnSelectionChangeCommitted");
            }
            // Picking E1 fills in start time 0900, the time of the seeded E1 rows.
            Assert.Equal("0900", Find<TextBox>(add, "txtBGNTime").Text);
            Find<Button>(add, "btnOK").PerformClick();
            Assert.Equal("Word|E1|5|0900|1000|10000|Cat", Sql("select SUBNAME, EXAMNO, SEATNO, BGNTIME, ENDTIME, UPDATESTATUS, NAME from Examinee where ID = '" + Enc("C3") + "'")
                .Replace(Enc("Cat"), "Cat"));
            Assert.Empty(_seen);

            // The in-memory examinees hold decoded IDs, so "A1" is compared unencoded.
            var edit = Shown(new ValdaLor.frmExaminee(((IEnumerable<Examinee>)Mod("examinees")).First(x => x.ID == "A1")));
            var examNo = Find<ComboBox>(edit, "cmbExamNo");
            examNo.SelectedItem = "E2";
            Raise(examNo, "OnSelectionChangeCommitted");
            var bgn = Find<TextBox>(edit, "txtBGNTime");
            // "12" is rejected as not hhmm. Then "5" is reset to 30 with the minimum message, and
            // "300" draws the 240-minute message: three messages in that order.
            bgn.Text = "12";
            Raise(bgn, "OnLeave");
            var courseTime = Find<TextBox>(edit, "txtCourseTime");
            courseTime.Text = "5";
            Raise(courseTime, "OnLeave");
            Assert.Equal("30", courseTime.Text);
            courseTime.Text = "300";
            Raise(courseTime, "OnLeave");
            Assert.Equal(new[] { "The time must be four digits, hhmm (0100~2359).", "The exam time must be at least 30 minutes.", "The exam time may be at most 240 minutes." }, _seen);
            // With a start of 0800 and an end of 1100, the span overlaps the other rows of this
            // ID, and the last message lists the clash.
            bgn.Text = "0800";
            Find<TextBox>(edit, "txtENDTime").Text = "1100";
            Raise(bgn, "OnLeave");
            Assert.StartsWith("The exam time clashes with:" + Environment.NewLine + "0900~1000 Word", _seen.Last());

            _seen.Clear();
            bgn.Text = "1000";
            // With 1000 the clash is gone, so the save goes through; seat 1 moves to E2, and
            // ModifyLog records the old and new exam numbers.
            Find<Button>(edit, "btnOK").PerformClick();
            Assert.Equal(new[] { "The examinee has been updated." }, _seen);
            Assert.Equal("E2|00010", Sql("select EXAMNO, UPDATESTATUS from Examinee where SEATNO = 1"));
            Assert.Equal("E1|E2|00010", Sql("select ExamNo, N_ExamNo, UpdateStatus from ModifyLog"));
        }

        [Fact]
        public void LanguageTexts_AMissingKeyIsEmpty_AndNewLinesAreKept()
        {
            var resource = (ValdaLor.SystemResource)Mod("myResource");
            // A missing key and a missing group both come back as the empty string rather than
            // throwing.
            Assert.Equal("", resource.GetString("FORM_Login", "NoSuchKey"));
            Assert.Equal("", resource.GetString("NoSuchGroup", "FRM_Text"));
            Assert.Equal("The exam time clashes with:" + Environment.NewLine + "{0}", resource.GetString("FORM_Examinee", "MSG_ExamTimeConflict"));
        }
    }
}
