/*
 * Drives a flash update over the FTDI link. StartUpdate checks the board and chip pairing, stores
 * them in static fields and starts a worker thread whose Init method runs a state machine: it
 * erases blocks, then writes the input stream page by page. After each step the worker sends a
 * status request and blocks on NextStep. HandleDeviceResponses passes status replies to
 * ReceivedStatus, which sets the shared ready and compare flags under syncLock and then signals
 * NextStep. Progress, errors and completion reach subscribers of the static FPGAUpdateEvent. Reset
 * is accepted only after a run has reached its final ready status, and abort asks the worker to
 * stop.
 */
using System;
using System.IO;
using System.Threading;
using Jalvelin.Oasis;

namespace Jalvelin.Common
{
    /// <summary>
    /// Flag bits OR-ed into the control byte that Reset builds; with bit 0 added, 16 | 8 | 1 gives
    /// 25.
    /// </summary>
    internal enum eBits
    {
        LAST = 8,
        RESET = 16
    }

    /// <summary>
    /// The chip type, board selection, status flags, event and NextStep are static, so they are
    /// shared by all instances; only the FTDI link and the worker thread belong to one instance.
    /// </summary>
    public class CFPGAUpdate
    {
        private CFtdi _ftdi;
        private Thread _FPGAProgramThread;
        /// <summary>
        /// Worker for the latest StartUpdate; abort uses it to request a stop.
        /// </summary>
        FPGAProgramThreadCls _FPGAProgramThreadCls;

        /// <summary>
        /// Guards the ready and compare flags and the progress values, which are shared between
        /// ReceivedStatus on the FTDI response path and the worker thread.
        /// </summary>
        static private object syncLock = new object();
        /// <summary>
        /// Board and chip selections are written by StartUpdate and read by the worker whenever it
        /// builds a message.
        /// </summary>
        static private eBoardSelect_1 _spiBoardBit_1 = eBoardSelect_1.MainSPI;
        static private eBoardSelect_2 _spiBoardBit_2 = 0;
        static private eChipType _chipType = eChipType.FLASH_16MB;
        /// <summary>
        /// Set from a status reply by ReceivedStatus and cleared by the worker before each status
        /// request and after it uses a ready reply; every move out of a waiting state depends on
        /// it.
        /// </summary>
        static bool _bReadyForNextByte;
        /// <summary>
        /// Becomes true only when the Done state sees the final ready reply; Reset refuses to run
        /// until then.
        /// </summary>
        static private bool _bProgrammed = false;
        private enum EFPGAUpdateStates { eFPGAInit, eFPGAErasing, eFPGAEraseWaiting, eFPGAPgmWaiting, eFPGAProgram, eFPGACompare, eFPGACompareWaiting, eFPGADone }
        /// <summary>
        /// Auto-reset event that ReceivedStatus sets after every status reply so the worker's
        /// WaitOne(1000) returns early; each constructor replaces it with a new event.
        /// </summary>
        static AutoResetEvent NextStep;

        /// <summary>
        /// Init overwrites this with SegmentSize, so during a run it holds the number of blocks the
        /// erase phase counts up to.
        /// </summary>
        static int MAXBLOCKS = 512;
        static int MAXBLOCKS_16MBit = 512;
        static int MAXBLOCKS_32MBit = 1024;
        static int MAXBLOCKS_NUMONYX_32MBit = 64;
        static int MAXBLOCKS_2MBit = 128;

        /// <summary>
        /// Bytes per erase sector for FLASH_32MB_Numonyx; sector n starts at address n * 65536.
        /// </summary>
        static int SECTORSIZE_NUMONYX = 65536;

        /// <summary>
        /// Status bits that ReceivedStatus tests: for chips other than FLASH_32MB_Numonyx, 0x80 set
        /// means ready and 0x40 clear means a good compare; for FLASH_32MB_Numonyx, 0x01 clear
        /// means no write in progress.
        /// </summary>
        static byte FLASH_READY = 0x80;
        static byte FLASH_COMPARE = 0x40;
        static byte FLASH_NUMONYX_WIP = 0x01;

        /// <summary>
        /// Result of the latest compare reply, set by ReceivedStatus and read in the CompareWaiting
        /// state.
        /// </summary>
        static bool _bGoodCompare;
        static private int _progress;
        /// <summary>
        /// Length of the input stream, used as the divisor of the programming percentage.
        /// </summary>
        static private int _updateSize;
        /// <summary>
        /// Number of blocks to erase, set through SegmentSize; a value of 0 makes StartUpdate skip
        /// the erase phase.
        /// </summary>
        static private int _SegmentSize;

        public CFPGAUpdate(CFtdi ftdi)
        {
            // NextStep is static, so creating a second instance replaces the event the first one's
            // worker waits on.
            NextStep = new AutoResetEvent(false);
            _ftdi = ftdi;
            // you want to attach the event handler function in CFtdi that will process
            // the responses from ftdi to be passed up to you. Its in the sample event handler below
            _ftdi.ProtocolEvent += new ProtocolEventHandler(HandleDeviceResponses);
        }

