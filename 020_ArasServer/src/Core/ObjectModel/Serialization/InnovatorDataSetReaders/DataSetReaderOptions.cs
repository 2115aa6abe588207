/*
 * Bit flags combined with OR, e.g. DoExpand | SelectSubList is 0x00005; None is 0.
 */
using System;

namespace Aras.Server.Core.ObjectModel.Serialization.InnovatorDataSetReaders
{
  [Flags]
  internal enum DataSetReaderOptions : int
  {
    None = 0x00000,
    DoExpand = 0x00001,
    SelectIsEmpty = 0x00002,
    SelectSubList = 0x00004
  }
}
