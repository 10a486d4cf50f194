/*
 * Holds SMTP settings, sender, recipients, subject, HTML body and attachment paths, then sends one
 * message through SmtpClient. Setting MailTo splits it on ";" into the recipient array that
 * SendMail reads, so MailTo must be set before sending. The constructor fills in default host and
 * sender values, and login credentials are used only when SMTPLoginID is non-empty.
 */
using System;
using System.Text;
using System.Collections.Generic;
using System.Net.Mail;
using System.Net;

namespace VelneTro
{
  public class clsEMail
  {
    private string _SMTPHost;
    private string _SMTPLoginID;
    private string _SMTPLoginPassword;

    /// <summary>
    /// Mail Subject
    /// </summary>
    private string _Subject;
    /// <summary>
    /// Mail Body
    /// </summary>
    private string _Body;
    private string _MailFromAddr;
    private string _MailFrom;
    private string[] _arrMailTo;

    /// <summary>
    /// 郵件的收件者。多個Email以";"表示。
    /// </summary>
    private string _MailTo;

    /// <summary>
    /// Mail 附件
    /// </summary>
    private List<string> _colAttachment;

    public string SMTPHost { get { return _SMTPHost; } set { _SMTPHost = value; } }
    public string SMTPLoginID { get { return _SMTPLoginID; } set { _SMTPLoginID = value; } }
    public string SMTPLoginPassword { get { return _SMTPLoginPassword; } set { _SMTPLoginPassword = value; } }

    /// <summary>
    /// Mail Subject
    /// </summary>
    public string MailSubject { get { return _Subject; } set { _Subject = value; } }
    public string MailBody { get { return _Body; } set { _Body = value; } }
    public string MailFromAddr { get { return _MailFromAddr; } set { _MailFromAddr = value; } }
    public string MailFrom { get { return _MailFrom; } set { _MailFrom = value; } }

    /// <summary>
    /// 郵件的收件者。多個Email以";"表示。
    /// </summary>
    public string MailTo
    {
      get
      {
        return _MailTo;
      }
      set
      {
        _MailTo = value;
        // An empty string leaves the previously split recipients in place. A trailing ";" gets a
        // second one appended: "a;b;" becomes "a;b;;" and splits into a, b and two empty entries,
        // which SendMail treats as the end of the list.
        if (_MailTo.ToString() != "")
        {
          if (_MailTo.EndsWith(";")) _MailTo = _MailTo + ";";
          _arrMailTo = _MailTo.Split(';');
        }
      }
    }

    /// <summary>
    /// Mail 附件
    /// </summary>
    public List<string> colAttachment { get { return _colAttachment; } set { _colAttachment = value; } }

    public clsEMail()
    {
      _SMTPHost = "smtp.mailhost.example";
      _SMTPLoginID = "";
      _MailFromAddr = "exam@mailhost.example";
      _MailFrom = "ExamCenter";
      _MailTo = "";
    }

    public void SendMail()
    {
      // This only checks that the array exists; it stays null until MailTo is set to a non-empty
      // value.
      if ((_arrMailTo == null) || (_arrMailTo.Length == 0))
      {
        throw new Exception("SendMail() 沒有收件者!");
      }
      //***
      SmtpClient smtp = new SmtpClient();
      MailMessage message = new MailMessage();

      try
      {
        smtp.Host = this._SMTPHost;
        if (this._SMTPLoginID != "")
        {
          smtp.UseDefaultCredentials = false;
          smtp.Credentials = new NetworkCredential(this._SMTPLoginID, this._SMTPLoginPassword);
        }
        else
        {
          smtp.Credentials = CredentialCache.DefaultNetworkCredentials; // what UseDefaultCredentials = true sets; Mono does not implement that setter
        };

        message.From = new MailAddress(_MailFromAddr, _MailFrom, Encoding.Default);

        for (Int16 i = 0; i < _arrMailTo.Length; i++)
        {
          // The first empty entry ends the recipient list, so addresses after an empty one, as in
          // "a;;b", are not added.
          if (_arrMailTo[i] == "")
          {
            break;
          }

          message.To.Add(new MailAddress(_arrMailTo[i], "", Encoding.Default));
        }

        message.IsBodyHtml = true;
        message.BodyEncoding = Encoding.GetEncoding(950);
        message.Subject = _Subject;
        message.Body = _Body;

        if (_colAttachment != null)
        {
          foreach (string item in _colAttachment)
          {
            if (item != "")
            {
              // Each non-empty entry is a file path opened as an attachment; a missing file throws
              // out of SendMail unwrapped, since only SmtpException is caught below.
              message.Attachments.Add(new Attachment(item));
            }
          }
        }
        smtp.Send(message);
      }
      catch (SmtpException ex)
      {
        throw new Exception("SendMail( TO: " + _MailTo + ") : " + ex.Message);
      }
      finally
      {
        // Disposing the attachments releases their open files, and this runs whether or not
        // sending succeeded.
        if (message.Attachments != null) message.Attachments.Dispose();

        message.Dispose();
        smtp.Dispose();
      }
    }
  }
}