		/// <summary>
		/// Backing field for the static event; handlers get a null sender and are called from the
		/// worker thread and from the thread that raises the FTDI ProtocolEvent.
		/// </summary>
		static event FPGAUpdateEventHandler MyFPGAUpdateEvent;
		public static event FPGAUpdateEventHandler FPGAUpdateEvent
		{
			add
			{
				MyFPGAUpdateEvent += value;
			}
			remove
			{
				MyFPGAUpdateEvent -= value;
			}
		}

        // Event Handler for Ftdi class incoming responses from the device
        private void HandleDeviceResponses(object sender, ProtocolEventArgs e)
        {      
            // Only FPGA update status replies go on to ReceivedStatus; other opcodes and
            // unparsable messages are ignored.
            Byte[] b = e.MsgBuffer;

            if (e.EId == eProtocolEventID.MsgReceived)
            {
                StatusResponse m = StatusResponse.GetResponseObjectFromOpcode(ref b);

                if ((m != null) &&
                    (Protocol.eOpcodes.SRR_FPGAUpdateStatus == m.Opcode))
                {
                    SResp_FPGAUpdateStatus r = (SResp_FPGAUpdateStatus)m;
                    // Selection is the low byte and AuxSelection the high byte, e.g. 0x01 and 0x00
                    // give 1; ReceivedStatus treats 0 as a reply from no selected board.
                    ushort usStatusBits = (ushort)(r.Selection | (r.AuxSelection << 8));

                    ReceivedStatus(usStatusBits, r.ReadData);
                }
		    }
            else if (e.EId == eProtocolEventID.FtdiReadError)
            {
                // Link errors are reported as Error events with code 0 and do not set NextStep, so
                // the worker keeps polling until its own timeout.
                if (MyFPGAUpdateEvent != null)
                {
                    MyFPGAUpdateEvent(null, new FPGAUpdateEventArgs(eFPGAUpdateEventID.Error, 0, "FTDI Read Error"));


                }
            }
            else if (e.EId == eProtocolEventID.ProtocolError)
            {
                if (MyFPGAUpdateEvent != null)
                {
                    MyFPGAUpdateEvent(null, new FPGAUpdateEventArgs(eFPGAUpdateEventID.Error, 0, "Protocol Error"));

                }
            }
            else
            {
                if (MyFPGAUpdateEvent != null)
                {
                    MyFPGAUpdateEvent(null, new FPGAUpdateEventArgs(eFPGAUpdateEventID.Error, 0, "Unknown Error"));

                }
            }
        }

        /// <summary>
        /// Worker state machine; StartUpdate sets the public fields before the thread starts, and
        /// Init is the thread's entry point.
        /// </summary>
        private class FPGAProgramThreadCls
        { 
            public CFtdi myftdi;
            public Stream inputStream;

            /// <summary>
            /// Nonzero ends the loop; it is set by kill, by the Done state and by the timeout
            /// check.
            /// </summary>
            private int _killMe;

            /// <summary>
            /// Init replaces this with the size for the chosen chip; it also sets the length of
            /// each page buffer and of each stream read.
            /// </summary>
            int PAGESIZE = 528;
            int PAGESIZE_16MBit = 528;
            int PAGESIZE_32MBit = 528;
            int PAGESIZE_NUMONYX_32MBit = 256;
            int PAGESIZE_2MBit = 264;
            int PAGESIZE_2MBit_A = 528;

            /// <summary>
            /// First bytes of the command sequences for chip types other than FLASH_32MB_Numonyx.
            /// </summary>
            byte PROG_ERASE_BUFFER_1 = 0x83;
            byte LOAD_BUFFER_1 = 0x84;
            byte COMPARE_BUFFER_1 = 0x60;
            byte BLOCK_ERASE = 0x50;
            byte READ_SR = 0xD7;

            /// <summary>
            /// Command bytes used only when the chip type is FLASH_32MB_Numonyx.
            /// </summary>
            byte NUMONYX_WREN = 0x06;
            byte NUMONYX_RDSR = 0x05;
            byte NUMONYX_PP = 0x02;
            byte NUMONYX_SE = 0xD8;

            /// <summary>
            /// Byte offset in flash where writing starts; Init turns it into the first page and
            /// block or sector numbers. inputStream is still read from its current position.
            /// </summary>
            public int startingByteOffset;
            /// <summary>
            /// When true the worker goes straight from Init to programming.
            /// </summary>
            public bool DoNotErase;

            private EFPGAUpdateStates State;
            /// <summary>
            /// Tells the end of each loop pass to clear the ready flag and send a status request.
            /// </summary>
            bool bRequestStatus;

            public void kill()
            {
                // Only sets a flag; the loop checks it at the top of its next pass, which may come
                // after a wait of up to 1 s on NextStep.
                _killMe = 1;
            }

