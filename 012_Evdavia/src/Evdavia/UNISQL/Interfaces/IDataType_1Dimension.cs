namespace Evdavia.UNISQL.Interfaces
{
    /// <summary>
    /// A data type that takes one size, as in NVARCHAR(50).
    /// </summary>
    public interface IDataType_1Dimension
    {
        int Size { get; set; }
        bool HasSize { get; set; }
    }
}
