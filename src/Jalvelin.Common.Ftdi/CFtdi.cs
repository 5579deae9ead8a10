/*
 * Talks to FTDI devices through the FTD2XX_NET driver, exchanging framed messages and watching for
 * devices that are plugged in or removed. A static monitor thread, started by Monitor and stopped
 * by StopMonitor, polls the driver's device count each second and raises the static FtdiEvent for
 * serial numbers that appear or disappear. Each instance opens one device by serial number and
 * starts a receive thread. That thread copies driver bytes into a 2048-byte ring buffer and cuts
 * it into frames that end in 0x7E, raising ProtocolEvent for each frame or for bytes it discards.
 * Protocol logging shares one static writer across instances, counted in LogUsers under LogLock.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using FTD2XX_NET;
using System.Threading;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.IO;

namespace Jalvelin.Common
{

    public class CFtdi
   {
        /// <summary>
        /// Polls the driver for count changes and keeps the serial numbers it has already
        /// announced. _devcount counts those announced serials and is compared with the live count
        /// to decide whether to look for additions or removals.
        /// </summary>
        private class MonitorThreadCls
        {
            /// <summary>
            /// Static, so every monitor instance shares it; it pairs the count query with the
            /// deviceCount getter.
            /// </summary>
            private static Object MonitorLock = new Object();
            /// <summary>
            /// Driver object used only for GetNumberOfDevices and GetDeviceList; no device is
            /// opened through it.
            /// </summary>
            private static FTDI FtdiForCount = new FTDI();
            /// <summary>
            /// Set to nonzero by kill and checked at the start and end of each pass, so the loop
            /// stops within about one poll interval.
            /// </summary>
            private int _killMe = 0;
            private List<string> _SerialNums = new List<string>();
            private FTDI.FT_DEVICE_INFO_NODE[] _devicelist = null;
            private UInt32 _devcount = 0;

            public void MonitorLoop()
            {
                UInt32 devcount = 0;
                do
                {
                    if (_killMe != 0)
                    {
                        return;
                    }
                    // Critical section
                    lock(MonitorLock)
                    {
 						FtdiForCount.GetNumberOfDevices(ref devcount);
                    }
                    // More devices than announced, so the loop enumerates them and announces each
                    // new serial. For example, with two known serials and devcount 3, one serial
                    // is added, an AddFtdi event fires and _devcount becomes 3.
                    if ( devcount > _devcount)
                    {
                        _devicelist = new FTDI.FT_DEVICE_INFO_NODE[devcount];
						FtdiForCount.GetDeviceList(_devicelist);

                        // compare device list to serial number list
                        for(int i = 0; i < _devicelist.Count(); i++)
                        {
                            // Entries with an empty serial number are skipped, so they are never
                            // announced or counted in _devcount.
                            if(_devicelist[i].SerialNumber.Length != 0 && !_SerialNums.Contains(_devicelist[i].SerialNumber))
                            {
                                Trace.WriteLine("New FTDI device detected, serial number " + _devicelist[i].SerialNumber);
								_SerialNums.Add(_devicelist[i].SerialNumber);
								// The handler runs on the monitor thread, with a null sender.
								if (CFtdi.MyFtdiEvent != null)
									CFtdi.MyFtdiEvent(null, new FtdiEventArgs(eFtdiEventID.AddFtdi, _devicelist[i].SerialNumber, _devicelist[i].Description));
								_devcount++;
                            }
                        }

                    }
                    else if (devcount < _devcount)
                    {
                        _devicelist = new FTDI.FT_DEVICE_INFO_NODE[devcount];
						FtdiForCount.GetDeviceList(_devicelist);

                        // compare device list to serial number list
                        for (int i = _SerialNums.Count() - 1; i >= 0; i--)
                        {
                            bool found = false;

                            for (int j = 0; j < _devicelist.Count(); j++)
                            {
                                if (_devicelist[j].SerialNumber == _SerialNums[i])
                                {
                                    found = true;
                                    break;
                                }
                            }

                            if (!found)
                            {
                                Trace.WriteLine("FTDI device removed, serial number " + _SerialNums[i]);
								if (CFtdi.MyFtdiEvent != null)
									CFtdi.MyFtdiEvent(null, new FtdiEventArgs(eFtdiEventID.RemoveFtdi, _SerialNums[i], ""));
								_SerialNums.Remove(_SerialNums[i]);
								_devcount--;
                            }
                        }
                    }
                    // A change is noticed only on the pass after it happens.
                    Thread.Sleep(1000);
                } while (_killMe == 0);
            }
            public void kill()
            {
                _killMe = 1;
                
            }
            /// <summary>
            /// Reads _devcount under MonitorLock, so callers on other threads get the count
            /// announced so far.
            /// </summary>
            public UInt32 deviceCount
            {
                get
                {
                    UInt32 Cnt;
                    lock(MonitorLock)
                    {
                        Cnt = _devcount;
                    }

                    return Cnt;
                }
            }
        }
        
        /// <summary>
        /// Single static monitor; each call to Monitor replaces both references.
        /// </summary>
        static Thread monthread = null;
        static MonitorThreadCls monthreadcls = null;

        /// <summary>
        /// Private backing event, so the nested monitor class can raise it; outside code subscribes
        /// through FtdiEvent.
        /// </summary>
        private static event FtdiEventHandler MyFtdiEvent;

        public static event FtdiEventHandler FtdiEvent
        {
            add
            {
                MyFtdiEvent += value;
            }
            remove
            {
                MyFtdiEvent -= value;
            }
        }
        /// <summary>
        /// Devices already present are announced on the first pass, because _devcount starts at 0,
        /// and each is announced only once. Subscribers attached after that pass miss them.
        /// </summary>
        public static void Monitor()
        {
            monthreadcls = new MonitorThreadCls();
            monthread = new Thread(new ThreadStart(monthreadcls.MonitorLoop));
            monthread.Start();
        }
        /// <summary>
        /// Only sets the stop flag, and the thread ends after its current sleep. The static
        /// references are kept, so FtdiDeviceCount still reports the last count.
        /// </summary>
        public static void StopMonitor()
        {
            if (monthreadcls != null)
            {
                monthreadcls.kill();
            }
        }
        /// <summary>
        /// Returns 0 until Monitor has been called.
        /// </summary>
        public static UInt32 FtdiDeviceCount
        {
            get
            {
                if (monthreadcls != null)
                {
                    return monthreadcls.deviceCount;
                }
                return 0;
            }
        }
        /// <summary>
        /// Created only when the device opens successfully.
        /// </summary>
        Thread recvthread = null;
        ReceiveThreadCls recvthreadcls = null;

        /// <summary>
        /// Handles receiving for one open device. ReceiveLoop moves driver bytes into the ring
        /// buffer through addBuf, then processBuf extracts frames and raises the parent's
        /// ProtocolEvent. The setters are called before the thread starts.
        /// </summary>
        private class ReceiveThreadCls
        {
            const int _rxbuflen = 2048;
            /// <summary>
            /// Ring buffer in which getIdx is the next byte to parse and putIdx the next free slot;
            /// equal indices mean empty.
            /// </summary>
            private Byte[] rxbuf = new Byte[_rxbuflen];
            private Object RcvThreadLock = new Object();
            private FTDI _ftdi = null;
            private int _killMe = 0;
            private CFtdi _parent;
            private bool logProtocol;
            private StreamWriter logStream;

            private uint getIdx;
            private uint putIdx;
            
            public CFtdi parent
            {
                set
                {
                    _parent = value;
                }
            }

            public bool LogProtocol
            {
                set
                {
                    logProtocol = value;
                }
            }

            public StreamWriter LogStream
            {
                set
                {
                    logStream = value;
                }
            }

            public void SetFtdi(FTDI ftdi)
            {
                _ftdi = ftdi;
            }

            /// <summary>
            /// Copies cnt bytes starting at putIdx, wrapping at 2048. For example, putIdx 2046 with
            /// cnt 4 writes slots 2046, 2047, 0 and 1 and leaves putIdx at 2.
            /// </summary>
            private void addBuf(byte[] inbuf, uint cnt)
            {
                uint l;

                for (l = 0; l < cnt; l++)
                {
                    rxbuf[(putIdx + l) % _rxbuflen] = inbuf[l];
                }

                putIdx = (putIdx + cnt) % _rxbuflen;
            }

            /// <summary>
            /// A frame has a flag byte, a count byte at offset 1 and an end flag 0x7E at offset
            /// byteCnt, so it spans byteCnt+1 bytes. When too few bytes are buffered the method
            /// returns and leaves them for the next call.
            /// </summary>
            private void processBuf()
            {
                byte[] msg;

                // wait until we have a complete message
                while (getIdx != putIdx)
                {
                    // Adding _rxbuflen keeps the unsigned result right after wrap; getIdx 2040
                    // with putIdx 5 gives 13 bytes.
                    uint bytesInBuf = (putIdx - getIdx + _rxbuflen) % _rxbuflen;

                    // we need at least 3 bytes to have a complete message (Both flags and Byte Count)
                    if (bytesInBuf <= 2)
                    {
                        return;
                    }

                    // get the (value minus 1) or total count of bytes in this message
                    uint byteCnt = rxbuf[(getIdx + 1) % _rxbuflen];

                    // we need at least byteCnt+1 bytes in the getIdx to putIdx buffer
                    if (bytesInBuf <= byteCnt)
                    {
                        // For example, byteCnt 5 needs at least 6 buffered bytes, offsets 0
                        // through 5.
                        return;
                    }

                    // check if we have the complete messages 
                    // if not then try resyncronizing the data stream by finding the end flag
                    if(rxbuf[(getIdx+byteCnt)%_rxbuflen] == 0x7E)
                    {
                        // The whole frame, both flags and the count byte included, is copied out
                        // and given to subscribers.
                        msg = new byte[byteCnt + 1];

                        for (int i = 0; i <= byteCnt; i++)
                        {
                            msg[i] = rxbuf[(getIdx + i) % _rxbuflen];
                        }

                        // remove the complete message from the buffer
                        getIdx = (getIdx + byteCnt + 1) % _rxbuflen;

                        // send the message up to the GUI for processing
                        if (_parent.MyProtocolEvent != null)
                            _parent.MyProtocolEvent(null, new ProtocolEventArgs(eProtocolEventID.MsgReceived, msg));

                        // log to file if enabled
                        if (logProtocol)
                        {
                            // The hex text is built before taking LogLock, so only the write holds
                            // that lock, which every instance and SendProtocolMessage share.
                            StringBuilder sb = new StringBuilder();

                            sb.Append("Recv -> ");

                            for (int i = 0; i < msg.Length; i++)
                            {
                                sb.AppendFormat("{0:x2}", msg[i]);
                                sb.Append(" ");
                            }
                            lock (LogLock)
                            {
                                if (_parent.LogStream != null)
                                {
                                    logStream.WriteLine(sb);
                                    logStream.Flush();
                                }
                            }

                        }

                    }
                    // else we have a bad message, maybe sync issues, look for the next header or the end of the data and flush the buffer
                    else
                    {
                        // Resync scans from getIdx up to the first 0x7E or to putIdx, then drops
                        // everything scanned plus the flag. If the byte at getIdx is itself 0x7E,
                        // only that byte is dropped and the next pass starts one byte later.
                        uint idx = getIdx;
                        uint start = getIdx;

                        uint badBytes = 0;

                        while ((rxbuf[idx] != 0x7E) && (idx != putIdx))
                        {
                            idx = (idx + 1) % _rxbuflen;
                            badBytes++;
                        }

                        // When no flag is found, every buffered byte is discarded and the buffer
                        // ends up empty.
                        if (idx != putIdx)
                        {
                            idx = (idx + 1) % _rxbuflen; // remove flag from buffer
                            badBytes++;
                        }

                        getIdx = idx;

                        // The discarded bytes are sent in a ProtocolError event so subscribers see
                        // what was skipped.
                        msg = new byte[badBytes];

                        for (idx = 0; idx < badBytes; idx++)
                        {
                            msg[idx] = rxbuf[(start + idx) % _rxbuflen];
                        }

                        if (_parent.MyProtocolEvent != null)
                            _parent.MyProtocolEvent(null, new ProtocolEventArgs(eProtocolEventID.ProtocolError, msg));
                    }
                }
            }

            /// <summary>
            /// Runs on the receive thread until kill. Each pass waits for the driver's
            /// received-character event, reads everything available, appends it to the ring buffer
            /// and parses frames.
            /// </summary>
            public void ReceiveLoop()
            {
                using EventWaitHandle h = new EventWaitHandle(false, EventResetMode.AutoReset);

                UInt32 RxBytes = 0;
                UInt32 BytesRead = 0;


                // Staging buffer for a single driver read.
                byte[] ft_rxbuf = new byte[_rxbuflen];

                // Notify us when any characters are received...
                _ftdi.SetEventNotification((uint)(FTDI.FT_EVENTS.FT_EVENT_RXCHAR), h);

                _killMe = 0;
                do
                {
                    if (_killMe != 0)
                    {
                        return;
                    }
                    // Critical section
                    lock (RcvThreadLock)
                    {
						if (_ftdi.IsOpen)
						{
							// Waits in 2-second slices so a kill request is seen even when no data
							// arrives; the auto-reset handle rearms after each signal.
							do { }
							while (!h.WaitOne(2000, false) && _killMe == 0); // waits 2 seconds for an event then checks if we should kill thread and restarts the wait

							RxBytes = 0;

							// After a kill ends the wait, the available bytes are still read and
							// parsed once before the loop exits.
							_ftdi.GetRxBytesAvailable(ref RxBytes);
							if (RxBytes > 0)
							{
								// When fewer bytes are read than reported, those bytes are not
								// buffered, and FtdiReadError is raised with a null buffer.
								_ftdi.Read(ft_rxbuf, RxBytes, ref BytesRead); // Read all available bytes

								// If all bytes read successfully 
								if (RxBytes == BytesRead)
								{
									addBuf(ft_rxbuf, BytesRead);
								}
								else
								{
									// error sent from ftdi driver
									if (_parent.MyProtocolEvent != null)
										_parent.MyProtocolEvent(null, new ProtocolEventArgs(eProtocolEventID.FtdiReadError, null));
								}
							}
						};
                    }

                    // Runs outside RcvThreadLock; every protocol event is raised on this thread.
                    processBuf();
                } while (_killMe == 0);
            }

            /// <summary>
            /// Writes theCount bytes as upper-case hex pairs on one line.
            /// </summary>
            private void Dump(StreamWriter sw, Byte[] theData, UInt32 theCount)
            {
                for (int i = 0; i < theCount; i++)
                {
                    sw.Write(theData[i].ToString("X2"));
                    sw.Write(" ");
                }

                sw.WriteLine(" ");
            }
            public void kill()
            {
                _killMe = 1;

            }
        }

#region PROPERTIES
        string _serialnum = "";
        bool _LogProtocol;
        string LogFile = "";
        StreamWriter LogStream;
        /// <summary>
        /// Static lock around LogUsers, the shared writer and every protocol log write, across all
        /// instances.
        /// </summary>
        static Object LogLock = new Object();
        static StreamWriter SharedLogStream;
        /// <summary>
        /// Number of instances with logging on. The shared writer is created when the count goes
        /// from 0 to 1 and closed when it returns to 0.
        /// </summary>
        static int LogUsers;

        /// <summary>
        /// Reads the driver state, so it is false after Close or when the open in the constructor
        /// failed.
        /// </summary>
        public bool IsOpen { get { return _ftdi.IsOpen; } }

        public string SerialNumber { get { return _serialnum; } }
#endregion

#region CONSTRUCTORS/DESTRUCTORS

        private FTDI _ftdi;

        /* 
         * Pass a serial number of the FTDI device
         */
        public CFtdi(string SerialNumber, bool LogProtocol)
        {
            _serialnum = SerialNumber;
            _LogProtocol = LogProtocol;

            // The log goes to ProtocolLog.txt under the common application data folder. The first
            // logging instance creates the writer, which overwrites any existing file, and later
            // instances reuse it.
            if (LogProtocol)
			{
				LogFile = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) + @"/Jalvelin/Oasis/ProtocolLog.txt";
				lock (LogLock)
				{
					if (LogUsers == 0)
						SharedLogStream = new StreamWriter(LogFile);
					LogUsers++;
					LogStream = SharedLogStream;
					LogStream.WriteLine("Protocol Log for " + SerialNumber);
					LogStream.Flush();
				}
			}
            
            _ftdi = new FTDI();

            FTDI.FT_STATUS ftStatus;

            // If the open fails, no receive thread starts, IsOpen stays false and
            // SendProtocolMessage returns false.
            ftStatus = _ftdi.OpenBySerialNumber(SerialNumber);
			   
			if (ftStatus == FTDI.FT_STATUS.FT_OK)   // Check status of open
			{
				// Receiver Thread Setup
				_ftdi.SetLatency(1);
				// The receive object is fully set up before its thread starts, because ReceiveLoop
				// uses the driver and parent at once.
				recvthreadcls = new ReceiveThreadCls();
				recvthreadcls.parent = this;
                recvthreadcls.LogProtocol = _LogProtocol;
                recvthreadcls.LogStream = LogStream;
				recvthreadcls.SetFtdi(_ftdi);
				recvthread = new Thread(new ThreadStart(recvthreadcls.ReceiveLoop));
				recvthread.Start();
			}
        }

                  

        /// <summary>
        /// The finalizer runs Close, which also releases this instance's share of the log writer.
        /// </summary>
        ~CFtdi()
        {
            Close();
        }

        /// <summary>
        /// Releases the log share first, then stops the receive thread and closes the device. kill
        /// only sets a flag, so the thread may still finish a wait of up to 2 seconds.
        /// </summary>
        public void Close()
        {
            if (_LogProtocol && LogStream != null)
            {
                lock (LogLock)
                {
                    // Only the last logging instance closes the shared writer.
                    if (--LogUsers == 0)
                        LogStream.Close();
                    LogStream = null;
                }
            }

		    if(_ftdi.IsOpen)
		    {
    			if(recvthreadcls!=null)
			    {
				    recvthreadcls.kill();
				    recvthreadcls = null;
			    }
			    _ftdi.Close();
		    }
        }
