/*
 * Tests the SD card program from the host. Each test prepares the /SD folder and panic.txt, runs
 * sdcardtest.exe through RunOnBoard, then compares what the program printed with what the file
 * holds afterwards. The second test starts from a longer file, so any bytes left past the new line
 * would show up in the file's text.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace sdcardtest.Tests {
	public class SdCardTests {
		const string Card = "/SD", PanicFile = "/SD/panic.txt";

		// Runs the program as its user does: mono with MONO_IOMAP=all, so \SD\panic.txt is /SD/panic.txt.
		static string RunOnBoard() {
			var start = new ProcessStartInfo("mono", "sdcardtest.exe") {
				WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory,
				UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true
			};
			start.EnvironmentVariables["MONO_IOMAP"] = "all";
			using (var process = Process.Start(start)) {
				// Standard output is read to its end before waiting for exit, so a full pipe
				// cannot stall the child process.
				string output = process.StandardOutput.ReadToEnd();
				process.WaitForExit();
				Assert.True(process.ExitCode == 0, process.StandardError.ReadToEnd());
				return output;
			}
		}

		[Fact]
		public void WritesTheLineToTheCardAndPrintsItBack() {
			Directory.CreateDirectory(Card);
			File.Delete(PanicFile);
			Assert.Equal("Hello Netduino!!!\n\n", RunOnBoard());
			Assert.Equal("Hello Netduino!!!\n", File.ReadAllText(PanicFile));
		}

		[Fact]
		public void LongerOldFileIsReplacedByTheNewLine() {
			Directory.CreateDirectory(Card);
			File.WriteAllText(PanicFile, "0123456789abcdefghijklmnopq\n");
			Assert.Equal("Hello Netduino!!!\n\n", RunOnBoard());
			Assert.Equal("Hello Netduino!!!\n", File.ReadAllText(PanicFile));
			File.Delete(PanicFile);
		}
	}
}
