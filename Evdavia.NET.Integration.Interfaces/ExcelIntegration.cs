/*
 * Declares the contract between the Excel add-in and a connector. IExcelIntegrator hands out the
 * connector's identity, language and help link, plus three groups of events and calls. Each group
 * pairs events that the implementer raises with methods and flags that the add-in reads or calls.
 * Data, documents, ribbon actions and workbook checks all pass through these members.
 */
using System.Collections.Generic;

namespace Evdavia.NET.Integration.Interfaces
{
	using Excel = Microsoft.Office.Interop.Excel;

	// What a connector plug-in (a subclass of Evdavia.NET.Integration.Excel.Base) offers the Excel
	// add-in, which loads it from "X.dll" beside "X.excelconfig" and hooks its events.

	public enum ExcelContinuationAction
	{
		/// <summary>
		/// This is the only value, so every Before and After hook below can answer nothing but
		/// Continue.
		/// </summary>
		Continue = 0
	}

	public delegate void SaveDocumentCompleteEventHandler();
	public delegate void GetDocumentCompleteEventHandler(string DocumentPath);
	public delegate void GetDataCompleteEventHandler(IExcelSheet SheetData);
	public delegate void ConnectCompleteEventHandler(bool Authorized);
	public delegate void NewLayoutEventHandler();
	public delegate void ManageLayoutsEventHandler();
	public delegate void QuickGenerateLayoutEventHandler(string LayoutName);
	public delegate void QuickEditLayoutEventHandler(string LayoutName);
	public delegate void ShowTaskPaneEventHandler();
	/// <summary>
	/// The one delegate with a result: invoking it with several handlers attached gives only the
	/// last handler's list.
	/// </summary>
	public delegate List<string> GetLayoutsEventHandler();
	public delegate void SendNowEventHandler();
	public delegate void SelectInstructionsEventHandler();
	public delegate void ManageInstructionsEventHandler();
	public delegate void DistributionSettingsEventHandler();
	public delegate void TriggerDataLoadEventHandler();

	public interface IExcelIntegrator
	{
		string IntegrationGUID { get; }
		string LanguageCode { get; }
		string HelpFileURL { get; }
		IExcelEvents ExcelEvents { get; }
		IExcelRibbonUI RibbonUI { get; }
		IExcelWorkbookEvents WorkbookEvents { get; }
	}

	/// <summary>Rows of cells, first row headings when FirstRowHeadings is set.</summary>
	public interface IExcelSheet
	{
		List<List<string>> Rows { get; }
		bool FirstRowHeadings { get; }
	}

	public interface IExcelEvents
	{
		event SaveDocumentCompleteEventHandler SaveDocumentComplete;
		event GetDocumentCompleteEventHandler GetDocumentComplete;
		event GetDataCompleteEventHandler GetDataComplete;
		/// <summary>
		/// The flag tells whether the connection was authorized.
		/// </summary>
		event ConnectCompleteEventHandler ConnectComplete;

		ExcelContinuationAction AfterGetData();
		bool AutomaticallyPopulateExcel { get; }
		ExcelContinuationAction BeforeGetData();
		bool ErrorEventsDisabled { get; }
		bool EventsDisabled { get; }
		/// <summary>
		/// GetData has two forms: one works on a workbook passed by reference, the other hands rows
		/// back through IExcelSheet, the same type that GetDataCompleteEventHandler carries.
		/// </summary>
		bool GetData(ref Excel.Workbook workbook);
		bool GetData(out IExcelSheet sheetData);
		bool Connect();
		/// <summary>
		/// The path comes back through the out parameter, matching what
		/// GetDocumentCompleteEventHandler carries.
		/// </summary>
		bool GetDocument(out string DocumentPath);
		ExcelContinuationAction AfterGetDocument();
		ExcelContinuationAction BeforeGetDocument();
		bool SaveDocument(ref Excel.Workbook workbook);
		ExcelContinuationAction AfterSaveDocument();
		ExcelContinuationAction BeforeSaveDocument();
	}

	public interface IExcelRibbonUI
	{
		event NewLayoutEventHandler NewLayout;
		event ManageLayoutsEventHandler ManageLayouts;
		event QuickGenerateLayoutEventHandler QuickGenerateLayout;
		event QuickEditLayoutEventHandler QuickEditLayout;
		event ShowTaskPaneEventHandler ShowTaskPane;
		event GetLayoutsEventHandler GetLayouts;
		event SendNowEventHandler SendNow;
		event SelectInstructionsEventHandler SelectInstructions;
		event ManageInstructionsEventHandler ManageInstructions;
		event DistributionSettingsEventHandler DistributionSettings;

		/// <summary>
		/// Takes a list of names in the same form that a GetLayouts handler returns.
		/// </summary>
		void LayoutsChanged(List<string> Layouts);
		bool ShowBITools { get; }
		bool ShowDistribution { get; }
	}

	public interface IExcelWorkbookEvents
	{
		event TriggerDataLoadEventHandler TriggerDataLoad;

		/// <summary>
		/// There are two calls, one for a workbook found valid and one for a workbook found
		/// invalid.
		/// </summary>
		void ValidWorkbookLoaded();
		void InvalidWorkbookLoaded();
	}
}
