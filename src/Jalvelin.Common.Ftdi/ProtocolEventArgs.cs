/*
 * Event arguments for received frames, driver read errors and discarded bytes; MsgBuffer holds the
 * bytes and is null for FtdiReadError.
 */
using System;

namespace Jalvelin.Common
{
	public enum eProtocolEventID { MsgReceived, FtdiReadError, ProtocolError}

	public delegate void ProtocolEventHandler(object sender, ProtocolEventArgs args);

	public class ProtocolEventArgs : EventArgs
	{
		private eProtocolEventID eID;
		private byte[] buf;

		public ProtocolEventArgs(eProtocolEventID EId, byte[] buffer) : base()
		{
			eID = EId;
			buf = buffer;
		}

		public eProtocolEventID EId { get { return eID; } }
        public byte[] MsgBuffer { get { return buf; } }
    }
}
