// Stand-in for the HidLibrary USB HID library: only the members that Lettore2016 and Proscan call.
// No USB HID device exists here; the one device it finds is the simulated reader in StandInReader.cs.
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace HidLibrary
{
    public delegate void ReadCallback(HidDeviceData data);

    public static class HidDevices
    {
        /// <summary>
        /// Lists the connected devices with this vendor id and one of the product ids. Each call
        /// returns a new, closed device object.
        /// </summary>
        public static IEnumerable<HidDevice> Enumerate(int vendorId, params int[] productIds)
        {
            if (StandInReader.Connected && vendorId == StandInReader.VendorId &&
                productIds.Contains(StandInReader.ProductId))
            {
                yield return new HidDevice(new StandInReader());
            }
        }
    }

    public class HidDeviceData
    {
        public enum ReadStatus
        {
            Success,
            NotConnected
        }

        public HidDeviceData(byte[] data, ReadStatus status)
        {
            this.Data = data;
            this.Status = status;
        }

        /// <summary>
        /// The input report, report id first.
        /// </summary>
        public byte[] Data { get; }
        public ReadStatus Status { get; }
    }

    /// <summary>
    /// A handle on one device. Reports the device sends wait in a queue until read; closing the
    /// handle drops them, and a read still waiting then ends without calling back.
    /// </summary>
    public class HidDevice : System.IDisposable
    {
        private readonly StandInReader reader;
        private readonly Queue<byte[]> reports = new Queue<byte[]>();
        private readonly object sync = new object();
        // Counts the closes, so a waiting read knows its handle was closed meanwhile.
        private int closes;
        private bool open;

        internal HidDevice(StandInReader reader)
        {
            this.reader = reader;
        }

        public bool IsOpen
        {
            get { lock (this.sync) { return this.open; } }
        }

        public void OpenDevice()
        {
            lock (this.sync)
            {
                this.open = true;
            }
        }

        public void CloseDevice()
        {
            lock (this.sync)
            {
                this.open = false;
                this.closes++;
                this.reports.Clear();
                Monitor.PulseAll(this.sync);
            }
        }

        public void Dispose()
        {
            this.CloseDevice();
        }

        /// <summary>
        /// Sends an output report (report id first) and queues the device's replies. False when the
        /// handle is closed.
        /// </summary>
        public bool Write(byte[] data)
        {
            lock (this.sync)
            {
                if (!this.open)
                {
                    return false;
                }
                foreach (byte[] reply in this.reader.Answer(data))
                {
                    this.reports.Enqueue(reply);
                }
                Monitor.PulseAll(this.sync);
                return true;
            }
        }

        /// <summary>
        /// Waits on another thread for the next input report and passes it to callback. On a handle
        /// closed at the call the callback gets NotConnected.
        /// </summary>
        public void Read(ReadCallback callback)
        {
            bool wasOpen;
            int closesAtStart;
            lock (this.sync)
            {
                wasOpen = this.open;
                closesAtStart = this.closes;
            }
            ThreadPool.QueueUserWorkItem(_ =>
            {
                if (!wasOpen)
                {
                    callback(new HidDeviceData(new byte[0], HidDeviceData.ReadStatus.NotConnected));
                    return;
                }
                byte[] report;
                lock (this.sync)
                {
                    while (this.closes == closesAtStart && this.reports.Count == 0)
                    {
                        Monitor.Wait(this.sync);
                    }
                    if (this.closes != closesAtStart)
                    {
                        return;
                    }
                    report = this.reports.Dequeue();
                }
                callback(new HidDeviceData(report, HidDeviceData.ReadStatus.Success));
            });
        }
    }
}
