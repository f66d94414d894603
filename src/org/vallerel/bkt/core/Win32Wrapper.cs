/*
 * Imports Windows GetTempPath, which fills buf with the temporary folder path.
 */
using System.Runtime.InteropServices;
using System.Text;

namespace org.vallerel.bkt.core {
	public class Win32Wrapper {
		[DllImport("Kernel32.dll", CharSet = CharSet.Auto)]
		public static extern int GetTempPath(int bufferLen, StringBuilder buf);
	}
}
