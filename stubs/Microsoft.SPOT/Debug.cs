// Stand-in for the Netduino board's Microsoft.SPOT library: only Debug.Print, which writes to
// standard output as the board writes to its debug output.
using System;

namespace Microsoft.SPOT {
	public static class Debug {
		public static void Print(string text) {
			Console.WriteLine(text);
		}
	}
}
