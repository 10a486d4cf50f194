/*
 * Appends timestamped lines to daily log files named after the calling assembly, and starts a new
 * numbered file once the current one passes 1 MiB. ClearLog deletes log files older than a given
 * number of days. Errors inside logging and clearing are swallowed, so neither method throws.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Reflection;


namespace VelneTro
{
  public class LOG
  {
    private string _AssemblyName;
    private string _LogDirectoryPath;

    public String LogDirectoryPath { get { return _LogDirectoryPath; } set { _LogDirectoryPath = value; } }

    public LOG()
    {
      try
      {
        _AssemblyName = System.Reflection.Assembly.GetCallingAssembly().GetName().Name;
      }
      catch
      {
      }

      // If the assembly name could not be read, it is null here and concatenates as empty, giving
      // a folder named just "_Log".
      _LogDirectoryPath = AppDomain.CurrentDomain.BaseDirectory + "\\" + _AssemblyName + "_Log\\";
    }

    /// <summary>
    /// WriteLog
    /// </summary>
    public void WriteLog(string sMessage)
    {
      string sLogDirectoryPath;
      DirectoryInfo dir;
      FileInfo[] files;
      IEnumerable<string> obj;
      string sLastLogFilePath;

      try
      {
        sLogDirectoryPath = _LogDirectoryPath;
        if (!Directory.Exists(sLogDirectoryPath))
        {
          Directory.CreateDirectory(sLogDirectoryPath);
        }

        string sLogTitle = _AssemblyName + "_" + DateTime.Now.ToString("yyyyMMdd") + "-";

        dir = new DirectoryInfo(sLogDirectoryPath);
        // The search includes subdirectories, and the match below uses Contains, so any .log file
        // whose name includes today's prefix counts; four-digit zero padding keeps the descending
        // name sort in numeric order.
        files = dir.GetFiles("*.log", SearchOption.AllDirectories);

        obj = files
              .Where(file =>
              {
                return file.Name.Contains(sLogTitle);
              })
              .OrderByDescending(file => file.Name)
              .Select(file => file.FullName);

        sLastLogFilePath = obj.FirstOrDefault();
        if (sLastLogFilePath == null)
        {
          sLastLogFilePath = sLogDirectoryPath + sLogTitle + "0001.log";
        }
        else
        {
          //若檔案已逾 1M 則開始新檔為 -0002.log, -0003.log ... -9999.log
          try
          {
            FileInfo fileInfo1 = new FileInfo(sLastLogFilePath);
            long lngFileSize1 = fileInfo1.Length;

            if (lngFileSize1 > (1 * 1024 * 1024))
            {
              // Example: the latest file is <prefix>0003.log and is over 1,048,576 bytes.
              // Stripping the prefix and extension leaves "0003", which parses to 3, and adding 1
              // gives <prefix>0004.log in the top folder. If parsing fails, the catch keeps
              // writing to the current file.
              sLastLogFilePath = sLogDirectoryPath + sLogTitle + (Convert.ToInt16(Path.GetFileName(sLastLogFilePath).Replace(sLogTitle, "").Replace(".log", "")) + 1).ToString("0000") + ".log";
            }
          }
          catch
          {
          }

        }

        File.AppendAllText(sLastLogFilePath, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + " - " + sMessage + Environment.NewLine, Encoding.Default);
      }
      catch
      {
      }
    }

    public void WriteLogAndThrowException(string sMessage)
    {
      // The exception is thrown even if writing the log failed, since WriteLog swallows its own
      // errors.
      WriteLog(sMessage);
      throw new Exception(sMessage);
    }

    public void ClearLog(Int32 mExpireDays)
    {
      string sLogDirectoryPath;
      DirectoryInfo dir;
      FileInfo[] files;
      IEnumerable<string> obj;

      try
      {
        sLogDirectoryPath = _LogDirectoryPath;

        dir = new DirectoryInfo(sLogDirectoryPath);
        files = dir.GetFiles("*.log", SearchOption.AllDirectories);

        obj = files
              .Where(file =>
              {
                // The cutoff is midnight today minus mExpireDays: with 7, files last written
                // before the start of the day a week ago go; with 0, everything written before
                // today goes. A missing folder or a failed delete ends the run silently and leaves
                // later files.
                return file.LastWriteTime < DateTime.Today.AddDays(-1 * mExpireDays);
              })
              .Select(file => file.FullName);

        foreach (string item in obj)
        {
          File.Delete(item);
        }
      }
      catch
      {
      }
    }
  }
}
