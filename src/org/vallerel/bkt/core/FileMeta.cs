using System;
using System.Collections;
using System.Collections.Generic;

namespace org.vallerel.bkt.core {
	/// <summary>
	/// One node of a tree to sync: a root, a directory or a file, with the tags that
	/// SyncUtils.DoTag sets. Children keep the order in which they were added.
	/// </summary>
	public class FileMeta : IEnumerable {
		private readonly List<FileMeta> items = new List<FileMeta>();

		private FileMeta(string name, bool isDirectory) {
			Name = name;
			IsDirectory = isDirectory;
		}
		public static FileMeta CreateRoot(string name) {
			return new FileMeta(name, true);
		}
		public static FileMeta CreateDirectory(string name) {
			return new FileMeta(name, true);
		}
		public static FileMeta CreateFile(string name) {
			return new FileMeta(name, false);
		}
		public string Name { get; private set; }
		public bool IsDirectory { get; private set; }
		public long Size { get; set; }
		public DateTime CreationDate { get; set; }
		public bool TUpload { get; set; }
		public bool TDelete { get; set; }
		public bool TReplace { get; set; }
		public int Count {
			get { return items.Count; }
		}
		public FileMeta getItemAt(int i) {
			return items[i];
		}
		/// <summary>
		/// Appends the items, in order, after the children already there.
		/// </summary>
		public void AddItem(params FileMeta[] children) {
			items.AddRange(children);
		}
		public IEnumerator GetEnumerator() {
			return items.GetEnumerator();
		}
	}
}
