/*
 * Builds an .xls workbook with a sheet named by the first argument, writes that name into cell A1
 * with a centred style, saves the file to the second argument's path, then prints the sheet names
 * and style count.
 */
using System;
using System.IO;
using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;

namespace comfrm.Example
{
    // Usage: comfrm.Example.exe <sheet name> <output .xls path>
    public static class Program
    {
        public static int Main(string[] args)
        {
            // Any other argument count prints usage and exits with code 2, before any file is
            // touched.
            if (args.Length != 2)
            {
                Console.Error.WriteLine("usage: comfrm.Example.exe <sheet name> <output.xls>");
                return 2;
            }
            var workbook = new HSSFWorkbook();
            ISheet sheet = PureClass.CreateSheet(workbook, args[0]);
            ICellStyle style = PureClass.CreateCellStyle(workbook);
            style.Alignment = HorizontalAlignment.Center;
            ICell cell = sheet.CreateRow(0).CreateCell(0);
            cell.SetCellValue(args[0]);
            cell.CellStyle = style;
            // File.Create replaces an existing file at this path.
            using (var file = File.Create(args[1]))
            {
                workbook.Write(file);
            }
            for (int i = 0; i < workbook.NumberOfSheets; i++)
            {
                Console.WriteLine("sheet: " + workbook.GetSheetName(i));
            }
            // The count covers every style in the workbook, including any it held before the one
            // added here.
            Console.WriteLine("styles: " + workbook.NumCellStyles);
            return 0;
        }
    }
}
