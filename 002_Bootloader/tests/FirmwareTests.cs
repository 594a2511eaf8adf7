/*
 * Checks AVRBootLoader step by step and through frmBootloader, plus IniFile, against the device
 * script that Line starts on a serial port. Steps run on the bootloader's own threads, so Run
 * waits on Busy, and the tests then read Success, ErrorMessage, Aborted and the lines the device
 * logged.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using AVRBootLoaderNamespace;
using Ini;
using Xunit;
using static Bootloader.Tests.Line;

namespace Bootloader.Tests
{
    /// <summary>Firmware Upload Programm: frmBootloader and its AVRBootLoader, against the AVR stand-in.</summary>
    public class FirmwareTests
    {
        /// <summary>
        /// Writes data as Intel HEX data records of at most 16 bytes, each with its offset as a
        /// 16-bit address, followed by the end record; 300 bytes give 18 full records and one of
        /// 12.
        /// </summary>
        private static string HexFile(byte[] data)
        {
            StringBuilder hex = new StringBuilder();
            for (int a = 0; a < data.Length; a += 16)
            {
                byte[] r = new byte[] { (byte)Math.Min(16, data.Length - a), (byte)(a >> 8), (byte)a, 0 }.Concat(data.Skip(a).Take(16)).ToArray();
                // The checksum makes each record's bytes sum to 0 modulo 256, as ReadHex checks; a
                // raw sum already at 0 gives 256, which the byte cast turns into 00.
                hex.AppendLine(":" + BitConverter.ToString(r).Replace("-", "") + ((byte)(256 - r.Sum(b => b) % 256)).ToString("X2"));
            }
            string path = Path.GetTempFileName();
            File.WriteAllText(path, hex + ":00000001FF\n");
            return path;
        }

        /// <summary>A bootloader on a port set up as frmBootloader_Load sets it up.</summary>
        private static AVRBootLoader Bootloader(Line line, string password)
        {
            SerialPort port = new SerialPort(line.Port, 115200) { ReadTimeout = 2000, WriteTimeout = 2000 };
            port.Open();
            return new AVRBootLoader(port) { Password = password };
        }

        /// <summary>
        /// Start sets Busy before it starts the thread, so polling right after step cannot see
        /// false before the step has begun.
        /// </summary>
        private static bool Run(AVRBootLoader avr, Action step)
        {
            step();
            while (avr.Busy)
                Thread.Sleep(20);
            return avr.Success;
        }

        /// <summary>
        /// 300 bytes split into blocks of 128, 128 and 44, so each step reports 100*128/300 = 42,
        /// 100*256/300 = 85 and 100.
        /// </summary>
        private static readonly byte[] Data = Enumerable.Range(0, 300).Select(i => (byte)(i * 7)).ToArray();

        [Fact]
        public void SettingsComeBackOnTheNextStartAfterClose()
        {
            // The finally deletes the saved settings so a later frmBootloader does not start with
            // them.
            string cfg = Application.StartupPath + @"\settings.cfg";
            try
            {
                using (Line line = new Line("avr geheim"))
                {
                    frmBootloader form = new frmBootloader();
                    form.Show();
                    Get<TextBox>(form, "txtPass").Text = "geheim";
                    Get<TextBox>(form, "txtDateiname").Text = "/tmp/firmware.hex";
                    Get<ComboBox>(form, "selComport").SelectedItem = line.Port;
                    Get<ComboBox>(form, "selBaudrate").SelectedItem = "9600";
                    Click(form, "cmdSchliessen_Click");
                    // Close disposes a shown modeless form, so this holds only if the handler
                    // closed it.
                    Assert.True(form.IsDisposed);
                    using (frmBootloader again = new frmBootloader())
                    {
                        again.Show();
                        Assert.Equal(new[] { "geheim", "/tmp/firmware.hex", line.Port, "9600" },
                            new[] { "txtPass", "txtDateiname", "selComport", "selBaudrate" }.Select(c => Get<Control>(again, c).Text));
                    }
                }
            }
            finally
            {
                File.Delete(cfg);
            }
        }

        [Fact]
        public void UpdateListsAPortThatCameLater()
        {
            using (frmBootloader form = new frmBootloader())
            {
                form.Show();
                using (Line line = new Line("avr geheim"))
                {
                    // The Line started after the form was shown, so its port can only come from
                    // the update.
                    Click(form, "btn_update_comport_Click");
                    Assert.Contains(line.Port, Get<ComboBox>(form, "selComport").Items.Cast<string>());
                }
            }
        }

        [Fact]
        public void UploadConnectsProgramsVerifiesAndDisconnects()
        {
            string flash = Path.GetTempFileName(), hex = HexFile(Data);
            // Deleted so that what is read back can only be what the device wrote; the Line's
            // third argument names the file.
            File.Delete(flash);
            using (Line line = new Line("avr geheim " + flash))
            {
                AVRBootLoader avr = Bootloader(line, "geheim");
                List<int> progress = new List<int>();
                avr.ProgressChanged += progress.Add;
                Assert.True(Run(avr, avr.AVRBootloaderConnect));
                // These come from the connect answer, read big-endian by Number;
                // AvrGetDeviceNameFromID returns the given name, here "", only for an unknown
                // signature.
                Assert.Equal("12 1E950F ATmega328P 32768 128", string.Format("{0:X} {1:X} {2} {3} {4}", avr.BootloaderRevision, avr.DeviceID,
                    avr.AvrGetDeviceNameFromID("", avr.DeviceID), avr.FlashSize, avr.Buffersize));
                Assert.True(Run(avr, () => avr.AvrBootloaderProgram(hex)));
                Assert.True(Run(avr, () => avr.AvrBootloaderVerify(hex)));
                Assert.True(Run(avr, avr.AVRBootloaderDisconnect));
                Assert.NotNull(line.Saw("disconnect: application runs"));
                Assert.Equal(300, avr.BytesWritten);
                // Programming and verifying each report the three steps worked out at Data.
                Assert.Equal(new[] { 42, 85, 100, 42, 85, 100 }, progress);
                Assert.Equal(Data, File.ReadAllBytes(flash).Take(300));
            }
            File.Delete(flash);
            File.Delete(hex);
        }

        [Fact]
        public void UploadFromTheFormShowsTheBootloaderInfo()
        {
            string hex = HexFile(Data);
            // Saved and restored because the flag is static; while it is true, control access from
            // a step thread throws instead of going unnoticed.
            bool check = Control.CheckForIllegalCrossThreadCalls;
            using (Line line = new Line("avr geheim"))
            using (frmBootloader form = new frmBootloader())
            {
                form.Show();
                Get<TextBox>(form, "txtPass").Text = "geheim";
                Get<TextBox>(form, "txtDateiname").Text = hex;
                Get<ComboBox>(form, "selComport").SelectedItem = line.Port;
                Control.CheckForIllegalCrossThreadCalls = true;
                try
                {
                    // The Windows Forms timer also ticks inside a modal loop, so a dialog that the
                    // click waits on still gets closed.
                    CloseNextDialog(() => Click(form, "cmdOK_Click"));
                    DateTime end = DateTime.Now.AddSeconds(20);
                    Form done = CloseNextDialog(() =>
                    {
                        while (!Get<Button>(form, "cmdOK").Visible && DateTime.Now < end)
                            Application.DoEvents();
                    });
                    Assert.NotNull(done);
                }
                finally
                {
                    Control.CheckForIllegalCrossThreadCalls = check;
                }
                Assert.Equal(new[] { "12", "1E950F - [ATmega328P]", "Flash: 32768 - Buffer: 128", "Laden 100%", "Prüfen 100%" },
                    new[] { "txtbootversion", "txtboottarget", "txtbootinfo", "lblProgrammieren", "lblUeberpruefen" }.Select(c => Get<Control>(form, c).Text));
            }
            File.Delete(hex);
        }

        [Fact]
        public void WrongPasswordEndsTheConnectWithAnError()
        {
            using (Line line = new Line("avr geheim"))
            {
                AVRBootLoader avr = Bootloader(line, "falsch");
                // The device answers 'N', so Expect throws an IOException with this message; Start
                // stores it and leaves Aborted false, which only OperationCanceledException sets.
                Assert.False(Run(avr, avr.AVRBootloaderConnect));
                Assert.False(avr.Aborted);
                Assert.Equal("Falsches Passwort", avr.ErrorMessage);
            }
        }

        [Fact]
        public void VerifyReportsTheFirstDifference()
        {
            string written = HexFile(Data);
            byte[] other = (byte[])Data.Clone();
            // Flips bit 0 of byte 200; the image starts at address 0, so the first difference is
            // at 200 = 0xC8.
            other[200] ^= 1;
            using (Line line = new Line("avr geheim"))
            {
                AVRBootLoader avr = Bootloader(line, "geheim");
                Run(avr, avr.AVRBootloaderConnect);
                Assert.True(Run(avr, () => avr.AvrBootloaderProgram(written)));
                Assert.False(Run(avr, () => avr.AvrBootloaderVerify(HexFile(other))));
                Assert.Equal("Unterschied an Adresse 0xC8", avr.ErrorMessage);
            }
        }

        [Fact]
        public void AbortEndsTheRunningStep()
        {
            using (Line line = new Line("avr geheim"))
            {
                AVRBootLoader avr = Bootloader(line, "geheim");
                Run(avr, avr.AVRBootloaderConnect);
                Assert.False(Run(avr, () =>
                {
                    // 128 blocks of 128 bytes leave time for the abort. Start clears the flag
                    // before it returns, so setting it afterwards holds, and the next CheckAbort
                    // throws OperationCanceledException.
                    avr.AvrBootloaderProgram(HexFile(new byte[16384]));
                    avr.AVRBootloaderAbort();
                }));
                Assert.True(avr.Aborted);
                // 0 is possible when the abort comes before the first block.
                Assert.InRange(avr.BytesWritten, 0, 16383);
            }
        }

        [Fact]
        public void IniWriteKeepsTheOtherSectionsAndKeys()
        {
            string path = Path.GetTempFileName();
            File.WriteAllText(path, "[Other]\nPass=x\n[Config]\nFile=a.hex\nPass=old\n");
            IniFile ini = new IniFile(path);
            ini.IniWriteValue("Config", "Pass", "new");
            // Baudrate is missing, so it goes at the end of Config; Comport is never written and
            // reads as "".
            ini.IniWriteValue("Config", "Baudrate", "2");
            Assert.Equal(new[] { "x", "a.hex", "new", "2", "" },
                new[] { ini.IniReadValue("Other", "Pass"), ini.IniReadValue("Config", "File"), ini.IniReadValue("Config", "Pass"),
                    ini.IniReadValue("Config", "Baudrate"), ini.IniReadValue("Config", "Comport") });
            File.Delete(path);
        }
    }
}
