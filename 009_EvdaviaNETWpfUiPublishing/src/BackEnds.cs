using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using Evdavia.NET.Publishing;
using Evdavia.NET.ReportTreeInterfaces;
using Evdavia.XLBI;
using Microsoft.Office.Interop.Excel;

namespace Evdavia.NET.WpfUi.Publishing
{
    /// <summary>A row set as the row set list shows it.</summary>
    public class RowSetsMeta
    {
        /// <summary>The second value is what callers keep beside the name; they pass "" and nothing reads it.</summary>
        public RowSetsMeta(string name, string path)
        {
            Name = name;
        }

        public string Name { get; set; }
    }

    /// <summary>The row sets kept in a workbook, for ucManageRowSets.</summary>
    public class ManageRowSetsBackEnd
    {
        public ObservableCollection<RowSetsMeta> RowSets { get; } = new ObservableCollection<RowSetsMeta>();

        public void LoadRowSets(Workbook workbook)
        {
            RowSets.Clear();
            foreach (string name in new RowSetManager(workbook).GetRowsetNameList())
                RowSets.Add(new RowSetsMeta(name, ""));
        }
    }

    /// <summary>A report layout as the layout list shows it.</summary>
    public class LayoutMeta
    {
        public LayoutMeta(string name)
        {
            Name = name;
        }

        public string Name { get; set; }
    }

    /// <summary>
    /// The report layouts kept in a workbook (013's ReportManager), for ucManageLayouts; the list is read
    /// again after a layout is copied or deleted.
    /// </summary>
    public class ManageLayoutsBackEnd
    {
        private Workbook _workbook;

        public ObservableCollection<LayoutMeta> Layouts { get; } = new ObservableCollection<LayoutMeta>();

        public void LoadLayouts(Workbook workbook)
        {
            _workbook = workbook;
            Layouts.Clear();
            foreach (string name in new ReportManager(workbook).GetReportNameList())
                Layouts.Add(new LayoutMeta(name));
        }

        /// <summary>Whether the workbook holds a layout of that name, in any case.</summary>
        public bool LayoutNameExists(string name)
        {
            return new ReportManager(_workbook).DoesReportExist(name);
        }

        /// <summary>Saves the layout under a new name; a name already taken is refused.</summary>
        public void CopyLayout(string fromName, string toName)
        {
            new ReportManager(_workbook).CopyReport(fromName, toName).SaveToWorkbook(_workbook);
            LoadLayouts(_workbook);
        }

        public void DeleteLayout(string name)
        {
            new ReportManager(_workbook).DeleteReport(name);
            LoadLayouts(_workbook);
        }
    }

    /// <summary>
    /// The reporting trees of the trees folder (.tre files), or of the workbook when no folder is given, for
    /// ucManageTrees (which lists this collection itself).
    /// </summary>
    public class ManageTreesBackEnd : ObservableCollection<TreeMeta>
    {
        public void LoadTrees(Workbook workbook, string treesPath)
        {
            Clear();
            if (string.IsNullOrEmpty(treesPath))
            {
                foreach (string name in new ReportTreeManager(workbook).TreeList().OrderBy(n => n))
                    Add(new TreeMeta(name, name));
                return;
            }
            foreach (string file in new ReportTreeManager(treesPath).TreeList().OrderBy(f => f))
                Add(new TreeMeta(Path.GetFileNameWithoutExtension(file), file));
        }
    }

    /// <summary>A distribution instruction (.rul file) as the instruction list shows it.</summary>
    public class DistMeta
    {
        public DistMeta(string name, string dirPath)
        {
            Name = name;
            DirPath = dirPath;
        }

        public string Name { get; set; }
        public string DirPath { get; set; }
    }

    /// <summary>
    /// An instruction for ucSetupDistRptUnit: its name, its file and the worksheets that the workbook
    /// distributes with it.
    /// </summary>
    public class DirectiveMeta
    {
        public DirectiveMeta(string name, string dirPath)
        {
            Name = name;
            DirPath = dirPath;
        }

