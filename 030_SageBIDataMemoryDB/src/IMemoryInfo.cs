namespace Sage.BI.Diagnostics
{
    /// <summary>
    /// What Database asks of its host: how full memory is, in percent. 031's ExcelMemInfo implements it.
    /// </summary>
    public interface IMemoryInfo
    {
        long GetPercentageOfMaxRamUsed();
    }
}
