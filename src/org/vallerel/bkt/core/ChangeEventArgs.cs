using System;

namespace org.vallerel.bkt.core {
	/// <summary>
	/// Event data of ChangeEventHandler.
	/// </summary>
	public class ChangeEventArgs : EventArgs {
	}
}
