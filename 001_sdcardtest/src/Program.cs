using System.IO;

using Microsoft.SPOT;

namespace sdcardtest {
	public class SD_CARD {
		static void Main() {
			// Create empties an existing file, so a longer old file leaves no tail after the new line.
			FileStream aFile = new FileStream(@"\SD\panic.txt", FileMode.Create);
			try {
				StreamWriter aWriter = new StreamWriter(aFile);
				aWriter.WriteLine("Hello Netduino!!!"); //Text to Write.
				aWriter.Close();
			}
			finally {
				if (aFile != null)
					aFile.Dispose();
			}
			// Reopened only after the writer is closed, so the line is flushed to the card.
			aFile = new FileStream(@"\SD\panic.txt", FileMode.Open);
			try {
				StreamReader aReader = new StreamReader(aFile);
				Debug.Print(aReader.ReadToEnd()); //The Output is just read from the file we create & saved to the SD Card.
				aReader.Close();
			}
			finally {
				if (aFile != null)
					aFile.Dispose();
			}
		}
	}
}
