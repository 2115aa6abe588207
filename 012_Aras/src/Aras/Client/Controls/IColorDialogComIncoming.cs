using System;
using System.Runtime.InteropServices;

namespace Aras.Client.Controls {
    /// <summary>
    /// What a page's script calls on the colour dialog control.
    /// </summary>
    [Guid("5AC7952A-2A37-45A0-BCD0-D7E3932559DF")]
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface IColorDialogComIncoming {
        String GetColor(String color, [Optional] object useCustomCombo);
    }
}
