/*
 * Tests SyncUtils.DoTag: each test wires small left and right FileMeta trees from directories
 * d0–d2 and files f0–f2, sets SyncPolicy fields, runs DoTag with no name filter and checks the
 * TUpload, TDelete and TReplace flags. Items pair up by name and kind, and the right list is
 * scanned forward from the last match, so siblings must sit in the same order on both sides.
 */
using NUnit.Framework;
using System.IO;

namespace org.vallerel.bkt.core.test {
	[TestFixture]
	public class SyncTagTest {
		/// <summary>
		/// Three directories and three files per side, named d0–d2 and f0–f2.
		/// </summary>
		private const int size = 3;
		private FileMeta leftRoot;
		private FileMeta rightRoot;
		private FileMeta[] ldirs = new FileMeta[size];
		private FileMeta[] rdirs = new FileMeta[size];
		private FileMeta[] lfiles = new FileMeta[size];
		private FileMeta[] rfiles = new FileMeta[size];
		private SyncPolicy s1, s2;

		public SyncTagTest() {
		}
		[SetUp]
		public void init() {
			leftRoot = FileMeta.CreateRoot("r1");
			rightRoot = FileMeta.CreateRoot("r2");
			s1 = s2 = new SyncPolicy();
			for (int i = 0; i < size; i++) {
				// Runs before every test; left and right arrays hold distinct objects with equal
				// names, and DoTag pairs items by name and IsDirectory.
				ldirs[i] = FileMeta.CreateDirectory("d" + i);
				rdirs[i] = FileMeta.CreateDirectory("d" + i);
				lfiles[i] = FileMeta.CreateFile("f" + i);
				rfiles[i] = FileMeta.CreateFile("f" + i);
			}
		}
		/// <summary>
		/// No match at all, so upload whole left tree
		/// </summary>
		[Test]
		public void Empty() {
			// The right root stays empty, so every left item is unmatched and tagged CopyOver
			// under the right policy's DownloadMissing; tagging d0 and d2 recurses into f0, f1 and
			// f2.
			leftRoot.AddItem(ldirs);
			ldirs[0].AddItem(new FileMeta[] { lfiles[0], lfiles[1]});
			ldirs[2].AddItem(lfiles[2]);

			s1.DeleteExtra = false;
			s2.DownloadMissing = true;
			SyncUtils.DoTag(leftRoot, rightRoot, s1, s2, null);
			Assert.IsTrue(ldirs[0].TUpload);
			Assert.IsTrue(ldirs[1].TUpload);
			Assert.IsTrue(ldirs[2].TUpload);
			Assert.IsTrue(lfiles[0].TUpload);
			Assert.IsTrue(lfiles[1].TUpload);
			Assert.IsTrue(lfiles[2].TUpload);
		}
		/// <summary>
		/// Missing some file
		/// </summary>
		[Test]
		public void PartialMissing() {
			leftRoot.AddItem(new FileMeta[] { ldirs[0], ldirs[1], ldirs[2], lfiles[2] });
			ldirs[0].AddItem(new FileMeta[] { lfiles[0], lfiles[1] });
			// The right root reuses the left's own d1 and f2 objects. Trace: d0 finds no match and
			// is tagged along with its files; d1 matches at 0; the scan for d2 starts at 1, where
			// f2 is a file, so d2 is tagged; f2 matches at 1.
			rightRoot.AddItem(new FileMeta[] { ldirs[1], lfiles[2] });
			s1.DeleteExtra = false;
			s2.DownloadMissing = true;
			SyncUtils.DoTag(leftRoot, rightRoot, s1, s2, null);

			Assert.IsTrue(ldirs[0].TUpload);
			Assert.IsTrue(lfiles[0].TUpload);
			Assert.IsTrue(lfiles[1].TUpload);
			Assert.IsTrue(ldirs[2].TUpload);
		}

