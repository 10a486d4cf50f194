/*
 * Grades settings in an opened SpreadsheetDocument against expectations packed in a pipe-separated
 * rule string, using three similar checker classes plus the static exfunc helpers. A caller builds
 * a checker with the document, assigns encodeStr and log, then calls Score. Score splits the rule
 * into fields and dispatches on the object type. Each check reads one value from the workbook, or
 * from the sheet fetched by exfunc.GetStusheet, and passes it with the expected text to compare,
 * which applies the rule's comparison code. The result is a bool, while err and errMsg hold a
 * short label and a logged detail line for a failure.
 */
namespace RalnoVex.excel
{
	using System;
	using System.IO;
	using System.Linq;
	using System.Text.RegularExpressions;
	using System.Collections.Generic;

	using DocumentFormat.OpenXml.Packaging;
	using DocumentFormat.OpenXml.Office.CustomUI;
	using DocumentFormat.OpenXml.Spreadsheet;
	using DocumentFormat.OpenXml.Drawing;
	using DocumentFormat.OpenXml;
	using DocumentFormat.OpenXml.Office2010;
	using System.Windows.Forms;
	
	
	
	/// <summary>
	/// Checks the defined-name text and the page margins, paper size and orientation of one sheet.
	/// </summary>
	internal class PrintSetupChecker
	{
		private SpreadsheetDocument Stu_doc;
		private Worksheet Stu_ws;//受評ws
		private string[] _StrScore;
        /// <summary>
        /// Must be set before Score: compare and every catch block write to it, so a null writer
        /// makes even the catch block throw.
        /// </summary>
        public StreamWriter log;
		private string Compare = "";
		private string SheetType = "";
		private string SheetName = "";
		private string PropertyName = "";
		private string ObjType = "";
		private string CellAddress = "";
		private string ObjData = "";
		private string lineNum = "";
		public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
		/// <summary>
		/// The last entry labels any read that threw; the earlier entries label a value that was
		/// read but did not match.
		/// </summary>
		private string[] errs = { "列印範圍設定錯誤","版面設定錯誤", "找不到物件屬性" };
		private string topic = "第EX603題:";
		public PrintSetupChecker(SpreadsheetDocument s)
		{
			Stu_doc = s;
			
		}
		/// <summary>
		/// Returns false without touching err when the object type is neither "definedname" nor
		/// starts with "pagesetup". err is never cleared in this class, so after a passing check it
		/// still holds what an earlier failing call set.
		/// </summary>
		public bool Score()
		{
			bool chkflag = false;
			// encodeStr needs at least ten fields: 0 line number, 3 comparison code, 5 sheet name,
			// 6 name filter, 7 object type, 8 property, 9 expected value. Fewer fields throw out
			// of Score, since the split runs outside any try.
			_StrScore = encodeStr.Split('|');
			lineNum = _StrScore[0].Trim() + ".";
			Compare = _StrScore[3].Trim();
			SheetType = _StrScore[4].Trim();
			SheetName = _StrScore[5].Trim();
			ObjType = _StrScore[7].Trim();
			CellAddress = _StrScore[6].Trim();
			PropertyName = _StrScore[8].Trim();
			ObjData = _StrScore[9].Trim();
			if (ObjType.Trim().ToLower() == "definedname")	// 定義名稱
			{
				chkflag = chkdefinedname();
			}
			else if (ObjType.Trim().ToLower().StartsWith("pagesetup")) // 列印範圍
			{
				// GetStusheet returns null for an unknown sheet name; chkpagesetup then throws on
				// Stu_ws inside its try, which turns that case into the last errs label.
				Stu_ws =exfunc.GetStusheet(SheetName, Stu_doc);
				chkflag = chkpagesetup();
			}
			return chkflag;
		}
		private bool chkpagesetup()
		{
			try
			{
				string stuStr = "";
				PageMargins Pagemar;
				PageSetup Pagesetup;
				string chkterm = ObjType.ToLower().Trim();
				// Margins are doubles turned to text with the current culture's ToString, so an
				// expected "0.7" must match that form. A property name outside the listed cases
				// leaves stuStr empty, which passes only when the expected text is empty too.
				switch (chkterm)
				{
					case "pagesetup_margin": 
						Pagemar = Stu_ws.GetFirstChild<PageMargins>();
						switch (PropertyName.ToLower().Trim())
						{
							case "left":
								stuStr = Pagemar.Left.Value.ToString();
								break;
							case"right":
								stuStr = Pagemar.Right.Value.ToString();
								break;
							case"top":
								stuStr = Pagemar.Top.Value.ToString();
								break;
							case"bottom":
								stuStr = Pagemar.Bottom.Value.ToString();
								break;
						}
						break;
					case "pagesetup":
						Pagesetup = Stu_ws.GetFirstChild<PageSetup>();
						switch (PropertyName.ToLower().Trim())
						{
							case "papersize":
								stuStr = Pagesetup.PaperSize.Value.ToString();
								break;
							case"orientation":
								stuStr = Pagesetup.Orientation.Value.ToString();
								break;
						}
						break;
				}

				bool chkflag = compare(stuStr.Trim(),ObjData.Trim());
				
					if (!chkflag)
						err = errs[1];
				return chkflag;
			}
			catch
			{
				// Reached when the sheet, element or attribute is absent, because reading through
				// a missing one throws before compare runs.
				errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
                log.WriteLine(errMsg);
				return false;
			}
		}

