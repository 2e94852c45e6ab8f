using System;

using Evdavia.NET.Integration.Interfaces;

namespace Evdavia.NET.Integration.Excel
{
	using Excel = Microsoft.Office.Interop.Excel;

	/// <summary>
	/// Deriving from MarshalByRefObject lets the host call the integrator across an AppDomain
	/// boundary through a proxy instead of copying it. Subclasses should keep any state they rely
	/// on reachable from that proxy.
	/// </summary>
	[Serializable]
	public abstract class Base : MarshalByRefObject, IExcelIntegrator
	{
		/// <summary>
		/// This is unique and needed, if you want to release an update it needs to be the same.
		/// </summary>
		public virtual string IntegrationGUID { get { return ""; } }
		public virtual string LanguageCode { get { return "en"; } }
		public virtual string HelpFileURL { get { return "http://www.product-help.example"; } }
		
		protected Base() { }
		
		/// <summary>
		/// Connector authors derive from this to get Continue and false defaults for every step,
		/// overriding only the steps their data source needs.
		/// </summary>
		[Serializable]
		public abstract class MyExcelEvents : MarshalByRefObject, IExcelEvents
		{
			#region IExcelEvents Implementation
			public virtual event SaveDocumentCompleteEventHandler SaveDocumentComplete;
			public virtual event GetDocumentCompleteEventHandler GetDocumentComplete;
			public virtual event GetDataCompleteEventHandler GetDataComplete;
			public virtual event ConnectCompleteEventHandler ConnectComplete;

			event SaveDocumentCompleteEventHandler IExcelEvents.SaveDocumentComplete
			{
				// Explicit interface accessors forward to the public virtual field-like event, so
				// handlers added through IExcelEvents and through the class land on the same
				// delegate list. The lock is taken only when a delegate already exists, because
				// lock on null throws. Each += builds a new delegate, so the locked object is the
				// old list, not a stable monitor.
				add { if (SaveDocumentComplete != null) lock (SaveDocumentComplete) SaveDocumentComplete += value; else SaveDocumentComplete += value; }
				// Removing when no handler is attached does nothing and does not throw.
				remove { if (SaveDocumentComplete != null) lock (SaveDocumentComplete) SaveDocumentComplete -= value; }
			}

			event GetDocumentCompleteEventHandler IExcelEvents.GetDocumentComplete
			{
				add { if (GetDocumentComplete != null) lock (GetDocumentComplete) GetDocumentComplete += value; else GetDocumentComplete += value; }
				remove { if (GetDocumentComplete != null) lock (GetDocumentComplete) GetDocumentComplete -= value; }
			}

			event GetDataCompleteEventHandler IExcelEvents.GetDataComplete
			{
				add { if (GetDataComplete != null) lock (GetDataComplete) GetDataComplete += value; else GetDataComplete += value; }
				remove { if (GetDataComplete != null) lock (GetDataComplete) GetDataComplete -= value; }
			}

			event ConnectCompleteEventHandler IExcelEvents.ConnectComplete
			{
				add { if (ConnectComplete != null) lock (ConnectComplete) ConnectComplete += value; else ConnectComplete += value; }
				remove { if (ConnectComplete != null) lock (ConnectComplete) ConnectComplete -= value; }
			}

