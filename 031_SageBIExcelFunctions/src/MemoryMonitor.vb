Friend Class MemoryMonitor
    Private Shared MEMORYRECLAIM_THRESHOLD_PERCENTAGE As Long = 50
    Private Shared MAXMEMORY_THRESHOLD_PERCENTAGE As Long = 70 'Added new percentage for low RAM machines for A9-11684#

    Private Shared mobjExcelMemInfo As Diagnostics.ExcelMemInfo

    ''' <summary>
    ''' Must run before any other member is used. Until then mobjExcelMemInfo is Nothing and every
    ''' reading throws.
    ''' </summary>
    Friend Shared Sub Initialise()
        mobjExcelMemInfo = New Diagnostics.ExcelMemInfo(ExcelDna.Integration.ExcelDnaUtil.Application)
    End Sub

    ''' <summary>
    ''' The default value of the memory reclaim threshold is 50.
    '''            (a threshold of 40 means that Excel must use less than 40% of its RAM capacity)
    '''</summary>
    Friend Shared ReadOnly Property RAMAboveReclaimThreshold() As Boolean
        Get
            ' Strictly greater: with the default of 50, 50% used gives False and 51% gives True.
            Return (mobjExcelMemInfo.GetPercentageOfMaxRamUsed > MEMORYRECLAIM_THRESHOLD_PERCENTAGE)
        End Get
    End Property

    Friend Shared ReadOnly Property RAMAboveMaxReclaimThreshold() As Boolean
        Get
            Return (mobjExcelMemInfo.GetPercentageOfMaxRamUsed > MAXMEMORY_THRESHOLD_PERCENTAGE)
        End Get
    End Property

    ''' <summary>
    ''' The value is shared, so it applies to every caller in the process. It is stored as given,
    ''' without a range check.
    ''' </summary>
    Friend Shared Sub SetMemoryReclaimThreshold(ByVal thresholdPercentage As Long)
        MEMORYRECLAIM_THRESHOLD_PERCENTAGE = thresholdPercentage
    End Sub

    Friend Shared Sub SetMaxMemoryReclaimThreshold(ByVal thresholdPercentage As Long)
        MAXMEMORY_THRESHOLD_PERCENTAGE = thresholdPercentage
    End Sub



    Friend Shared Function GetMemoryReclaimThreshold() As Long
        Return MEMORYRECLAIM_THRESHOLD_PERCENTAGE
    End Function

    Friend Shared Function GetMaxMemoryReclaimThreshold() As Long
        Return MAXMEMORY_THRESHOLD_PERCENTAGE
    End Function


    Friend Shared Function GetMemoryUsedPercentage() As Long
        Return mobjExcelMemInfo.GetPercentageOfMaxRamUsed()
    End Function
End Class