        public string Name { get; set; }
        public string DirPath { get; set; }
        public List<string> Worksheets { get; } = new List<string>();

        public override string ToString() => Name;
    }

    /// <summary>
    /// The instructions of the distribution folder split into those the workbook uses (linked to
    /// any of its sheets) and the rest; Save writes the links of the instructions in use back to
    /// the workbook.
    /// </summary>
    public class SetupPublishingBackEnd
    {
        /// <summary>Raised when the worksheets of another instruction are shown: the view clears its tick boxes.</summary>
        public event EventHandler ClearCheckboxes;

        public ObservableCollection<DirectiveMeta> Directives { get; } = new ObservableCollection<DirectiveMeta>();
        public ObservableCollection<DirectiveMeta> DirectivesInUse { get; } = new ObservableCollection<DirectiveMeta>();

        /// <summary>The workbook's worksheet names, in workbook order.</summary>
        public List<string> Worksheets { get; } = new List<string>();

        public void LoadDirectives(Workbook workbook, string distributionPath)
        {
            Directives.Clear();
            DirectivesInUse.Clear();
            List<WorksheetPublishingDirectiveLink> links = new WorkbookPublishingInfo(workbook).PublishingDirectiveLinks;
            foreach (string file in new PublishingDirectivesManager(distributionPath).FileList())
            {
                DirectiveMeta directive = new DirectiveMeta(Path.GetFileNameWithoutExtension(file), file);
                directive.Worksheets.AddRange(links.Where(l => l.PublishingDirectiveName == directive.Name).Select(l => l.SheetName));
                (directive.Worksheets.Count > 0 ? DirectivesInUse : Directives).Add(directive);
            }
        }

        public void LoadWorksheets(Workbook workbook)
        {
            Worksheets.Clear();
            foreach (Worksheet sheet in workbook.Worksheets)
                Worksheets.Add(sheet.Name);
        }

        /// <summary>
        /// Shows the instruction chosen in the in-use list: the view clears its tick boxes, and an
        /// instruction that no worksheet is linked to yet (just put in use) takes every worksheet;
        /// linkAllSheets links every worksheet to it in any case.
        /// </summary>
        public void LoadWorksheetsVisually(Workbook workbook, DirectiveMeta directive, bool linkAllSheets)
        {
            if (ClearCheckboxes != null)
                ClearCheckboxes(this, EventArgs.Empty);
            if (directive == null)
                return;
            if (linkAllSheets || directive.Worksheets.Count == 0)
            {
                directive.Worksheets.Clear();
                directive.Worksheets.AddRange(Worksheets);
            }
        }

        /// <summary>
        /// Replaces the workbook's links to the listed instructions by those of the instructions in
        /// use; links to instructions that are not in the folder stay as they are.
        /// </summary>
        public void Save(Workbook workbook)
        {
            WorkbookPublishingInfo info = new WorkbookPublishingInfo(workbook);
            HashSet<string> listed = new HashSet<string>(Directives.Concat(DirectivesInUse).Select(d => d.Name));
            info.PublishingDirectiveLinks.RemoveAll(l => listed.Contains(l.PublishingDirectiveName));
            foreach (DirectiveMeta directive in DirectivesInUse)
                foreach (string sheet in directive.Worksheets)
                    info.PublishingDirectiveLinks.Add(new WorksheetPublishingDirectiveLink { SheetName = sheet, PublishingDirectiveName = directive.Name });
            info.Save();
        }
    }
}

namespace Evdavia.NET.WpfUi.Publishing.ManageDistDirectives
{
    /// <summary>The distribution instructions (.rul files) of a folder, for ucManageDistDirectives.</summary>
    public class ManageDistDirectivesBackEnd
    {
        public ObservableCollection<DistMeta> DistDirectives { get; } = new ObservableCollection<DistMeta>();

        public void LoadDirectives(string distributionPath)
        {
            DistDirectives.Clear();
            foreach (string file in new PublishingDirectivesManager(distributionPath).FileList())
                DistDirectives.Add(new DistMeta(Path.GetFileNameWithoutExtension(file), file));
        }
    }
}
