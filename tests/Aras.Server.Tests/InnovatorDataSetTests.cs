/*
 * Builds a DataSet of two tables and checks that one NextRecordset call leaves the cursor on the
 * second table's first row.
 */
using System.Data;
using Aras.Server.Core;
using Xunit;

namespace Aras.Server.Tests
{
    public class InnovatorDataSetTests
    {
        [Fact]
        public void NextRecordsetStartsTheNextTableAtItsFirstRow()
        {
            var dataSet = new DataSet();
            dataSet.Tables.Add().Columns.Add("name");
            dataSet.Tables[0].Rows.Add("first table");
            dataSet.Tables.Add().Columns.Add("name");
            // Two rows here mean that landing on row 1 would still leave Eof false, so only the
            // name check tells row 0 from row 1.
            dataSet.Tables[1].Rows.Add("row 0");
            dataSet.Tables[1].Rows.Add("row 1");

            var cursor = new InnovatorDataSet(dataSet);
            cursor.NextRecordset();

            Assert.False(cursor.Eof);
            Assert.Equal("row 0", cursor["name"]);
        }
    }
}