		/// <summary>
		/// Searches the workbook's defined names rather than one sheet, so SheetName plays no part
		/// here.
		/// </summary>
		private bool chkdefinedname()
		{
			try
			{
				bool chkflag = false;
				DefinedName dn = Stu_doc.WorkbookPart.Workbook.DefinedNames.GetFirstChild<DefinedName>();
				// The filter is a substring match on the name, so "Print_Area" matches
				// "_xlnm.Print_Area" for every sheet that has one. Exactly one match is required,
				// so two sheets with print areas make the check fail.
				IEnumerable<DefinedName> defNames = Stu_doc.WorkbookPart.Workbook.DefinedNames.Descendants<DefinedName>().Where(d => d.Name.Value.ToString().Contains(CellAddress));
				if (defNames.ToList().Count == 1)
				{
					// InnerText of a defined name is its formula text, for example
					// Sheet1!$A$1:$D$20, and that is what ObjData is compared against. Any other
					// property name leaves the result false.
					if(PropertyName.ToLower().Trim()=="innertext")
					{
						string stuname = defNames.First().InnerText;
						chkflag = compare(stuname.Trim(), ObjData.Trim());
					}
				}
				// A wrong match count and a mismatch both end here with errs[0]. A workbook
				// without a DefinedNames element throws above and gets the last label instead.
				if (!chkflag)
					err = errs[0];
				return chkflag;
			}
			catch
			{
				errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
				err = errs[errs.Length - 1];
				log.WriteLine(errMsg);
				return false;
			}
		}
		/// <summary>
		/// Code "1" requires ordinal, case-sensitive equality and "3" requires s to contain a. Any
		/// other code returns false without logging. For example, s "0.75" and a "0.7" fail under
		/// "1" but pass under "3".
		/// </summary>
		private bool compare(string s, string a)
		{
			bool flag = false;
			switch (Compare)
			{
				case "1": //等於
					if (s.Equals(a))
					{
						flag = true;
					}
					else
					{
						errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
						log.WriteLine(errMsg);
					}
					break;
					
				case "3": //包含
					if (s.Contains(a))
					{
						flag = true;
					}
					else
					{
						errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                        log.WriteLine(errMsg);
					}
					break;
			}
			return flag;
		}
	}
}
namespace RalnoVex.excel
{
	using System;
	using System.IO;
	using System.Linq;
	using System.Text.RegularExpressions;
	using System.Collections.Generic;

