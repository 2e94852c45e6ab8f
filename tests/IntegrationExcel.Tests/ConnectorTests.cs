/*
 * Tests the Base class that Excel connectors derive from. PlainConnector subclasses only the three
 * nested defaults, to show the default answers. DataConnector overrides events and members, to
 * show that handlers the host adds through the interfaces land on the overridden events and are
 * raised. Each connector creates its nested objects once and returns them from overridden
 * properties, so every access sees the same object.
 */
using System.Collections.Generic;
using Evdavia.NET.Integration.Excel;
using Evdavia.NET.Integration.Interfaces;
using Xunit;
using Excel = Microsoft.Office.Interop.Excel;

namespace IntegrationExcel.Tests
{
	// A connector written the way a connector author writes one: a direct subclass of Base with
	// its own subclasses of the three nested defaults.
	public class PlainConnector : Base
	{
		/// <summary>
		/// Empty subclasses keep every default of the nested classes.
		/// </summary>
		class Events : MyExcelEvents { }
		class Ribbon : MyExcelRibbonUI { }
		class Workbook : MyExcelWorkbookEvents { }
		/// <summary>
		/// Created once, so handlers attached through one property access are on the object later
		/// called.
		/// </summary>
		readonly IExcelEvents events = new Events();
		readonly IExcelRibbonUI ribbon = new Ribbon();
		readonly IExcelWorkbookEvents workbook = new Workbook();
		public override IExcelEvents ExcelEvents => events;
		public override IExcelRibbonUI RibbonUI => ribbon;
		public override IExcelWorkbookEvents WorkbookEvents => workbook;
	}

	public class Sheet : IExcelSheet
	{
		/// <summary>
		/// A heading row and one data row; FirstRowHeadings marks the first as headings.
		/// </summary>
		public List<List<string>> Rows { get; } = new List<List<string>> { new List<string> { "Code", "Name" }, new List<string> { "1000", "Bank" } };
		public bool FirstRowHeadings => true;
	}

	public class DataConnector : Base
	{
		/// <summary>
		/// Replaces the default empty GUID.
		/// </summary>
		public override string IntegrationGUID => "{B7D0A5C2-0000-4000-8000-000000000001}";

		// Overriding an event gives the connector a delegate of its own to raise; handlers that
		// the host adds through the interface land on it.
		public class Events : MyExcelEvents
		{
			public override event ConnectCompleteEventHandler ConnectComplete;
			public override event GetDataCompleteEventHandler GetDataComplete;
			/// <summary>
			/// Raises ConnectComplete with true before returning true; the null-conditional call
			/// does nothing when no handler is attached.
			/// </summary>
			public override bool Connect() { ConnectComplete?.Invoke(true); return true; }
			public override bool GetData(out IExcelSheet sheetData)
			{
				// Assigned before the event is raised, so handlers receive the same sheet the
				// caller gets back.
				sheetData = new Sheet();
				GetDataComplete?.Invoke(sheetData);
				return true;
			}
			public override bool GetDocument(out string DocumentPath) { DocumentPath = "book.xlsx"; return true; }
		}

		public class Ribbon : MyExcelRibbonUI
		{
			public override event GetLayoutsEventHandler GetLayouts;
			public List<string> Known;
			public override bool ShowBITools => false;
			public override void LayoutsChanged(List<string> Layouts) { Known = Layouts; }
			/// <summary>
			/// Calls GetLayouts directly, so a handler must be attached first; the test adds one
			/// before asking.
			/// </summary>
			public List<string> AskLayouts() => GetLayouts();
		}

		public class Workbook : MyExcelWorkbookEvents
		{
			public override event TriggerDataLoadEventHandler TriggerDataLoad;
			public int Valid;
			/// <summary>
			/// Counts the call, then raises TriggerDataLoad.
			/// </summary>
			public override void ValidWorkbookLoaded() { Valid++; TriggerDataLoad?.Invoke(); }
		}

		/// <summary>
		/// Typed as the nested classes, so the test can cast RibbonUI and WorkbookEvents back to
		/// them.
		/// </summary>
		readonly Events events = new Events();
		readonly Ribbon ribbon = new Ribbon();
		readonly Workbook workbook = new Workbook();
		public override IExcelEvents ExcelEvents => events;
		public override IExcelRibbonUI RibbonUI => ribbon;
		public override IExcelWorkbookEvents WorkbookEvents => workbook;
	}

