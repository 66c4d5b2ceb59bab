using NPOI.HSSF.UserModel;
using NPOI.SS.UserModel;
using System;
using System.IO;

namespace RandomGenerator
{
    class Program
    {
        static void Main(string[] args)
        {

            HSSFWorkbook hssfworkbook = null;
            // The workbook is read fully inside the using block, so the stream can close before
            // the sheet is walked.
            using (FileStream file = new FileStream("Book1.xls", FileMode.Open, FileAccess.ReadWrite))
            {
                hssfworkbook = new HSSFWorkbook(file, true);
            }

            HSSFSheet sheet1 = (HSSFSheet)hssfworkbook.GetSheet("Sheet1");
            HSSFFormulaEvaluator eva = new HSSFFormulaEvaluator(hssfworkbook);
            foreach (HSSFRow row in sheet1)
            {
                foreach (HSSFCell c in row)
                {
                    // 判断c不为空
                    if (c != null)
                    {
                        // Only formula cells are recalculated; all others are skipped.
                        if (c.CellType == CellType.Formula) // 判断其中是否有公式
                        {
                            // The formula is evaluated before reading, so the printed value is the
                            // recalculated result rather than the cached one; each result is read by its type.
                            switch (eva.EvaluateFormulaCell(c))
                            {
                                case CellType.Numeric: Console.WriteLine(c.NumericCellValue.ToString()); break;
                                case CellType.String: Console.WriteLine(c.StringCellValue); break;
                                case CellType.Boolean: Console.WriteLine(c.BooleanCellValue ? "TRUE" : "FALSE"); break;
                                case CellType.Error: Console.WriteLine(FormulaError.ForInt(c.ErrorCellValue).String); break;
                            }
                        }
                    }
                }
            }
            Console.ReadLine();
        }
    }
}
