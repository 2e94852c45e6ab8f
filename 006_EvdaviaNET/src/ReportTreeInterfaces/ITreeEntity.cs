
/*
 * Extends the entity contract with a collection of children, a way to add a child and a way to
 * clear the parent.
 */
namespace Evdavia.NET.ReportTreeInterfaces
{
    public interface ITreeEntity : IEntityObject
    {
        TreeEntityCollection Children { get; set; }
        void AddChild(ITreeEntity child);
        void ClearParent();
    }
}
