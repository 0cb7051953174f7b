// Stand-in for the FF field device behind ICommunication (a host stand-in): holds the device's items by
// communication item, initialised from Device.xml in the DTM folder, answers reads and writes asynchronously on the
// UI thread (the thread that connected), and runs the update handshake of the block transfer for each block the
// file declares: writing 1 to its start-update item makes it busy (reads 1, then 2) and then ready (0) with the
// block's data handed out in pieces in its data items; writing 3 stores the pieces written to the data items as
// the block's data, so that a later read of the block returns them.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using System.Xml;
using IKS.DTM.PrivateFunctions;

namespace IKS.DTM.Runtime
{
    public partial class CDevice : ICommunication
    {
        public const string DEVICE_FILE = "Device.xml";
        /// <summary>Reads of a start-update item that answer busy (1, then 2) after a 1 was written.</summary>
        public const int BUSY_POLLS = 2;

        /// <summary>Data handed out and taken in through one start-update item and its data items.</summary>
        public class CBlock
        {
            public string Update;
            public string[] Items;
            public int PieceLength;
            public string Data;
            internal int Busy;
        }

        private class CItemEventArgs : IReadItemEventArgs
        {
            public string Item { get; set; }
            public TResponseCodeClass ResponseCodeClass { get; set; }
            public byte[] ResponseCode { get; set; }
            public string Value { get; set; }
            public ushort IntValue
            {
                get { ushort v; return ushort.TryParse(Value, NumberStyles.Integer, CultureInfo.InvariantCulture, out v) ? v : (ushort)0; }
            }
        }

        private readonly Control m_UiThread = new Control();
        private readonly Queue<Action> m_Pending = new Queue<Action>();
        private int m_Generation;

        /// <summary>The device, or null (not connected) when the DTM folder holds no device file.</summary>
        public static ICommunication Connect(string a_dtmFolder)
        {
            var file = Path.Combine(a_dtmFolder, DEVICE_FILE);
            return File.Exists(file) ? new CDevice(file) : null;
        }

        public CDevice(string a_file)
        {
            var handle = m_UiThread.Handle;
            var doc = new XmlDocument();
            doc.Load(a_file);
            foreach (XmlElement e in doc.DocumentElement.SelectNodes("Item"))
                Items[e.GetAttribute("Name")] = e.InnerText.Trim();
            foreach (XmlElement e in doc.DocumentElement.SelectNodes("Block"))
            {
                var block = new CBlock
                {
                    Update = e.GetAttribute("Update"),
                    Items = e.GetAttribute("Items").Split(';').Select(s => s.Trim()).ToArray(),
                    PieceLength = int.Parse(e.GetAttribute("PieceLength"), CultureInfo.InvariantCulture),
                    Data = string.Concat(e.InnerText.Where(c => !char.IsWhiteSpace(c)))
                };
                if (!Items.ContainsKey(block.Update)) Items[block.Update] = "0";
                foreach (var item in block.Items) Items[item] = "";
                HandOut(block);
                Blocks.Add(block);
            }
        }

        /// <summary>The device's items: communication item → value (octet strings as hex text).</summary>
        public Dictionary<string, string> Items { get; } = new Dictionary<string, string>();
        public List<CBlock> Blocks { get; } = new List<CBlock>();
        /// <summary>False: the device answers nothing, every request fails as a lost connection.</summary>
        public bool Online { get; set; } = true;
        /// <summary>Milliseconds from a request to its reply.</summary>
        public int ReplyDelay { get; set; } = 30;

        public event CommunicationItemEventHandler ErrorAsyncEvent;
        public event ReadItemEventHandler ReadAsyncEvent;
        public event CommunicationItemEventHandler WriteAsyncEvent;

        /// <summary>Called when a block gets ready after a 1 was written, before its data is handed out (a block
        /// whose device produces new data for each read, such as the analysis records, sets a_block.Data here).</summary>
        partial void OnPrepare(CBlock a_block);

        // The session needs no setting up here; both are harmless when repeated.
        public void openConnection(TValidateType a_type) { }
        public void closeConnection() { }

        public void readAsync(string a_item) { Request(() => Read(a_item)); }
        public void writeAsync(string a_item, string a_value) { Request(() => Write(a_item, a_value)); }

        public void readAsyncGroup(string[] a_items)
        {
            foreach (var item in a_items) readAsync(item);
        }

        public void writeAsyncGroup(string[] a_items, string[] a_values)
        {
            for (int i = 0; i < a_items.Length; i++) writeAsync(a_items[i], a_values[i]);
        }

        /// <summary>Drops every reply not yet given.</summary>
        public void abortAllAsync()
        {
            lock (m_Pending)
            {
                m_Pending.Clear();
                m_Generation++;
            }
        }

        /// <summary>Queues a request (from any thread); it is answered in order, ReplyDelay later, on the UI thread.</summary>
        private void Request(Action a_answer)
        {
            int generation;
            lock (m_Pending)
            {
                m_Pending.Enqueue(a_answer);
                generation = m_Generation;
            }
            Task.Delay(ReplyDelay).ContinueWith(t =>
            {
                try { m_UiThread.BeginInvoke((Action)(() => AnswerNext(generation))); }
                catch (Exception) { } // the program is ending
            });
        }

        private void AnswerNext(int a_generation)
        {
            Action answer;
            lock (m_Pending)
            {
                if (a_generation != m_Generation || m_Pending.Count == 0) return;
                answer = m_Pending.Dequeue();
            }
            answer();
        }

        private bool Failed(string a_item)
        {
            if (Online && Items.ContainsKey(a_item)) return false;
            // Offline there is no response at all; a missing item is answered with a device error code.
            var args = new CItemEventArgs
            {
                Item = a_item, ResponseCodeClass = TResponseCodeClass.rcc_Error, ResponseCode = Online ? new byte[] { 1 } : new byte[0]
            };
            ErrorAsyncEvent?.Invoke(args);
            return true;
        }

        private void Read(string a_item)
        {
            if (Failed(a_item)) return;
            var value = Items[a_item];
            var block = Blocks.FirstOrDefault(b => b.Update == a_item && b.Busy > 0);
            if (block != null)
            {
                block.Busy--;
                Items[a_item] = block.Busy > 0 ? "2" : "0";
                if (block.Busy == 0)
                {
                    OnPrepare(block);
                    HandOut(block);
                }
            }
            ReadAsyncEvent?.Invoke(new CItemEventArgs { Item = a_item, ResponseCodeClass = TResponseCodeClass.rcc_OK, Value = value });
        }

        private void Write(string a_item, string a_value)
        {
            if (Failed(a_item)) return;
            Items[a_item] = a_value;
            foreach (var block in Blocks.Where(b => b.Update == a_item))
                if (a_value == "1")
                    block.Busy = BUSY_POLLS;
                else if (a_value == "3")
                {
                    block.Data = string.Concat(block.Items.Select(i => Items[i]));
                    Items[a_item] = "0";
                }
            WriteAsyncEvent?.Invoke(new CItemEventArgs { Item = a_item, ResponseCodeClass = TResponseCodeClass.rcc_OK });
        }

        /// <summary>Puts the block's data into its data items (those the device has), PieceLength chars each, in order.</summary>
        private void HandOut(CBlock a_block)
        {
            for (int i = 0; i < a_block.Items.Length; i++)
            {
                var start = Math.Min(i * a_block.PieceLength, a_block.Data.Length);
                if (Items.ContainsKey(a_block.Items[i]))
                    Items[a_block.Items[i]] = a_block.Data.Substring(start, Math.Min(a_block.PieceLength, a_block.Data.Length - start));
            }
        }
    }
}
