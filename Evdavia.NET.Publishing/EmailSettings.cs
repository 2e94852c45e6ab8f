using System;
using System.IO;
using System.Xml.Linq;

namespace Evdavia.NET.Publishing
{
    /// <summary>
    /// How distribution sends e-mail: the option and the SMTP server. Read from an XML file
    /// (elements named as the members below); an empty name means EmailSettings.xml in the
    /// user's Evdavia folder under the local application data. No file: no option is set.
    /// </summary>
    public class EmailSettings
    {
        public enum MailServerOption
        {
            eExchange = 1,
            eSMPT,
            eMAPISendMail
        }

        public MailServerOption _MailServerOption;

        public EmailSettings(string settingsFile)
        {
            if (string.IsNullOrEmpty(settingsFile)) settingsFile = DefaultFile;
            if (!File.Exists(settingsFile)) return;
            var x = XElement.Load(settingsFile);
            string option = (string)x.Element("MailServerOption");
            if (!string.IsNullOrEmpty(option)) _MailServerOption = (MailServerOption)Enum.Parse(typeof(MailServerOption), option);
            SMTPOutgoingMailServer = (string)x.Element("SMTPOutgoingMailServer");
            SMTPEmailAddr = (string)x.Element("SMTPEmailAddr");
            SMTPLogonUserName = (string)x.Element("SMTPLogonUserName");
            SMTPPassword = (string)x.Element("SMTPPassword");
            PortNumber = (int?)x.Element("PortNumber") ?? 25;
            useSSL = (bool?)x.Element("useSSL") ?? false;
        }

        private static string DefaultFile =>
            Path.Combine(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evdavia"), "EmailSettings.xml");

        public string SMTPOutgoingMailServer { get; set; }
        public string SMTPEmailAddr { get; set; }
        public string SMTPLogonUserName { get; set; }
        public string SMTPPassword { get; set; }
        public int PortNumber { get; set; } = 25;
        public bool useSSL { get; set; }
    }
}