		/// <summary>
		/// Missing some file at the end
		/// </summary>
		[Test]
		public void MissingAtTheEnd() {
			// d0 and d2 match at the top, and d1 matches inside d0, so no directory is tagged;
			// only f1 and f0 lack a right counterpart.
			leftRoot.AddItem(new FileMeta[] { ldirs[0], ldirs[2] });
			ldirs[0].AddItem(new FileMeta[] { ldirs[1], lfiles[1] });
			ldirs[1].AddItem(lfiles[0]);
			rightRoot.AddItem(new FileMeta[] { rdirs[0], rdirs[2] });
			rdirs[0].AddItem(rdirs[1]);
			s1.DeleteExtra = false;
			s2.DownloadMissing = true;
			SyncUtils.DoTag(leftRoot, rightRoot, s1, s2, null);
			Assert.IsTrue(lfiles[0].TUpload);
			Assert.IsTrue(lfiles[1].TUpload);
			Assert.IsFalse(ldirs[0].TUpload);
			Assert.IsFalse(ldirs[1].TUpload);
			Assert.IsFalse(ldirs[2].TUpload);
		}

		/// <summary>
		/// Missing some file and some. Missing + Partial match
		/// </summary>
		[Test]
		public void PartialMissing2() {
			leftRoot.AddItem(new FileMeta[] { ldirs[0], ldirs[1] });
			ldirs[0].AddItem(new FileMeta[] { lfiles[0], lfiles[1], lfiles[2] });
			rightRoot.AddItem(new FileMeta[] { rdirs[0], rdirs[1] });
			// f0 matches at 0 and moves the scan start to 1; f1 then meets only f2 and is tagged,
			// and f2 still matches at 1.
			rdirs[0].AddItem(new FileMeta[] { rfiles[0], rfiles[2] });
			s1.DeleteExtra = false;
			s2.DownloadMissing = true;
			SyncUtils.DoTag(leftRoot, rightRoot, s1, s2, null);
			Assert.IsFalse(ldirs[0].TUpload);
			Assert.IsFalse(ldirs[1].TUpload);
			Assert.IsFalse(lfiles[0].TUpload);
			Assert.IsTrue(lfiles[1].TUpload);
			Assert.IsFalse(lfiles[2].TUpload);
		}
		/// <summary>
		/// Missing some file at the end, but with DeleteExtra is turned on
		/// </summary>
		[Test]
		public void DeleteExtra() {
			leftRoot.AddItem(new FileMeta[] { ldirs[0], ldirs[1], ldirs[2], lfiles[2] });
			ldirs[0].AddItem(new FileMeta[] { lfiles[0], lfiles[1] });
			rightRoot.AddItem(new FileMeta[] { ldirs[1], lfiles[2] });
			// The left policy's DeleteExtra adds TDelete next to TUpload on each unmatched left
			// item, again spreading to d0's files.
			s1.DeleteExtra = true;
			s2.DownloadMissing = true;
			SyncUtils.DoTag(leftRoot, rightRoot, s1, s2, null);

			Assert.IsTrue(ldirs[0].TUpload && ldirs[0].TDelete);
			Assert.IsTrue(lfiles[0].TUpload && lfiles[0].TDelete);
			Assert.IsTrue(lfiles[1].TUpload && lfiles[1].TDelete);
			Assert.IsTrue(ldirs[2].TUpload && ldirs[2].TDelete);
		}
		/// <summary>
		/// Different file size files, copy it from remote OR overwrite it 
		/// </summary>
		[Test]
		public void CopyIfSizeDiffer() {
			leftRoot.AddItem(new FileMeta[] { ldirs[0], ldirs[1] });
			ldirs[0].AddItem(new FileMeta[] { lfiles[0], lfiles[1] });
			s1.DownloadSizeDiff = true;
			// Only f1 differs in size; because the left policy has DownloadSizeDiff, the left copy
			// gets TReplace and the right copy TUpload.
			rfiles[1].Size = 1000;
			lfiles[1].Size = 50;
			rightRoot.AddItem(new FileMeta[] { rdirs[0], rdirs[1] });
			rdirs[0].AddItem(new FileMeta[] { rfiles[0], rfiles[1] });
			SyncUtils.DoTag(leftRoot, rightRoot, s1, s2, null);
			Assert.IsFalse(ldirs[0].TUpload);
			Assert.IsFalse(ldirs[1].TUpload);
			Assert.IsFalse(lfiles[0].TUpload);
			Assert.IsTrue(lfiles[1].TReplace);
			Assert.IsFalse(rdirs[0].TReplace);
			Assert.IsFalse(rdirs[1].TReplace);
			Assert.IsFalse(rfiles[0].TReplace);
			Assert.IsTrue(rfiles[1].TUpload);

		}
	}
}
