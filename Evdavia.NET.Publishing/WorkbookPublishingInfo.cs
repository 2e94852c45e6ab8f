using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Evdavia.NET.Publishing
{
    /// <summary>A worksheet's link to a distribution instruction (by name, without the .rul).</summary>
    public class WorksheetPublishingDirectiveLink
    {
        public string SheetName { get; set; }
        public string PublishingDirectiveName { get; set; }
    }

    /// <summary>
    /// What a workbook keeps about its distribution: the links from its sheets to instructions and
    /// whether a scheduled run distributes it. Kept in the workbook as one custom XML part (late-bound
    /// workbook), read when made and written back by Save.
    /// </summary>
    public class WorkbookPublishingInfo
    {
        private const string RootName = "WorkbookPublishingInfo";
        private readonly dynamic _workbook;

        public WorkbookPublishingInfo(object workbook)
        {
            _workbook = workbook;
            var stored = StoredPart();
            if (stored == null) return;
            var root = XElement.Parse((string)stored.XML);
            AutoDistributeFromScheduledReport = (bool?)root.Attribute("AutoDistributeFromScheduledReport") ?? false;
            foreach (var link in root.Elements("Link"))
                PublishingDirectiveLinks.Add(new WorksheetPublishingDirectiveLink
                {
                    SheetName = (string)link.Attribute("SheetName"),
                    PublishingDirectiveName = (string)link.Attribute("PublishingDirectiveName")
                });
        }

        public List<WorksheetPublishingDirectiveLink> PublishingDirectiveLinks { get; } = new List<WorksheetPublishingDirectiveLink>();

        public bool AutoDistributeFromScheduledReport { get; set; }

        public void Save()
        {
            StoredPart()?.Delete();
            var root = new XElement(RootName, new XAttribute("AutoDistributeFromScheduledReport", AutoDistributeFromScheduledReport),
                PublishingDirectiveLinks.Select(l => new XElement("Link",
                    new XAttribute("SheetName", l.SheetName ?? ""), new XAttribute("PublishingDirectiveName", l.PublishingDirectiveName ?? ""))));
            _workbook.CustomXMLParts.Add(root.ToString(SaveOptions.DisableFormatting));
        }

        private dynamic StoredPart()
        {
            dynamic parts = _workbook.CustomXMLParts;
            for (int i = 1; i <= (int)parts.Count; i++)
            {
                dynamic part = parts[i];
                string xml = part.XML;
                if (!string.IsNullOrEmpty(xml) && XElement.Parse(xml).Name.LocalName == RootName) return part;
            }
            return null;
        }
    }
}
