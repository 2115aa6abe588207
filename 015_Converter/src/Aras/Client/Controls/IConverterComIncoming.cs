/*
 * COM dispatch interface that late-bound callers use to reach the four conversions between
 * Advanced Mode, Simple Mode and Aml criteria text that CriteriaConverter implements.
 */
using System;
using System.Runtime.InteropServices;

namespace Aras.Client.Controls
{
    [ComVisible(true),
        InterfaceType(ComInterfaceType.InterfaceIsIDispatch),
        Guid("294C8722-EC7E-4fb5-81A0-1706EF5753B6")]
    public interface  IConverterComIncoming
    {
        string AdvancedToAml(string criteria, string operation, string nodeName);

        string AmlToAdvanced(string data);

        string SimpleToAml(string criteria, string nodeName);

        string AmlToSimple(string data);

    }

}