	using DocumentFormat.OpenXml.Packaging;
	using DocumentFormat.OpenXml.Office.CustomUI;
	using DocumentFormat.OpenXml.Spreadsheet;
	using DocumentFormat.OpenXml.Drawing;
	using DocumentFormat.OpenXml;
	using DocumentFormat.OpenXml.Office2010;
	using System.Windows.Forms;
	
	
	/// <summary>
	/// Checks the odd-page header or footer text of one sheet, plus the same defined-name check as
	/// PrintSetupChecker.
	/// </summary>
	internal class HeaderFooterChecker
	{
		private SpreadsheetDocument Stu_doc;
		private Worksheet Stu_ws;//受評ws
		private string[] _StrScore;
        public StreamWriter log;
		private string Compare = "";
		private string SheetType = "";
		private string SheetName = "";
		private string PropertyName = "";
		private string ObjType = "";
		private string CellAddress = "";
		private string ObjData = "";
		private string lineNum = "";
		public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
		private string[] errs = { "列印範圍設定錯誤", "頁首設定錯誤", "頁尾設定錯誤", "找不到物件屬性" };
		private string topic = "第EX604題:";
		public HeaderFooterChecker(SpreadsheetDocument s)
		{
			Stu_doc = s;
			
		}
		public bool Score()
		{
			bool chkflag = false;
			_StrScore = encodeStr.Split('|');
			lineNum = _StrScore[0].Trim() + ".";
			Compare = _StrScore[3].Trim();
			SheetType = _StrScore[4].Trim();
			SheetName = _StrScore[5].Trim();
			ObjType = _StrScore[7].Trim();
			CellAddress = _StrScore[6].Trim();
			PropertyName = _StrScore[8].Trim();
			ObjData = _StrScore[9].Trim();
			// err is reset on every call here, so a passing check never reports a label left by an
			// earlier call.
			err = "";
			if (ObjType.Trim().ToLower() == "definedname")	// 定義名稱
			{
				chkflag = chkdefinedname();
			}
			else if (ObjType.Trim().ToLower().StartsWith("pagesetup")) // 列印範圍
			{
				Stu_ws =exfunc.GetStusheet(SheetName, Stu_doc);
				chkflag = chkpagesetup();
			}
			return chkflag;
		}
		private bool chkpagesetup()
		{
			try
			{
				string stuStr = "";
				
				HeaderFooter Pagesetup = null;
				switch (ObjType.ToLower().Trim())
				{
					case "pagesetup_oddheader": 
						Pagesetup = Stu_ws.GetFirstChild<HeaderFooter>();
						// The label is set before the read and cleared only on a passing
						// comparison, so a mismatch keeps it, while a throwing read replaces it
						// with the last label. The text is the raw stored string, including its
						// ampersand section and field codes, so the expected value must contain
						// them too.
						err = errs[1];
						if (PropertyName.ToLower().Trim() == "text")
						{
							stuStr = Pagesetup.OddHeader.Text.ToString();
						}
						break;
						case "pagesetup_oddfooter":
							Pagesetup = Stu_ws.GetFirstChild<HeaderFooter>();
							err = errs[2];
							if (PropertyName.ToLower().Trim() == "text")
					{
						stuStr = Pagesetup.OddFooter.Text.ToString();
					}
						break;
				}//switch (ObjType.ToLower().Trim())
				bool chkflag = compare(stuStr.Trim(), ObjData.Trim());
				if (chkflag)
					err = "";
				return chkflag;
			}
			catch
			{
				errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
				err = errs[errs.Length - 1];
				log.WriteLine(errMsg);
				return false;
			}
		}

		private bool chkdefinedname()
		{
			try
			{
				bool chkflag = false;
				DefinedName dn = Stu_doc.WorkbookPart.Workbook.DefinedNames.GetFirstChild<DefinedName>();
				IEnumerable<DefinedName> defNames = Stu_doc.WorkbookPart.Workbook.DefinedNames.Descendants<DefinedName>().Where(d => d.Name.Value.ToString().Contains(CellAddress));
				if (defNames.ToList().Count == 1)
				{
					if(PropertyName.ToLower().Trim()=="innertext")
					{
						string stuname = defNames.First().InnerText;
						chkflag = compare(stuname.Trim(), ObjData.Trim());
					}
				}
				if (!chkflag)
					err = errs[0];
				return chkflag;
			}
			catch
			{
				errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
				err = errs[errs.Length - 1];
				log.WriteLine(errMsg);
				return false;
			}
		}
		private bool compare(string s, string a)
		{
			bool flag = false;
			switch (Compare)
			{
				case "1": //等於
					if (s.Equals(a))
					{
						flag = true;
					}
					else
					{
						errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
						log.WriteLine(errMsg);
					}
					break;
					
				case "3": //包含
					if (s.Contains(a))
					{
						flag = true;
					}
					else
					{
						errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                        log.WriteLine(errMsg);
					}
					break;
			}
			return flag;
		}
	}
}

namespace RalnoVex.excel
{
	using System;
	using System.IO;
	using System.Linq;
	using System.Text.RegularExpressions;
	using System.Collections.Generic;

