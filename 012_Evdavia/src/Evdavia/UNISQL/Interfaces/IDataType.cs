namespace Evdavia.UNISQL.Interfaces
{
    /// <summary>
    /// A data type name token (INT, NVARCHAR, ...).
    /// </summary>
    public interface IDataType
    {
    }
}