#endregion

#region EVENTS
        /// <summary>
        /// Private backing event raised by the nested receive class.
        /// </summary>
        private event ProtocolEventHandler MyProtocolEvent;

        public event ProtocolEventHandler ProtocolEvent
        {
            add
            {
                MyProtocolEvent += value;
            }
            remove
            {
                MyProtocolEvent -= value;
            }
        }
 #endregion

#region PUBLIC METHODS
        /// <summary>
        /// Returns true only when the device is open and the driver reports every byte as written.
        /// </summary>
        public bool SendProtocolMessage(byte[] buffer)
        {
			UInt32 BytesWritten = 0;

            // Logging runs before the open check, so a message is logged even when it is not sent.
            if (_LogProtocol)
            {
                StringBuilder sb = new StringBuilder();

                sb.Append("Send -> ");

                for (int i = 0; i < buffer.Length; i ++)
                {
                    sb.AppendFormat("{0:x2}", buffer[i]);
                    sb.Append(" ");
                }
                lock (LogLock)
                {
                    if (LogStream != null)
                    {
                        LogStream.WriteLine(sb);
                        LogStream.Flush();
                    }
                }

            }

					
			if(_ftdi.IsOpen)
			{
				_ftdi.Write(buffer, buffer.Length, ref BytesWritten);
				if (buffer.Length != BytesWritten)
				{
					// could not write
					return false;
				}
				return true;
			}
			return false;
        }
#endregion

    }
}
