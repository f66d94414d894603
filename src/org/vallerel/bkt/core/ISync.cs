/*
 * Declares what one side of a sync provides: its FileMeta tree, file transfer both ways, directory
 * creation, deletion and a SyncPolicy.
 */
using System;

namespace org.vallerel.bkt.core {
	public delegate void ChangeEventHandler(object sender, ChangeEventArgs fe);

	/// <summary>
	/// for interface reuse
	/// </summary>
	public interface ISync {
		void GetFile(FileMeta fm, string absolutePath);
		FileMeta BuildTree();
		void CreateDirectory(FileMeta fm);
		void Delete(FileMeta fm);
		void PutFile(string absLocalPath, FileMeta fm);
		void BeginSync();
		void EndSync();
		bool IsLocal();
		SyncPolicy Policy { get; set; }
		String Root { get; }
		string URL { get; }
	}
}
