/*
 * Builds a small .xls workbook with NPOI in a fresh temporary folder, runs RandomGenerator.exe
 * there under mono with standard input closed, and checks the printed lines. The sheet has seven
 * formula cells across rows 0, 2 and 3, which must give seven lines in row order. The plain number
 * and text cells print nothing.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using NPOI.HSSF.UserModel;
using Xunit;

namespace RandomGenerator.Tests
{
    public class RandomGeneratorTests
    {
        [Fact]
        public void PrintsEachFormulaValueRowByRowAndSkipsOtherCells()
        {
            string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
            Directory.CreateDirectory(folder);
            var workbook = new HSSFWorkbook();
            var sheet = workbook.CreateSheet("Sheet1");
            var row = sheet.CreateRow(0);
            row.CreateCell(0).SetCellValue(6);
            row.CreateCell(1).SetCellValue(7);
            row.CreateCell(2).SetCellValue("text");
            row.CreateCell(3).SetCellFormula("A1*B1");
            row.CreateCell(4).SetCellFormula("SUM(A1:B1)");
            row = sheet.CreateRow(2);
            row.CreateCell(0).SetCellFormula("RAND()");
            row.CreateCell(1).SetCellValue(1.5);
            row.CreateCell(2).SetCellFormula("(A1+B1)/2");
            row = sheet.CreateRow(3);
            row.CreateCell(0).SetCellFormula("C1&\"!\"");
            row.CreateCell(1).SetCellFormula("A1>B1");
            row.CreateCell(2).SetCellFormula("A1/0");
            using (var file = File.Create(Path.Combine(folder, "Book1.xls")))
                workbook.Write(file);

            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RandomGenerator.exe");
            var start = new ProcessStartInfo("mono", "\"" + exe + "\"")
            {
                WorkingDirectory = folder, UseShellExecute = false,
                RedirectStandardOutput = true, RedirectStandardInput = true
            };
            string[] lines;
            using (var process = Process.Start(start))
            {
                // Closing standard input at once makes any read of a key or line in the program
                // end at once instead of blocking.
                process.StandardInput.Close();
                lines = process.StandardOutput.ReadToEnd().Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries);
                process.WaitForExit();
            }

            Assert.Equal(7, lines.Length);
            // The expected values trace as follows: 6*7 is 42, 6+7 is 13, (6+7)/2 is 6.5,
            // "text"&"!" is text!, 6>7 is FALSE and 6/0 is #DIV/0!.
            Assert.Equal(new[] { "42", "13", "6.5", "text!", "FALSE", "#DIV/0!" }, new[] { lines[0], lines[1], lines[3], lines[4], lines[5], lines[6] });
            // RAND() gives a new value on each run, so only its range [0, 1) is checked.
            double random = double.Parse(lines[2], CultureInfo.CurrentCulture);
            Assert.True(random >= 0 && random < 1, lines[2]);
        }
    }
}
