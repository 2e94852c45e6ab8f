namespace Expression.Blend.SampleData.FileFormats
{
    /// <summary>An entry of the designer's sample file formats list (<see cref="ItemCollection"/>); it carries no data.</summary>
    public class Item
    {
    }
}
