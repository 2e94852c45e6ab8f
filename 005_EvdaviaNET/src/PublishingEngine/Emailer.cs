/*
 * Sends the report worksheets by email, either through an SMTP server or through a MAPI helper, as
 * chosen by the mail server option in EmailSettings. Both paths take the workbook from the first
 * worksheet's Parent and fill Excel values into the file name, subject, body and recipient
 * strings. They export the worksheets as temporary attachment files through FilePublisher and
 * release the workbook COM reference before sending. The substituted file name is written back
 * into the EmailMessage before the attachments are made, so the attachments carry it, and both
 * paths delete the attachment files after sending.
 */
namespace Evdavia.NET.PublishingEngine
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Net.Mail;
    using System.Runtime.InteropServices;
    using System.Windows.Forms;
    using Evdavia.NET;
    using Evdavia.NET.Converter;
    using Evdavia.NET.ExcelStringParser;
    using MapiWrapperBridge;
    using Evdavia.NET.Publishing;


    public class Emailer
    {
        private EmailMessage _email;
        private List<object> _excelWorkSheets;

        public Emailer(EmailMessage Email, List<object> excelWorksheets)
        {
            this._excelWorkSheets = excelWorksheets;
            this._email = Email;
        }
        /// <summary>
        /// Reads the current EmailSettings and dispatches on its mail server option. The Exchange
        /// option and any unrecognized option only show a message box and send nothing.
        /// </summary>
        public void Send()
        {
            EmailSettings settings = new EmailSettings("");
            switch (settings._MailServerOption)
            {
                case EmailSettings.MailServerOption.eExchange:
                    MessageBox.Show("Exchange Email Not Yet Supported", "Email Error");
                    break;
                case EmailSettings.MailServerOption.eSMPT:
                    this.sendMailSMTP(settings);
                    break;
                case EmailSettings.MailServerOption.eMAPISendMail:
                    this.SendMailMAPI(settings);
                    break;
                default:
                    MessageBox.Show("No Email Settings Defined", "Email Error");
                    break;
            }
        }

        /// <summary>
        /// Gathers every message part inside the try, releases the workbook in finally, then passes
        /// the parts to the MAPI helper with its ShowDialog argument set to true.
        /// </summary>
        private void SendMailMAPI(EmailSettings settings)
        {
            string server = settings.SMTPOutgoingMailServer;
            string saslSender = settings.SMTPLogonUserName;
            string authentication_password = settings.SMTPPassword;
            int port = settings.PortNumber;

            string subject = "";
            string msgText = "";
            string to = "";
            string cc = "";
            string bcc = "";
            List<string> attachments = new List<string>();
            Parser stringParser = new Parser();
            // Reads the Parent property of the first worksheet through late binding to get its
            // workbook. An empty worksheet list throws here, before the try block.
            object host = (object)this._excelWorkSheets[0].GetType().InvokeMember("Parent", System.Reflection.BindingFlags.GetProperty, null, this._excelWorkSheets[0], null);
            try
            {
                string filename = this._email.FileDetails.FileName;
                // The substituted name is stored back into the EmailMessage because
                // CreateTemporaryAttachments reads FileDetails from it to name the attachment
                // files.
                filename = stringParser.SubStituteExcelValues(filename, ref host);
                this._email.FileDetails.FileName = filename;

                attachments = CreateTemporaryAttachments();

                subject = this._email.Subject;
                subject = stringParser.SubStituteExcelValues(subject, ref host);

                msgText = stringParser.SubStituteExcelValues(this._email.Body, ref host);
                RTFToHTML converter = new RTFToHTML();

                // The body goes through Excel value substitution first and then through the
                // RTFToHTML converter; the converter's output is what gets sent.
                msgText = converter.ConvertWithItensoConverter(msgText);

                to = this._email.To;
                to = stringParser.SubStituteExcelValues(to, ref host);
                cc = this._email.CC;
                cc = stringParser.SubStituteExcelValues(cc, ref host);
                bcc = this._email.BCC;
                bcc = stringParser.SubStituteExcelValues(bcc, ref host);
            }
            catch
            {
                throw;
            }
            finally
            {
                // Releases the workbook wrapper whether or not substitution failed.
                // FinalReleaseComObject drops any remaining reference count, and the forced
                // collection lets other unreferenced wrappers be finalized.
                if (host != null && Marshal.IsComObject(host))
                {
                    Marshal.ReleaseComObject(host);
                    Marshal.FinalReleaseComObject(host);
                }
                GC.Collect();
                GC.WaitForPendingFinalizers();
                host = null;
            }


            Helper mapi = new Helper();
            mapi.SendEmail(null,                   //senderEmail
                            to,                     //recipientEmail
                            cc,                     //ccRecipientsEmail
                            bcc,                    //bccRecipientsEmail
                            subject,                //subject
                            msgText,                //body
                            attachments.ToArray(),	//AttachmentPaths
                            true,                   //ShowDialog
                            null);

            bool isCOMPublish = false;
            // The IsCOMPublish slot is set by Publisher.PublishCOMWorksheetList. While it is true,
            // pending Windows messages are not pumped before the cleanup.
            if (AppDomain.CurrentDomain.GetData("IsCOMPublish") != null)
            {
                isCOMPublish = (bool)AppDomain.CurrentDomain.GetData("IsCOMPublish");
            }
            if (!isCOMPublish)
            {
                Application.DoEvents();
            }

            //Clean up temporary attachments
            if (attachments.Count > 0)
            {
                // Every path here came from CreateTemporaryAttachments, so only those generated
                // files are removed.
                foreach (string attachment in attachments)
                {
                    File.Delete(attachment);
                }
            }
        }

        /// <summary>
        /// Builds a MailMessage with attachments and recipients, sends it with SmtpClient, then
        /// deletes the temporary attachments. Send failures are shown in a message box and not
        /// rethrown, so Publisher does not record them as errors. Failures while building the
        /// message are rethrown.
        /// </summary>
        private void sendMailSMTP(EmailSettings settings)
        {

            // With no outgoing server configured, nothing is sent and no attachment files are
            // created.
            if (string.IsNullOrEmpty(settings.SMTPOutgoingMailServer))
            {
                MessageBox.Show("No SMTP Settings Defined", "SMTP Error");
                return;
            }

            List<string> attachments = null;

            string sender = settings.SMTPEmailAddr;
            string smtpServer = settings.SMTPOutgoingMailServer;
            string username = settings.SMTPLogonUserName;
            string password = settings.SMTPPassword;
            int port = settings.PortNumber;

            SmtpClient sc = new SmtpClient(smtpServer);
            sc.Port = port;

            if (settings.useSSL)
            {
                sc.EnableSsl = true;
            }

            // Explicit credentials are set only when a logon user name exists; otherwise the
            // client keeps its default credential settings.
            if (!string.IsNullOrEmpty(username))
            {
                sc.UseDefaultCredentials = false;
                sc.Credentials = new System.Net.NetworkCredential(username, password);
            }



            Parser stringParser = new Parser();
            object host = (object)this._excelWorkSheets[0].GetType().InvokeMember("Parent", System.Reflection.BindingFlags.GetProperty, null, this._excelWorkSheets[0], null);
            /* always get workbook from the sheetHolder */
            MailMessage mail = new MailMessage();
            try
            {
                // An empty or malformed sender address makes MailAddress throw here. The exception
                // is rethrown after the workbook has been released.
                mail.From = new MailAddress(sender);
                string filename = this._email.FileDetails.FileName;
                filename = stringParser.SubStituteExcelValues(filename, ref host);
                this._email.FileDetails.FileName = filename;

                attachments = CreateTemporaryAttachments();
                if (attachments.Count > 0)
                {
                    foreach (string attachment in attachments)
                    {
                        FileInfo _attachmentInfo = new FileInfo(attachment);
                        // Each file is read fully into memory, so no handle to the temporary file
                        // stays open and the file can be deleted after sending.
                        MemoryStream _attachmentStream = new MemoryStream(File.ReadAllBytes(attachment));
                        mail.Attachments.Add(new Attachment(_attachmentStream, _attachmentInfo.Name));
                    }
                }

                string subject = this._email.Subject;
                subject = stringParser.SubStituteExcelValues(subject, ref host);
                mail.Subject = subject;

                string msgText = stringParser.SubStituteExcelValues(this._email.Body, ref host);
                RTFToHTML converter = new RTFToHTML();

                mail.IsBodyHtml = true;
                msgText = converter.ConvertWithItensoConverter(msgText);
                converter = null;	
                mail.Body = msgText;


                string to = this._email.To;
                to = stringParser.SubStituteExcelValues(to, ref host);

                if (!string.IsNullOrEmpty(to) && to.Contains(';'))
                {
                    string[] addresses = to.Split(';');
                    foreach (string address in addresses)
                    {
                        if (address.Trim().Length > 0)
                        {
                            mail.To.Add(address.Trim());
                        }
                    }
                }
                else
                {
                    if (to.Trim().Length > 0)
                    {
                        mail.To.Add(to.Trim());
                    }
                }


                string bcc = this._email.BCC;
                bcc = stringParser.SubStituteExcelValues(bcc, ref host);

                // BCC and CC are skipped entirely when null or empty; otherwise they follow the
                // same semicolon splitting as To.
                if (!string.IsNullOrEmpty(bcc))
                {
                    if (!string.IsNullOrEmpty(bcc) && bcc.Contains(';'))
                    {
                        string[] addresses = bcc.Split(';');
                        foreach (string address in addresses)
                        {
                            if (address.Trim().Length > 0)
                            {
                                mail.Bcc.Add(address.Trim());
                            }
                        }
                    }
                    else
                    {
                        if (bcc.Trim().Length > 0)
                        {
                            mail.Bcc.Add(bcc.Trim());
                        }
                    }
                }


                string cc = this._email.CC;
                cc = stringParser.SubStituteExcelValues(cc, ref host);
                if (!string.IsNullOrEmpty(cc))
                {
                    if (cc.Contains(';'))
                    {
                        string[] addresses = cc.Split(';');
                        foreach (string address in addresses)
                        {
                            if (address.Trim().Length > 0)
                            {
                                mail.CC.Add(address.Trim());
                            }
                        }
                    }
                    else
                    {
                        if (cc.Trim().Length > 0)
                        {
                            mail.CC.Add(cc.Trim());
                        }
                    }
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                if (host != null && Marshal.IsComObject(host))
                {
                    Marshal.ReleaseComObject(host);
                    Marshal.FinalReleaseComObject(host);
                }
                GC.Collect();
                GC.WaitForPendingFinalizers();
                host = null;
            }

            try
            {
                sc.Send(mail);
            }
            catch (Exception ex)
            {
                // Shows the inner exception's message when there is one, with the outer
                // exception's message as the box title.
                MessageBox.Show(ex.InnerException != null ? ex.InnerException.Message : ex.Message, ex.Message);
            }

            // Cleanup also runs after a failed send, because that failure was caught above. Each
            // file is checked with File.Exists before deleting.
            if (attachments != null && attachments.Count > 0)
            {
                bool isCOMPublish = false;
                if (AppDomain.CurrentDomain.GetData("IsCOMPublish") != null)
                {
                    isCOMPublish = (bool)AppDomain.CurrentDomain.GetData("IsCOMPublish");
                }
                if (!isCOMPublish)
                {
                    Application.DoEvents();
                }
                foreach (string attachment in attachments)
                {
                    if (File.Exists(attachment))
                    {
                        File.Delete(attachment);
                    }
                }
            }
        }

        /// <summary>
        /// Exports the worksheets with the email's FileDetails into Evdavia\Temp under the local
        /// application data folder and returns the paths that FilePublisher.Publish reports.
        /// </summary>
        private List<string> CreateTemporaryAttachments()
        {
            Evdavia.NET.Publishing.DirectoryFileSaveDirective fileSaveDirective = new Evdavia.NET.Publishing.DirectoryFileSaveDirective();
            fileSaveDirective.FileDetails = this._email.FileDetails;
            fileSaveDirective.Location = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\Evdavia\\Temp";
            FilePublisher fp = new FilePublisher(fileSaveDirective, _excelWorkSheets);
            return fp.Publish();
        }
    }
}
