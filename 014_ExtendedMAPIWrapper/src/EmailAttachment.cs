/*
 * Holds one attachment's name, path and raw bytes as an IMessageAttachment. The constructor sets
 * all three together, and each property can replace its value afterwards.
 */
namespace ExtendedMAPIWrapper
{
    public class EmailAttachment : IMessageAttachment
    {
        private byte[] m_data;
        private string m_name = string.Empty;
        private string m_path = string.Empty;

        /// <summary>
        /// Stores the given references as they are, so null arguments are kept and come back as
        /// null from the properties.
        /// </summary>
        public EmailAttachment(string name, string path, byte[] data)
        {
            m_name = name;
            m_path = path;
            m_data = data;
        }

        public string Name
        {
            get
            {
                return m_name;
            }
            set
            {
                m_name = value;
            }

        }
        public string Path
        {
            get
            {
                return m_path;
            }
            set
            {
                m_path = value;
            }
        }
        public byte[] Data
        {
            get
            {
                return m_data;
            }
            set
            {
                m_data = value;
            }
        }
    }
}
