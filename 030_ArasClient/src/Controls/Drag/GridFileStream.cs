/*
 * Adapts a .NET stream to the COM IStream interface so that it can be read through COM. Read pulls
 * data from the wrapped stream in chunks. Seek, Stat and Clone return fixed or trivial answers,
 * and the write, commit, lock, copy and size members do nothing.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;

namespace Aras.Client.Controls.Drag
{
    internal class GridFileStream : IStream
    {
        private System.IO.Stream responseStream;


        /// <summary>
        /// Read uses this stream directly, so the argument must be non-null before Read is called.
        /// </summary>
        public GridFileStream(System.IO.Stream responseStream)
        {
            if (responseStream != null)
            {
                this.responseStream = responseStream;
            }
        }

        #region IStream Members

        public void Clone(out IStream ppstm)
        {
            // Returns this same object rather than an independent copy, so a clone shares the read
            // position.
            ppstm = this;
        }

        public void Commit(int grfCommitFlags)
        {
        }

        public void CopyTo(IStream pstm, long cb, IntPtr pcbRead, IntPtr pcbWritten)
        {
        }

        public void LockRegion(long libOffset, long cb, int dwLockType)
        {
        }

        /// <summary>
        /// Reads in chunks of at most 1024 bytes until cb bytes arrive or the source returns 0. The
        /// count is written as 32 bits to pcbRead, so pcbRead must be non-null.
        /// </summary>
        public void Read(byte[] pv, int cb, IntPtr pcbRead)
        {
            int readCount = 0;
            int iterations = 1;
            int temp_cb = 1024;
            byte[] temp_pv = new byte[temp_cb];
            // Example: cb = 2500 reads 1024, then 1024, then switches to a 452-byte buffer for the
            // rest. A source read that returns 0 ends the loop early with a smaller count.
            while (readCount != cb && iterations != 0)
            {
                if (cb - readCount < 1024)
                {
                    temp_cb = cb - readCount;
                    temp_pv = new byte[temp_cb];
                }
                iterations = responseStream.Read(temp_pv, 0, temp_cb);
                temp_pv.CopyTo(pv, readCount);
                readCount += iterations;
            }
            Marshal.WriteInt32(pcbRead, readCount);
        }

        public void Revert()
        {
        }

        public void Seek(long dlibMove, int dwOrigin, IntPtr plibNewPosition)
        {
            // Reports position 0 for any request and leaves the wrapped stream where it is;
            // plibNewPosition is written without a null check.
            Marshal.WriteInt64(plibNewPosition, 0);
        }

        public void SetSize(long libNewSize)
        {
        }

        public void Stat(out System.Runtime.InteropServices.ComTypes.STATSTG pstatstg, int grfStatFlag)
        {
            // Returns an all-default STATSTG, so callers get no size or name.
            pstatstg = new System.Runtime.InteropServices.ComTypes.STATSTG();
        }

        public void UnlockRegion(long libOffset, long cb, int dwLockType)
        {
        }

        public void Write(byte[] pv, int cb, IntPtr pcbWritten)
        {
        }

        #endregion
    }
}
