/*
 * Declares an empty public class whose constructor does nothing.
 */
namespace Evdavia.NET.WPFUI.Metro
{
    public class PlaceholderClass
    {
        public PlaceholderClass()
        {
            
        }
    }
}
