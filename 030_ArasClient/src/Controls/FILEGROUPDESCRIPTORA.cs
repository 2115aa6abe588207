/*
 * Pairs an item count with the array of file descriptors it counts, using the same sequential
 * Unicode layout as the descriptor.
 */
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace Aras.Client.Controls
{
    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    internal struct FILEGROUPDESCRIPTORA
    {
        internal uint cItems;
        internal FILEDESCRIPTOR[] Fgd;
    }
}
