/*
 * Uses xUnit facts to check that PureClass.CreateSheet adds one sheet under the given name and
 * rejects a repeated name, and that PureClass.CreateCellStyle adds a distinct style on every call.
 */
using System;
using NPOI.HSSF.UserModel;
using Xunit;

namespace comfrm.Tests
{
    public class PureClassTests
    {
        [Fact]
        public void CreateSheetAddsNamedSheetAndRefusesRepeatedName()
        {
            var workbook = new HSSFWorkbook();
            var sheet = PureClass.CreateSheet(workbook, "Parts");

            Assert.Equal("Parts", sheet.SheetName);
            Assert.Same(sheet, workbook.GetSheet("Parts"));
            Assert.Equal(1, workbook.NumberOfSheets);
            // A second sheet with the same name must throw ArgumentException.
            Assert.Throws<ArgumentException>(() => PureClass.CreateSheet(workbook, "Parts"));
        }

        [Fact]
        public void CreateCellStyleAddsNewStyleOnEachCall()
        {
            var workbook = new HSSFWorkbook();
            // The baseline is read first because a new workbook may already hold styles.
            int before = workbook.NumCellStyles;

            var first = PureClass.CreateCellStyle(workbook);
            var second = PureClass.CreateCellStyle(workbook);

            Assert.Equal(before + 2, workbook.NumCellStyles);
            // Different indexes show that the two calls made two separate styles.
            Assert.NotEqual(first.Index, second.Index);
        }
    }
}
