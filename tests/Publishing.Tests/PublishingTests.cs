/*
 * Drives the publishing engine against a live Excel workbook built in the constructor. The
 * workbook has two sheets and a workbook name that points the repository path at a fresh temp
 * folder. Rul writes distribution rules as XML .rul files under that folder, and Settings writes
 * the mail settings file in the user's local application data. The SMTP and FTP tests each start a
 * one-connection loopback server (Smtp, Ftp) on a background task, publish, and then wait up to 30
 * seconds for the captured session. Dispose removes the temp folder and the settings file after
 * each test.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using System.Xml.Serialization;
using Evdavia.NET.Publishing;
using Evdavia.NET.Publishing.Interfaces;
using Evdavia.NET.PublishingEngine;
using Microsoft.Office.Interop.Excel;
using Xunit;

// One class: the e-mail settings are the user's one file, so these tests run one after another.
public class PublishingTests : IDisposable
{
    /// <summary>
    /// The path is unique per instance, and xUnit creates a new instance for each test, so each
    /// test writes into its own folder.
    /// </summary>
    private readonly string root = Path.Combine(Path.GetTempPath(), "pub-" + Guid.NewGuid().ToString("N"));
    /// <summary>
    /// Written by Settings and deleted in Dispose; File.Delete does not fail for tests that never
    /// wrote it.
    /// </summary>
    private static readonly string settingsFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evdavia", "EmailSettings.xml");
    private readonly Workbook wb;

    public PublishingTests()
    {
        Directory.CreateDirectory(root);
        // Starts Excel through interop and adds a blank workbook; its active sheet becomes Sales.
        wb = new Microsoft.Office.Interop.Excel.Application().Workbooks.Add();
        var sales = wb.ActiveSheet;
        sales.Name = "Sales";
        sales.Range("A1").Value = "Sales";
        // B1 holds 10, which the SMTP test reads back through the CELLVALUE placeholder in its
        // subject.
        sales.Range("B1").Value = 10;
        // Costs is added after Sales, so the sheet order is Sales, Costs.
        var costs = wb.Sheets.Add(After: sales);
        costs.Name = "Costs";
        costs.Range("A1").Value = "Costs";
        // The workbook name ENG_BI_REPOS_PATH holds the temp root, which Rul also writes under, so
        // rule names in links resolve to the files written there.
        wb.Names.Add("ENG_BI_REPOS_PATH", root);
    }

    public void Dispose()
    {
        Directory.Delete(root, true);
        File.Delete(settingsFile);
    }

    /// <summary>
    /// Both sheet objects in a plain object list, the form that Publisher.Publish takes.
    /// </summary>
    private List<object> Sheets() => new List<object> { wb.Sheets["Sales"], wb.Sheets["Costs"] };

    /// <summary>
    /// The base file name is Report; with separate set, the folder test expects one file per sheet,
    /// named Report_&lt;sheet&gt;.xlsx.
    /// </summary>
    private static FileOutput Output(eFileFormat format, bool separate) =>
        new FileOutput { FileName = "Report", Format = new eFileFormatInfo(format), DistributeSeparateDocs = separate };

    private string Rul(string name, PublishingDirective pd)
    {
        var dir = Path.Combine(root, "Distribution");
        Directory.CreateDirectory(dir);
        var file = Path.Combine(dir, name + ".rul");
        // Stores the directive with XmlSerializer; the using block closes the file before anything
        // reads it.
        using (var s = File.Create(file)) new XmlSerializer(typeof(PublishingDirective)).Serialize(s, pd);
        return file;
    }

    private static void Settings(int port)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(settingsFile));
        // The server is loopback and the port is a parameter, so the SMTP test can aim at its own
        // listener; the validation test passes 25 because it sends nothing.
        File.WriteAllText(settingsFile, "<EmailSettings><MailServerOption>eSMPT</MailServerOption><SMTPOutgoingMailServer>127.0.0.1</SMTPOutgoingMailServer>" +
            "<PortNumber>" + port + "</PortNumber><SMTPEmailAddr>reports@example.com</SMTPEmailAddr></EmailSettings>");
    }

    private static Publisher Publish(PublishingDirective pd, List<object> sheets)
    {
        // Errors are read from ErrorsOccurred after the call; the assert fails the test with
        // DetailedErrors as its message.
        var publisher = new Publisher(pd);
        publisher.Publish(sheets);
        Assert.False(publisher.ErrorsOccurred, publisher.DetailedErrors);
        return publisher;
    }

    [Fact]
    public void Validation_reports_deleted_sheets_and_bad_addresses_and_drops_the_dead_links()
    {
        Settings(25);
        // One valid and one malformed recipient, separated by a semicolon; only the malformed one
        // is expected in the report.
        var pd = new PublishingDirective { EmaileDirective = { isEnabled = true, To = "boss@example.com; not an address" } };
        Rul("Monthly", pd);
        var info = new WorkbookPublishingInfo(wb);
        info.PublishingDirectiveLinks.Add(new WorksheetPublishingDirectiveLink { SheetName = "Sales", PublishingDirectiveName = "Monthly" });
        // Links to a sheet that the workbook does not have.
        info.PublishingDirectiveLinks.Add(new WorksheetPublishingDirectiveLink { SheetName = "Deleted", PublishingDirectiveName = "Monthly" });
        // Save writes the links into the workbook, where both the validator and a new
        // WorkbookPublishingInfo read them.
        info.Save();

        // Returns the findings as text and, as the assert on the fresh WorkbookPublishingInfo
        // shows, also stores the links without the dead one.
        string message = new PublishValidater().GetValidateDistributionInstructions(wb);

        Assert.Contains("have been deleted", message);
        // The report uses CRLF line endings and lists each bad address under its rule name,
        // indented by six spaces.
        Assert.Contains("- Deleted\r\n", message);
        Assert.Contains("Monthly:\r\n      not an address", message);
        Assert.DoesNotContain("boss@", message);
        // A fresh reader sees only the Sales link left.
        Assert.Equal(new[] { "Sales" }, new WorkbookPublishingInfo(wb).PublishingDirectiveLinks.Select(l => l.SheetName));

        // A link that names a rule with no .rul file makes validation throw instead of reporting.
        info.PublishingDirectiveLinks.Add(new WorksheetPublishingDirectiveLink { SheetName = "Sales", PublishingDirectiveName = "Missing" });
        info.Save();
        Assert.Throws<Exception>(() => new PublishValidater().GetValidateDistributionInstructions(wb));
    }

    [Theory]
    [InlineData(false, new[] { "Report.xlsx" })]
    [InlineData(true, new[] { "Report_Costs.xlsx", "Report_Sales.xlsx" })]
    public void Publish_to_a_folder_makes_one_file_or_one_per_sheet(bool separate, string[] expected)
    {
        // Two nested folders that do not exist yet, joined with backslashes; the publisher has to
        // create them.
        var folder = root + "\\out\\new";
        Publish(new PublishingDirective { DirectoryDirective = { isEnabled = true, Location = folder, FileDetails = Output(eFileFormat.eXLSX, separate) } }, Sheets());

        // File names are sorted so that, in the separate case, Costs comes before Sales as in the
        // expected array.
        var files = Directory.GetFiles(Path.Combine(root, "out", "new")).Select(Path.GetFileName).OrderBy(f => f).ToArray();
        Assert.Equal(expected, files);
        var book = new Microsoft.Office.Interop.Excel.Application().Workbooks.Open(Path.Combine(root, "out", "new", files[0]));
        // Only the first file is opened: it holds one sheet when separate and both sheets
        // otherwise.
        Assert.Equal(separate ? 1 : 2, book.Sheets.Count);
    }

    [Fact]
    public async Task Publish_by_smtp_sends_the_message_with_its_attachment()
    {
        // Port 0 takes any free port; the listener is started before LocalEndpoint is read so that
        // the real port is known.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        Settings(((IPEndPoint)listener.LocalEndpoint).Port);
        // The session runs on the thread pool while Publish blocks this thread.
        var received = Task.Run(() => Smtp(listener));
        // The subject embeds Sales!B1, which is 10, and the body is RTF, yet the mail is expected
        // to carry text/html.
        var pd = new PublishingDirective
        {
            EmaileDirective =
            {
                isEnabled = true, To = "boss@example.com", Subject = "Sales [CELLVALUE(Sales!B1)]",
                Body = @"{\rtf1\ansi Figures \b attached\b0.}", FileDetails = Output(eFileFormat.eXLSX, false)
            }
        };

        Publish(pd, Sheets());

        // The 30-second delay keeps a hung publish from blocking forever; Assert.Same fails if the
        // delay finishes first.
        Assert.Same(received, await Task.WhenAny(received, Task.Delay(30000)));
        string mail = await received;
        Assert.Contains("RCPT TO:<boss@example.com>", mail);
        Assert.Contains("Subject: Sales 10", mail);
        Assert.Contains("text/html", mail);
        // Quotes are stripped so the attachment name matches whether or not the header quotes it.
        Assert.Contains("name=Report.xlsx", mail.Replace("\"", ""));
    }

    [Fact]
    public async Task Publish_by_ftp_uploads_the_file()
    {
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        var upload = Task.Run(() => Ftp(listener));
        // The server is given as host:port, pointing at the listener's free port.
        var pd = new PublishingDirective
        {
            FTPDirective =
            {
                isEnabled = true, Server = "127.0.0.1:" + ((IPEndPoint)listener.LocalEndpoint).Port, Folder = "in",
                Username = "user", Password = "secret", FileDetails = Output(eFileFormat.eXLSX, false)
            }
        };

        Publish(pd, Sheets());

        Assert.Same(upload, await Task.WhenAny(upload, Task.Delay(30000)));
        var file = await upload;
        // The stored path is the CWD folder followed by Report, an underscore, digits and another
        // underscore before .xlsx.
        Assert.Matches(@"in/Report_\d+_\.xlsx$", file.Key);
        // An XLSX file is a ZIP archive, and ZIP archives start with the bytes "PK".
        Assert.Equal("PK", Encoding.ASCII.GetString(file.Value, 0, 2));
    }

    /// <summary>One SMTP session: answers every command, hands back the commands and the message text.</summary>
    private static string Smtp(TcpListener listener)
    {
        using (var client = listener.AcceptTcpClient())
        using (var stream = client.GetStream())
        {
            var reader = new StreamReader(stream, Encoding.ASCII);
            var writer = new StreamWriter(stream, Encoding.ASCII) { AutoFlush = true, NewLine = "\r\n" };
            var log = new StringBuilder();
            // The greeting comes first, because an SMTP client waits for 220 before it sends
            // anything.
            writer.WriteLine("220 localhost");
            for (string line; (line = reader.ReadLine()) != null;)
            {
                log.AppendLine(line);
                // After DATA, each line up to the lone dot is message text and is logged; the dot
                // line itself then gets the 250 reply below.
                if (line.StartsWith("DATA", StringComparison.OrdinalIgnoreCase))
                {
                    writer.WriteLine("354 go on");
                    while ((line = reader.ReadLine()) != ".") log.AppendLine(line);
                }
                // Every command gets 250 except QUIT, which gets 221 and ends the session.
                writer.WriteLine(line.StartsWith("QUIT", StringComparison.OrdinalIgnoreCase) ? "221 bye" : "250 ok");
                if (line.StartsWith("QUIT", StringComparison.OrdinalIgnoreCase)) break;
            }
            // Stopping the listener refuses further clients; the log holds the commands and
            // message lines in the order received.
            listener.Stop();
            return log.ToString();
        }
    }

    /// <summary>One FTP session in passive mode: the path and bytes of the first file stored.</summary>
    private static KeyValuePair<string, byte[]> Ftp(TcpListener listener)
    {
        using (var client = listener.AcceptTcpClient())
        using (var stream = client.GetStream())
        {
            var reader = new StreamReader(stream, Encoding.ASCII);
            var writer = new StreamWriter(stream, Encoding.ASCII) { AutoFlush = true, NewLine = "\r\n" };
            // Set by PASV and used by STOR, so a STOR sent before any PASV has no data listener to
            // accept on.
            TcpListener data = null;
            // The folder from the last CWD, with a trailing slash; it is put in front of the
            // stored file name.
            string dir = "";
            writer.WriteLine("220 ready");
            for (string line; (line = reader.ReadLine()) != null;)
            {
                // The verb is the first word in upper case; arg is everything after the first
                // space, or empty when there is no space.
                string verb = line.Split(' ')[0].ToUpperInvariant(), arg = line.Length > verb.Length ? line.Substring(verb.Length + 1) : "";
                switch (verb)
                {
                    case "USER": writer.WriteLine("331 password"); break;
                    // Only the password configured in the test logs in.
                    case "PASS": writer.WriteLine(arg == "secret" ? "230 in" : "530 no"); break;
                    case "PWD": writer.WriteLine("257 \"/\""); break;
                    // Both "/in/" and "in" give "in/".
                    case "CWD": dir = arg.Trim('/') + "/"; writer.WriteLine("250 ok"); break;
                    case "PASV":
                        data = new TcpListener(IPAddress.Loopback, 0);
                        data.Start();
                        int port = ((IPEndPoint)data.LocalEndpoint).Port;
                        // The port is split into high and low bytes as PASV replies need: port
                        // 50001 gives 195,81.
                        writer.WriteLine("227 Entering Passive Mode (127,0,0,1," + port / 256 + "," + port % 256 + ")");
                        break;
                    case "STOR":
                        writer.WriteLine("150 send");
                        var bytes = new MemoryStream();
                        // Reads the data connection until the client closes it, which marks the
                        // end of the file.
                        using (var d = data.AcceptTcpClient()) d.GetStream().CopyTo(bytes);
                        data.Stop();
                        writer.WriteLine("226 stored");
                        listener.Stop();
                        // Returns on the first STOR, so a session captures only one file; a
                        // leading slash on the name is dropped.
                        return new KeyValuePair<string, byte[]>(dir + arg.TrimStart('/'), bytes.ToArray());
                    // Any other command gets a plain 200.
                    default: writer.WriteLine("200 ok"); break;
                }
            }
            // Reached when the client disconnects without storing anything, which faults the
            // awaited task.
            throw new InvalidOperationException("no file stored");
        }
    }
}
