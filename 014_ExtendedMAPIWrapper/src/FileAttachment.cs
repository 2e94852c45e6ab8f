/*
 * Auto-property IMessageAttachment carrying a name, path and byte data.
 */
namespace ExtendedMAPIWrapper
{
    public class FileAttachment : IMessageAttachment
    {
        public string Name { get; set; }
        public string Path { get; set; }


        public byte[] Data { get; set; }
    }
}