			/// <summary>
			/// Should be overridden by an implementing integrator.
			/// </summary>
			public virtual ExcelContinuationAction AfterGetData() { return ExcelContinuationAction.Continue; }
			/// <summary>
			/// Should be overridden by an implementing integrator.
			/// </summary>
			public virtual bool AutomaticallyPopulateExcel { get { return false; } }
			/// <summary>
			/// Should be overridden by an implementing integrator.
			/// </summary>
			public virtual ExcelContinuationAction BeforeGetData() { return ExcelContinuationAction.Continue; }
			/// <summary>
			/// If the integration creator does not implement error handling.
			/// </summary>
			public virtual bool ErrorEventsDisabled { get { return true; } }
			/// <summary>
			/// Summary message being sent back to Evdavia.NET.
			/// 
			/// If the integration creator does not implement messaging.
			/// </summary>
			public virtual bool EventsDisabled { get { return true; } }
			/// <summary>
			/// Run this method in the overriding GetData() method.
			/// </summary>
			public virtual bool GetData(ref Excel.Workbook workbook) { return false; }
			/// <summary>
			/// Used to manipulate an abstract type of IExcelSheet while populating the database with data.
			/// </summary>
			public virtual bool GetData(out IExcelSheet sheetData) { sheetData = null; return false; }
			/// <summary>
			/// This is the initial setup part.
			/// 
			/// Happens on Evdavia.NET being called, if you need to collect ,any credential information you must do it here.
			/// </summary>
			public virtual bool Connect() { return false; }
			/// <summary>
			/// Remember to implement this or else you will experience problems with pulling data from Excel effectively.
			/// </summary>
			public virtual bool GetDocument(out string DocumentPath) { DocumentPath = ""; return false; }
			/// <summary>
			/// Summary notification for Evdavia.NET
			/// </summary>
			public virtual ExcelContinuationAction AfterGetDocument() { return ExcelContinuationAction.Continue; }
			/// <summary>
			/// Summary notification for Evdavia.NET
			/// </summary>
			public virtual ExcelContinuationAction BeforeGetDocument() { return ExcelContinuationAction.Continue; }
			/// <summary>
			/// Run this method as the first portion of your SaveDocument()
			/// </summary>
			public virtual bool SaveDocument(ref Excel.Workbook workbook) { return false; }
			/// <summary>
			/// Summary notification for Evdavia.NET
			/// </summary>
			public virtual ExcelContinuationAction AfterSaveDocument() { return ExcelContinuationAction.Continue; }
			/// <summary>
			/// Summary notification for Evdavia.NET
			/// </summary>
			public virtual ExcelContinuationAction BeforeSaveDocument() { return ExcelContinuationAction.Continue; }
			#endregion
		}

		/// <summary>
		/// Ribbon defaults: each ribbon action is exposed as an event the host can subscribe to,
		/// and both ribbon groups are visible unless overridden.
		/// </summary>
		[Serializable]
		public abstract class MyExcelRibbonUI : MarshalByRefObject, IExcelRibbonUI
		{
			#region IExcelRibbonUI Implementation
			public virtual event NewLayoutEventHandler NewLayout;
			public virtual event ManageLayoutsEventHandler ManageLayouts;
			public virtual event QuickGenerateLayoutEventHandler QuickGenerateLayout;
			public virtual event QuickEditLayoutEventHandler QuickEditLayout;
			public virtual event ShowTaskPaneEventHandler ShowTaskPane;
			public virtual event GetLayoutsEventHandler GetLayouts;
			public virtual event SendNowEventHandler SendNow;
			public virtual event SelectInstructionsEventHandler SelectInstructions;
			public virtual event ManageInstructionsEventHandler ManageInstructions;
			public virtual event DistributionSettingsEventHandler DistributionSettings;

			event NewLayoutEventHandler IExcelRibbonUI.NewLayout
			{
				// Same null-guarded lock and forwarding pattern as the IExcelEvents accessors.
				add { if (NewLayout != null) lock (NewLayout) NewLayout += value; else NewLayout += value; }
				remove { if (NewLayout != null) lock (NewLayout) NewLayout -= value; }
			}

			event ManageLayoutsEventHandler IExcelRibbonUI.ManageLayouts
			{
				add { if (ManageLayouts != null) lock (ManageLayouts) ManageLayouts += value; else ManageLayouts += value; }
				remove { if (ManageLayouts != null) lock (ManageLayouts) ManageLayouts -= value; }
			}

			event QuickGenerateLayoutEventHandler IExcelRibbonUI.QuickGenerateLayout
			{
				add { if (QuickGenerateLayout != null) lock (QuickGenerateLayout) QuickGenerateLayout += value; else QuickGenerateLayout += value; }
				remove { if (QuickGenerateLayout != null) lock (QuickGenerateLayout) QuickGenerateLayout -= value; }
			}