            private void WriteBuffer(byte[] buffer, int size)
            {
                // Each of the first size bytes becomes its own CMD_FPGAUpdate message in a slot of
                // FPGA_BufferSize bytes at offset i times that size, and all slots go out in one
                // SendProtocolMessage; only the final byte is flagged LastTransfer, marking where
                // the sequence ends.
                int sSingleBufferSize = CMD_FPGAUpdate.FPGA_BufferSize();

                byte[] bigbuf = new byte[size * sSingleBufferSize];

                for (int i = 0; i < size; i++)
                {
                    PackXmitDataBuffer(buffer[i], (i == (size - 1)), bigbuf, (i * sSingleBufferSize), (size * sSingleBufferSize));
                }

                myftdi.SendProtocolMessage(bigbuf);
            }

            private void PackXmitDataBuffer(byte data, bool last, byte[] bigbuf, int index, int maxlen)
            {
                // Builds the same message as WriteData, but copies its raw bytes into bigbuf at
                // index instead of sending them.
                byte[] msg = new byte[1];
                CMD_FPGAUpdate m = new CMD_FPGAUpdate();

                m.DeviceSelector_1 = (Protocol.eDeviceSelect_1)_spiBoardBit_1;
                m.DeviceSelector_2 = (Protocol.eDeviceSelect_2)_spiBoardBit_2;
                m.DeviceControl = last ? Protocol.eDeviceControlBits.LastTransfer : 0;
                m.Data = data;

                m.GetRawMessage(ref msg);

                msg.CopyTo(bigbuf, index);
            }
        
            private void WriteData(byte data, bool last)
            {
                // Sends one byte as one message; used for single-byte commands such as write
                // enable and the status read opcode.
                byte[] buffer = new byte[1];
                CMD_FPGAUpdate m = new CMD_FPGAUpdate();

                m.DeviceSelector_1 = (Protocol.eDeviceSelect_1)_spiBoardBit_1;
                m.DeviceSelector_2 = (Protocol.eDeviceSelect_2)_spiBoardBit_2;
                m.DeviceControl = last ? Protocol.eDeviceControlBits.LastTransfer : 0;
                m.Data = data;

                m.GetRawMessage(ref buffer);
                myftdi.SendProtocolMessage(buffer);
            }

            private void MemSet(byte[] buffer, byte value, int size)
            {
                for (int i = 0; i < size; i++)
                    buffer[i] = value;
            }
 
            private int ConvertSectorToAddress(int sector)
            {
                // 64KB per sector
                return sector * (SECTORSIZE_NUMONYX);
            }

            private void eraseBlock (int block)
            {
                // Numonyx chip has 64kbyte sectors
                byte[] buffer = new byte[4];
                // Write enable, then sector erase with a 24-bit address sent high byte first;
                // sector 3 gives 0x03, 0x00, 0x00.
                if (_chipType == eChipType.FLASH_32MB_Numonyx)
                {
                    WriteData(NUMONYX_WREN, true);
                    int address = ConvertSectorToAddress(block);
                    buffer[0] = NUMONYX_SE;
                    buffer[1] = (byte)((address >> 16) & 0xff);
                    buffer[2] = (byte)((address >> 8) & 0xff);
                    buffer[3] = (byte)(address & 0xff);
                    WriteBuffer(buffer,4);
                }
                else
                {
                    buffer[0] = BLOCK_ERASE;
                    // The block number is placed in the 24-bit address shifted left by 13 bits, or
                    // by 12 for other chips; block 10 on FLASH_16MB gives 0x01, 0x40, 0x00. Since
                    // pages use a shift of 10 or 9, block N starts at page 8N.
                    if ((_chipType == eChipType.FLASH_16MB) || (_chipType == eChipType.FLASH_32MB_Atmel))
                    {
                        buffer[1] = (byte)(block >> 3);
                        buffer[2] = (byte)(block << 5);
                    }
                    else
                    {
                        buffer[1] = (byte)(block >> 4);
                        buffer[2] = (byte)(block << 4);
                    }
                    buffer[3] = 0;
                    WriteBuffer(buffer, 4);
                }

            }
            private void RequestStatus()
            {
                // Sends the read-status opcode as a last transfer, then an SReq_FPGAUpdateStatus;
                // the reply arrives later through HandleDeviceResponses and ReceivedStatus.
                if (_chipType == eChipType.FLASH_32MB_Numonyx)
                {
                    WriteData(NUMONYX_RDSR, true);
                }
                else
                {
                    WriteData(READ_SR, true);
                }
                byte[] buffer = new byte[1];
                SReq_FPGAUpdateStatus req = new SReq_FPGAUpdateStatus();
                req.GetRawMessage(ref buffer);

                myftdi.SendProtocolMessage(buffer);
            }

