Imports System.Diagnostics

Namespace Global.Sage.BI.Diagnostics

    ''' <summary>
    ''' How much memory the Excel process (the one the add-in runs in) uses against what it can have: the
    ''' address space of a 32-bit process, the machine's physical memory for a 64-bit one.
    ''' </summary>
    Friend Class ExcelMemInfo
        Implements IMemoryInfo

        Private Const MB As Long = 1024 * 1024
        Private Const MAX_32BIT_PROCESS_MB As Long = 2048

        ''' <summary>
        ''' The add-in runs inside Excel, so Excel's process is this one.
        ''' </summary>
        Public Sub New(ByVal excelApplication As Object)
        End Sub

        ''' <summary>The machine's physical memory in MB.</summary>
        Public ReadOnly Property TotalPhysicalMemory() As Long
            Get
                Return CLng(New Microsoft.VisualBasic.Devices.ComputerInfo().TotalPhysicalMemory \ CULng(MB))
            End Get
        End Property

        Public Function GetPercentageOfMaxRamUsed() As Long Implements IMemoryInfo.GetPercentageOfMaxRamUsed
            Dim maxMB As Long = If(Environment.Is64BitProcess, TotalPhysicalMemory, MAX_32BIT_PROCESS_MB)
            Dim usedMB As Long = Process.GetCurrentProcess().WorkingSet64 \ MB
            Return usedMB * 100 \ maxMB
        End Function
    End Class
End Namespace
