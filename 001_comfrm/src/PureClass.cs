/*
 * Thin static wrappers over an NPOI HSSF workbook that add a named sheet or a new cell style and
 * return it to the caller.
 */
using System.Windows.Forms;
using NPOI.HSSF.Util;
using NPOI.SS.UserModel;
using NPOI.HSSF.UserModel;

namespace comfrm
{
    //辅助性类
    public static class PureClass
    {
        //-------------------------创建Sheet表格方法
        //新建一个Excel Sheet方法
        public static ISheet CreateSheet(HSSFWorkbook hSSFWorkbook, string sheetName)
        {
            // The new sheet is attached to the given workbook.
            return hSSFWorkbook.CreateSheet(sheetName);
        }
        //-------------------------创建单元格样式
        //创建单元格格式的方法
        public static ICellStyle CreateCellStyle(HSSFWorkbook hSSFWorkbook)
        {
            // Each call adds another style to the workbook.
            return hSSFWorkbook.CreateCellStyle();
        }
    }
}
