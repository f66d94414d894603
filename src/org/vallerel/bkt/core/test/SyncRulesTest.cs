/*
 * Covers SyncUtils.CountByTag, SyncUtils.DoTag and Win32Wrapper.GetTempPath with small NUnit
 * cases. The count test sets tags by hand on a nested tree. The DoTag tests build two roots and
 * check which tags each side's policy and name filter produce. The temp path test changes TMPDIR
 * and puts it back afterwards.
 */
using NUnit.Framework;
using System;
using System.Text;
using System.Text.RegularExpressions;

namespace org.vallerel.bkt.core.test {
	[TestFixture]
	public class SyncRulesTest {
		/// <summary>
		/// Sets the three tags directly, so CountByTag can be checked without running DoTag.
		/// </summary>
		private static FileMeta File(string name, bool upload, bool delete, bool replace) {
			FileMeta file = FileMeta.CreateFile(name);
			file.TUpload = upload;
			file.TDelete = delete;
			file.TReplace = replace;
			return file;
		}
		[Test]
		public void CountByTagCountsFilesThroughNestedDirectoriesOfEveryRoot() {
			FileMeta left = FileMeta.CreateRoot("left");
			FileMeta dir = FileMeta.CreateDirectory("d");
			FileMeta sub = FileMeta.CreateDirectory("s");
			dir.TUpload = dir.TDelete = true;
			sub.TUpload = true;
			sub.AddItem(File("deep", true, true, false));
			dir.AddItem(sub, File("mid", true, false, true));
			left.AddItem(dir, File("top", false, true, false), File("replaced", false, false, true));
			FileMeta right = FileMeta.CreateRoot("right");
			right.AddItem(File("other", true, false, false));

			// The upload-tagged files are deep, mid and the right root's other, so the count is 3.
			// The test expects the directories d and s not to add to it, even though their TUpload
			// is set.
			Assert.AreEqual(3, SyncUtils.CountByTag(SyncUtils.Tags.CopyOver, left, right));
			// deep and top carry TDelete, giving 2; d's own TDelete is again expected not to
			// count.
			Assert.AreEqual(2, SyncUtils.CountByTag(SyncUtils.Tags.Delete, left));
			Assert.AreEqual(0, SyncUtils.CountByTag(SyncUtils.Tags.Replace, left, right));
		}
		/// <summary>
		/// Each root holds a single file named f, and the two copies differ only in creation date,
		/// so only the date policies decide the tags.
		/// </summary>
		private static void Compare(DateTime leftDate, DateTime rightDate, SyncPolicy leftPolicy,
			SyncPolicy rightPolicy, out FileMeta leftFile, out FileMeta rightFile) {
			FileMeta left = FileMeta.CreateRoot("l");
			FileMeta right = FileMeta.CreateRoot("r");
			leftFile = FileMeta.CreateFile("f");
			rightFile = FileMeta.CreateFile("f");
			leftFile.CreationDate = leftDate;
			rightFile.CreationDate = rightDate;
			left.AddItem(leftFile);
			right.AddItem(rightFile);
			SyncUtils.DoTag(left, right, leftPolicy, rightPolicy, null);
		}
		[Test]
		public void DoTagFollowsEachSidesDatePolicy() {
			DateTime older = new DateTime(2020, 1, 1), newer = new DateTime(2021, 1, 1);
			SyncPolicy none = new SyncPolicy(), newerWanted = new SyncPolicy(), olderWanted = new SyncPolicy();
			newerWanted.DownloadNewer = true;
			olderWanted.DownloadOlder = true;
			FileMeta l, r;

			// The side whose policy asks for it gets its own copy replaced.
			Compare(older, newer, newerWanted, none, out l, out r);
			Assert.IsTrue(l.TReplace && r.TUpload);
			Compare(newer, older, olderWanted, none, out l, out r);
			Assert.IsTrue(l.TReplace && r.TUpload);
			// The right policy, when the left one asks for nothing, replaces the right copy.
			Compare(older, newer, none, olderWanted, out l, out r);
			Assert.IsTrue(l.TUpload && r.TReplace);
			Compare(newer, older, none, newerWanted, out l, out r);
			Assert.IsTrue(l.TUpload && r.TReplace);
			// A policy for the other direction, or equal dates, tag nothing.
			Compare(older, newer, olderWanted, newerWanted, out l, out r);
			Assert.IsFalse(l.TUpload || l.TReplace || r.TUpload || r.TReplace);
			Compare(older, older, newerWanted, olderWanted, out l, out r);
			Assert.IsFalse(l.TUpload || l.TReplace || r.TUpload || r.TReplace);
		}
		[Test]
		public void DoTagLeavesNamesTheRegexDoesNotMatchUntagged() {
			FileMeta left = FileMeta.CreateRoot("l");
			FileMeta right = FileMeta.CreateRoot("r");
			FileMeta leftTxt = FileMeta.CreateFile("a.txt"), leftBin = FileMeta.CreateFile("b.bin");
			// No name appears on both sides, so with DownloadMissing on each side every file lacks
			// a counterpart.
			FileMeta rightTxt = FileMeta.CreateFile("c.txt"), rightBin = FileMeta.CreateFile("d.bin");
			left.AddItem(leftTxt, leftBin);
			right.AddItem(rightTxt, rightBin);
			SyncPolicy policy = new SyncPolicy();
			policy.DownloadMissing = true;
			// Only the .txt files match the regex, so the .bin files must stay untagged although
			// they are just as missing.
			SyncUtils.DoTag(left, right, policy, policy, new Regex(@"\.txt$"));
			Assert.IsTrue(leftTxt.TUpload);
			Assert.IsTrue(rightTxt.TUpload);
			Assert.IsFalse(leftBin.TUpload);
			Assert.IsFalse(rightBin.TUpload);
		}
		[Test]
		public void GetTempPathWritesTmpDirWithOneTrailingSlash() {
			string saved = Environment.GetEnvironmentVariable("TMPDIR");
			// The finally block restores TMPDIR so that later tests see the original environment.
			try {
				StringBuilder buf = new StringBuilder(260);
				Environment.SetEnvironmentVariable("TMPDIR", "/var/tmp/bkt//");
				// The doubled trailing slash collapses to one, giving /var/tmp/bkt/ of 13
				// characters.
				Assert.AreEqual(13, Win32Wrapper.GetTempPath(buf.Capacity, buf));
				Assert.AreEqual("/var/tmp/bkt/", buf.ToString());
				Environment.SetEnvironmentVariable("TMPDIR", null);
				// With TMPDIR unset, the expected fallback is /tmp/, which has 5 characters.
				Assert.AreEqual(5, Win32Wrapper.GetTempPath(buf.Capacity, buf));
				Assert.AreEqual("/tmp/", buf.ToString());
				// Too small a buffer: the length it needs, with its NUL, and nothing written.
				StringBuilder small = new StringBuilder(3);
				// /tmp/ needs 5 characters plus the NUL, which makes 6, more than the 3 offered.
				Assert.AreEqual(6, Win32Wrapper.GetTempPath(3, small));
				Assert.AreEqual("", small.ToString());
			} finally {
				Environment.SetEnvironmentVariable("TMPDIR", saved);
			}
		}
	}
}