            private void ProgramBuffer(byte[] buf, int pagenum)
            {
                // Write enable, then page program of the page number in bytes 1 and 2 with a low
                // byte of zero, i.e. address pagenum * 256 (page 5 gives 0x000500), followed by
                // the page data, all in one sequence.
                if (_chipType == eChipType.FLASH_32MB_Numonyx)
                {
                    WriteData(NUMONYX_WREN, true);
                    byte[] buffer = new byte[buf.GetLength(0) + 4];
                    buffer[0] = NUMONYX_PP;
                    buffer[1] = (byte)((pagenum >> 8) & 0xff);
                    buffer[2] = (byte)(pagenum & 0xff);
                    buffer[3] = 0;
                    for (int i = 0; i < buf.GetLength(0); i++)
                    {
                        buffer[i + 4] = buf[i];
                    }
                    WriteBuffer(buffer, buffer.GetLength(0));
                }
                else
                {
                    byte[] buffer = new byte[buf.GetLength(0) + 4]; // Max requested and largest to save time	

                    // First loads the page data into the device buffer at offset 0; the same
                    // array's first four bytes are then reused for the program command.
                    buffer[0] = LOAD_BUFFER_1;
                    buffer[1] = 0;
                    buffer[2] = 0;
                    buffer[3] = 0;
                    for (int i = 0; i < buf.GetLength(0); i++)
                    {
                        buffer[i + 4] = buf[i];
                    }

                    // Sends the 4 header bytes plus every data byte of the page.
                    WriteBuffer(buffer,
                            buffer.GetLength(0));

                    buffer[0] = PROG_ERASE_BUFFER_1;
                    // The page number is shifted left by 10 bits for FLASH_16MB, FLASH_32MB_Atmel
                    // and FLASH_2MB_A, and by 9 otherwise; page 3 at shift 10 gives 0x00, 0x0C,
                    // 0x00.
                    if ((_chipType == eChipType.FLASH_16MB) || (_chipType == eChipType.FLASH_32MB_Atmel))
                    {
                        buffer[1] = (byte)(pagenum >> 6);
                        buffer[2] = (byte)(pagenum << 2);
                    }
                    else if (_chipType == eChipType.FLASH_2MB_A)
                    {
                        buffer[1] = (byte)(pagenum >> 6);
                        buffer[2] = (byte)(pagenum << 2);
                    }
                    else
                    {
                        buffer[1] = (byte)(pagenum >> 7);
                        buffer[2] = (byte)(pagenum << 1);
                    }
                    buffer[3] = 0;

                    // Only the 4 command bytes are sent this time; the data bytes that follow in
                    // the array are not sent again.
                    WriteBuffer(buffer, 4);
                }
            }
            private void CompareBuffer(int pagenum)
            {
                // Asks the device to compare a flash page with its buffer; the outcome comes back
                // as the compare bit in the next status reply. The page shift is 10 for FLASH_16MB
                // and FLASH_32MB_Atmel and 9 for every other type.
                byte[] buffer = new byte[4];

                buffer[0] = COMPARE_BUFFER_1;

                if ((_chipType == eChipType.FLASH_16MB) || (_chipType == eChipType.FLASH_32MB_Atmel))
                {
                    buffer[1] = (byte)(pagenum >> 6);
                    buffer[2] = (byte)(pagenum << 2);
                }
                else
                {
                    buffer[1] = (byte)(pagenum >> 7);
                    buffer[2] = (byte)(pagenum << 1);
                }
                buffer[3] = 0;

                WriteBuffer(buffer, 4);
            }

