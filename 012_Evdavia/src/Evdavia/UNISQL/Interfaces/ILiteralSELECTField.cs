/*
 * Declares the contract for a literal SELECT field that carries a read-write Alias.
 */
namespace Evdavia.UNISQL.Interfaces
{
    public interface ILiteralSELECTField
    {
        string Alias { get; set; }
    }
}
