/*
 * Declares an entity with an ID, a name and a reference to a parent entity.
 */
namespace Evdavia.NET.ReportTreeInterfaces
{
    public interface IEntityObject
    {
        string ID { get; set; }
        string Name { get; set; }
        IEntityObject Parent { get; set; }
    }
}
