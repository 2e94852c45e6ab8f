/*
 * Stage that offers only FROM, which records the source table on the shared select and returns the
 * FROM stage.
 */
namespace Sage.BI.Data.MemoryDB
{
    internal class SELECTCOLUMNS : ISELECTCOLUMNS
    {
        private ISELECTInternals _select;

        internal SELECTCOLUMNS(ISELECTInternals select)
        {
            _select = select;
        }

        #region ISELECTCOLUMNS Members

        /// <summary>
        /// Building the FROM stage before SetFROMTableName has no effect on what is recorded,
        /// because its constructor only keeps the select reference.
        /// </summary>
        public IFROM FROM(string tableName)
        {
            IFROM result = new MemoryDB.FROM(_select);

            _select.SetFROMTableName(tableName);

            return result;
        }

        #endregion
    }
}