            /// <summary>
            /// Thread body: picks the page size, works out the starting page and block, reads the
            /// stream length, then loops until stopped. Each pass may wait on NextStep, runs one
            /// state and sends a status request if one was asked for. The stream is closed when the
            /// loop ends.
            /// </summary>
            public void Init()
            {
                // This method needs to be public because it is passed to the thread class.

                if (_chipType == eChipType.FLASH_16MB)
                    PAGESIZE = PAGESIZE_16MBit;//528
                else if (_chipType == eChipType.FLASH_32MB_Atmel)
                    PAGESIZE = PAGESIZE_32MBit;
                else if (_chipType == eChipType.FLASH_32MB_Numonyx)
                    PAGESIZE = PAGESIZE_NUMONYX_32MBit;
                else if (_chipType == eChipType.FLASH_2MB_A)
                    PAGESIZE = PAGESIZE_2MBit_A;
                else
                    PAGESIZE = PAGESIZE_2MBit;

                // E.g. a SegmentSize of 64 makes the erase phase stop after 64 blocks.
                MAXBLOCKS = _SegmentSize;

                int blockcount = 0;
                // Numonyx chip has 64kB sectors - vs. 128, 256 and 512kB sectors on other flash chips
                int sectorcount;
                if (_chipType == eChipType.FLASH_32MB_Numonyx)
                {
                    // E.g. an offset of 131072 starts at sector 2; on FLASH_16MB an offset of 8448
                    // gives 8448 / 4224 = block 2.
                    sectorcount = startingByteOffset / SECTORSIZE_NUMONYX;
                }
                else
                {
                    // eraseBlock addresses blocks of 8 pages
                    sectorcount = startingByteOffset / (PAGESIZE * 8);
                }

                // With an offset of 8448 and 528-byte pages this gives page 16, the first page of
                // block 2.
                int pagecount = startingByteOffset/PAGESIZE;
                int readbytes = 0;
                int totalread = 0;

                int notReadyCount=0;
                State = EFPGAUpdateStates.eFPGAInit;

                bool doIt = true;
                byte[] buffer = new byte[PAGESIZE];
                int progressThreshold=0;

                try
                {
                    // Length throws for streams that cannot seek; the error is then reported as
                    // FILE_ERR and the thread ends before any message is sent.
                    _updateSize = (int)inputStream.Length;
                }
                catch (Exception e)
                {
                    if (CFPGAUpdate.MyFPGAUpdateEvent != null)
                    {
                        CFPGAUpdate.MyFPGAUpdateEvent(null,new FPGAUpdateEventArgs(eFPGAUpdateEventID.Error, (int)eFPGAErrors.FILE_ERR, e.Message));

                    }
                    inputStream.Close();
                    return;
                }
                while (_killMe != 1)
                {
                    // Counts loop passes since the last command was issued; only the Erasing,
                    // Program and Compare states reset it, so 5000 passes spent waiting trigger
                    // the timeout below.
                    notReadyCount++;

                    if (!doIt)
                    {
                        // Blocks until a status reply sets NextStep or 1 s passes; if the wait
                        // times out, the current state still runs.
                        NextStep.WaitOne(1000);
                    }
                    
                    Thread.Sleep(1);

                    switch (State)
                    {
                        case EFPGAUpdateStates.eFPGAInit:
                            // Send a none command out to clear out any fpga buildup
                            byte[] msg = new byte[1];            
                            CMD_FPGAUpdate m = new CMD_FPGAUpdate();

                            m.GetRawMessage(ref msg);
                            myftdi.SendProtocolMessage(msg);

                            blockcount = 0;
                            _progress = 0;
                            bRequestStatus = true;
                            doIt = false;

                            // Both branches wait for a first status reply because bRequestStatus
                            // is set; the erase branch goes through EraseWaiting so that no block
                            // is erased before the device reports ready.
                            if (DoNotErase)
                            {
                                State = EFPGAUpdateStates.eFPGAProgram;
                            }
                            else
                                State = EFPGAUpdateStates.eFPGAEraseWaiting;
                            break;
                        case EFPGAUpdateStates.eFPGAErasing:
                            eraseBlock(sectorcount++);
                            blockcount++;

                            // Reports only when the whole-number percentage rises, e.g. with
                            // MAXBLOCKS 64, block 1 reports 1% and block 2 reports 3%.
                            if (((int)(((float)blockcount / MAXBLOCKS) * 100)) > progressThreshold)
                            {
                                progressThreshold = ((int)(((float)blockcount / MAXBLOCKS) * 100));
                                if (CFPGAUpdate.MyFPGAUpdateEvent != null)
                                {
                                    CFPGAUpdate.MyFPGAUpdateEvent(null, new FPGAUpdateEventArgs(eFPGAUpdateEventID.EraseProgress, progressThreshold, "Erasing "));
                                }

                            }

                            bRequestStatus = true;
                            doIt = false;
                            notReadyCount = 0;
                            State = EFPGAUpdateStates.eFPGAEraseWaiting;
                            _bReadyForNextByte = false;
                            _progress = blockcount;
                            break;
                        // On a ready reply the erase phase ends once blockcount reaches MAXBLOCKS;
                        // otherwise the next block is erased on the next pass without waiting. If
                        // the device is not ready, status is polled again.
                        case EFPGAUpdateStates.eFPGAEraseWaiting:
                            lock (syncLock)
                            {
                                if (_bReadyForNextByte == true)
                                {
                                    _bReadyForNextByte = false;
                                    if (blockcount == MAXBLOCKS)
                                    {
                                        doIt = false;
                                        State = EFPGAUpdateStates.eFPGAProgram;
                                        // Resets the threshold so that programming percentages
                                        // start again from 0.
                                        progressThreshold = 0;
                                        if (CFPGAUpdate.MyFPGAUpdateEvent != null)
                                        {
                                            CFPGAUpdate.MyFPGAUpdateEvent(null, new FPGAUpdateEventArgs(eFPGAUpdateEventID.ProgrammingProgress, progressThreshold, "Programming"));
                                        }

                                    }
                                    else
                                    {
                                        doIt = true;
                                        State = EFPGAUpdateStates.eFPGAErasing;
                                    }
                                }
                                else
                                {
                                    bRequestStatus = true;
                                    doIt = false;
                                }
                            }
                            break;
                        // On ready the next page is written on the next pass without waiting;
                        // otherwise status is polled again.
                        case EFPGAUpdateStates.eFPGAPgmWaiting:
                            lock (syncLock)
                            {
                                if (_bReadyForNextByte == true)
                                {
                                    _bReadyForNextByte = false;
                                    State = EFPGAUpdateStates.eFPGAProgram;
                                    doIt = true;
                                }
                                else
                                {
                                    bRequestStatus = true;
                                }
                            }
                            break;
                        case EFPGAUpdateStates.eFPGAProgram:
                            // Filling with 0xFF leaves the rest of a short final page as 0xFF.
                            // ReadAtLeast with throwOnEndOfStream false returns fewer than
                            // PAGESIZE bytes only at the end of the stream.
                            MemSet(buffer, 0xff, buffer.GetLength(0));
                            readbytes = inputStream.ReadAtLeast(buffer, PAGESIZE, false);
                            totalread += readbytes;

                            lock (syncLock)
                            {
                                _progress = totalread;
                                // Percentage of the stream length, e.g. 528 of 1000 bytes gives
                                // 52%.
                                if (((int)(((float)_progress / _updateSize) * 100)) > progressThreshold)
                                {
                                    progressThreshold = ((int)(((float)_progress / _updateSize) * 100));
                                    if (CFPGAUpdate.MyFPGAUpdateEvent != null)
                                    {
                                        CFPGAUpdate.MyFPGAUpdateEvent(null, new FPGAUpdateEventArgs(eFPGAUpdateEventID.ProgrammingProgress, progressThreshold, "Programming"));
                                    }

                                }
                            }

                            // If no bytes were read, no page is written, but the state still moves
                            // to Done.
                            if (readbytes > 0)
                                ProgramBuffer(buffer, pagecount++);
                            bRequestStatus = true;
                            doIt = false;
                            notReadyCount = 0;

                            // E.g. a 1000-byte stream with 528-byte pages writes one full page and
                            // goes to PgmWaiting, then writes 472 bytes plus 56 bytes of 0xFF
                            // padding and goes to Done.
                            if (readbytes != PAGESIZE)
                            {
                                State = EFPGAUpdateStates.eFPGADone;
                            }
                            else
                                State = EFPGAUpdateStates.eFPGAPgmWaiting;
                        
                            break;
                        case EFPGAUpdateStates.eFPGACompare:
                            // Compares the page written last, since pagecount was already advanced
                            // past it.
                            CompareBuffer(pagecount - 1);
                            bRequestStatus = true;
                            notReadyCount = 0;
                            State = EFPGAUpdateStates.eFPGACompareWaiting;
                            break;
                        case EFPGAUpdateStates.eFPGACompareWaiting:
                            lock (syncLock)
                            {
                                if (_bReadyForNextByte == true)
                                {
                                    _bReadyForNextByte = false;
                                    // A failed compare is reported as FPGA_COMPARE_ERR, but the
                                    // state machine still goes on to the next page.
                                    if (_bGoodCompare == false)
                                    {
                                        if (CFPGAUpdate.MyFPGAUpdateEvent != null)
                                        {
                                            CFPGAUpdate.MyFPGAUpdateEvent(null, new FPGAUpdateEventArgs(eFPGAUpdateEventID.Error, (int)eFPGAErrors.FPGA_COMPARE_ERR, string.Format("Error Comparing page{0} - Programming will continue", pagecount)));

                                        }
                                    }
                                    State = EFPGAUpdateStates.eFPGAProgram;

                                }
                                else
                                {
                                    bRequestStatus = true;
                                }
                            }

                            break;
                        case EFPGAUpdateStates.eFPGADone:
                            lock (syncLock)
                            {
                                // The final ready reply marks the board as programmed, which
                                // enables Reset, raises Complete and ends the loop.
                                if (_bReadyForNextByte == true)
                                {
                                    _bReadyForNextByte = false;
                                    _bProgrammed = true;
                                    if (CFPGAUpdate.MyFPGAUpdateEvent != null)
                                    {
                                        CFPGAUpdate.MyFPGAUpdateEvent(null, new FPGAUpdateEventArgs(eFPGAUpdateEventID.Complete, 0, "Programming Complete"));

                                    }
                                    _killMe = 1;
                                }
                                else
                                {
                                    bRequestStatus = true;
                                }
                            }
                            break;
                    }

                    if (bRequestStatus == true)
                    {
                        // Clearing the flag before the request means only a reply that arrives
                        // after this point can allow the next step.
                        _bReadyForNextByte = false;
                        bRequestStatus = false;
                        RequestStatus();
                    }

                    if (_killMe == 0)
                    {
                        // Check for Timeout
                        if (notReadyCount > 5000)
                        {
                            if ((State == EFPGAUpdateStates.eFPGACompareWaiting) && (CFPGAUpdate.MyFPGAUpdateEvent != null))
                            {
                                CFPGAUpdate.MyFPGAUpdateEvent(null, new FPGAUpdateEventArgs(eFPGAUpdateEventID.Error, (int)eFPGAErrors.FPGA_TIMEOUT_ERR, string.Format("Error Comparing - Timeout on page{0}", pagecount)));
                            }
                            if ((State == EFPGAUpdateStates.eFPGAEraseWaiting) && (CFPGAUpdate.MyFPGAUpdateEvent != null))
                            {
                                CFPGAUpdate.MyFPGAUpdateEvent(null, new FPGAUpdateEventArgs(eFPGAUpdateEventID.Error, (int)eFPGAErrors.FPGA_TIMEOUT_ERR, string.Format("Error Erasing - Timeout on block{0}", blockcount)));
                            }
                            if ((State == EFPGAUpdateStates.eFPGAPgmWaiting) && (CFPGAUpdate.MyFPGAUpdateEvent != null))
                            {
                                CFPGAUpdate.MyFPGAUpdateEvent(null, new FPGAUpdateEventArgs(eFPGAUpdateEventID.Error, (int)eFPGAErrors.FPGA_TIMEOUT_ERR, string.Format("Error Programming - Timeout on page{0}", pagecount)));
                            }
                            if ((State == EFPGAUpdateStates.eFPGADone))
                            {
                                if (CFPGAUpdate.MyFPGAUpdateEvent != null)
                                {
                                    CFPGAUpdate.MyFPGAUpdateEvent(null, new FPGAUpdateEventArgs(eFPGAUpdateEventID.Error, (int)eFPGAErrors.FPGA_TIMEOUT_ERR, "Programming Complete - Timeout waiting for final ready for next byte bit"));
                                }
                                _killMe = 1;
                            }
                            break;
                        }
                    }
                }

                inputStream.Close();
            }
        }

