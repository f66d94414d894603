/*
 * Builds a local and a remote tree that differ in one file's size, one file's creation date and
 * one file on each side that the other lacks. It then runs SyncUtils.DoTag with a policy for each
 * side and prints every tagged item. Last come the count for each tag and the temp path from
 * Win32Wrapper.
 */
using System;
using System.Text;
using org.vallerel.bkt.core;

namespace CoreExample {
	/// <summary>
	/// Compares a local and a remote tree, prints what is tagged and the counts, then the temp path.
	/// </summary>
	public class Program {
		public static void Main() {
			FileMeta local = FileMeta.CreateRoot("local");
			FileMeta remote = FileMeta.CreateRoot("remote");
			FileMeta localDocs = FileMeta.CreateDirectory("docs"), remoteDocs = FileMeta.CreateDirectory("docs");
			FileMeta localReport = FileMeta.CreateFile("report.txt"), remoteReport = FileMeta.CreateFile("report.txt");
			localReport.Size = 120;
			remoteReport.Size = 480;
			FileMeta localPlan = FileMeta.CreateFile("plan.txt"), remotePlan = FileMeta.CreateFile("plan.txt");
			localPlan.CreationDate = new DateTime(2024, 1, 10);
			remotePlan.CreationDate = new DateTime(2024, 3, 5);
			localDocs.AddItem(localReport, localPlan, FileMeta.CreateFile("notes.txt"));
			remoteDocs.AddItem(remoteReport, remotePlan);
			local.AddItem(localDocs);
			remote.AddItem(remoteDocs, FileMeta.CreateFile("photo.jpg"));

			// The local side takes newer and differing files and what it misses; the remote side
			// takes what it misses.
			SyncPolicy localPolicy = new SyncPolicy(), remotePolicy = new SyncPolicy();
			localPolicy.DownloadMissing = localPolicy.DownloadNewer = localPolicy.DownloadSizeDiff = true;
			remotePolicy.DownloadMissing = true;
			SyncUtils.DoTag(local, remote, localPolicy, remotePolicy, null);

			Print(local, local.Name);
			Print(remote, remote.Name);
			// Each value of the Tags enum gets one line, with its count summed over both roots.
			foreach (SyncUtils.Tags tag in Enum.GetValues(typeof(SyncUtils.Tags))) {
				Console.WriteLine("{0}: {1}", tag, SyncUtils.CountByTag(tag, local, remote));
			}
			StringBuilder buf = new StringBuilder(260);
			// 260 is the buffer's capacity and the limit passed in; if the path does not fit, the
			// returned length exceeds what was written.
			int length = Win32Wrapper.GetTempPath(buf.Capacity, buf);
			Console.WriteLine("temp path: {0} ({1} characters)", buf, length);
		}
		/// <summary>
		/// Walks the children depth first and builds each path from the root's name, such as
		/// local/docs/report.txt.
		/// </summary>
		private static void Print(FileMeta tree, string path) {
			foreach (FileMeta item in tree) {
				string name = path + "/" + item.Name;
				// Only items with at least one tag are printed, as a U, D and R column with a dash
				// for each unset flag. Directories can print too.
				if (item.TUpload || item.TDelete || item.TReplace) {
					Console.WriteLine("{0}{1}{2} {3}", item.TUpload ? "U" : "-", item.TDelete ? "D" : "-",
						item.TReplace ? "R" : "-", name);
				}
				if (item.IsDirectory) {
					Print(item, name);
				}
			}
		}
	}
}
