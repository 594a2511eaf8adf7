/*
 * Tests Form1, created but not shown, against the device script in PIC mode. xUnit builds a new
 * instance for each test, so each test gets its own Line, Form1 and temporary HEX file, and
 * Dispose removes them; private controls and handlers are reached through Line's reflection
 * helpers.
 */
using System;
using System.IO;
using System.IO.Ports;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Xunit;
using static Bootloader.Tests.Line;

namespace Bootloader.Tests
{
    /// <summary>Bootloader PIC16f887: Form1 as Program starts it, against the PIC stand-in.</summary>
    public class Form1Tests : IDisposable
    {
        /// <summary>
        /// Five HEX records and a closing ';' comment line; splitting on '\n' yields these six
        /// lines and an empty string.
        /// </summary>
        private const string Hex = ":020000040000FA\n:100000000030840000308A00042800000000000056\n" +
            ":100010008B01831603178C0183120313FF308C00AE\n:04002000FE2F00347B\n:00000001FF\n;PIC16F887\n";
        /// <summary>
        /// Field initializers run in order, so the device's port exists before Form1 builds its
        /// port list.
        /// </summary>
        private readonly Line line = new Line("pic");
        private readonly Form1 form = new Form1();
        private readonly string file = Path.GetTempFileName();

        public Form1Tests()
        {
            File.WriteAllText(file, Hex);
        }

        public void Dispose()
        {
            // Mono's NotifyIcon(IContainer) does not join the container, so Form1.Dispose leaves
            // the tray icon, whose finalizer would fail once the display is gone.
            Get<NotifyIcon>(form, "MSJ").Dispose();
            form.Dispose();
            line.Dispose();
            File.Delete(file);
        }

        private void Connect()
        {
            Get<ComboBox>(form, "Puertos_Com").SelectedItem = line.Port;
            Click(form, "BtnConect_Click");
        }

        /// <summary>
        /// Any modal window the open handler shows is closed by CloseNextDialog, so the test goes
        /// on.
        /// </summary>
        private void Open(string compiler)
        {
            Get<ComboBox>(form, "CBCompiler").SelectedItem = compiler;
            Get<TextBox>(form, "FileText").Text = file;
            CloseNextDialog(() => Click(form, "BtnOpen_Click"));
        }

        [Fact]
        public void StartFillsTheListsAndShowsTheTrayIcon()
        {
            Assert.Contains(line.Port, Get<ComboBox>(form, "Puertos_Com").Items.Cast<string>());
            Assert.Equal(8, Get<ComboBox>(form, "CbBaudios").Items.Count);
            Assert.Equal(new[] { "CCS", "MikroC", "MPASM" }, Get<ComboBox>(form, "CBCompiler").Items.Cast<string>());
            Assert.True(Get<NotifyIcon>(form, "MSJ").Visible);
        }

        [Fact]
        public void ChoosingPortBaudAndCompilerSetsWhatConnectUses()
        {
            Get<ComboBox>(form, "Puertos_Com").SelectedItem = line.Port;
            Get<ComboBox>(form, "CbBaudios").SelectedItem = "9600";
            Get<ComboBox>(form, "CBCompiler").SelectedItem = "MPASM";
            // The baud rate must arrive as the int 9600, not as the string.
            Assert.Equal(new object[] { line.Port, 9600, "MPASM" }, new object[] { form.Puerto, form.baudio, form.Compilador });
        }

        [Fact]
        public void ConnectOpensAndClosesThePort()
        {
            Get<ComboBox>(form, "CbBaudios").SelectedItem = "9600";
            // Where the sound files are missing the port opens all the same.
            string here = Environment.CurrentDirectory;
            // A directory without the sound files; it is restored in the finally because the
            // working directory is process-wide.
            Environment.CurrentDirectory = Path.GetTempPath();
            try
            {
                Connect();
                System.Threading.Thread.Sleep(500);
            }
            finally
            {
                Environment.CurrentDirectory = here;
            }
            SerialPort port = Get<SerialPort>(form, "PortPic");
            Assert.True(port.IsOpen);
            Assert.Equal(new object[] { line.Port, 9600, "Desconectar" }, new object[] { port.PortName, port.BaudRate, Get<Button>(form, "BtnConect").Text });
            Click(form, "BtnConect_Click");
            Assert.False(port.IsOpen);
            Assert.Equal("Conectar", Get<Button>(form, "BtnConect").Text);
        }

