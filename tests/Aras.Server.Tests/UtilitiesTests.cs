/*
 * Checks that Utilities.SaveBinaryData replaces a file's whole content. After two bytes are
 * written over five, the file holds exactly 9, 8, with no trailing 3, 4, 5. The temporary file is
 * deleted in finally even when the assertion fails.
 */
using System.IO;
using Xunit;

namespace Aras.Server.Tests
{
    public class UtilitiesTests
    {
        [Fact]
        public void SavedBinaryDataReplacesALongerFile()
        {
            string fileName = Path.GetTempFileName();
            try
            {
                File.WriteAllBytes(fileName, new byte[] { 1, 2, 3, 4, 5 });

                Server.NewCallContext().Utilities.SaveBinaryData(fileName, new byte[] { 9, 8 });

                Assert.Equal(new byte[] { 9, 8 }, File.ReadAllBytes(fileName));
            }
            finally
            {
                File.Delete(fileName);
            }
        }
    }
}
