using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Threading;

namespace AVRBootLoaderNamespace
{
    /// <summary>
    /// Client of the AVR's bootloader on a serial line. Each step (connect, program, verify,
    /// disconnect) runs on a thread of its own and reports Busy, then Success, Aborted and
    /// ErrorMessage. The byte protocol, which the AVR stand-in (stubs/avr.py) follows; numbers are
    /// big-endian:
    ///   connect     'C', n, password (n bytes)  -> 'K', revision (1), signature (3), flash size (4),
    ///                                              buffer size (2); or 'N' for a wrong password
    ///   write       'W', address (4), n (2), data (n bytes)  -> 'K' when written, 'E' when not
    ///   read        'R', address (4), n (2)  -> the n bytes of flash
    ///   disconnect  'X'  -> 'K', and the device leaves the bootloader
    /// Connect repeats its request every 200 ms until the bootloader answers or 20 s pass, so the
    /// device can be switched on meanwhile.
    /// </summary>
    public class AVRBootLoader
    {
        public delegate void ProgressChangedEventHandler(int nProgress);

        /// <summary>Progress of programming or verifying in percent, raised on the step's thread.</summary>
        public event ProgressChangedEventHandler ProgressChanged;

        public string Password = "";
        public volatile bool Busy;
        public volatile bool Success;
        public volatile bool Aborted;
        public string ErrorMessage = "";
        public int BootloaderRevision;
        public int DeviceID;
        public int FlashSize;
        public int Buffersize;
        public int BytesWritten;

        private readonly SerialPort port;
        private volatile bool abort;

        public AVRBootLoader(SerialPort port)
        {
            this.port = port;
        }

        public void AVRBootloaderConnect()
        {
            Start(Connect);
        }

        public void AvrBootloaderProgram(string file)
        {
            Start(() => Program(file));
        }

        public void AvrBootloaderVerify(string file)
        {
            Start(() => Verify(file));
        }

        public void AVRBootloaderDisconnect()
        {
            Start(() =>
            {
                port.Write("X");
                Expect("Fehler beim Trennen");
            });
        }

        /// <summary>Ends the running step before its next request.</summary>
        public void AVRBootloaderAbort()
        {
            abort = true;
        }

        public string AvrGetDeviceNameFromID(string name, int id)
        {
            switch (id)
            {
                case 0x1E9307: return "ATmega8";
                case 0x1E9403: return "ATmega16";
                case 0x1E9502: return "ATmega32";
                case 0x1E950F: return "ATmega328P";
                case 0x1E960A: return "ATmega644P";
                case 0x1E9702: return "ATmega128";
                case 0x1E9801: return "ATmega2560";
                default: return name;
            }
        }

        private void Start(ThreadStart step)
        {
            Busy = true;
            Success = Aborted = abort = false;
            ErrorMessage = "";
            new Thread(() =>
            {
                try
                {
                    step();
                    Success = true;
                }
                catch (OperationCanceledException)
                {
                    Aborted = true;
                }
                catch (Exception ex)
                {
                    ErrorMessage = ex.Message;
                }
                Busy = false;
            }) { IsBackground = true }.Start();
        }

        private void CheckAbort()
        {
            if (abort)
                throw new OperationCanceledException();
        }

        private void Connect()
        {
            byte[] request = new byte[] { (byte)'C', (byte)Password.Length }.Concat(System.Text.Encoding.ASCII.GetBytes(Password)).ToArray();
            port.DiscardInBuffer();
            DateTime end = DateTime.Now.AddSeconds(20);
            while (port.BytesToRead == 0)
            {
                CheckAbort();
                if (DateTime.Now > end)
                    throw new TimeoutException("Keine Antwort vom Bootloader");
                port.Write(request, 0, request.Length);
                Thread.Sleep(200);
            }
            Expect("Falsches Passwort");
            byte[] info = Read(10);
            BootloaderRevision = info[0];
            DeviceID = Number(info, 1, 3);
            FlashSize = Number(info, 4, 4);
            Buffersize = Number(info, 8, 2);
        }