        [Fact]
        public void OpenCountsTheLinesLessTwoForCcs()
        {
            Open("CCS");
            // The file has six lines; CCS gives 6 - 2 = 4 and MikroC all 6 as the progress
            // maximum.
            Assert.Equal(4, Get<ProgressBar>(form, "BarPic").Maximum);
            Open("MikroC");
            Assert.Equal(6, Get<ProgressBar>(form, "BarPic").Maximum);
        }

        [Fact]
        public void ProbeSends105AndThePicAnswerIsDecoded()
        {
            Connect();
            Click(form, "BtnVerificar_Click");
            Assert.NotNull(line.Saw("probe 105 -> 62"));
            Assert.Equal(0, Get<ProgressBar>(form, "BarPic").Value);
            // Pumps messages until the device's answer is waiting; this loop has no time limit.
            while (Get<SerialPort>(form, "PortPic").BytesToRead == 0)
                Application.DoEvents();
            // The reply is handled on a worker thread, as SerialPort raises DataReceived.
            bool check = Control.CheckForIllegalCrossThreadCalls;
            Control.CheckForIllegalCrossThreadCalls = true;
            try
            {
                // Wait rethrows an exception from the handler, wrapped in an AggregateException,
                // so a cross-thread access fails the test here.
                Task.Run(() => Call(form, "PortPic_DataReceived", null, null)).Wait();
            }
            finally
            {
                Control.CheckForIllegalCrossThreadCalls = check;
            }
            // Runs the calls the handler posted to the UI thread before the form is checked.
            Application.DoEvents();
            Assert.Equal("16f", form.DevicePIC);
            Assert.Equal(System.Drawing.Color.Peru, form.BackColor);
        }

        [Fact]
        public void SendWritesEveryCountedRecordAsTheFileHasIt()
        {
            Connect();
            Open("CCS");
            Click(form, "BtnSend_Click");
            // The first four lines are the records that the CCS count of 4 covers.
            foreach (string record in Hex.Split('\n').Take(4))
            {
                // Parses the record into (length - 1) / 2 bytes: b[0] is the data length, b[1] and
                // b[2] the address, b[3] the type; the data starts at character 9.
                byte[] b = Enumerable.Range(0, record.Length / 2).Select(i => Convert.ToByte(record.Substring(1 + 2 * i, 2), 16)).ToArray();
                string data = record.Substring(9, 2 * b[0]);
                Assert.NotNull(line.Saw(string.Format("record addr={0:X2}{1:X2} type={2:X2} len={3} data={4} checksum good", b[1], b[2], b[3], b[0], data)));
            }
            // The end record must not be sent.
            Assert.Null(line.Saw("record addr=0000 type=01"));
            Assert.Equal(4, Get<ProgressBar>(form, "BarPic").Value);
        }

        [Fact]
        public void SendWithThePortClosedSendsNothing()
        {
            // Without Connect the port stays closed, so the progress must not move.
            Open("CCS");
            int before = Get<ProgressBar>(form, "BarPic").Value;
            Click(form, "BtnSend_Click");
            Assert.Equal(before, Get<ProgressBar>(form, "BarPic").Value);
        }

        [Fact]
        public void TrayIconClickTogglesTheWindowAndBalloonClickShowsAbout()
        {
            Click(form, "MSJ_Click");
            Assert.Equal(FormWindowState.Minimized, form.WindowState);
            Click(form, "MSJ_Click");
            Assert.Equal(FormWindowState.Normal, form.WindowState);
            Assert.IsType<About>(CloseNextDialog(() => Click(form, "MSJ_BalloonTipClicked")));
        }

        [Fact]
        public void Atoi16ReadsTwoUppercaseHexDigits()
        {
            // Call returns the byte boxed, and Assert.Equal compares it as an object with a boxed
            // byte, so a result of any other type would fail.
            Assert.Equal((byte)0x3F, Call(form, "atoi_b16", (sbyte)'3', (sbyte)'F'));
            Assert.Equal((byte)0xA0, Call(form, "atoi_b16", (sbyte)'A', (sbyte)'0'));
        }
    }
}