        public eFPGAErrors StartUpdate(eBoardSelect_1 spiBoard_1, eBoardSelect_2 spiBoard_2, eChipType FlashType, Stream inputStream, int byteOffset)
        {
            // no number 2 board for audio_1
            if (FlashType == eChipType.FLASH_16MB ||
                FlashType == eChipType.FLASH_32MB_Atmel)
            {
                // Returning here leaves all shared state unchanged.
                if (spiBoard_1 != eBoardSelect_1.MainSPI)
                {
                    return eFPGAErrors.INVALID_BOARD_CHIP_ERR;
                }
            }
            // Meter board flash attached to main spi flash (Numonyx 32MB Flash)
            if (((FlashType == eChipType.FLASH_2MB) && (spiBoard_1 == eBoardSelect_1.MainSPI)))
            {
                return eFPGAErrors.INVALID_BOARD_CHIP_ERR;
            }


            // Stored in static fields so the worker and ReceivedStatus read the same selection.
            _spiBoardBit_1 = spiBoard_1;
            _spiBoardBit_2 = spiBoard_2;

            _chipType = FlashType;

            _FPGAProgramThreadCls = new FPGAProgramThreadCls();
            _FPGAProgramThreadCls.myftdi = _ftdi;
            _FPGAProgramThreadCls.inputStream = inputStream;
            _FPGAProgramThreadCls.startingByteOffset = byteOffset;

            // These chip types never erase; the others erase only when SegmentSize is nonzero.
            if ((_chipType == eChipType.FLASH_32MB_Atmel) || (_chipType == eChipType.FLASH_2MB_A))
            {
                _FPGAProgramThreadCls.DoNotErase = true;
            }
            else
            {
                _FPGAProgramThreadCls.DoNotErase = (_SegmentSize == 0) ? true : false;
            }

            // The thread is started before the Start event is raised, so the worker may already
            // have sent its first message by then.
            _FPGAProgramThread = new Thread(_FPGAProgramThreadCls.Init);
            _FPGAProgramThread.Start();


            if (CFPGAUpdate.MyFPGAUpdateEvent != null)
            {
                CFPGAUpdate.MyFPGAUpdateEvent(null, new FPGAUpdateEventArgs(eFPGAUpdateEventID.Start, 0, "FPGA Update Start"));

            }

            // NO_ERR only means the worker was started; progress, errors and completion arrive
            // later as events.
            return eFPGAErrors.NO_ERR;
        }