	using DocumentFormat.OpenXml.Packaging;
	using DocumentFormat.OpenXml.Office.CustomUI;
	using DocumentFormat.OpenXml.Spreadsheet;
	using DocumentFormat.OpenXml.Drawing;
	using DocumentFormat.OpenXml;
	using DocumentFormat.OpenXml.Office2010;
	using System.Windows.Forms;
	
	
	/// <summary>
	/// Checks only the odd-page header text, using a comparison that ignores quotes, commas and
	/// spaces.
	/// </summary>
	internal class HeaderTextChecker
	{
		private SpreadsheetDocument Stu_doc;
		private Worksheet Stu_ws;//受評ws
		private string[] _StrScore;
        public StreamWriter log;
		private string Compare = "";
		private string SheetType = "";
		private string SheetName = "";
		private string PropertyName = "";
		private string ObjType = "";
		private string CellAddress = "";
		private string ObjData = "";
		private string lineNum = "";
		public string encodeStr = "";
        public string errMsg = "";
        public string err = "";
		private string[] errs = { "頁首設定錯誤", "找不到物件屬性" };
		private string topic = "第EX605題:";
		public HeaderTextChecker(SpreadsheetDocument s)
		{
			Stu_doc = s;
			
		}
		public bool Score()
		{
			bool chkflag = false;
			_StrScore = encodeStr.Split('|');
			lineNum = _StrScore[0].Trim() + ".";
			Compare = _StrScore[3].Trim();
			SheetType = _StrScore[4].Trim();
			SheetName = _StrScore[5].Trim();
			ObjType = _StrScore[7].Trim();
			CellAddress = _StrScore[6].Trim();
			PropertyName = _StrScore[8].Trim();
			ObjData = _StrScore[9].Trim();
		
			// Any other object type returns false and leaves err unchanged, because this class
			// neither resets err nor handles defined names.
			if (ObjType.Trim().ToLower().StartsWith("pagesetup")) // 列印範圍
			{
				Stu_ws =exfunc.GetStusheet(SheetName, Stu_doc);
				chkflag = chkpagesetup();
			}
			return chkflag;
		}
		private bool chkpagesetup()
		{
			try
			{
				string stuStr = "";
				
				HeaderFooter Pagesetup = null;
				switch (ObjType.ToLower().Trim())
				{
					case "pagesetup_oddheader": 
						Pagesetup = Stu_ws.GetFirstChild<HeaderFooter>();
						if (PropertyName.ToLower().Trim() == "text")
						{
							stuStr = Pagesetup.OddHeader.Text.ToString();
							// Quotes and commas are removed from the student's text only. For
							// example, &C&"X,Bold"Sales Report becomes &C&XBoldSales Report here,
							// and &C&XBoldSalesReport after the space removal below.
							stuStr = stuStr.Replace("\"","");
							stuStr = stuStr.Replace(",","");
						}
						break;
						
				}//switch (ObjType.ToLower().Trim())
				// ObjData loses only spaces and NUL characters, so the expected value has to be
				// written without quotes or commas to match.
				ObjData = ObjData.Replace(" ","");
				ObjData = ObjData.Replace("\0","");
				stuStr = stuStr.Replace(" ","");
				bool chkflag = compare(stuStr.Trim(), ObjData.Trim());
                if (!chkflag)
                    err = errs[0];
				return chkflag;
			}
			catch
			{
                errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為空值";
                err = errs[errs.Length - 1];
				log.WriteLine(errMsg);
				return false;
			}
		}
		
		/// <summary>
		/// Only code "1", exact ordinal equality, is handled; any other code fails every check
		/// without a log line.
		/// </summary>
		private bool compare(string s, string a)
		{
			bool flag = false;
			switch (Compare)
			{
				case "1": //等於
					if (s.Equals(a))
					{
						flag = true;
					}
                    else
                    {
                        errMsg = lineNum + topic + ObjType + "." + PropertyName + "錯誤，因為" + s + "不等於" + a;
                        log.WriteLine(errMsg);
                    }
					break;
			}
			return flag;
		}
	}
}
namespace RalnoVex.excel
{
	
	using DocumentFormat.OpenXml;
	using DocumentFormat.OpenXml.Packaging;
	using DocumentFormat.OpenXml.Spreadsheet;
	using System;
	using System.IO;
	using System.Linq;
	using System.Text.RegularExpressions;
	using System.Collections.Generic;
	internal static class exfunc
	{
		/// <summary>
		/// 取得列索引
		/// </summary>
		/// <param name="cellName"></param>
		/// <returns></returns>
		public static int GetRowIndex(string cellName)
		{
			//擷取字串中的數字部分
			Regex regex = new Regex(@"\d+");
			// Takes the first run of digits, so "B12" gives 12; an address with no digits makes
			// int.Parse throw FormatException.
			Match match = regex.Match(cellName);

			return int.Parse(match.Value);
		}

