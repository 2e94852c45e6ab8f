using System.IO;
using System.Xml.Serialization;
using Evdavia.NET.Publishing.Interfaces;

namespace Evdavia.NET.Publishing
{
    /// <summary>
    /// One distribution instruction: a .rul file in the repository's Distribution folder holding this
    /// object as XML. A file that does not exist yet gives an instruction with every step off.
    /// </summary>
    public class PublishingDirective
    {
        private static readonly XmlSerializer Serializer = new XmlSerializer(typeof(PublishingDirective));

        public PublishingDirective() { }

        public PublishingDirective(string file)
        {
            File = file;
            if (!System.IO.File.Exists(file)) return;
            PublishingDirective stored;
            using (var reader = System.IO.File.OpenRead(file))
                stored = (PublishingDirective)Serializer.Deserialize(reader);
            DirectoryDirective = stored.DirectoryDirective ?? DirectoryDirective;
            EmaileDirective = stored.EmaileDirective ?? EmaileDirective;
            FTPDirective = stored.FTPDirective ?? FTPDirective;
        }

        [XmlIgnore]
        public string File { get; set; }

        public DirectoryFileSaveDirective DirectoryDirective { get; set; } = new DirectoryFileSaveDirective();
        public EmailMessage EmaileDirective { get; set; } = new EmailMessage();
        public FTPDirective FTPDirective { get; set; } = new FTPDirective();
    }

    /// <summary>What every step of an instruction has: on or off, and the file it makes.</summary>
    public abstract class DistributionStep
    {
        public bool isEnabled { get; set; }
        public FileOutput FileDetails { get; set; } = new FileOutput();
    }

    /// <summary>Save to a folder.</summary>
    public class DirectoryFileSaveDirective : DistributionStep
    {
        public string Location { get; set; }
    }

    /// <summary>Send by e-mail; addresses are separated by ';', the body is RTF.</summary>
    public class EmailMessage : DistributionStep
    {
        public string To { get; set; }
        public string CC { get; set; }
        public string BCC { get; set; }
        public string Subject { get; set; }
        public string Body { get; set; }
    }

    /// <summary>Upload to an FTP server.</summary>
    public class FTPDirective : DistributionStep
    {
        public string Server { get; set; }
        public string Folder { get; set; }
        public string Username { get; set; }
        public string Password { get; set; }
        public int PortNumber { get; set; } = 21;
    }

    /// <summary>The file a step makes: its name, format, formulas and whether each sheet goes as its own file.</summary>
    public class FileOutput
    {
        public string FileName { get; set; }
        public eFileFormatInfo Format { get; set; }
        public eFileFormulasInfo Formulas { get; set; }
        public bool DistributeSeparateDocs { get; set; }
    }
}