        private void Program(string file)
        {
            BytesWritten = 0;
            Blocks(file, 'W', (address, image, offset, n) =>
            {
                port.Write(image, offset, n);
                Expect(string.Format("Fehler beim Schreiben an Adresse 0x{0:X}", address));
                BytesWritten += n;
            });
        }

        private void Verify(string file)
        {
            Blocks(file, 'R', (address, image, offset, n) =>
            {
                byte[] flash = Read(n);
                for (int i = 0; i < n; i++)
                {
                    if (flash[i] != image[offset + i])
                        throw new InvalidDataException(string.Format("Unterschied an Adresse 0x{0:X}", address + i));
                }
            });
        }

        /// <summary>
        /// Walks the file's image in blocks of Buffersize: sends the command with the block's
        /// address and length, lets block finish it, and reports the progress.
        /// </summary>
        private void Blocks(string file, char command, Action<int, byte[], int, int> block)
        {
            int start;
            byte[] image = ReadHex(file, out start);
            for (int done = 0; done < image.Length; done += Buffersize)
            {
                CheckAbort();
                int n = Math.Min(Buffersize, image.Length - done), address = start + done;
                byte[] request = { (byte)command, (byte)(address >> 24), (byte)(address >> 16), (byte)(address >> 8), (byte)address, (byte)(n >> 8), (byte)n };
                port.Write(request, 0, request.Length);
                block(address, image, done, n);
                OnProgress(100 * (done + n) / image.Length);
            }
        }

        private void OnProgress(int percent)
        {
            ProgressChangedEventHandler handler = ProgressChanged;
            if (handler != null)
                handler(percent);
        }

        /// <summary>Reads the answer 'K'; any other answer fails with the message.</summary>
        private void Expect(string message)
        {
            if (Read(1)[0] != 'K')
                throw new IOException(message);
        }

        /// <summary>Reads n bytes; the port's ReadTimeout ends a wait for a silent device.</summary>
        private byte[] Read(int n)
        {
            byte[] buffer = new byte[n];
            for (int got = 0; got < n; )
                got += port.Read(buffer, got, n - got);
            return buffer;
        }

        private static int Number(byte[] bytes, int offset, int count)
        {
            int value = 0;
            for (int i = offset; i < offset + count; i++)
                value = (value << 8) | bytes[i];
            return value;
        }

        /// <summary>
        /// The Intel HEX file's data as one image from its lowest to its highest address, with
        /// 0xFF where the file has none.
        /// </summary>
        private static byte[] ReadHex(string file, out int start)
        {
            SortedDictionary<int, byte> data = new SortedDictionary<int, byte>();
            int upper = 0;
            foreach (string line in File.ReadAllLines(file).Select(l => l.Trim()).Where(l => l.StartsWith(":")))
            {
                byte[] record = new byte[(line.Length - 1) / 2];
                for (int i = 0; i < record.Length; i++)
                    record[i] = Convert.ToByte(line.Substring(1 + 2 * i, 2), 16);
                if (record.Length < 5 || record.Length != 5 + record[0] || record.Sum(b => b) % 256 != 0)
                    throw new InvalidDataException("Fehlerhafte Zeile in der Hex-Datei: " + line);
                int address = Number(record, 1, 2);
                if (record[3] == 0)
                {
                    for (int i = 0; i < record[0]; i++)
                        data[upper + address + i] = record[4 + i];
                }
                else if (record[3] == 2)
                    upper = Number(record, 4, 2) << 4;
                else if (record[3] == 4)
                    upper = Number(record, 4, 2) << 16;
            }
            start = data.Count > 0 ? data.Keys.First() : 0;
            byte[] image = Enumerable.Repeat((byte)0xFF, data.Count > 0 ? data.Keys.Last() - start + 1 : 0).ToArray();
            foreach (KeyValuePair<int, byte> pair in data)
                image[pair.Key - start] = pair.Value;
            return image;
        }
    }
}
