namespace org.vallerel.bkt.core {
	/// <summary>
	/// What one side of a sync asks for; SyncUtils.DoTag reads one policy for each side.
	/// </summary>
	public struct SyncPolicy {
		public bool DeleteExtra;
		public bool DownloadMissing;
		public bool DownloadSizeDiff;
		public bool DownloadNewer;
		public bool DownloadOlder;
	}
}
