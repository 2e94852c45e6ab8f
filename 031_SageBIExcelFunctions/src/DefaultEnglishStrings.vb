''' <summary>
''' Add all default english strings here that should be setup in the internal 
''' stringtable when loaded - don't depend on the english - RESX_NEW file being read
''' correctly - most important to setup all internal error messages here in case 
''' of corrupted resx_new file.
''' </summary>
''' <remarks></remarks>
Friend Class DefaultEnglishStrings
    ''' <summary>
    ''' The shared constructor fills this table and GetStrings hands it out. StringResourceTable
    ''' copies every entry into its own table when that class first loads. Its Load clears that
    ''' table, so once it runs, keys absent from the loaded list come back as MISSING RESOURCE
    ''' followed by the key.
    ''' </summary>
    Private Shared _stringtable As Dictionary(Of String, String)

    'static constructor - always 
    Shared Sub New()
        ' The default comparer is case-sensitive, but StringResourceTable upper-cases each key as
        ' it copies. That is why the keys here are written in upper case, and lookups there ignore
        ' case.
        _stringtable = New Dictionary(Of String, String)
        ' Filling from the shared constructor means the table is complete before GetStrings can
        ' first return it.
        SetupDefaultStrings()
    End Sub

    ''' <summary>
    ''' Each key must appear only once here, because Dictionary.Add throws on a repeated key. Since
    ''' this runs inside the shared constructor, that failure would surface as a
    ''' TypeInitializationException on first use of the class. Texts keep literal backslash
    ''' sequences and %n placeholders, which StringResourceTable.GetStringByResourceID later turns
    ''' into line breaks and values.
    ''' </summary>
    Private Shared Sub SetupDefaultStrings()
        'Report Designer Messages for the Drilldown and Financial Query Classes
        _stringtable.Add("ERR_DRILL_COULDNT_CONNECT_TO_METABASE", "Couldn't connect to the metadatabase -  %1")
        _stringtable.Add("ERR_DRILL_COULDNT_LOCATE_DRILLDOWN_REPORT", "The drilldown report %1 required to perform the drilldown doesn't exist")
        _stringtable.Add("ERR_DRILL_COULDNT_LOCATE_DRILLDOWN_REPORT_CONTAINER_LINK", "The container link for report %1 required to perform the drilldown doesn't exist")
        _stringtable.Add("ERR_DRILL_DRILLDOWN_REPORT_CONTAINER_DOESNT_EXIST", "The container with id %1 for report %2 required to perform the drilldown doesn't exist")
        _stringtable.Add("ERR_DRILL_DRILLDOWN_REPORT_CONNECTION_DOESNT_EXIST", "The connection with id %1 for report %2 required to perform the drilldown doesn't exist")
        _stringtable.Add("ERR_DRILL_DRILLDOWN_TENANTCODE_DOESNT_EXIST_IN_TENANT_CACHE", "Company %1 not found in tenant connection cache")
        ' With the values ("7","Accounts","A=1","A,B"), this reads row number 7 for data object
        ' Accounts, a line break, the values heading, a line break, A=1, a blank line, then
        ' columns [A,B]. Each two-character backslash-n becomes one line feed when looked up.
        _stringtable.Add("ERR_DATA_DUPLICATE_DATAOBJECT", "A row with duplicates was encountered at row number %1 for data object %2\nThe values are: \n%3\n\nThe combination of columns [%4] needs to be unique for every row")
        _stringtable.Add("ERR_DATA_MISSING_SHEETDATA_FOR_DATAOBJECT_HEADING", "The workbook does not contain sheets with valid data for the following:")
        ' With three values, ("Budgets","BudgetSheet","Year, Amount") gives "Budgets (requires a
        ' sheet named BudgetSheet with named range columns [Year, Amount])".
        _stringtable.Add("ERR_DATA_MISSING_SHEETDATA_FOR_DATAOBJECT_DETAIL", "%1 (requires a sheet named %2 with named range columns [%3])")
        _stringtable.Add("ERR_DATA_NULLVALUE_IN_DATAOBJECT_COLUMN", "A null value in column %1 was encountered at row number %2 for data object %3")
        _stringtable.Add("ERR_REPORT_DESIGNER_NOT_LICENSED", "Report Designer license required")
        _stringtable.Add("ERR_ACCOUNT_SET_DOESNT_EXIST", "Account set %1 doesn't exist")
        'balance, transaction - Sheet Names
        _stringtable.Add("LABEL_BALANCE_DRILLDOWN_SHEET_PREFIX", "Drill Balance")
        _stringtable.Add("ERR_DRILL_BALANCE_DRILLDOWN_NODATA", "There is no drill down data for selected cell")
        ' Same text as the balance message, but under its own key, so each can be changed without
        ' the other.
        _stringtable.Add("ERR_DRILL_TRANSACTION_DRILLDOWN_NODATA", "There is no drill down data for selected cell")
        _stringtable.Add("LABEL_TRANSACTION_DRILLDOWN_SHEET_PREFIX", "Drill Transactions")
        _stringtable.Add("ERR_DRILLDOWN_EMPTYCELL", "Please select a cell which has a supported formula to drill down")
        ' Shares its text with ERR_DRILLDOWN_EMPTYCELL but is a separate key, so the two cases can
        ' be worded differently.
        _stringtable.Add("ERR_DRILLDOWN_CELLFORMULA_NOTDRILLABLE_TO_BALANCE", "Please select a cell which has a supported formula to drill down")
        _stringtable.Add("ERR_DRILLDOWN_CELLFORMULA_HAS_MORE_THAN_ONE_DRILLABLE_FUNCTION", "The formula in this cell has more than 1 GL function - it is only possible to drilldown into a cell formula that has 1 GL function")
        _stringtable.Add("ERR_DRILLDOWN_CACHED_FUNCTION_EVALUATION_FAILURE", "Couldn't perform function evaluation")
        _stringtable.Add("ERR_DRILLDOWN_CELLFORMULA_NOTDRILLABLE_TO_TRANSACTIONS", "Please select a cell which has a supported formula to drill down to transactions.")
        _stringtable.Add("ERR_ACCOUNT_SET_INVALID_GLLINK_EXPRESSION", "Invalid GL Link expression in account set %1")
        'GLLINK Functionerrortypes
        _stringtable.Add("ERR_PARSE_GLLINK_INVALIDBRACKETS", "Incorrect Brackets Structure")
        _stringtable.Add("ERR_PARSE_GLLINK_INVALIDACCOUNTSET", "Incorrect Account Set")
        _stringtable.Add("ERR_PARSE_GLLINK_INVALIDACCOUNTRANGE", "Incorrect Account Range")
        _stringtable.Add("ERR_PARSE_GLLINK_INVALIDMATHEXPRESSION", "Incorrect Mathematical Expression")
        _stringtable.Add("ERR_PARSE_GLLINK_INVALIDCHARACTER", "Incorrect Input Character")
        ' With three values, ("A+B","Incorrect Account Range","4") gives "Invalid GL Link A+B -
        ' Incorrect Account Range near character number 4". The GL period and year messages below
        ' follow the same pattern.
        _stringtable.Add("ERR_PARSE_GLLINK_INVALIDGENERAL", "Invalid GL Link %1 - %2 near character number %3")
        _stringtable.Add("ERR_PARSE_GLPERIOD_INVALID", "Invalid GL Period %1 - %2 near character number %3")
        _stringtable.Add("ERR_PARSE_GLYEAR_INVALID", "Invalid GL Year %1 - %2 near character number %3")
        ' The text is only a placeholder, so the first value passed comes back unchanged. With no
        ' values the text stays as the literal %1, because an unmatched placeholder is left as it
        ' is.
        _stringtable.Add("ERR_FUNCTIONERROR_EXCEL_CELL_MESSAGE", "%1")
        _stringtable.Add("ERR_FUNCTION_ARG_ISNOT_NUMBER", "Please enter a valid %1")
        _stringtable.Add("ERR_DATALOAD_FAILED", "Invalid data - %1")
        _stringtable.Add("ERR_NO_CURRENT_YEAR_FOUND_FOR_COMPANY", "No current year found for company [%1]")
        _stringtable.Add("ERR_NO_COMPANYNAME_FOUND_FOR_COMPANY", "No company name found for company code [%1]")
        _stringtable.Add("ERR_NO_CURRENT_PERIOD_FOUND_FOR_COMPANY", "No current period found for company [%1]")
        _stringtable.Add("ERR_REPORT_TREE_NOTFOUND_DOESNT_EXIST", "Reporting tree [%1] doesn't exist")
        _stringtable.Add("ERR_REPORT_TREE_NOTFOUND_NAMEBLANK", "Invalid report tree name - report tree name shouldn't be blank")
        _stringtable.Add("ERR_REPORT_TREE_COULDNT_FIND_UNITPATHS", "Couldn't find report tree paths for tree [%1]")
        ' The square brackets and > separators are plain text; only %1 is replaced.
        _stringtable.Add("ERR_REPORT_TREE_INVALID_PATH", "Invalid reporting tree unit path [%1]. Path should be of the format [TREENAME>PARENT>PARENT>...>UNIT]")
        _stringtable.Add("ERR_REPORT_TREEUNITPATH_REPORTTREENAMEBLANK", "Can't process blank reporting tree name")
        _stringtable.Add("ERR_REPORT_TREEUNITPATH_DOESNT_EXIST", "Reporting tree unit path [%1] doesn't exist")
        _stringtable.Add("ERR_REPORT_TREEUNITPATH_NULLUNITS_FOUND", "NULL units encountered")
        _stringtable.Add("ERR_REPORT_TREEUNITPATH_ZEROUNITS_FOUND", "Zero units found")

        'view names
        _stringtable.Add("LABEL_TASKPANE_REPORTTREES_NOREPORTTREESCREATED", "no reporting trees created")
        _stringtable.Add("LABEL_REPORT_TREE_VIEW_HEADING", "REPORTING TREE")

        'Properties dialog strings
        _stringtable.Add("LABEL_DATALOAD_START", "Loading Data...")
        _stringtable.Add("LABEL_DATALOAD_COMPLETE", "Loading Data Complete")
        _stringtable.Add("LABEL_DATALOAD_ERROR_TITLE", "Problem Loading Data")

        'ViewReportingTree
        _stringtable.Add("ERR_VIEWREPORTTREE_TREE_DOESNT_EXIST", "Reporting tree [%1] doesn't exist")

        'taskpane Labels
        _stringtable.Add("LABEL_TASKPANE_TAB_LAYOUTS", "layouts")
        _stringtable.Add("LABEL_TASKPANE_TAB_LISTS", "lists")
        _stringtable.Add("LABEL_TASKPANE_TAB_FORMULAS", "formulas")
        _stringtable.Add("LABEL_TASKPANE_TAB_TREES", "trees")
        _stringtable.Add("LABEL_TASKPANE_TAB_TOOLS", "tools")
        _stringtable.Add("LABEL_TASKPANE_BUTTON_MANAGELAYOUTS", "Manage")
        _stringtable.Add("LABEL_TASKPANE_BUTTON_MANAGETREES", "Manage")
        _stringtable.Add("LABEL_TASKPANE_HEADING", "FINANCIALS")
        _stringtable.Add("LABEL_TASKPANE_COMPANY_SELECTOR_DROPDOWNHEADING", "Select a GL Company")
        _stringtable.Add("LABEL_TASKPANE_MISSING_ACCOUNTS_HEADING", "Missing Accounts")
        _stringtable.Add("LABEL_TASKPANE_MISSING_ACCOUNTS_DROPDOWNHEADING", "View")
        _stringtable.Add("LABEL_TASKPANE_MISSING_ACCOUNTS_DROPDOWN_CURRENT_SHEET", "Current Sheet")
        _stringtable.Add("LABEL_TASKPANE_MISSING_ACCOUNTS_DROPDOWN_ALL_SHEETS", "All Sheets")
        _stringtable.Add("LABEL_MISSING_ACCOUNTS_HEADING", "Missing Accounts")
        _stringtable.Add("LABEL_MISSING_ACCOUNTS_BODY_GOOD", "Hooray! You have no missing accounts.")
        _stringtable.Add("LABEL_MISSING_ACCOUNTS_BODY_BAD", "You have accounts which exist in your report data that are missing from your layout(s).")

        ' The backslash-n becomes a line feed, so the named range name, preceded by a space,
        ' appears on a second line.
        _stringtable.Add("ERROR_WORKBOOK_METADATALOCATIONNAMEDRANGE_NOT_FOUND", "Couldn't  determine metadata location.\n %1 named range does not exist.")

        _stringtable.Add("LABEL_EXCEL_ADDINSMENU_RDA_TITLE", "Report Designer Add-in")
        _stringtable.Add("LABEL_EXCEL_ADDINSMENU_RDA_SHOWTASKPANE", "Show Task Pane")
        _stringtable.Add("ERROR_SHOWTASKPANE_DATANOTVALID", "This workbook does not have valid data to use in the Report Designer Add-in")
        _stringtable.Add("ERROR_TITLE_SHOWTASKPANE_DATANOTVALID", "Workbook not valid")
        _stringtable.Add("ERROR_TITLE_SHOWTASKPANE_UNHANDLEDERROR", "An unexpected error occurred")


        'RDA COntext Menu
        _stringtable.Add("LABEL_EXCEL_RIGHTCLICK_DRILLDOWN", "Drill Down")

        _stringtable.Add("LABEL_DRILLDOWN_PROGRESS", "Loading Data...")
        _stringtable.Add("LABEL_DRILLDOWN_ERRORHEADING", "Drill Down Problem")
        _stringtable.Add("LABEL_UNHANDLEDERROR_TASKPANE_ERRORHEADING", "Oops! A Problem")
        _stringtable.Add("ERROR_TITLE_UNHANDLEDERROR", "Error")
        ' The error text given as the first value starts on a new line after the colon, preceded
        ' by a space.
        _stringtable.Add("ERROR_UNHANDLEDERROR", "An unexpected error occurred: \n %1")
        _stringtable.Add("ERR_FUNCTIONERROR_EXCEL_CELL_OUTOFMEMORY_MESSAGE", "The report contains too much data. Please apply filters.")
        _stringtable.Add("ERR_FUNCTIONERROR_EXCEL_OUTOFMEMORY_MESSAGE_TITLE", "Warning!")
        _stringtable.Add("ERR_FUNCTIONERROR_EXCEL_OUTOFMEMORY_MESSAGE", "The report contains too much data. Please apply filters.")

        ' %1 sits directly after Oops with no space, so a value such as "!" gives "Oops! Sorry
        ' About This".
        _stringtable.Add("WARNING_TITLE", "Oops%1 Sorry About This")
        ' Ends in backslash-n then backslash-r. Lookup replaces \n first and \r second, giving a
        ' line feed followed by a carriage return. There are no placeholders to fill.
        _stringtable.Add("WARNING_LARGE_DATA_32BIT_ABOVE3GB", "The amount of data this report needs to load exceeds the amount of memory you have available. Consider reducing the amount of data this report loads by applying filters or upgrading to a 64 bit environment with more memory.\n\r")
        _stringtable.Add("WARNING_LARGE_DATA_32BIT_NOT_ABOVE3GB", "The amount of data this report needs to load exceeds the amount of memory you have available. Consider reducing the amount of data this report loads by applying filters or upgrading your workstation memory.\n\r")
        _stringtable.Add("WARNING_LARGE_DATA_64BIT", "The amount of data this report needs to load exceeds the amount of memory you have available. Consider reducing the amount of data this report loads by applying filters or upgrading available memory.\n\r")
    End Sub
    ''' <summary>
    ''' Returns the shared instance itself rather than a copy, so any change a caller makes to it
    ''' alters the defaults for every later reader.
    ''' </summary>
    Friend Shared Function GetStrings() As Dictionary(Of String, String)
        Return _stringtable
    End Function

End Class
