using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;
using System.Xml.Serialization;
using Evdavia.NET.Publishing;
using Microsoft.Office.Interop.Excel;

namespace Evdavia.NET.WpfUi.Publishing
{
    /// <summary>
    /// Picks the distribution instructions a workbook uses and, for each, its worksheets (written from
    /// 010's frmSetupDist over SetupPublishingBackEnd): the instructions in use, their worksheets ticked.
    /// </summary>
    public class ucSetupDistribution : UserControl
    {
        private readonly Workbook workbook;
        private readonly SetupPublishingBackEnd backEnd = new SetupPublishingBackEnd();
        private readonly ListBox lstInUse = new ListBox(), lstSheets = new ListBox();
        private readonly Button btnUse = new Button { Content = "Use >" }, btnRemove = new Button { Content = "< Remove" };

        public ucSetupDistribution(Workbook workbook, string distributionPath)
        {
            this.workbook = workbook;
            backEnd.LoadDirectives(workbook, distributionPath);
            backEnd.LoadWorksheets(workbook);
            var lstAll = new ListBox { ItemsSource = backEnd.Directives };
            lstInUse.ItemsSource = backEnd.DirectivesInUse;
            btnUse.Click += (s, e) => Move(lstAll.SelectedItem as DirectiveMeta, backEnd.Directives, backEnd.DirectivesInUse);
            btnRemove.Click += (s, e) => Move(lstInUse.SelectedItem as DirectiveMeta, backEnd.DirectivesInUse, backEnd.Directives);
            lstInUse.SelectionChanged += (s, e) => ShowSheets(lstInUse.SelectedItem as DirectiveMeta);
            var grid = new UniformGrid { Columns = 4 };
            grid.Children.Add(lstAll);
            grid.Children.Add(new StackPanel { Children = { btnUse, btnRemove } });
            grid.Children.Add(lstInUse);
            grid.Children.Add(lstSheets);
            Content = grid;
        }

        private void Move(DirectiveMeta directive, System.Collections.ObjectModel.ObservableCollection<DirectiveMeta> from, System.Collections.ObjectModel.ObservableCollection<DirectiveMeta> to)
        {
            if (directive == null) return;
            from.Remove(directive);
            to.Add(directive);
            if (to == backEnd.DirectivesInUse) backEnd.LoadWorksheetsVisually(workbook, directive, false);
            else directive.Worksheets.Clear();
        }

        /// <summary>The worksheets of the chosen instruction, ticked when linked to it.</summary>
        private void ShowSheets(DirectiveMeta directive)
        {
            lstSheets.Items.Clear();
            if (directive == null) return;
            foreach (string sheet in backEnd.Worksheets)
            {
                var box = new CheckBox { Content = sheet, IsChecked = directive.Worksheets.Contains(sheet) };
                box.Click += (s, e) => { directive.Worksheets.Remove(sheet); if (box.IsChecked == true) directive.Worksheets.Add(sheet); };
                lstSheets.Items.Add(box);
            }
        }

        /// <summary>The host's buttons look: its OK button's template and text colour.</summary>
        public void SetButtonTemplates(ControlTemplate template, Brush foreground)
        {
            foreach (var button in new[] { btnUse, btnRemove })
            {
                button.Template = template;
                button.Foreground = foreground;
            }
        }

        public void Save() => backEnd.Save(workbook);
    }

    /// <summary>
    /// Edits one distribution instruction (.rul file) (written from 010's frmPublishDirective): its
    /// e-mail step; Save writes the instruction back to its file.
    /// </summary>
    public class ucPublishingDirective : UserControl
    {
        private readonly PublishingDirective directive;

        public ucPublishingDirective(string file)
        {
            directive = new PublishingDirective(file);
            EmailDirective = new ucEmailDirective(directive.EmaileDirective);
            Content = EmailDirective;
        }

        public ucEmailDirective EmailDirective { get; }

        public bool Save()
        {
            EmailDirective.Apply();
            using (var writer = System.IO.File.Create(directive.File))
                new XmlSerializer(typeof(PublishingDirective)).Serialize(writer, directive);
            return true;
        }
    }

    /// <summary>The e-mail step: addresses, subject and body (the body can take cell references from the workbook).</summary>
    public class ucEmailDirective : UserControl
    {
        private readonly EmailMessage message;
        private readonly TextBox txtTo, txtCC, txtBCC, txtSubject;
        private readonly CheckBox chkEnabled;

        public event Action CellRangeSelectorActivated;
        public event Action CellRangeSelectorDeActivated;

        public ucEmailDirective(EmailMessage message)
        {
            this.message = message;
            chkEnabled = new CheckBox { Content = "E-mail", IsChecked = message.isEnabled };
            txtTo = new TextBox { Text = message.To };
            txtCC = new TextBox { Text = message.CC };
            txtBCC = new TextBox { Text = message.BCC };
            txtSubject = new TextBox { Text = message.Subject };
            rtwtBodyPublic = new ucBodyTextBox { Text = message.Body ?? "" };
            Content = new StackPanel { Children = { chkEnabled, txtTo, txtCC, txtBCC, txtSubject, rtwtBodyPublic } };
        }

        public ucBodyTextBox rtwtBodyPublic { get; }
        public Workbook ExcelBook { get; set; }

        /// <summary>The mail client used to look addresses up, and the window it shows its dialogs over.</summary>
        public object ExtendedMAPI { get; private set; }
        public IntPtr OwnerHandle { get; private set; }

        public void SetExtendedMAPI(object mapi, IntPtr ownerHandle)
        {
            ExtendedMAPI = mapi;
            OwnerHandle = ownerHandle;
        }

        internal void Apply()
        {
            message.isEnabled = chkEnabled.IsChecked == true;
            message.To = txtTo.Text;
            message.CC = txtCC.Text;
            message.BCC = txtBCC.Text;
            message.Subject = txtSubject.Text;
            message.Body = rtwtBodyPublic.Text;
        }
    }

    /// <summary>The e-mail body; references to cells picked in the workbook are put in at the cursor.</summary>
    public class ucBodyTextBox : TextBox
    {
        public event Action CellRangeSelectorActivated;
        public event Action CellRangeSelectorDeActivated;

        public ucBodyTextBox()
        {
            AcceptsReturn = true;
            // The cell picker is asked for from the box's menu; the form that hosts the box opens it.
            var insertCellRef = new MenuItem { Header = "Insert cell reference" };
            insertCellRef.Click += (s, e) => CellRangeSelectorActivated?.Invoke();
            ContextMenu = new ContextMenu { Items = { insertCellRef } };
        }

        public Workbook ExcelBook { get; set; }
        public object MainForm { get; private set; }

        public void setMainForm(object form) => MainForm = form;

        /// <summary>Puts the text in at the cursor, from any thread.</summary>
        public void InjectTextAtCursorLocationThreadSafe(string text) =>
            Dispatcher.Invoke(new Action(() => { int at = CaretIndex; Text = Text.Insert(at, text); CaretIndex = at + text.Length; }));
    }
}