		/// <summary>
		///  取得欄索引
		/// </summary>
		/// <param name="columnName"></param>
		/// <returns></returns>
		public static int GetColumnNumber(string columnName)
		{
			//字串轉為字元陣列
			char[] arr = columnName.ToCharArray();
			//陣列反轉
			Array.Reverse(arr);
			int columnNumber = 0;
			for (int i = 0; i < arr.Length; i++)
			{
				char word = arr[i];
				// The rightmost letter counts from 'A' as 0 and each other letter from '@' as A =
				// 1, giving a zero-based index: "A" is 0, "Z" is 25, "AA" is 0 + 1*26 = 26, and
				// "BC" is 2 + 2*26 = 54. Input must be uppercase letters; an empty string gives 0.
				int value = (i == 0) ? word - 'A' : word - '@';
				//每位對應值累加
				columnNumber += value * (int)Math.Pow(26, i);
			}

			return columnNumber;
		}
		
		/// <summary>
		///  取得欄名稱
		/// </summary>
		/// <param name="cellName"></param>
		/// <returns></returns>
		public static string GetColumnName(string cellName)
		{
			//擷取字母部分
			Regex regex = new Regex("[A-Za-z]+");
			// "AB12" gives "AB"; a string with no letters gives an empty string.
			Match match = regex.Match(cellName);

			return match.Value;
		}
		
		/// <summary>
		/// 檢查字串是否存在
		/// </summary>
		/// <param name="stuStr"></param>
		/// <param name="str"></param>
		/// <param name="MustExist"></param>
		/// <returns></returns>
		public static bool CheckStringExist(string stuStr, string[] str, bool MustExist)
        {
            // With MustExist true, the result is whether every string in str occurs in stuStr;
            // with false, whether at least one is missing. An empty str counts as all present,
            // giving true and false respectively.
            if(MustExist)
            {
                return str.All(stuStr.Contains);
            }
            else if(!MustExist)
            {
                return !str.All(stuStr.Contains);
            }

                return false;
        }
		/// <summary>
		/// 取得SpreadsheetDocument中的指定的Workbook->Sheets元素
		/// </summary>
		/// <param name="SheetName">工作表名稱</param>
		/// <param name="Answer_doc">試算表文件</param>
		/// <returns></returns>
			public static Worksheet GetAnssheet(string SheetName, SpreadsheetDocument Answer_doc)
		{
			// Takes the first sheet entry whose Name equals SheetName and resolves its
			// relationship Id to the worksheet part. A missing name makes First throw
			// InvalidOperationException to the caller.
			IEnumerable<Sheet> sheets = Answer_doc.WorkbookPart.Workbook.Sheets.Descendants<Sheet>().Where(s => s.Name == SheetName);
			WorkbookPart wrk = Answer_doc.WorkbookPart;
			WorksheetPart newWorksheetPart = (WorksheetPart)wrk.GetPartById(sheets.First().Id);
			Worksheet Answer_ws = newWorksheetPart.Worksheet;
			return Answer_ws;
		}public static Worksheet GetStusheet(string SheetName, SpreadsheetDocument Stu_doc)
		{
			// Same lookup as GetAnssheet, but any failure returns null instead of throwing, so
			// callers must handle a null worksheet.
			try
			{
				IEnumerable<Sheet> sheets = Stu_doc.WorkbookPart.Workbook.Sheets.Descendants<Sheet>().Where(s => s.Name == SheetName);
				WorkbookPart wrk = Stu_doc.WorkbookPart;
				WorksheetPart newWorksheetPart = (WorksheetPart)wrk.GetPartById(sheets.First().Id);
				Worksheet Stu_ws = newWorksheetPart.Worksheet;
				return Stu_ws;
			}
			catch
			{
				return null;
			}
		}
		
	
		/// <summary>
		/// 取得指定的Cell元素
		/// </summary>
		/// <param name="sd"></param>
		/// <param name="address"></param>
		/// <returns></returns>
		public static Cell GetCell(SheetData sd,string address)
		{
			try
			{
				string colname=address.Substring(0,1);
				int rowindex=GetRowIndex(address);
				// Takes the first Row with the address's row number, then the first cell in it
				// whose CellReference equals the address exactly. A missing row or cell, a cell
				// without CellReference, or an address without digits all return null.
				return  sd.Descendants<Row>().Where(s=>s.RowIndex==rowindex).First()
		           			.Descendants<Cell>().Where(c=>c.CellReference.Value.ToString()==address).First();
			}
			catch
			{
				return null;
			}
		}
	}
	}
