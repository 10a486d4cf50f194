/*
 * Imports typing-test scores from an Excel worksheet and writes them into the exam database for
 * one exam date and exam place. On the UI thread the user picks a file, a sheet, a date and an
 * exam place; the sheet is loaded into exceldt and a BackgroundWorker is started. bkw_DoWork
 * checks each row, assigns subject codes and grades through CheckScoreIsPass, and bulk-copies the
 * rows into a temporary table made for this run. It then either updates existing Apply records or
 * creates a session and examinees through stored procedures. examDate, examPlaceNo and
 * examPlaceName are set before the worker starts, and the four counters and errlistflag are read
 * afterwards by bkw_RunWorkerCompleted. A side panel adds exam places that have no session yet on
 * the chosen date, and NewExamPlaceList tracks them so that uploading to one asks for
 * confirmation.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Microsoft.Win32;
using System.ComponentModel;
using MyExtensionMethod;
using LinqToExcel;
using FastMember;

namespace Eng_Score_Converge
{
    /// <summary>
    /// MainWindow.xaml 的互動邏輯
    /// </summary>
    public partial class MainWindow : Window
    {
        /// <summary>
        /// localip holds the first address found in the constructor that is neither loopback nor
        /// IPv6, or stays empty if there is none; it is written into every uploaded row's Updateip
        /// column.
        /// </summary>
        private string localip = "", userid;
        /// <summary>
        /// These are copied from the date picker and the exam-place combo on the UI thread in
        /// Btn_upload_Click, so bkw_DoWork reads only fields and never touches controls; examDate
        /// is text in yyyy/MM/dd form.
        /// </summary>
        string examDate, examPlaceNo, examPlaceName;
        Crypt c = new Crypt();
        /// <summary>
        /// A new factory is created for each chosen file, and its column mappings must be added
        /// before Worksheet&lt;ExcelStruct&gt; is queried in Btn_upload_Click.
        /// </summary>
        ExcelQueryFactory excelFile;
        private BackgroundWorker bkw;
        /// <summary>
        /// Holds the rows of the selected worksheet; bkw_DoWork writes computed values into these
        /// rows in place before the bulk copy, and ExportData and AddErrExamineeAndScore read those
        /// values afterwards.
        /// </summary>
        private DataTable exceldt = new DataTable();
        /// <summary>
        /// Set by bkw_DoWork when the server reports problem rows for an existing session; it skips
        /// the Apply update and makes bkw_RunWorkerCompleted open the ExportData dialog.
        /// </summary>
        private bool errlistflag = false;
        /// <summary>
        /// Counts from the step 3 query, kept as text: rows without an ID, rows not applied online,
        /// applied but unpaid, and already scored. Each run resets them to "0".
        /// </summary>
        string nopid = "0", noapply = "0", nopay = "0", hasscore = "0";
        
        /// <summary>
        /// Each entry is prefixed with a bar, e.g. "|T01|T02"; the check in Btn_upload_Click adds a
        /// trailing bar before searching, so only whole codes match. It is emptied whenever the
        /// date-driven list is reloaded.
        /// </summary>
        string NewExamPlaceList = "";//此次新建之梯次記錄：以 | 作分隔
        /// <summary>
        /// Filled on the first open of the exam-place panel and reused afterwards; its columns are
        /// aliased 考場代碼 and 考場名稱, and the keyword filter refers to those names.
        /// </summary>
        DataTable dtExamplace = null;//考場資料查詢（新增考場用）
        
        /// <summary>
        /// userName is only appended to the window title; userid is kept for each row's insertUser
        /// column and for the filters in the step 3 and step 4 queries.
        /// </summary>
        public MainWindow(string userid,string userName)
        {
            InitializeComponent();
            this.Title += "(" + userName + ")";
            this.userid = userid;
            //取得本機IP 開始
            string HostName = System.Net.Dns.GetHostName();
            System.Net.IPHostEntry localhost = System.Net.Dns.GetHostEntry(HostName);

            // Walks the network interfaces and takes the first unicast address that is neither
            // loopback nor IPv6; the outer break stops the search once localip is set, so later
            // interfaces are not examined.
            foreach (System.Net.NetworkInformation.NetworkInterface ni in System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces())
            {
                foreach (System.Net.NetworkInformation.IPAddressInformation addr in ni.GetIPProperties().UnicastAddresses)
                {
                    if (!System.Net.IPAddress.IsLoopback(addr.Address))
                    {
                        if (addr.Address.AddressFamily == System.Net.Sockets.AddressFamily.InterNetworkV6)
                        {
                            continue;
                        }
                        localip = addr.Address.ToString();
                        break;
                    }
                }

                if (localip != "")
                {
                    break;
                }
            }
            //取得本機IP 結束
            this.bkw = new BackgroundWorker();
            // ReportProgress in bkw_DoWork needs WorkerReportsProgress to be true; the values it
            // reports are row counts, which match pb1.Maximum as set in Btn_upload_Click.
            this.bkw.DoWork += new DoWorkEventHandler(bkw_DoWork);
            this.bkw.ProgressChanged += new ProgressChangedEventHandler(bkw_ProgressChanged);
            this.bkw.WorkerReportsProgress = true;
            this.bkw.RunWorkerCompleted += new RunWorkerCompletedEventHandler(bkw_RunWorkerCompleted);

            //各行點兩下新增考場
            {
                // A row style with an EventSetter attaches the double-click handler to every
                // generated grid row, so double-clicking a place adds it just as the OK button
                // does.
                var style = new Style(typeof(DataGridRow));
                style.Setters.Add(new EventSetter(DataGridRow.MouseDoubleClickEvent, new MouseButtonEventHandler(Row_DoubleClick)));
                this.dgExamPlace.RowStyle = style;
            }
        }

        /// <summary>
        /// Opening a file clears the rows loaded from the previous one and builds a new
        /// ExcelQueryFactory; Btn_upload is enabled only after the mappings and sheet names load
        /// without error.
        /// </summary>
        private void Btn_openfile_Click(object sender, RoutedEventArgs e)
        {
            if (exceldt.Rows.Count > 0)
            {
                exceldt.Clear();
            }

            OpenFileDialog openExcelFileDialog = new OpenFileDialog();            
            openExcelFileDialog.DefaultExt = ".xls";
            openExcelFileDialog.Filter = "Excel Files|*.xls;*.xlsx";

            if (openExcelFileDialog.ShowDialog() == true)
            {
                this.textBox1.Text = openExcelFileDialog.FileName;
                string ext = this.textBox1.Text.GetExtFileName();
                try
                {
                    // Only xls and xlsx go on; any other extension returns before excelFile is
                    // replaced, so the earlier factory stays in place.
                    switch (ext.ToLower())
                    {
                        case "xls":
                        case "xlsx":
                            excelFile = new ExcelQueryFactory(this.textBox1.Text);
                            break;
                        default:
                            MessageBox.Show("檔案格式非EXCEL格式，請使用正確的檔案格式！", "提示", MessageBoxButton.OK, MessageBoxImage.Warning);
                            return;
                    }
                    // The worksheet must use these Chinese header texts; each one feeds the
                    // ExcelStruct member that later becomes a DataTable column of the same name in
                    // exceldt.
                    excelFile.AddMapping<ExcelStruct>(p => p.Name, "姓名");
                    excelFile.AddMapping<ExcelStruct>(p => p.Score1, "測驗一");
                    excelFile.AddMapping<ExcelStruct>(p => p.Errratio1, "錯誤一");
                    excelFile.AddMapping<ExcelStruct>(p => p.Score2, "測驗二");
                    excelFile.AddMapping<ExcelStruct>(p => p.Errratio2, "錯誤二");
                    excelFile.AddMapping<ExcelStruct>(p => p.Score3, "覆核成績");
                    excelFile.AddMapping<ExcelStruct>(p => p.Errratio3, "覆核錯誤率");
                    excelFile.AddMapping<ExcelStruct>(p => p.Apno, "輸入法");
                    excelFile.AddMapping<ExcelStruct>(p => p.DtExamdate, "測驗日期");
                    excelFile.AddMapping<ExcelStruct>(p => p.Personid, "身分證統一編號");
                    excelFile.AddMapping<ExcelStruct>(p => p.Exampaper, "試卷編號");

                    // The sheet names become the combo's data context, and Btn_upload_Click reads
                    // the chosen sheet from Combo_sheets.SelectedValue.
                    var book = excelFile.GetWorksheetNames();
                    this.Combo_sheets.DataContext = book;

                    this.Btn_upload.IsEnabled = true;
                }
                catch (Exception ex)
                {
                    // Any failure while opening or mapping is shown in full and leaves Btn_upload
                    // in its current state.
                    MessageBox.Show(ex.ToString());
                }
            }
        }

        /// <summary>
        /// Loads the chosen sheet into exceldt and starts the worker; a click while an upload is
        /// still running is ignored.
        /// </summary>
        private void Btn_upload_Click(object sender, RoutedEventArgs e)
        {
            if (this.bkw.IsBusy)
            {
                return;
            }
            if (this.datePicker1.SelectedDate != null && this.Combo_ExamPlace.SelectedValue != null)
            {
                // 若是新建的梯次提示使用者確認
                if (NewExamPlaceList != "" && (NewExamPlaceList + "|").Contains("|" + this.Combo_ExamPlace.SelectedValue.ToString() + "|"))
                {
                    
                    // Worked example: with NewExamPlaceList "|T01|T02" and T02 selected, the
                    // search text becomes "|T01|T02|", which contains "|T02|", so the user must
                    // confirm; answering No leaves everything unchanged.
                    if (MessageBoxResult.No == MessageBox.Show("此日期考場梯次不存在，上傳將自動建立梯次，請問是否繼續作業?", "提示", MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No))
                    {
                        return;
                    }
                }

                // Reads the sheet chosen in Combo_sheets through the mappings added when the file
                // was opened; the query is lazy and only runs when ObjectReader enumerates it.
                var query = from x in excelFile.Worksheet<ExcelStruct>(this.Combo_sheets.SelectedValue.ToString())
                            select x;
                //轉DataTable
                using (ObjectReader reader = ObjectReader.Create(query)) 
                {
                    // ObjectReader exposes the ExcelStruct objects as a data reader, so
                    // DataTable.Load builds one column per member. bkw_DoWork writes columns such
                    // as Result, Grade, Isapply and Hasscore3, so these must be members of
                    // ExcelStruct.
                    if (exceldt.Rows.Count > 0)
                        exceldt.Clear();
                    exceldt.Load(reader);
                }
                // The progress bar counts rows rather than percent, because bkw_DoWork reports the
                // number of rows processed so far.
                this.pb1.Maximum = exceldt.Rows.Count;
                this.pb1.Visibility = Visibility.Visible;
                // These values are captured here on the UI thread; bkw_DoWork and its helpers only
                // read the fields.
                examDate = this.datePicker1.SelectedDate.Value.ToString("yyyy/MM/dd");
                examPlaceNo = this.Combo_ExamPlace.SelectedValue.ToString();
                examPlaceName = this.Combo_ExamPlace.Text;
                this.bkw.RunWorkerAsync();
            }
            else
            {
                // Shown when the date or the exam place is missing; the worker is not started.
                MessageBox.Show("請選擇日期、考場、梯次！");
            }
        }

        /// <summary>
        /// Runs on the UI thread after bkw_DoWork ends, whether the upload succeeded or stopped on
        /// an error.
        /// </summary>
        void bkw_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            this.pb1.Visibility = Visibility.Hidden;
            // Setting another date and then the upload date changes the selection twice, so
            // SelectedDateChanged runs. That reloads the exam places for the upload date, now
            // including any session the upload created, and clears NewExamPlaceList.
            datePicker1.SelectedDate = DateTime.Now.AddDays(-1);
            datePicker1.SelectedDate = Convert.ToDateTime(examDate);

            // errlistflag is set only when an existing session had rows without an ID, unpaid rows
            // or rows already scored; the dialog then receives the counts and the processed rows.
            if (errlistflag)
            {
                ExportData ed = new ExportData(userid,examPlaceNo, examPlaceName, examDate, nopid, noapply, nopay, hasscore, exceldt);
                ed.ShowDialog();
            }
        }

        void bkw_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            this.pb1.Value = e.ProgressPercentage;
        }

        /// <summary>
        /// Returns true when ExamMT already has a session for the current exam place, exam date and
        /// subject code apNo. The stored date is formatted with style 111 (yyyy/mm/dd) for the
        /// comparison. It reads examPlaceNo and examDate from fields, so it only makes sense after
        /// Btn_upload_Click has set them. Any failure is rethrown with an "x CheckExamMTExist"
        /// prefix, which the catch in bkw_DoWork shows.
        /// </summary>
        private bool CheckExamMTExist(SqlConnection con, string apNo)
        {
            bool isExist = false;
            SqlCommand sqlcmd = new SqlCommand();
            sqlcmd.Connection = con;
            string examno = exceldt.Rows[0]["Exampaper"].ToString();
            try
            {
                sqlcmd.CommandText = @"SELECT TOP 1 ExamNo FROM ExamMT WHERE ExamPlaceNo=@ExamPlaceNo AND Convert(nvarchar,ExamMT.ExamDate,111)= @dt_ExamDate and apNo=@apNo";
                sqlcmd.Parameters.Add("@ExamPlaceNo", SqlDbType.NVarChar, 7).Value = examPlaceNo;
                sqlcmd.Parameters.Add("@dt_ExamDate", SqlDbType.DateTime).Value = examDate;
                sqlcmd.Parameters.Add("@apNo", SqlDbType.NVarChar, 50).Value = apNo;

                DataTable dt_hasdata = new DataTable();
                SqlDataAdapter sqlda = new SqlDataAdapter(sqlcmd);
                sqlda.Fill(dt_hasdata);
                sqlcmd.Parameters.Clear();
                // Any row at all counts as an existing session; which ExamNo matched is not used
                // here.
                if (dt_hasdata.Rows.Count > 0)
                {
                    isExist = true;
                }
                dt_hasdata.Dispose();
                sqlda.Dispose();
            }
            catch (Exception ex)
            {
                throw new Exception("x CheckExamMTExist : " + ex.Message);
            }
            finally
            {
                sqlcmd.Dispose();
            }

            return isExist;
        }
            
        /// <summary>
        /// Runs on the worker thread and does the whole upload on one connection. It copies the
        /// KeyinApplyTemp layout into a temporary table, then checks and fills exceldt row by row
        /// and bulk-copies it. It then counts problem rows and either updates Apply for an existing
        /// session or creates examinees for a new one. Any exception stops the run and is shown in
        /// a message box, and the finally block drops the temporary table and closes the
        /// connection.
        /// </summary>
        void bkw_DoWork(object sender, DoWorkEventArgs e)
        {
            SqlConnection con = null;
            // The # prefix makes this a SQL Server local temporary table that only this connection
            // can see, so every later command and helper must use the same con; the millisecond
            // timestamp keeps names apart between runs.
            string tempTableName = "#temp_" + DateTime.Now.ToString("yyyy_MM_dd_HH_mm_ss_fff");
            // Results of a previous run are cleared first because bkw_RunWorkerCompleted reads
            // these fields.
            errlistflag = false;
            nopid = "0";
            noapply = "0";
            nopay = "0";
            hasscore = "0";
            try
            {
                // The connection string named sqlstring in the configuration is passed through
                // c.Decrypt before it is used.
                con = new SqlConnection(c.Decrypt(System.Configuration.ConfigurationManager.ConnectionStrings["sqlstring"].ToString()));
                if (con != null)
                {
                    SqlCommand sqlcmd = new SqlCommand();
                    con.Open();
                    sqlcmd.Connection = con;
                    
                    string apno_str = "";
                    // 1. 將暫存表結構複製到一個暫存檔（內含結構）
                    sqlcmd.CommandText = "SELECT * INTO " + tempTableName + " FROM KeyinApplyTemp";
                    // SELECT INTO creates the temporary table with KeyinApplyTemp's columns and
                    // also copies any rows it holds; the step 3 counts filter on insertUser, so
                    // only this user's rows are counted.
                    sqlcmd.ExecuteNonQuery();

                    // 2. 讀取dataTable並一筆一筆塞值
                    int cnt = 0;
                    string pName = string.Empty, subjNo = string.Empty, iam_ex = "";
                    // The first row decides the subject and the exam paper for the whole sheet; an
                    // empty sheet makes Rows[0] throw, which ends the run with a message.
                    string examsno_str = exceldt.Rows[0]["Exampaper"].ToString();
                    
                    // 2.1 檢查ExamMT是梯次是否存在
                    DataRow row1 = exceldt.Rows[0];
                    examsno_str = row1["Exampaper"].ToString();
                    // Maps the worksheet's 輸入法 text to a subject code: ENG→004, CHN→002, JPN→082,
                    // NUM→005. Any other value stops the run before anything is written.
                    switch (row1["Apno"].ToString())
                    {
                        case "ENG": subjNo = "004"; break;
                        case "CHN": subjNo = "002"; break;
                        case "JPN": subjNo = "082"; break;
                        case "NUM": subjNo = "005"; break;
                        default: throw new Exception("您選擇的梯次非輸入類考試成績，請確認！");
                    }
                    // If no session exists, AddExamMT creates one and returns its ExamNo in
                    // iam_ex, which step 5 later passes to AddPersonalData; an empty ExamNo stops
                    // the run.
                    bool isExist = CheckExamMTExist(con, subjNo);
                    if (isExist == false)
                    {
                        // The row count is passed as UseExamID; the subject code goes to @APNo and
                        // the original ENG/CHN/JPN/NUM text goes to @SubjectNo.
                        iam_ex = AddExamMT(con, examPlaceNo, examDate, exceldt.Rows.Count, subjNo, row1["Apno"].ToString());
                        if (iam_ex == "")
                            throw new Exception("無法自動新增梯次，原因為：ExamNo空白");
                    }

                    // 2.2 檢查有無測驗一或測驗二，有無缺考，並計算總成績等級
                    foreach (DataRow dr in exceldt.Rows)
                    {
                        int absent = 0;
                        
                        // A row counts as absent when 覆核成績 is empty or 缺, or 覆核錯誤率 is empty. If
                        // test one or two still has a value, the sheet contradicts itself and the
                        // whole run stops, naming the 1-based row (cnt + 1).
                        if ((dr["Score3"] == DBNull.Value || dr["Score3"].ToString().Equals("缺") || dr["Errratio3"] == DBNull.Value))
                        {
                            if (dr["Score1"] != DBNull.Value || dr["Score2"] != DBNull.Value) 
                                throw new Exception("第" + (cnt + 1) + "筆：測驗一或測驗二有成績，覆核成績卻沒有成績或為「缺」，請檢查您的excel檔！");
                            else
                            {
                                absent++;
                                dr["Result"] = "缺考";
                            }
                        }

                        if (absent > 0)
                        {
                            // Score3 is cleared for absent rows so the 缺 text is not carried into
                            // Score3; IsAbset is written false for absent rows and true for all
                            // others.
                            dr["Score3"] = System.DBNull.Value;
                            dr["IsAbset"] = false;
                        }
                        else 
                            dr["IsAbset"] = true;
                        {
                            pName = dr["Apno"].ToString();
                            switch (pName)
                            {
                                case "ENG":
                                    dr["Examname"] = "ENG";
                                    dr["Apno"] = "004";
                                    subjNo = "004";
                                    if (absent == 0) CheckScoreIsPass(dr, "ENG", Convert.ToDouble(dr["Score3"]), Convert.ToDouble(dr["Errratio3"])); break;
                                case "CHN":
                                    dr["Examname"] = "CHN";
                                    dr["Apno"] = "002";
                                    subjNo = "002";
                                    if (absent == 0) CheckScoreIsPass(dr, "CHN", Convert.ToDouble(dr["Score3"]), Convert.ToDouble(dr["Errratio3"])); break;
                                case "JPN":
                                    dr["Examname"] = "JPN";
                                    dr["Apno"] = "082";
                                    subjNo = "082";
                                    if (absent == 0) CheckScoreIsPass(dr, "JPN", Convert.ToDouble(dr["Score3"]), Convert.ToDouble(dr["Errratio3"])); break;
                                case "NUM":
                                    dr["Examname"] = "NUM";
                                    dr["Apno"] = "005";
                                    subjNo = "005";
                                    if (absent == 0) CheckScoreIsPass(dr, "NUM", Convert.ToDouble(dr["Score3"]), Convert.ToDouble(dr["Errratio3"])); break;
                                default: throw new Exception("您選擇的梯次非輸入類考試成績，請確認！");
                            }
                        }

                        // Every row takes the date picked in the window, whatever 測驗日期 says in the
                        // sheet.
                        dr["DtExamdate"] = examDate;
                        // A missing 身分證統一編號 stops the run with the 1-based row number, before
                        // anything is bulk-copied.
                        if (dr["Personid"] == DBNull.Value)
                        {
                            throw new Exception("第" + (cnt + 1) + "筆資料沒有「身分證統一編號」，請檢查您的excel檔！");
                        }
                        dr["Updateip"] = localip;
                        dr["Insertuser"] = userid;
                        dr["Examplaceno"] = examPlaceNo;

                        // For a newly created session every examinee is treated as applied, paid
                        // on the exam date and not yet scored, because there is no Apply data to
                        // look up.
                        if (isExist == false)
                        {
                            dr["Isapply"] = true;
                            dr["Paydate"] = examDate;
                            dr["Hasscore3"] = false;
                        }
                        else
                        {
                            // For an existing session, looks up this person's Apply row for the
                            // same place, subject code and exam date. If found, Isapply is true,
                            // Paydate is copied when present, and Hasscore3 tells whether Score3
                            // is already filled. If not found, Isapply is false and the other two
                            // stay as loaded. Parameters are cleared after each lookup because the
                            // command is reused for every row.
                            sqlcmd.CommandText = @"SELECT TOP 1 Apply.PersonalID,Apply.Paydate,Apply.Score3 FROM Apply INNER JOIN ExamMT ON ExamMT.ExamNo = Apply.ExamNo AND ExamMT.ExamPlaceNo = Apply.ExamPlaceNo WHERE Apply.PersonalID=@PersonID AND Apply.ExamPlaceNo=@ExamPlaceNo AND Apply.APNo=@APNo AND Convert(nvarchar,ExamMT.ExamDate,111)= @dt_ExamDate";
                            sqlcmd.Parameters.Add("@PersonID", System.Data.SqlDbType.NVarChar, 18).Value = dr["Personid"].ToString();
                            sqlcmd.Parameters.Add("@ExamPlaceNo", System.Data.SqlDbType.NVarChar, 7).Value = examPlaceNo;
                            // dr["Apno"] already holds the three-digit code written above, which
                            // fits NVarChar(3).
                            sqlcmd.Parameters.Add("@APNo", System.Data.SqlDbType.NVarChar, 3).Value = dr["Apno"].ToString();
                            sqlcmd.Parameters.Add("@dt_ExamDate", System.Data.SqlDbType.DateTime).Value = examDate;

                            DataTable dt_hasdata = new DataTable();
                            SqlDataAdapter sqlda = new SqlDataAdapter(sqlcmd);
                            sqlda.Fill(dt_hasdata);
                            sqlcmd.Parameters.Clear();

                            if (dt_hasdata.Rows.Count > 0)
                            {
                                dr["Isapply"] = true;
                                if (dt_hasdata.Rows[0]["Paydate"] == DBNull.Value)
                                {
                                    if (dt_hasdata.Rows[0]["Score3"] != DBNull.Value)
                                    {
                                        dr["Hasscore3"] = true;
                                    }
                                    else
                                    {
                                        dr["Hasscore3"] = false;
                                    }
                                }
                                else
                                {
                                    dr["Paydate"] = dt_hasdata.Rows[0]["Paydate"].ToString();
                                    if (dt_hasdata.Rows[0]["Score3"] != DBNull.Value)
                                    {
                                        dr["Hasscore3"] = true;
                                    }
                                    else
                                    {
                                        dr["Hasscore3"] = false;
                                    }
                                }
                            }
                            else
                            {
                                dr["Isapply"] = false;
                            }
                        }
                        dr["Insertdate"] = System.DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss");
                        
                        cnt += 1;
                        // Reports the running row count; for example, 40 of 120 rows puts pb1 at a
                        // third, because its Maximum is the row count.
                        bkw.ReportProgress(cnt);
                    }

                    // 2.3 更新暫存檔資料
                    SqlTransaction tx = con.BeginTransaction();
                    using (SqlBulkCopy bl = new SqlBulkCopy(con, SqlBulkCopyOptions.KeepIdentity, tx))
                    {
                        try
                        {
                            // Maps exceldt column names to the temporary table's columns, whose
                            // names follow KeyinApplyTemp, e.g. Errratio1→ErrRatio1 and
                            // DtExamdate→dt_ExamDate.
                            bl.ColumnMappings.Add("Name", "Name");
                            bl.ColumnMappings.Add("Score1", "Score1");
                            bl.ColumnMappings.Add("Errratio1", "ErrRatio1");
                            bl.ColumnMappings.Add("Score2", "Score2");
                            bl.ColumnMappings.Add("Errratio2", "ErrRatio2");
                            bl.ColumnMappings.Add("Score3", "Score3");
                            bl.ColumnMappings.Add("Errratio3", "ErrRatio3");
                            bl.ColumnMappings.Add("Result", "result");
                            bl.ColumnMappings.Add("Grade", "Grade");
                            bl.ColumnMappings.Add("Examname", "ExamName");
                            bl.ColumnMappings.Add("DtExamdate", "dt_ExamDate");
                            bl.ColumnMappings.Add("Personid", "PersonID");
                            bl.ColumnMappings.Add("Examplaceno", "ExamPlaceNo");
                            bl.ColumnMappings.Add("Isabset", "IsAbset");
                            bl.ColumnMappings.Add("Paydate", "paydate");
                            bl.ColumnMappings.Add("Isapply", "IsApply");
                            bl.ColumnMappings.Add("Hasscore3", "hasScore3");
                            bl.ColumnMappings.Add("Insertuser", "insertUser");
                            bl.ColumnMappings.Add("Insertdate", "insertDate");
                            bl.ColumnMappings.Add("Updateip", "UpdateIP");
                            bl.ColumnMappings.Add("Apno", "APNo");

                            bl.DestinationTableName = tempTableName;
                            bl.WriteToServer(exceldt);

                            // commit the write operation to the destination table.
                            tx.Commit();
                        }
                        catch (Exception ex)
                        {
                            tx.Rollback();
                            throw ex;
                        }
                    }

                    // 3. 檢查哪些報名資料KEYIN有問題，回傳錯誤資料
                    sqlcmd.CommandText = @"	SELECT TOP 1 (SELECT count("+tempTableName+@".Name) FROM "+tempTableName+@" WHERE "+tempTableName+@".PersonID is null AND "+tempTableName+@".insertUser=@userid) as 無身分證統一編號,(SELECT count("+tempTableName+@".PersonID) FROM "+tempTableName+@" WHERE "+tempTableName+@".IsApply ='false' AND "+tempTableName+@".insertUser=@userid) as 未線上報名,(SELECT COUNT("+tempTableName+@".PersonID) FROM "+tempTableName+@" WHERE "+tempTableName+@".IsApply ='true' AND "+tempTableName+@".insertUser=@userid AND ("+tempTableName+@".paydate is null)) as 未繳款,(SELECT count("+tempTableName+@".PersonID) FROM "+tempTableName+@" WHERE "+tempTableName+@".hasScore3 = 'true' AND "+tempTableName+@".insertUser=@userid) as 已有成績 FROM "+tempTableName+@"	WHERE "+tempTableName+@".insertUser=@userid";
                    
                    // The count query returns one row of four counts for this user's rows, read by
                    // index: 0 no ID, 1 not applied online, 2 applied but unpaid, 3 already
                    // scored. Clear removes the parameters left from the last per-row lookup.
                    sqlcmd.Parameters.Clear();
                    sqlcmd.Parameters.Add("@userid", System.Data.SqlDbType.NVarChar, 18).Value = userid;

                    SqlDataAdapter errsqlda = new SqlDataAdapter(sqlcmd);
                    DataTable dt_errList = new DataTable();
                    errsqlda.Fill(dt_errList);

                    #region 各種錯誤訊息(傳回整數值)

                    // The not-applied count is always kept; such rows do not set errlistflag but
                    // are later inserted by AddErrExamineeAndScore.
                    if (dt_errList.Rows[0][1] != DBNull.Value)
                    {
                        noapply = dt_errList.Rows[0][1].ToString();
                    }
                    // Only for an existing session, a nonzero count among no-ID, unpaid or
                    // already-scored rows stores those counts and sets errlistflag. Example:
                    // counts 0, 3, 1, 0 give noapply 3 and nopay 1 and set the flag; counts 0, 3,
                    // 0, 0 leave it clear, and step 4 runs.
                    if (isExist == true && (dt_errList.Rows[0][0].ToString() != "0" || dt_errList.Rows[0][2].ToString() != "0" || dt_errList.Rows[0][3].ToString() != "0"))
                    {
                        if (dt_errList.Rows[0][0] != DBNull.Value)
                        {
                            nopid = dt_errList.Rows[0][0].ToString();
                        }
                        if (dt_errList.Rows[0][2] != DBNull.Value)
                        {
                            nopay = dt_errList.Rows[0][2].ToString();
                        }
                        if (dt_errList.Rows[0][3] != DBNull.Value)
                        {
                            hasscore = dt_errList.Rows[0][3].ToString();
                        }
                        errlistflag = true;
                    }
                    #endregion

                    // 4. 有線上報名者：執行update (Apply)
                    if (isExist == true && errlistflag == false)
                    {
                        errlistflag = false;
                        
                        // Runs one UPDATE per distinct subject code present in exceldt.
                        DataTable distApNo = exceldt.DefaultView.ToTable(true, "Apno"); //true:去除重複行
                        
                        // @userid from the count query stays in the collection and is used by the
                        // UPDATE; @APNo is added without a value and set for each subject inside
                        // the loop.
                        sqlcmd.Parameters.Add("@ExamPlaceNo", System.Data.SqlDbType.NVarChar, 7).Value = examPlaceNo;
                        sqlcmd.Parameters.Add("@ExamDate", System.Data.SqlDbType.DateTime).Value = examDate;
                        sqlcmd.Parameters.Add("@APNo", System.Data.SqlDbType.NVarChar, 3);
                        
                        string err_str = "";

                        #region 更新Apply
                        foreach (DataRow d in distApNo.Rows)
                        {
                            try
                            {
                                if (d[0].ToString() != string.Empty)
                                {
                                    // Copies scores, absence, grade and result from the temporary
                                    // table into Apply rows matched by ID, exam place and subject
                                    // code. It only touches the session at this place on the exam
                                    // date, this user's rows, and rows marked as applied. The
                                    // affected-row count chooses between the success and failure
                                    // texts.
                                    sqlcmd.CommandText = @"UPDATE Apply SET " +
                                        "Apply.Score1 =" + tempTableName + ".Score1," +
                                        "Apply.ErrRatio1 =" + tempTableName + ".ErrRatio1," +
                                        "Apply.Score2 =" + tempTableName + ".Score2," +
                                        "Apply.ErrRatio2 =" + tempTableName + ".ErrRatio2," +
                                        "Apply.Score3 =" + tempTableName + ".Score3," +
                                        "Apply.ErrRatio3 =" + tempTableName + ".ErrRatio3," +
                                        "Apply.IsAbset = " + tempTableName + ".IsAbset,"+
                                        "Apply.Grade = " + tempTableName + ".Grade," +
                                        "Apply.Result =" + tempTableName + ".result," +
                                        "Apply.UpdateIP =" + tempTableName + ".UpdateIP," +
                                        "Apply.UpdateUser=" + tempTableName + ".insertUser," +
                                        "Apply.updatedt = GETDATE() " +
                                        "FROM         Apply INNER JOIN " + tempTableName + " ON " + tempTableName + ".PersonID = Apply.PersonalID AND " +
                                        tempTableName + ".ExamPlaceNo = Apply.ExamPlaceNo AND " + tempTableName + ".APNo = Apply.APNo" +
                          " INNER JOIN ExamMT ON ExamMT.ExamNo = Apply.ExamNo AND ExamMT.ExamPlaceNo = @ExamPlaceNo AND Convert(nvarchar,ExamMT.ExamDate,111)= @ExamDate " +
                                        @" WHERE (" + tempTableName + ".PersonID is not null OR " + tempTableName + ".PersonID <>'') AND " +
                                        "(" + tempTableName + ".insertUser=@userid) AND " +
                                        tempTableName + ".APNo=@apno AND " +
                                        tempTableName + ".Isapply='true'";

                                    sqlcmd.Parameters["@APNo"].Value = d[0].ToString();

                                    int upnum = sqlcmd.ExecuteNonQuery();

                                    // Success texts are collected in apno_str and failures in
                                    // err_str, by subject code, and both are shown after all
                                    // subjects are processed.
                                    if (upnum > 0)
                                    {
                                        switch (d[0].ToString())
                                        {
                                            #region 輸入項目成績
                                            case "002":
                                                apno_str += "中文輸入成績更新成功！\r\n";
                                                break;
                                            case "004":
                                                apno_str += "英文輸入成績更新成功！\r\n";
                                                break;
                                            case "082":
                                                apno_str += "日文輸入成績更新成功！\r\n";
                                                break;
                                            #endregion
                                            #region 數字輸入項目成績
                                            case "005":
                                                apno_str += "數字輸入成績更新成功！\r\n";
                                                break;
                                            #endregion
                                        }
                                    }
                                    else
                                    {
                                        switch (d[0].ToString())
                                        {
                                            #region 輸入項目成績
                                            case "002":
                                                err_str += "中文輸入成績更新失敗！\r\n";
                                                break;
                                            case "004":
                                                err_str += "英文輸入成績更新失敗！\r\n";
                                                break;
                                            case "082":
                                                err_str += "日文輸入成績更新失敗！\r\n";
                                                break;
                                            #endregion
                                            #region 數字輸入項目成績
                                            case "005":
                                                err_str += "數字輸入成績更新失敗！\r\n";
                                                break;
                                            #endregion
                                        }
                                        MessageBox.Show("資料更新失敗！");
                                    }
                                }
                                else
                                {
                                    MessageBox.Show("輸入法欄位為空值！");
                                }
                            }
                            catch (Exception ex)
                            {
                                // A failure for one subject is shown and the loop goes on with the
                                // next.
                                MessageBox.Show(ex.ToString());
                            }
                        }
                        #endregion 
                        #region 新增未報名考生

                        // Examinees not applied online are inserted only when at least one subject
                        // updated and step 3 counted some; the number inserted is added to the
                        // success message.
                        if (apno_str != "")
                        {
                            int a = 0;
                            if (noapply != "0")
                            {
                                a = AddErrExamineeAndScore(con, examPlaceNo, examDate);
                            }
                            if (a > 0)
                            {
                                MessageBox.Show(apno_str + "\r\n有未線上報名的考生共 " + a.ToString() + " 位!");
                            }
                            else
                            {
                                MessageBox.Show(apno_str);
                            }
                        }
                        if (err_str != "")
                        {
                            MessageBox.Show(err_str);
                        }
                        #endregion
                    }   
                    else if (isExist == false) // 5. 沒有線上報名者：新增考生基本資料與成績 
                    {
                        // For a new session the temporary table's rows go to AddPersonalData, with
                        // the ExamNo from AddExamMT and the first row's exam paper; a result of
                        // "0" or empty counts as failure. When the session exists but errlistflag
                        // is set, neither branch runs and only the ExportData dialog follows.
                        string iam = AddPersonalData(con, tempTableName, examPlaceNo, examDate, iam_ex, examsno_str);
                        if (iam == "0" || iam == "")
                        {
                            MessageBox.Show("資料更新失敗！");
                        }
                        else
                        {
                            // subjNo here holds the code of the last row processed in the loop.
                            switch (subjNo)
                            {
                                case "002": // 中文輸入
                                    MessageBox.Show("中文輸入成績更新成功！\r\n"); break;
                                case "004": // 英文輸入
                                    MessageBox.Show("英文輸入成績更新成功！\r\n"); break;
                                case "082": // 日文輸入
                                    MessageBox.Show("日文輸入成績更新成功！\r\n"); break;
                                case "005": // 數字輸入
                                    MessageBox.Show("數字輸入成績更新成功！\r\n"); break;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors from the checks, the helpers and SQL all end here on the worker thread;
                // bkw_RunWorkerCompleted still runs afterwards.
                MessageBox.Show(ex.ToString());
            }
            finally
            {
                // The temporary table is dropped on the same connection; a failed drop is ignored
                // so the connection is still closed.
                if (con != null && con.State == ConnectionState.Open)
                {
                    try
                    {
                        SqlCommand sqlcmd1 = new SqlCommand();
                        sqlcmd1.Connection = con;
                        sqlcmd1.CommandText = "drop table " + tempTableName;
                        sqlcmd1.ExecuteNonQuery();
                    }
                    catch (Exception)
                    {
                    }
                    con.Close();
                }
            }
        }

        /// <summary>
        /// Sets the Result text, and Grade 1 to 3 or DBNull when failing, from the review score and
        /// error ratio. ENG grades by score alone: below 15 fails, 15–29 gives grade 1, 30–49 grade
        /// 2, and 50 or more grade 3; for example, 35 gives 進階級 and grade 2. CHN and JPN use the
        /// same bands but with 80 as the top threshold.
        /// </summary>
        private void CheckScoreIsPass(DataRow dr, string examName, double score3, double errRatio3)
        {
            switch (examName)
            {
                case "ENG":
                    if (score3 < 15)
                    {
                        dr["Result"] = "不合格";
                        dr["Grade"] = DBNull.Value;
                    }
                    else if (score3 >= 15 && score3 <= 29)
                    {
                        dr["Result"] = "實用級";
                        dr["Grade"] = 1;
                    }
                    else if (score3 >= 30 && score3 <= 49)
                    {
                        dr["Result"] = "進階級";
                        dr["Grade"] = 2;
                    }
                    else if (score3 >= 50)
                    {
                        dr["Result"] = "專業級";
                        dr["Grade"] = 3;
                    }
                    break;
                case "CHN":
                    if (score3 < 15)
                    {
                        dr["Result"] = "不合格";
                        dr["Grade"] = DBNull.Value;
                    }
                    else if (score3 >= 15 && score3 <= 29)
                    {
                        dr["Result"] = "實用級";
                        dr["Grade"] = 1;
                    }
                    else if (score3 >= 30 && score3 <= 79)
                    {
                        dr["Result"] = "進階級";
                        dr["Grade"] = 2;
                    }
                    else if (score3 >= 80)
                    {
                        dr["Result"] = "專業級";
                        dr["Grade"] = 3;
                    }
                    // The error-ratio check runs after the score band and overrides it: CHN with
                    // score 85 and ratio 12 first gets grade 3, then ends as 不合格 with no grade.
                    if (errRatio3 >= 10)
                    {
                        dr["Result"] = "不合格";
                        dr["Grade"] = DBNull.Value;
                    }
                    break;
                case "JPN":
                    if (score3 < 15)
                    {
                        dr["Result"] = "不合格";
                        dr["Grade"] = DBNull.Value;
                    }
                    else if (score3 >= 15 && score3 <= 29)
                    {
                        dr["Result"] = "實用級";
                        dr["Grade"] = 1;
                    }
                    else if (score3 >= 30 && score3 <= 79)
                    {
                        dr["Result"] = "進階級";
                        dr["Grade"] = 2;
                    }
                    else if (score3 >= 80)
                    {
                        dr["Result"] = "專業級";
                        dr["Grade"] = 3;
                    }
                    if (errRatio3 >= 10)
                    {
                        dr["Result"] = "不合格";
                        dr["Grade"] = DBNull.Value;
                    }
                    break;
                case "NUM":
                    
                    // NUM checks the error ratio before the score: ratio 3 with score 150 gives
                    // 進階級 and grade 2, while a ratio of 5 or more fails whatever the score;
                    // without that, a score below 80 fails.
                    if (errRatio3 >= 5)
                    {
                        dr["Result"] = "不合格";
                        dr["Grade"] = DBNull.Value;
                    }
                    else if (score3 < 80)
                    {
                        dr["Result"] = "不合格";
                        dr["Grade"] = DBNull.Value;
                    }
                    else if (score3 >= 80 && score3 <= 129)
                    {
                        dr["Result"] = "實用級";
                        dr["Grade"] = 1;
                    }
                    else if (score3 >= 130 && score3 <= 299)
                    {
                        dr["Result"] = "進階級";
                        dr["Grade"] = 2;
                    }
                    else if (score3 >= 300)
                    {
                        dr["Result"] = "專業級";
                        dr["Grade"] = 3;
                    }
                    break;
            }
        }

        /// <summary>
        /// Reloads the exam-place list for the picked date, limited to places with an ExamMT
        /// session that day whose ExamNo contains CH, EN, JP or NB. Future dates are refused;
        /// today's date text parsed back gives midnight today, so any date up to today passes.
        /// </summary>
        private void datePicker1_SelectedDateChanged(object sender, SelectionChangedEventArgs e)
        {
            if (this.datePicker1.SelectedDate.Value <= Convert.ToDateTime(DateTime.Now.ToShortDateString()))
            {
                SqlConnection con = new SqlConnection(c.Decrypt(System.Configuration.ConfigurationManager.ConnectionStrings["sqlstring"].ToString()));

                if (con != null)
                {
                    SqlCommand sqlcmd = new SqlCommand("SELECT distinct ExamPlace.ExamPlaceNo, ('(' + ExamPlace.ExamPlaceNo + ')' + ExamPlace.ExamPlaceName) as epn FROM ExamMT INNER JOIN ExamPlace ON ExamMT.ExamPlaceNo=ExamPlace.ExamPlaceNo WHERE (ExamMT.ExamDate between @date AND @date) AND (ExamMT.ExamNo Like '%CH%' OR ExamMT.ExamNo Like '%EN%' OR  ExamMT.ExamNo Like '%JP%' OR  ExamMT.ExamNo Like '%NB%')", con);
                    // The same @date bounds both ends of BETWEEN, so only sessions stored at
                    // exactly that SmallDateTime value match.
                    sqlcmd.Parameters.Add("@date", SqlDbType.SmallDateTime).Value = this.datePicker1.SelectedDate.Value.ToShortDateString();

                    DataTable dt_epn = new DataTable();
                    SqlDataAdapter sqlda = new SqlDataAdapter(sqlcmd);
                    sqlda.Fill(dt_epn);

                    this.Combo_ExamPlace.DataContext = dt_epn;
                    // Replacing the list drops places added by hand, so the record of newly added
                    // places is emptied too.
                    this.NewExamPlaceList = "";
                }
            }
            else
            {
                MessageBox.Show("您選擇的日期超過今天");
            }
        }

        /// <summary>
        /// Closing this window ends the whole application with exit code 0, not just the window.
        /// </summary>
        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            Application.Current.Shutdown(0);// 強制結束執行緒
        }

        /// <summary>
        /// Opens the exam-place panel; places with IsExamplace = 1 are queried only the first time
        /// and reused from dtExamplace afterwards. The date picker and exam-place combo stay
        /// disabled until AddNewExamPlace or the cancel button enables them again.
        /// </summary>
        private void Btn_SelExamPlace_Click(object sender, RoutedEventArgs e)
        {
            //Step1. 先查詢考場
            if (dtExamplace == null)
            {
                DataTable tb = new DataTable();
                using (SqlConnection sqlconn = new SqlConnection(c.Decrypt(System.Configuration.ConfigurationManager.ConnectionStrings["sqlstring"].ToString())))
                {
                    SqlCommand sqlcmd = new SqlCommand("select distinct ExamPlaceNo 考場代碼, ExamPlaceName 考場名稱 from ExamPlace where IsExamplace =1 order by ExamPlaceNo", sqlconn);
                   
                    SqlDataAdapter da = new SqlDataAdapter(sqlcmd);
                    da.Fill(tb);
                    da.Dispose();
                    sqlcmd.Dispose();
                }
                if (tb.Rows != null)
                    dtExamplace = tb;
                tb.Dispose();
            }

            datePicker1.IsEnabled = false;
            Combo_ExamPlace.IsEnabled = false;

            this.Canvas1.Visibility = Visibility.Visible;

            if (dtExamplace != null)
            {
                // ItemsSource is set to null before the view is bound again, so the grid shows the
                // full view after any earlier keyword filter has been cleared.
                dgExamPlace.ItemsSource = null;
                dtExamplace.DefaultView.RowFilter = "";
                dgExamPlace.ItemsSource = dtExamplace.DefaultView;
            }
        }

        /// <summary>
        /// Filters the cached view to places whose code or name contains the keyword; an empty
        /// keyword shows all places.
        /// </summary>
        private void Btn_Query_Click(object sender, RoutedEventArgs e)
        {
            if (dtExamplace != null)
            {
                if (txtKeyWord.Text == "")
                {
                    dgExamPlace.ItemsSource = null;
                    dtExamplace.DefaultView.RowFilter = "";
                    dgExamPlace.ItemsSource = dtExamplace.DefaultView;
                }
                else
                {
                    //依考場代碼或考場名稱篩選
                    string keyWord = txtKeyWord.Text.Trim().Replace("'", "''");
                    // Single quotes are doubled so the keyword stays inside the RowFilter string
                    // literal, e.g. A'B becomes A''B.
                    dtExamplace.DefaultView.RowFilter = "考場代碼 like '%" + keyWord + "%' or 考場名稱 like '%" + keyWord + "%'";
                }
            }
        }

        /// <summary>
        /// Both the OK button and a double-click on a row add the first selected row of the grid.
        /// </summary>
        private void Btn_Query_OK_Click(object sender, RoutedEventArgs e)
        {
            //選取的第一筆
            AddNewExamPlace();
        }

        private void Row_DoubleClick(object sender, MouseButtonEventArgs e) {
            //選取的單筆
            AddNewExamPlace();
        }

        /// <summary>
        /// Adds the first selected grid row as a new choice in Combo_ExamPlace and selects it. If
        /// the combo has no table yet, one is built with the ExamPlaceNo and epn columns that the
        /// date query returns. A place already in the list is rejected with a warning. The code is
        /// added to NewExamPlaceList so the upload asks for confirmation, and finally always
        /// enables the controls again and hides the panel.
        /// </summary>
        private void AddNewExamPlace() 
        {
            
            try
            {
                if (dgExamPlace.SelectedItems.Count > 0)
                {
                    DataRowView dr = (DataRowView)dgExamPlace.SelectedItems[0];

                    // ItemArray positions follow dtExamplace's column order: the code first, then
                    // the name.
                    string ExamPlaceNo = System.Convert.ToString(dr.Row.ItemArray[0]);
                    string ExamPlaceName = System.Convert.ToString(dr.Row.ItemArray[1]);

                    DataTable dt = (DataTable)Combo_ExamPlace.DataContext;

                    if (dt == null)
                    {
                        dt = new DataTable();
                        dt.Columns.Add("ExamPlaceNo");
                        dt.Columns.Add("epn");
                    }
                    else 
                    {
                        DataRow[] drs = dt.Select("ExamPlaceNo='" + ExamPlaceNo + "'");
                        if (drs.Length > 0)
                        {
                            throw new Exception("考場已存在清單，請重新查詢考場。");
                        }
                    }

                    DataRow r = dt.NewRow();
                    r["ExamPlaceNo"] = ExamPlaceNo;
                    // The display text follows the date query's format: the code in parentheses,
                    // then the name.
                    r["epn"] = "(" + ExamPlaceNo + ")" + ExamPlaceName;
                    dt.Rows.Add(r);

                    NewExamPlaceList = NewExamPlaceList + "|" + ExamPlaceNo;

                    // Setting DataContext to null and back makes the combo bind again and show the
                    // added row; the new row is last, so that index selects it.
                    Combo_ExamPlace.DataContext = null;
                    Combo_ExamPlace.DataContext = dt;
                    Combo_ExamPlace.SelectedIndex = Combo_ExamPlace.Items.Count - 1;
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "提示", MessageBoxButton.OK, MessageBoxImage.Warning);
            }
            finally
            {
                datePicker1.IsEnabled = true;
                Combo_ExamPlace.IsEnabled = true;

                this.Canvas1.Visibility = Visibility.Hidden;
            }
        }

        /// <summary>
        /// Enables again the controls that were disabled when the panel opened, without changing
        /// the exam-place list.
        /// </summary>
        private void Btn_Query_Cancel_Click(object sender, RoutedEventArgs e)
        {
            datePicker1.IsEnabled = true;
            Combo_ExamPlace.IsEnabled = true;

            this.Canvas1.Visibility = Visibility.Hidden;
        }

        /// <summary>
        /// Enter in the keyword box runs the same filter as the query button; that handler ignores
        /// its arguments, so null is passed.
        /// </summary>
        private void txtKeyWord_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                Btn_Query_Click(this, null);
            }
        }

        /// <summary>
        /// Creates an ExamMT session through spInsertExamMT_KeyInUpload and returns the new ExamNo
        /// from its nine-character output parameter. The ExamNo is read only when ExecuteNonQuery
        /// reports a positive row count; otherwise an empty string is returned, which bkw_DoWork
        /// treats as failure. Errors are rethrown with a message saying the session could not be
        /// created.
        /// </summary>
        private string AddExamMT(SqlConnection con, string ExamPlaceNo, string ExamDate, int UseExamID, string APNo, string SubjectNo)
        {
            string iam_ex = "";
            SqlCommand sqlcmd = new SqlCommand();
            sqlcmd.Connection = con;
            try
            {
                sqlcmd.CommandType = CommandType.StoredProcedure;
                sqlcmd.CommandText = "spInsertExamMT_KeyInUpload";  

                sqlcmd.Parameters.Add("@ExamPlaceNo", SqlDbType.NVarChar).Value = ExamPlaceNo;
                sqlcmd.Parameters.Add("@ExamDate", SqlDbType.NVarChar).Value = ExamDate;
                sqlcmd.Parameters.Add("@UseExamID", SqlDbType.Int).Value = UseExamID;
                sqlcmd.Parameters.Add("@APNo", SqlDbType.NVarChar).Value = APNo;
                sqlcmd.Parameters.Add("@SubjectNo", SqlDbType.NVarChar).Value = SubjectNo;

                sqlcmd.Parameters.Add("@ExamNo", SqlDbType.NVarChar, 9);
                sqlcmd.Parameters["@ExamNo"].Direction = ParameterDirection.Output;
                int cnt = sqlcmd.ExecuteNonQuery();
                if (cnt > 0)
                {
                    iam_ex = sqlcmd.Parameters["@ExamNo"].Value.ToString();
                }
                sqlcmd.Parameters.Clear();
            }
            catch (Exception ex)
            {
                throw new Exception("無法自動新增梯次，原因為：" + ex.Message);
            }
            finally
            {
                sqlcmd.Dispose();
            }
            return iam_ex;
        }

        /// <summary>
        /// Inserts one examinee with a seat number through spInsertPersonalData_KeyInUpload;
        /// failures are rethrown with the ExamNo in the message. The overload below sends all rows
        /// in one call instead.
        /// </summary>
        private void AddPersonalData(SqlConnection con, string OSubjectNo, string ExamPlaceNo, string ExamDate, string ExamNo, string ExampaperNo, string PersonalID, string NameChi, int SeatNo)
        {
            SqlCommand sqlcmd = new SqlCommand();
            sqlcmd.Connection = con;
            try
            {
                sqlcmd.CommandType = CommandType.StoredProcedure;
                sqlcmd.CommandText = "spInsertPersonalData_KeyInUpload";


                sqlcmd.Parameters.Add("@OSubjectNo", SqlDbType.NVarChar).Value = OSubjectNo;
                sqlcmd.Parameters.Add("@ExamPlaceNo", SqlDbType.NVarChar).Value = ExamPlaceNo;
                sqlcmd.Parameters.Add("@ExamDate", SqlDbType.NVarChar).Value = ExamDate;
                sqlcmd.Parameters.Add("@ExamNo", SqlDbType.NVarChar).Value = ExamNo;
                sqlcmd.Parameters.Add("@ExampaperNo", SqlDbType.NVarChar).Value = ExampaperNo;
                sqlcmd.Parameters.Add("@PersonalID", SqlDbType.NVarChar).Value = PersonalID;
                sqlcmd.Parameters.Add("@NameChi", SqlDbType.NVarChar).Value = NameChi;
                sqlcmd.Parameters.Add("@SeatNo", SqlDbType.Int).Value = SeatNo;
                sqlcmd.ExecuteNonQuery();
                sqlcmd.Parameters.Clear();
            }
            catch (Exception ex)
            {
                throw new Exception("梯次[" + ExamNo + "]無法自動新增考生，原因為：" + ex.Message);
            }
            finally
            {
                sqlcmd.Dispose();
            }
        }

        private string AddPersonalData(SqlConnection con, string tempTableName, string ExamPlaceNo, string ExamDate, string ExamNo, string ExampaperNo)
        {
            string esdata = "";
            SqlCommand sqlcmd = new SqlCommand();
            sqlcmd.Connection = con;
            try
            {
                sqlcmd.CommandText = "SELECT * FROM " + tempTableName;
                DataTable exceldt_uploaddata = new DataTable();
                SqlDataAdapter sqlda = new SqlDataAdapter(sqlcmd);
                sqlda.Fill(exceldt_uploaddata);
                sqlcmd.Parameters.Clear();

                if (exceldt_uploaddata.Rows.Count > 0)
                {
                    DataRow firstRow = exceldt_uploaddata.Rows[0];
                    sqlcmd.CommandType = CommandType.StoredProcedure;
                    sqlcmd.CommandText = "spInsertPersonalDataByDT_KeyInUpload";
                    // A Structured parameter sends the DataTable as a table value, so its columns
                    // must line up with the table type the procedure declares.
                    sqlcmd.Parameters.Add("@dt", SqlDbType.Structured).Value = exceldt_uploaddata;
                    // Subject, user and IP come from the first row only, so every row is expected
                    // to share them; insertUser and UpdateIP hold the userid and localip written
                    // in bkw_DoWork.
                    sqlcmd.Parameters.Add("@OSubjectNo", SqlDbType.NVarChar).Value = firstRow["Examname"].ToString();
                    sqlcmd.Parameters.Add("@ExamPlaceNo", SqlDbType.NVarChar).Value = ExamPlaceNo;
                    sqlcmd.Parameters.Add("@ExamDate", SqlDbType.NVarChar).Value = ExamDate;
                    sqlcmd.Parameters.Add("@ExamNo", SqlDbType.NVarChar).Value = ExamNo;
                    sqlcmd.Parameters.Add("@ExampaperNo", SqlDbType.NVarChar).Value = ExampaperNo;
                    sqlcmd.Parameters.Add("@UserID", SqlDbType.NVarChar).Value = firstRow["insertUser"].ToString();
                    sqlcmd.Parameters.Add("@UserIP", SqlDbType.NVarChar).Value = firstRow["UpdateIP"].ToString();

                    sqlcmd.Parameters.Add("@Rows", SqlDbType.Int);
                    sqlcmd.Parameters["@Rows"].Direction = ParameterDirection.Output;
                    sqlcmd.ExecuteNonQuery();

                    esdata = sqlcmd.Parameters["@Rows"].Value.ToString();
                    sqlcmd.Parameters.Clear();
                }
                exceldt_uploaddata.Dispose();
                sqlda.Dispose();
            }
            catch (Exception ex)
            {
                throw new Exception("無法自動新增考生，原因為：" + ex.Message);
            }
            finally
            {
                sqlcmd.Dispose();
            }
            return esdata;
        }
        /// <summary>
        /// Inserts every exceldt row whose Isapply is false through
        /// spInsertErrExamineeAndScore_KeyInUpload, one call per row, and returns how many were
        /// sent. Scores and error ratios are passed as text, so an empty cell becomes an empty
        /// string. The command is reused, so its parameters are cleared after each call.
        /// </summary>
        private int AddErrExamineeAndScore(SqlConnection con, string ExamPlaceNo, string ExamDate)
        {
            int rowindb = 0;

            DataRow[] drs= exceldt.Select("Isapply=false");//查詢未報名者
            if (drs == null)
                return rowindb;

            SqlCommand sqlcmd = new SqlCommand();
            sqlcmd.Connection = con;
            try
            {
                foreach (DataRow r in drs)
                {
                    sqlcmd.CommandType = CommandType.StoredProcedure;
                    sqlcmd.CommandText = "spInsertErrExamineeAndScore_KeyInUpload";

                    sqlcmd.Parameters.Add("@ExamPlaceNo", SqlDbType.NVarChar).Value = ExamPlaceNo;
                    sqlcmd.Parameters.Add("@ExamDate", SqlDbType.NVarChar).Value = ExamDate;
                    sqlcmd.Parameters.Add("@PersonalID", SqlDbType.NVarChar).Value = r["Personid"].ToString();
                    sqlcmd.Parameters.Add("@NameChi", SqlDbType.NVarChar).Value = r["Name"].ToString();
                    sqlcmd.Parameters.Add("@Apno", SqlDbType.NVarChar).Value = r["Apno"].ToString();
                    sqlcmd.Parameters.Add("@ExampaperNo", SqlDbType.NVarChar).Value = r["Exampaper"].ToString();
                    sqlcmd.Parameters.Add("@Score1", SqlDbType.NVarChar).Value = r["Score1"].ToString();
                    sqlcmd.Parameters.Add("@Err1", SqlDbType.NVarChar).Value = r["Errratio1"].ToString();
                    sqlcmd.Parameters.Add("@Score2", SqlDbType.NVarChar).Value = r["Score2"].ToString();
                    sqlcmd.Parameters.Add("@Err2", SqlDbType.NVarChar).Value = r["Errratio2"].ToString();
                    sqlcmd.Parameters.Add("@UserID", SqlDbType.NVarChar).Value = r["insertUser"].ToString();
                    // The counter goes up before the call; if a call fails, the exception ends the
                    // method, so no count is returned and the rows already inserted stay in the
                    // database.
                    rowindb += 1;

                    sqlcmd.ExecuteNonQuery();
                    sqlcmd.Parameters.Clear();
                }
            }
            catch (Exception ex)
            {
                throw new Exception("無法記錄未報名的考生，原因為：" + ex.Message);
            }
            finally
            {
                sqlcmd.Dispose();
            }
            return rowindb;
        }
    }
}
