''' <summary>
''' Groups the Integer-backed enumerations for grant and revoke modes, login modes, securable action
''' codes and metadata object types, with no logic of their own.
''' </summary>
Public Module modEnum

    ''' <summary>
    ''' Values start at 1, so an Integer of zero matches neither member.
    ''' </summary>
    Public Enum eAccessMode As Integer
        ExplicitGrant = 1
        ExplicitRevoke = 2
    End Enum

    ''' <summary>
    ''' Uses the same 1 and 2 as eAccessMode, with grant at 1 and revoke at 2.
    ''' </summary>
    Public Enum eRestrictiveStatus As Integer
        Grant = 1
        Revoke = 2
    End Enum

    ''' <summary>
    ''' No values are assigned, so members count up from 0: ePrompt is 0 and eWorkstaion is 3.
    ''' </summary>
    Public Enum eAlchWSLoginModes As Integer
        ePrompt
        eStandard
        eIntegrated
        eWorkstaion
    End Enum

    ''' <summary>
    ''' Each object kind has its own block of 100 codes, opening at a value ending in 01; unassigned
    ''' members are one more than the previous, so ReportOpen is 10102 and ReportEditTemplate is
    ''' 10110.
    ''' </summary>
    Public Enum eSecuredActions As Integer
        '----------Reporting
        ReportAll = 10101
        ReportOpen
        ReportEdit
        ReportDelete
        ReportMove
        ReportCopy
        ReportUse
        ReportHistory
        ReportExport
        ReportEditTemplate

        '----------Folder
        FolderAll = 10201
        FolderOpen
        FolderAddChildren
        FolderEdit
        FolderDelete
        FolderUse

        '----------Container
        CntUseInReport = 10301
        CntSelectForReport

        '----------Connection
        ConnUseInReport = 10401

        '----------Root
        RootAll = 10501
        RootOpen
        RootAddChildren
        RootToggleOutputMode

        ''' <summary>
        ''' This block opens at 10601, so AdminRootMngLogs works out to 10609.
        ''' </summary>
        AdminRootAll = 10601
        AdminRootOpen
        AdminRootAddChildren
        AdminRootEdit
        AdminRootLicenseMngr
        AdminRootMetaBaseUpd
        AdminRootCommunity
        AdminRootConfigRender
        AdminRootMngLogs

        '----------AdminConnection
        AdminConnall = 10701
        AdminConnOpen
        AdminConnAddChildren
        AdminConnEdit
        AdminConnDelete
        AdminConnMove
        AdminConnCopy
        AdminConnUse
        AdminConnImportReport

        '----------AdminContainer
        AdminCntAll = 10801
        AdminCntOpen
        AdminCntAddChildren
        AdminCntEdit
        AdminCntDelete
        AdminCntMove
        AdminCntCopy
        AdminCntUse

        '----------AdminConnType
        AdminConnTypeAll = 10901
        AdminConnTypeOpen
        AdminConnTypeAddChildren
        AdminConnTypeEdit
        AdminConnTypeDelete
        AdminConnTypeCreateMBFile = 10905
    End Enum

    ''' <summary>
    ''' Numbering starts at 1 and runs on without gaps through both groups, so Root is 8 and
    ''' AdminConnType is 12.
    ''' </summary>
    Public Enum eMetaDataObjectType As Integer
        '----------Managed
        ConnectionType = 1
        Connection
        Container
        Expression
        Folder
        Report
        ReportEntity
        Root
        '----------Admin
        AdminRoot
        AdminConnection
        AdminContainer
        AdminConnType
    End Enum

End Module
