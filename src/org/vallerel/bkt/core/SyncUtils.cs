using System;
using System.Text.RegularExpressions;

namespace org.vallerel.bkt.core {
	public class SyncUtils {
		public enum Tags { CopyOver, Delete, Replace }
		private SyncUtils() {
		}
		/// <summary>
		/// Counts only files; directories are walked into but never counted themselves. Replace is
		/// never counted.
		/// </summary>
		public static int CountByTag(SyncUtils.Tags tag, params FileMeta[] roots) {
			int count = 0; //total count
			foreach (FileMeta iter in roots) { //single tree
				foreach (FileMeta item in iter) { //single item
					if (item.IsDirectory) {
						count += CountByTag(tag, item); //count all item in dir
					} else {
						bool countIt = (tag == SyncUtils.Tags.CopyOver && item.TUpload)
							|| (tag == SyncUtils.Tags.Delete && item.TDelete);
						if (countIt) {
							count++;
						}
					}
				}
			}
			return count;
		}
		/// <summary>
		/// A single forward merge that assumes both trees list children in the same order. Example:
		/// left [a,b,c], right [a,x,c]; b finds no match after a, then c matches at 2, so x is
		/// handled as extra on the right.
		/// </summary>
		public static void DoTag(FileMeta leftTree, FileMeta rightTree, SyncPolicy leftPolicy,
			SyncPolicy rightPolicy, Regex regex) {
			int last = 0;
			for (int i = 0; i < leftTree.Count; i++) {
				FileMeta leftItem = leftTree.getItemAt(i);
				// The search starts after the last match, so a right item that comes earlier than
				// its left partner is treated as unmatched on both sides.
				int selectPos = findMatch(leftItem, rightTree, last);
				if (selectPos == -1) { //not found
					if (regex == null || regex.Match(leftItem.Name).Success) {
						if (rightPolicy.DownloadMissing) {
							tag(leftItem, Tags.CopyOver);
						}
						//left delete
						if (leftPolicy.DeleteExtra) {
							tag(leftItem, Tags.Delete);
						}
					}
				} else {//found matching
					// Right items skipped between the last match and this one have no left
					// partner.
					if (selectPos > last) {//missing item at the right
						for (int j = last; j < selectPos; j++) { //X, from last until selectPos
							FileMeta rightItem = rightTree.getItemAt(j);
							if (regex == null || regex.Match(rightItem.Name).Success) {
								if (leftPolicy.DownloadMissing) {
									tag(rightItem, Tags.CopyOver);
								}
								if (rightPolicy.DeleteExtra) {
									tag(rightItem, Tags.Delete);
								}
							}
						}
					}
					//do tag matching item
					if (regex == null || regex.Match(leftItem.Name).Success) {
						FileMeta rightItem = rightTree.getItemAt(selectPos);
						// Directories with the same name are treated as equal and only their
						// children are compared.
						if (leftItem.IsDirectory) {//compare dirs. if name equals then it's equals
							DoTag(leftItem, rightItem, leftPolicy, rightPolicy, regex);
						} else {//this file exists at both side, we need to compare our policies to match
							//compare size
							if (leftItem.Size != rightItem.Size) {
								// The left policy is checked first, so when both sides request
								// size-difference downloads, the left side wins.
								if (leftPolicy.DownloadSizeDiff) {
									tag(leftItem, Tags.Replace); //local delete
									tag(rightItem, Tags.CopyOver);
								} else if (rightPolicy.DownloadSizeDiff) {
									tag(leftItem, Tags.CopyOver);
									tag(rightItem, Tags.Replace); //remote delete
								}
							}
							//now compare dates
							if (leftItem.CreationDate < rightItem.CreationDate) { //left item is older
								if (leftPolicy.DownloadNewer) {
									tag(leftItem, Tags.Replace); //local delete
									tag(rightItem, Tags.CopyOver);
								} else if (rightPolicy.DownloadOlder) {
									tag(leftItem, Tags.CopyOver);
									tag(rightItem, Tags.Replace); //remote delete
								}
							} else if (leftItem.CreationDate > rightItem.CreationDate) { //left item is NEWER
								if (leftPolicy.DownloadOlder) {
									tag(leftItem, Tags.Replace); //local delete
									tag(rightItem, Tags.CopyOver);
								} else if (rightPolicy.DownloadNewer) {
									tag(leftItem, Tags.CopyOver);
									tag(rightItem, Tags.Replace); //remote delete
								}
							}
						}
					}
					// Later searches never look back at or before this right position.
					last = selectPos + 1; //recalculate to next item
				}
			}
			//add remaining. Either missing either deleted
			if (last <= rightTree.Count - 1) {
				for (int k = last; k <= rightTree.Count - 1; k++) { //X, from last until the end
					FileMeta rightItem = rightTree.getItemAt(k);
					if (regex == null || regex.Match(rightItem.Name).Success) {
						if (leftPolicy.DownloadMissing) {
							tag(rightItem, Tags.CopyOver);
						}
						if (rightPolicy.DeleteExtra) {
							tag(rightItem, Tags.Delete);
						}
					}
				}
			}
		}
		/// <summary>
		/// Flags are only ever set, never cleared, and a directory passes its flag on to every
		/// descendant.
		/// </summary>
		private static void tag(FileMeta item, Tags type) {
			switch (type) {
				case Tags.CopyOver:
					item.TUpload = true;
					break;
				case Tags.Delete:
					item.TDelete = true;
					break;
				case Tags.Replace:
					item.TReplace = true;
					break;
			}
			if (item.IsDirectory) { //recursive stuff
				foreach (FileMeta child in item) {
					tag(child, type);
				}
			}
		}
		/// <summary>
		/// Items match only when both the name (case-sensitive) and the file-or-directory kind are
		/// equal.
		/// </summary>
		private static int findMatch(FileMeta left, FileMeta tree, int idx) {
			if (idx == -1) {
				idx = 0;
			}
			for (int i = idx; i < tree.Count; i++) {
				if (left.Name.Equals(tree.getItemAt(i).Name) && left.IsDirectory == tree.getItemAt(i).IsDirectory) {
					return i;
				}
			}
			return -1;
		}
	}
}
