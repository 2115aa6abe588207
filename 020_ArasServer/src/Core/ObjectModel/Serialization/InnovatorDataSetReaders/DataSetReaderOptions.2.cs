/*
 * Flags for dataset readers, which can be combined; for example, DoExpand | SelectSubList gives 5.
 */
using System;

namespace Aras.Server.Core.ObjectModel.Serialization.InnovatorDataSetReaders
{
  [Flags]
  internal enum DataSetReaderOptions
  {
    None = 0,
    DoExpand = 1,
    SelectIsEmpty = 2,
    SelectSubList = 4
  }
}
