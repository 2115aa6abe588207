/*
 * Win32 message ids the dialog hook tests. The two WM_CTLCOLOR values bound an inclusive range
 * that triggers color sampling.
 */
namespace Aras.Client.Controls
{
    static class WindowMessage
    {
        public const ushort WM_INITDIALOG = 0x0110;
        public const ushort WM_KEYFIRST = 0x0100;
        public const ushort WM_KEYLAST = 0x0108;
        public const ushort WM_MOUSEFIRST = 0x0200;
        public const ushort WM_MOUSELAST = 0x020A;
        public const ushort WM_SETCURSOR = 0x20;
        //messages need to refresh colorFieldControl
        public const ushort WM_CTLCOLORMSGBOX = 0x0132;
        public const ushort WM_CTLCOLORSTATIC = 0x0138;
    }
}