	public class ConnectorTests
	{
		[Fact]
		public void Each_step_answers_its_default()
		{
			IExcelIntegrator bridge = new PlainConnector();
			IExcelEvents e = bridge.ExcelEvents;
			// A null workbook passed by ref is enough, since the defaults return false.
			Excel.Workbook wb = null;

			// The defaults are an empty GUID and language "en".
			Assert.Equal("", bridge.IntegrationGUID);
			Assert.Equal("en", bridge.LanguageCode);
			Assert.Equal(ExcelContinuationAction.Continue, e.BeforeGetData());
			Assert.Equal(ExcelContinuationAction.Continue, e.AfterGetData());
			Assert.Equal(ExcelContinuationAction.Continue, e.BeforeGetDocument());
			Assert.Equal(ExcelContinuationAction.Continue, e.AfterGetDocument());
			Assert.Equal(ExcelContinuationAction.Continue, e.BeforeSaveDocument());
			Assert.Equal(ExcelContinuationAction.Continue, e.AfterSaveDocument());
			// The default actions all return false, with a null sheet and an empty path as their
			// out values.
			Assert.False(e.Connect());
			Assert.False(e.GetData(ref wb));
			Assert.False(e.SaveDocument(ref wb));
			Assert.False(e.GetData(out IExcelSheet sheet));
			Assert.Null(sheet);
			Assert.False(e.GetDocument(out string path));
			Assert.Equal("", path);
			Assert.False(e.AutomaticallyPopulateExcel);
			// By default both events and error events are disabled.
			Assert.True(e.EventsDisabled);
			Assert.True(e.ErrorEventsDisabled);
			Assert.True(bridge.RibbonUI.ShowBITools);
			Assert.True(bridge.RibbonUI.ShowDistribution);
			// The default handlers accept these calls and do nothing.
			bridge.RibbonUI.LayoutsChanged(new List<string> { "P&L" });
			bridge.WorkbookEvents.ValidWorkbookLoaded();
			bridge.WorkbookEvents.InvalidWorkbookLoaded();
			e.ConnectComplete -= a => { }; // nothing attached: no error
		}

		[Fact]
		public void Overrides_answer_and_raise_to_handlers_hooked_through_the_interface()
		{
			IExcelIntegrator bridge = new DataConnector();
			// A nullable bool tells "never raised" apart from false.
			bool? authorized = null;
			IExcelSheet loaded = null;
			int loads = 0;
			bridge.ExcelEvents.ConnectComplete += a => authorized = a;
			bridge.ExcelEvents.GetDataComplete += s => loaded = s;
			bridge.WorkbookEvents.TriggerDataLoad += () => loads++;
			bridge.RibbonUI.GetLayouts += () => new List<string> { "Balance sheet", "P&L" };

			Assert.Equal("{B7D0A5C2-0000-4000-8000-000000000001}", bridge.IntegrationGUID);
			Assert.True(bridge.ExcelEvents.Connect());
			Assert.True(authorized);
			Assert.True(bridge.ExcelEvents.GetData(out IExcelSheet sheet));
			Assert.Same(sheet, loaded);
			Assert.Equal("Bank", sheet.Rows[1][1]);
			Assert.True(bridge.ExcelEvents.GetDocument(out string path));
			Assert.Equal("book.xlsx", path);
			Assert.Equal(ExcelContinuationAction.Continue, bridge.ExcelEvents.BeforeGetData());
			Assert.False(bridge.RibbonUI.ShowBITools);

			var ribbon = (DataConnector.Ribbon)bridge.RibbonUI;
			Assert.Equal(new[] { "Balance sheet", "P&L" }, ribbon.AskLayouts());
			var layouts = new List<string> { "Cash flow" };
			bridge.RibbonUI.LayoutsChanged(layouts);
			// LayoutsChanged stores the very list passed in, not a copy.
			Assert.Same(layouts, ribbon.Known);

			bridge.WorkbookEvents.ValidWorkbookLoaded();
			Assert.Equal(1, ((DataConnector.Workbook)bridge.WorkbookEvents).Valid);
			// One ValidWorkbookLoaded gives one count and one TriggerDataLoad.
			Assert.Equal(1, loads);
		}
	}
}
