/*
 * Edits an output file's settings (name, format, formula mode and whether each worksheet goes out
 * as a separate document) through a WPF user control. The constructor fills the format list with
 * PDF, XLSX, TXT and DOC entries and selects PDF. It also fills a hidden formulas list with one
 * preselected entry. FileOutputDetails reads the controls into a new FileOutput and writes one
 * back into them. The two SelectionChanged handlers enable, disable, check or clear the distribute
 * box and the formulas list to match the chosen format and formula mode.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using Evdavia.NET.Publishing;
using Evdavia.NET.Publishing.Interfaces;

namespace Evdavia.NET.WpfUi.Publishing
{
	/// <summary>
	/// Interaction logic for ucFileOutput.xaml
	/// </summary>
	public partial class ucFileOutput : UserControl
	{
		/// <summary>
		/// Gets or sets the file output details.
		/// </summary>
		/// <value>
		/// The file output details.
		/// </value>
		public FileOutput FileOutputDetails
		{
			get
			{
				var fileOutputDetails = new FileOutput { FileName = txtFileName.Text, Format = (eFileFormatInfo)cboFileFormat.SelectedItem } ;
				// Gives true only when the box is checked; both unchecked and the indeterminate
				// (null) state yield false.
				fileOutputDetails.DistributeSeparateDocs = chkDistribute.IsChecked.GetValueOrDefault() && chkDistribute.IsChecked.HasValue;
				// While the formulas list stays hidden, this is the single eLEDGER_BIS entry the
				// constructor preselects, unless the setter selected another value.
				fileOutputDetails.Formulas = (eFileFormulasInfo)cboFileFormulas.SelectedItem;
				return fileOutputDetails;
			}
			set
			{
				// The incoming FileOutput is read without a check, so it must not be null; a null
				// Format or Formulas leaves the matching list on its current choice.
				txtFileName.Text = value.FileName;
				if (value.Format != null)
					cboFileFormat.SelectedValue = value.Format.fileFormat;
				var dummy = value.DistributeSeparateDocs;

				if (value.Format != null)
				{
					// This runs after the format is selected, so the stored flag wins over
					// anything cboFileFormat_SelectionChanged set if that handler ran on the
					// change.
					chkDistribute.IsChecked = value.DistributeSeparateDocs;
					// Locks both controls for DOC, HTML and XPO, as the format handler does; for
					// any other format the setter leaves their enabled state as it was.
					if (value.Format.fileFormat == eFileFormat.eDOC || value.Format.fileFormat == eFileFormat.eHTML || value.Format.fileFormat == eFileFormat.eXPO)
					{
						chkDistribute.IsEnabled = false;
						cboFileFormulas.IsEnabled = false;
					}
				}
				if (value.Formulas != null) cboFileFormulas.SelectedValue = value.Formulas.fileFormulas;
			}
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="ucFileOutput"/> class.
		/// </summary>
        public ucFileOutput()
        {
            this.InitializeComponent();

            // Makes SelectedValue the item's eFileFormat, which the property setter and
            // cboFileFormat_SelectionChanged compare against.
            cboFileFormat.SelectedValuePath = "fileFormat";
            List<eFileFormatInfo> fileFormats = new List<eFileFormatInfo>();
            fileFormats.Add(new eFileFormatInfo(eFileFormat.ePDF));
            fileFormats.Add(new eFileFormatInfo(eFileFormat.eXLSX));
            fileFormats.Add(new eFileFormatInfo(eFileFormat.eTXT));
            fileFormats.Add(new eFileFormatInfo(eFileFormat.eDOC));
            // Only these four formats are offered; HTML and XPO appear only in the enable/disable
            // checks.
            cboFileFormat.ItemsSource = fileFormats;
            cboFileFormat.SelectedValue = new eFileFormatInfo(eFileFormat.ePDF).fileFormat;

            // The formulas list works the same way, keyed on fileFormulas. It starts collapsed
            // with its label and holds one entry.
            cboFileFormulas.SelectedValuePath = "fileFormulas";
            cboFileFormulas.Visibility = System.Windows.Visibility.Collapsed;
            lblFileFormulas.Visibility = System.Windows.Visibility.Collapsed;
            var fileFormulas = new List<eFileFormulasInfo>();
            fileFormulas.Add(new eFileFormulasInfo(eFileFormulas.eLEDGER_BIS));
			cboFileFormulas.ItemsSource = fileFormulas;
			cboFileFormulas.SelectedValue = new eFileFormulasInfo(eFileFormulas.eLEDGER_BIS).fileFormulas;

            this.chkDistribute.IsChecked = false;

				// Each caption comes from LangResource by key, with an English text passed
				// alongside.
				lblFilename.Text = LangResource.GetResValue("PUBLISHUI_FILEOUTPUT_FILENAME", "File name:");
				lblFileFormat.Text = LangResource.GetResValue("PUBLISHUI_FILEOUTPUT_FILEFORMAT", "Format:");
				chkDistribute.Content = LangResource.GetResValue("PUBLISHUI_FILEOUTPUT_DISTRIBUTESEPARATESHEETS", "Distribute each worksheet as separate documents");
				lblFileFormulas.Text = LangResource.GetResValue("PUBLISHUI_FILEOUTPUT_FILEFORMULAS", "Formulas:");
        }

		/// <summary>
		/// Handles the SelectionChanged event of the cboFileFormulas control.
		/// </summary>
		/// <param name="sender">The source of the event.</param>
		/// <param name="e">The <see cref="System.Windows.Controls.SelectionChangedEventArgs"/> instance containing the event data.</param>
		private void cboFileFormulas_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // None doesn't support distribute
            // Others do
            if (cboFileFormulas.SelectedValue != null)
            {
                // eNone clears and locks the distribute box; any other value unlocks it but keeps
                // whatever checked state it had.
                if ((eFileFormulas)cboFileFormulas.SelectedValue == eFileFormulas.eNone)
                {
                    this.chkDistribute.IsChecked = false;
                    this.chkDistribute.IsEnabled = false;
                }
                else
                    this.chkDistribute.IsEnabled = true;
            }
        }

		/// <summary>
		/// Handles the SelectionChanged event of the cboFileFormat control.
		/// </summary>
		/// <param name="sender">The source of the event.</param>
		/// <param name="e">The <see cref="System.Windows.Controls.SelectionChangedEventArgs"/> instance containing the event data.</param>
		private void cboFileFormat_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Word, Html, eXPO are distribute-specific
            if (cboFileFormat.SelectedValue != null)
            {
                // DOC, HTML and XPO force distribute on and lock it along with the formulas list;
                // the return skips the PDF and other-format branches below.
                if ((eFileFormat)cboFileFormat.SelectedValue ==
                    eFileFormat.eDOC || 
                    (eFileFormat)cboFileFormat.SelectedValue ==
                    eFileFormat.eHTML ||
                    (eFileFormat)cboFileFormat.SelectedValue ==
					eFileFormat.eXPO)
                {
                    this.cboFileFormulas.IsEnabled = false;
                    this.chkDistribute.IsChecked = true;
                    this.chkDistribute.IsEnabled = false;
                    return;
                }

                // PDF needs to be turned on, if disabled
                if ((eFileFormat)cboFileFormat.SelectedValue == eFileFormat.ePDF)
                {
                    // PDF is the only format that enables the formulas list; distribute becomes
                    // editable but is reset to unchecked.
                    this.cboFileFormulas.IsEnabled = true;
                    this.chkDistribute.IsEnabled = true;
                    this.chkDistribute.IsChecked = false;
                }
                else
                {
                    // XLSX and TXT land here. Switching from DOC to XLSX, for example, turns the
                    // box from checked and locked into unchecked and editable, and disables
                    // formulas.
                    this.cboFileFormulas.IsEnabled = false;
                    this.chkDistribute.IsEnabled = true;
                    this.chkDistribute.IsChecked = false;
                }

            }
        }

        
    }
}