        public eFPGAErrors Reset()
        {
            if (_bProgrammed == false)
            {
                return eFPGAErrors.BOARD_NOT_PROGRAMMED;
            }

            byte[] buffer = new byte[4];

            
            //	Cmd Leng Addr_bytelo Addr_bytehi
            buffer[0] = (byte)eCmds.FpgaUpdate;
            buffer[1] = 3; 
            // Bit 0 reset flag is set
            buffer[2] = (byte)eBits.RESET | (byte)eBits.LAST | 1;
            buffer[3] = 0;
            
            // Sent as these raw bytes rather than through CMD_FPGAUpdate.
            _ftdi.SendProtocolMessage(buffer);

            return eFPGAErrors.NO_ERR;
        }

        // This is the function that will receive the responses from the ftdi class
        public void ReceivedStatus(ushort StatusBits, ushort SPIFlashReadData)
        {
            lock(syncLock)
            {
                // A value of zero is reported as ADDRESS_ERR, and the flags keep their values.
                if (StatusBits > 0)
                {
                    if (_chipType == eChipType.FLASH_32MB_Numonyx)
                    {
                        // For FLASH_32MB_Numonyx the flags are only ever set to true, once the
                        // write-in-progress bit is clear; a busy reply leaves ready false because
                        // the worker cleared it before asking, and every compare counts as good.
                        if ((SPIFlashReadData & FLASH_NUMONYX_WIP) == 0)
                        {
                            _bReadyForNextByte = true;
                            _bGoodCompare = true;
                        }
                    }
                    else
                    {
                        // E.g. 0x80 means ready with a good compare, and 0xC0 means ready with a
                        // failed compare.
                        _bReadyForNextByte = (0 < (SPIFlashReadData & FLASH_READY)) ? true : false;
                        _bGoodCompare = (0 == (SPIFlashReadData & FLASH_COMPARE)) ? true : false;
                    }
                }
                else
                {
                    if (CFPGAUpdate.MyFPGAUpdateEvent != null)
                    {
                        CFPGAUpdate.MyFPGAUpdateEvent(null,new FPGAUpdateEventArgs(eFPGAUpdateEventID.Error, (int)eFPGAErrors.ADDRESS_ERR, "Status from wrong board ID."));
                    }
                }

                // Set on every status reply, even a wrong-board one, so the waiting worker checks
                // the flags again.
                NextStep.Set();
            }
        }

