/*
 * Event arguments for FTDI device arrival and removal, carrying serial number and description;
 * removal events raised by the monitor carry an empty description.
 */
using System;

namespace Jalvelin.Common
{
	public enum eFtdiEventID { AddFtdi, RemoveFtdi,}

	public delegate void FtdiEventHandler(object sender, FtdiEventArgs args);

	public class FtdiEventArgs : EventArgs
	{
		private eFtdiEventID eID;
		private string sn;
		private string description;

		public FtdiEventArgs(eFtdiEventID EId, string SerialNumber, string Desc) : base()
		{
			eID = EId;
			sn = SerialNumber;
			description = Desc;

		}

		public eFtdiEventID EId { get { return eID; } }
        public string SerialNumber { get { return sn; } }
        public string Description { get { return description; } }
    }
}
