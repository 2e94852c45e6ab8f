/*
 * Declares an attachment contract holding a name, a file path and raw data bytes.
 */
namespace ExtendedMAPIWrapper
{
	public interface IMessageAttachment
	{
		string Name{get;set;}
		string Path{get;set;}
		byte[] Data{get;set;}
	}
}