        public void abort()
        {
            if (_FPGAProgramThreadCls != null)
                _FPGAProgramThreadCls.kill();
            // Waits at most 100 ms; the worker may be inside its 1 s wait, so it can still be
            // running when abort returns.
            if (_FPGAProgramThread != null)
                _FPGAProgramThread.Join(100);

        }

        public int SegmentSize
        {
            get { return _SegmentSize; }
            set
            {
                // Values outside 0 to 100 are ignored without any error; because the field is
                // static, the setting applies to all instances.
                if ((value >= 0) && (value <= 100))
                {
                    _SegmentSize = value; 
                }
            }
        }
    }

    internal enum eCmds
    {
        /// <summary>
        /// FpgaUpdate is the first byte of the message Reset builds.
        /// </summary>
        FpgaUpdate = 0x46,
        FPGAUpdateStatusRequest = 0xA2
    }

    /// <summary>
    /// Single-bit values that are cast into the device selector fields of each CMD_FPGAUpdate
    /// message.
    /// </summary>
    public enum eBoardSelect_1
    {
        MainSPI = 0x01,
        ControlSurface = 0x02,
        Meter = 0x04
    }
    public enum eBoardSelect_2
    {
        Audio_1 = 0x1,
        Audio_2 = 0x2,
        Audio_3 = 0x4,
        Logic_1 = 0x8,
        Logic_2 = 0x10,
        Logic_3 = 0x20
    }

    /// <summary>
    /// The chip type selects the page size, the address shifts, the erase and program commands and
    /// the status bits to test.
    /// </summary>
    public enum eChipType
    {
        FLASH_16MB = 0x00,
        FLASH_2MB = 0x01,
        FLASH_32MB_Atmel = 0x02,
        FLASH_32MB_Numonyx = 0x03,
        FLASH_2MB_A = 0x04
    }
    /// <summary>
    /// Returned by StartUpdate and Reset, or passed as Code in Error events.
    /// </summary>
    public enum eFPGAErrors
    {
        NO_ERR = 0x00,
        FILE_ERR = 0x01,
        INVALID_BOARD_CHIP_ERR = 0x02,
        FPGA_WRITE_ERR = 0x03,
        FPGA_TIMEOUT_ERR = 0x04,
        FPGA_COMPARE_ERR = 0x05,
        BOARD_NOT_PROGRAMMED = 0x06,
        ADDRESS_ERR = 0x07
    }

    public enum eFPGAUpdateEventID : int
    {
        Start,
        EraseProgress,
        ProgrammingProgress,
        Error,
        Complete,
        AllComplete
    }

    public delegate void FPGAUpdateEventHandler(object sender, FPGAUpdateEventArgs args);

    /// <summary>
    /// Immutable payload of FPGAUpdateEvent: the event kind, a code (a percentage for progress
    /// events, an eFPGAErrors value or 0 for errors) and a text.
    /// </summary>
    public class FPGAUpdateEventArgs : EventArgs
    {
        eFPGAUpdateEventID eID;
        int nCode;
        string description;

        public FPGAUpdateEventArgs(eFPGAUpdateEventID EId, int code, string sDescription)
        {
            eID = EId;
            nCode = code;
            description = sDescription;
        }
 
        public eFPGAUpdateEventID EId
        {
            get { return eID; }
        }
        
        public int Code
        {
            get { return nCode; }
        }
        
        public string Description
        {
            get { return description; }
        }
    };


}
