/*
 * Edge coordinates filled by GetWindowRect and GetClientRect for layout.
 */
namespace Aras.Client.Controls
{
    struct RECT
    {
        public int left;
        public int top;
        public int right;
        public int bottom;
    }
}