			event QuickEditLayoutEventHandler IExcelRibbonUI.QuickEditLayout
			{
				add { if (QuickEditLayout != null) lock (QuickEditLayout) QuickEditLayout += value; else QuickEditLayout += value; }
				remove { if (QuickEditLayout != null) lock (QuickEditLayout) QuickEditLayout -= value; }
			}

			event ShowTaskPaneEventHandler IExcelRibbonUI.ShowTaskPane
			{
				add { if (ShowTaskPane != null) lock (ShowTaskPane) ShowTaskPane += value; else ShowTaskPane += value; }
				remove { if (ShowTaskPane != null) lock (ShowTaskPane) ShowTaskPane -= value; }
			}

			event GetLayoutsEventHandler IExcelRibbonUI.GetLayouts
			{
				add { if (GetLayouts != null) lock (GetLayouts) GetLayouts += value; else GetLayouts += value; }
				remove { if (GetLayouts != null) lock (GetLayouts) GetLayouts -= value; }
			}

			event SendNowEventHandler IExcelRibbonUI.SendNow
			{
				add { if (SendNow != null) lock (SendNow) SendNow += value; else SendNow += value; }
				remove { if (SendNow != null) lock (SendNow) SendNow -= value; }
			}

			event SelectInstructionsEventHandler IExcelRibbonUI.SelectInstructions
			{
				add { if (SelectInstructions != null) lock (SelectInstructions) SelectInstructions += value; else SelectInstructions += value; }
				remove { if (SelectInstructions != null) lock (SelectInstructions) SelectInstructions -= value; }
			}

			event ManageInstructionsEventHandler IExcelRibbonUI.ManageInstructions
			{
				add { if (ManageInstructions != null) lock (ManageInstructions) ManageInstructions += value; else ManageInstructions += value; }
				remove { if (ManageInstructions != null) lock (ManageInstructions) ManageInstructions -= value; }
			}

			event DistributionSettingsEventHandler IExcelRibbonUI.DistributionSettings
			{
				add { if (DistributionSettings != null) lock (DistributionSettings) DistributionSettings += value; else DistributionSettings += value; }
				remove { if (DistributionSettings != null) lock (DistributionSettings) DistributionSettings -= value; }
			}

			/// <summary>
			/// Called by the event chain when layouts are changed.
			/// </summary>
			public virtual void LayoutsChanged(System.Collections.Generic.List<string> Layouts) { }
			/// <summary>
			/// Returning false hides the BI tools on the ribbon.
			/// </summary>
			public virtual bool ShowBITools { get { return true; } }
			public virtual bool ShowDistribution { get { return true; } }
			#endregion
		}

		/// <summary>
		/// Workbook-level hooks: TriggerDataLoad lets the connector ask the host to start a data
		/// load, and the two callbacks report whether a loaded workbook was accepted.
		/// </summary>
		[Serializable]
        public abstract class MyExcelWorkbookEvents : MarshalByRefObject, IExcelWorkbookEvents
		{
            #region IExcelWorkbookEvents

            public virtual event TriggerDataLoadEventHandler TriggerDataLoad;

            event TriggerDataLoadEventHandler IExcelWorkbookEvents.TriggerDataLoad
            {
                // Same null-guarded lock and forwarding pattern as the other event accessors.
                add { if (TriggerDataLoad != null) lock (TriggerDataLoad) TriggerDataLoad += value; else TriggerDataLoad += value; }
                remove { if (TriggerDataLoad != null) lock (TriggerDataLoad) TriggerDataLoad -= value; }
            }

            public virtual void ValidWorkbookLoaded() { }

            public virtual void InvalidWorkbookLoaded() { }

            #endregion
        }

		/// <summary>
		/// The host reaches the three nested implementations only through these properties, so a
		/// concrete Base must return its own subclass instance for each.
		/// </summary>
		public abstract IExcelEvents ExcelEvents { get; }

		public abstract IExcelRibbonUI RibbonUI { get; }

        public abstract IExcelWorkbookEvents WorkbookEvents { get; }
    }
}
