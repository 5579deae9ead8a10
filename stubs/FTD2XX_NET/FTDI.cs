// Stand-in for the FTDI D2XX .NET wrapper, which drives a USB chip through a native driver that
// cannot be had here. It holds only what CFtdi calls. Devices are attached in code with Attach:
// the console given there receives each block of bytes written and returns the bytes the console
// sends back, which are queued for Read. It answers nothing itself.
using System;
using System.Collections.Generic;
using System.Threading;

namespace FTD2XX_NET
{
    /// <summary>
    /// Imitates the wrapper's device listing, open, read and write calls over a static table of
    /// attached consoles: Write passes its bytes to the opened serial's console and queues any
    /// reply for Read, setting the registered event.
    /// </summary>
    public class FTDI
    {
        public enum FT_STATUS { FT_OK, FT_DEVICE_NOT_FOUND, FT_DEVICE_NOT_OPENED, FT_IO_ERROR }

        public enum FT_EVENTS : uint { FT_EVENT_RXCHAR = 1 }

        public class FT_DEVICE_INFO_NODE
        {
            public string SerialNumber;
            public string Description;
        }

        private class Device
        {
            public string Description;
            public Func<byte[], byte[]> Console;
        }

        private static readonly Dictionary<string, Device> devices = new Dictionary<string, Device>();

        private Device device;
        private string serialNumber;
        private readonly Queue<byte> rx = new Queue<byte>();
        private EventWaitHandle rxEvent;

        public static void Attach(string serial, string description, Func<byte[], byte[]> console)
        {
            lock (devices) devices[serial] = new Device { Description = description, Console = console };
        }

        public static void Detach(string serial)
        {
            lock (devices) devices.Remove(serial);
        }

        public bool IsOpen { get { return device != null; } }

        public FT_STATUS GetNumberOfDevices(ref uint count)
        {
            lock (devices) count = (uint)devices.Count;
            return FT_STATUS.FT_OK;
        }

        public FT_STATUS GetDeviceList(FT_DEVICE_INFO_NODE[] list)
        {
            lock (devices)
            {
                int i = 0;
                foreach (var d in devices)
                {
                    if (i == list.Length) break;
                    list[i++] = new FT_DEVICE_INFO_NODE { SerialNumber = d.Key, Description = d.Value.Description };
                }
            }
            return FT_STATUS.FT_OK;
        }

        public FT_STATUS OpenBySerialNumber(string serial)
        {
            lock (devices)
                if (!devices.TryGetValue(serial, out device)) return FT_STATUS.FT_DEVICE_NOT_FOUND;
            serialNumber = serial;
            return FT_STATUS.FT_OK;
        }

        /// <summary>
        /// The latency argument is ignored here, whereas the real wrapper sets the chip's latency
        /// timer.
        /// </summary>
        public FT_STATUS SetLatency(byte latency)
        {
            return IsOpen ? FT_STATUS.FT_OK : FT_STATUS.FT_DEVICE_NOT_OPENED;
        }

        public FT_STATUS SetEventNotification(uint mask, EventWaitHandle handle)
        {
            lock (rx)
            {
                rxEvent = handle;
                if (rx.Count > 0) rxEvent.Set();
            }
            return FT_STATUS.FT_OK;
        }

        public FT_STATUS GetRxBytesAvailable(ref uint count)
        {
            lock (rx) count = (uint)rx.Count;
            return IsOpen ? FT_STATUS.FT_OK : FT_STATUS.FT_DEVICE_NOT_OPENED;
        }

        /// <summary>
        /// Returns at once with only the bytes already queued, whereas the real wrapper waits for
        /// the full count or its read timeout.
        /// </summary>
        public FT_STATUS Read(byte[] buffer, uint count, ref uint read)
        {
            lock (rx)
                for (read = 0; read < count && rx.Count > 0; read++)
                    buffer[read] = rx.Dequeue();
            return FT_STATUS.FT_OK;
        }

        public FT_STATUS Write(byte[] buffer, int count, ref uint written)
        {
            Device d = device, current = null;
            lock (devices) if (d != null) devices.TryGetValue(serialNumber, out current);
            if (current != d || d == null)
            {
                written = 0;
                return FT_STATUS.FT_IO_ERROR;
            }
            byte[] sent = new byte[count];
            Array.Copy(buffer, sent, count);
            written = (uint)count;
            byte[] reply = d.Console(sent);
            if (reply != null && reply.Length > 0)
                lock (rx)
                {
                    foreach (byte b in reply) rx.Enqueue(b);
                    if (rxEvent != null) rxEvent.Set();
                }
            return FT_STATUS.FT_OK;
        }

        public FT_STATUS Close()
        {
            device = null;
            return FT_STATUS.FT_OK;
        }
    }
}
