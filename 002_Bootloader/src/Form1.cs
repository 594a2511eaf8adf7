/*
 * Provides a Windows Forms front end that sends a hex file to a PIC over a serial port. The
 * constructor fills the port and baud lists, and the combo handlers copy each selection into
 * Puerto, baudio and Compilador, which BtnConect_Click applies when it opens PortPic.
 * BtnOpen_Click counts the file's lines into nlineas and sizes the progress bar. BtnSend_Click
 * later reopens the same path, turns each line's hex digit pairs into bytes and writes them one at
 * a time, pausing between lines. Replies from the PIC arrive in PortPic_DataReceived and are shown
 * through tray balloons, a sound and a coloured strip.
 */
#pragma warning disable 1591

using System;
using System.Drawing;
using System.IO;
using System.IO.Ports;
using System.Windows.Forms;

namespace Bootloader
{
    public partial class Form1 : System.Windows.Forms.Form
    {
        /// <summary>
        /// Set by timer1_Tick to end the wait loop in Pause.
        /// </summary>
        public bool exitFlag;
        /// <summary>
        /// Baud rate applied on the next connect; defaults to 38400 and is replaced when a
        /// CbBaudios entry is selected.
        /// </summary>
        public int baudio;
        /// <summary>
        /// Line count from BtnOpen_Click; it limits how many lines BtnSend_Click sends and sets the
        /// progress bar maximum.
        /// </summary>
        public int nlineas;
        /// <summary>
        /// Only the value "CCS" changes behaviour, making BtnOpen_Click count two lines fewer.
        /// </summary>
        public string Compilador;
        public string DevicePIC;
        /// <summary>
        /// Port name copied into PortPic.PortName when connecting.
        /// </summary>
        public string Puerto;
        /// <summary>
        /// Set true by a reply from the PIC, not by opening the port, and false on disconnect.
        /// </summary>
        private bool Conect;
        /// <summary>
        /// Reader opened from the path in FileText, both when counting lines and when sending.
        /// </summary>
        private StreamReader FileHex;

        /// <summary>
        /// Tray icon through which every status message appears as a balloon; clicking the icon
        /// toggles minimise, and clicking a balloon opens About.
        /// </summary>
        private System.Windows.Forms.NotifyIcon MSJ;
        private System.IO.Ports.SerialPort PortPic;
        private System.Media.SoundPlayer Sonido;
        private System.Windows.Forms.OpenFileDialog openHex;
        /// <summary>
        /// One-shot timer that Pause starts and timer1_Tick stops.
        /// </summary>
        private System.Windows.Forms.Timer timer1;
        private System.Windows.Forms.ProgressBar BarPic;
        private System.Windows.Forms.ComboBox CBCompiler;
        private System.Windows.Forms.Button BtnVerificar;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.Button BtnOpen;
        private System.Windows.Forms.TextBox FileText;
        private System.Windows.Forms.ComboBox Puertos_Com;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.ComboBox CbBaudios;
        private System.Windows.Forms.Button BtnConect;
        private System.Windows.Forms.Button BtnSend;

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        public Form1()
        {
            // Must come first: Agregar_Ports and Agregar_Baud add items to combo boxes that it
            // creates.
            InitializeComponent();
            Agregar_Ports();
            Agregar_Baud();
            MSJ.ShowBalloonTip(10);
            // These defaults match the texts the combos show at start, so connecting without
            // touching them uses 38400 and COM3.
            baudio = 38400;
            Puerto = "COM3";
            Compilador = "CCS";
            Conect = false;
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Form1));
            this.BtnOpen = new System.Windows.Forms.Button();
            this.FileText = new System.Windows.Forms.TextBox();
            this.Puertos_Com = new System.Windows.Forms.ComboBox();
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.CbBaudios = new System.Windows.Forms.ComboBox();
            this.BtnConect = new System.Windows.Forms.Button();
            this.BtnSend = new System.Windows.Forms.Button();
            this.MSJ = new System.Windows.Forms.NotifyIcon(this.components);
            this.PortPic = new System.IO.Ports.SerialPort(this.components);
            this.Sonido = new System.Media.SoundPlayer();
            this.openHex = new System.Windows.Forms.OpenFileDialog();
            this.timer1 = new System.Windows.Forms.Timer(this.components);
            this.BarPic = new System.Windows.Forms.ProgressBar();
            this.CBCompiler = new System.Windows.Forms.ComboBox();
            this.BtnVerificar = new System.Windows.Forms.Button();
            this.label3 = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // BtnOpen
            // 
            this.BtnOpen.BackColor = System.Drawing.Color.SeaGreen;
            this.BtnOpen.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("BtnOpen.BackgroundImage")));
            this.BtnOpen.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.BtnOpen.ForeColor = System.Drawing.Color.WhiteSmoke;
            this.BtnOpen.Location = new System.Drawing.Point(256, 5);
            this.BtnOpen.Name = "BtnOpen";
            this.BtnOpen.Size = new System.Drawing.Size(104, 35);
            this.BtnOpen.TabIndex = 0;
            this.BtnOpen.UseVisualStyleBackColor = false;
            this.BtnOpen.Click += new System.EventHandler(this.BtnOpen_Click);
            // 
            // FileText
            // 
            this.FileText.BackColor = System.Drawing.Color.FromArgb(192, 192, 255);
            this.FileText.Font = new System.Drawing.Font("Mongolian Baiti", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.FileText.ForeColor = System.Drawing.Color.Blue;
            this.FileText.Location = new System.Drawing.Point(12, 12);
            this.FileText.Name = "FileText";
            this.FileText.ReadOnly = true;
            this.FileText.Size = new System.Drawing.Size(224, 19);
            this.FileText.TabIndex = 1;
            this.FileText.Text = "File Hex";
            // 
            // Puertos_Com
            // 
            this.Puertos_Com.ForeColor = System.Drawing.Color.DarkOliveGreen;
            this.Puertos_Com.FormattingEnabled = true;
            this.Puertos_Com.Location = new System.Drawing.Point(115, 52);
            this.Puertos_Com.Name = "Puertos_Com";
            this.Puertos_Com.Size = new System.Drawing.Size(121, 21);
            this.Puertos_Com.TabIndex = 2;
            this.Puertos_Com.Text = "COM3 - BRIRIRIO_port1";
            this.Puertos_Com.SelectedIndexChanged += new System.EventHandler(this.Puertos_Com_SelectedIndexChanged);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label1.ForeColor = System.Drawing.Color.Green;
            this.label1.Location = new System.Drawing.Point(13, 59);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(83, 13);
            this.label1.TabIndex = 3;
            this.label1.Text = "Puerto COM :";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label2.ForeColor = System.Drawing.Color.Green;
            this.label2.Location = new System.Drawing.Point(23, 94);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(73, 15);
            this.label2.TabIndex = 4;
            this.label2.Text = "Baudrate :";
            // 
            // CbBaudios
            // 
            this.CbBaudios.ForeColor = System.Drawing.Color.DarkOliveGreen;
            this.CbBaudios.FormattingEnabled = true;
            this.CbBaudios.Location = new System.Drawing.Point(115, 91);
            this.CbBaudios.Name = "CbBaudios";
            this.CbBaudios.Size = new System.Drawing.Size(121, 21);
            this.CbBaudios.TabIndex = 5;
            this.CbBaudios.Text = "38400";
            this.CbBaudios.SelectedIndexChanged += new System.EventHandler(this.CbBaudios_SelectedIndexChanged);
            // 
            // BtnConect
            // 
            this.BtnConect.BackColor = System.Drawing.Color.SeaGreen;
            this.BtnConect.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("BtnConect.BackgroundImage")));
            this.BtnConect.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.BtnConect.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.BtnConect.ForeColor = System.Drawing.SystemColors.Control;
            this.BtnConect.Location = new System.Drawing.Point(256, 46);
            this.BtnConect.Name = "BtnConect";
            this.BtnConect.Size = new System.Drawing.Size(104, 36);
            this.BtnConect.TabIndex = 6;
            this.BtnConect.Text = "Conectar";
            this.BtnConect.UseVisualStyleBackColor = false;
            this.BtnConect.Click += new System.EventHandler(this.BtnConect_Click);
            // 
            // BtnSend
            // 
            this.BtnSend.BackColor = System.Drawing.Color.SeaGreen;
            this.BtnSend.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("BtnSend.BackgroundImage")));
            this.BtnSend.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.BtnSend.ForeColor = System.Drawing.SystemColors.Control;
            this.BtnSend.Location = new System.Drawing.Point(256, 132);
            this.BtnSend.Name = "BtnSend";
            this.BtnSend.Size = new System.Drawing.Size(104, 41);
            this.BtnSend.TabIndex = 7;
            this.BtnSend.UseVisualStyleBackColor = false;
            this.BtnSend.Click += new System.EventHandler(this.BtnSend_Click);
            // 
            // MSJ
            // 
            this.MSJ.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info;
            this.MSJ.BalloonTipText = "Iniciando...";
            this.MSJ.BalloonTipTitle = "BRIRIRIO";
            this.MSJ.Icon = ((System.Drawing.Icon)(resources.GetObject("MSJ.Icon")));
            this.MSJ.Text = "BootLoader BRIRIRIO";
            this.MSJ.Visible = true;
            this.MSJ.BalloonTipClicked += new System.EventHandler(this.MSJ_BalloonTipClicked);
            this.MSJ.Click += new System.EventHandler(this.MSJ_Click);
            // 
            // PortPic
            // 
            this.PortPic.WriteTimeout = 500;
            this.PortPic.ErrorReceived += new System.IO.Ports.SerialErrorReceivedEventHandler(this.PortPic_ErrorReceived);
            this.PortPic.DataReceived += new System.IO.Ports.SerialDataReceivedEventHandler(this.PortPic_DataReceived);
            // 
            // Sonido
            // 
            this.Sonido.LoadTimeout = 10000;
            this.Sonido.SoundLocation = "C:/Windows/Media/chimes.wav";
            this.Sonido.Stream = null;
            this.Sonido.Tag = null;
            // 
            // openHex
            // 
            this.openHex.Filter = " Hex files (*.hex)|*.hex|All files (*.*)|*.*";
            this.openHex.InitialDirectory = "c:\\\\";
            this.openHex.Title = "Abriendo HEX";
            // 
            // timer1
            // 
            this.timer1.Interval = 5;
            this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
            // 
            // BarPic
            // 
            this.BarPic.ForeColor = System.Drawing.Color.Fuchsia;
            this.BarPic.Location = new System.Drawing.Point(16, 165);
            this.BarPic.MarqueeAnimationSpeed = 1;
            this.BarPic.Name = "BarPic";
            this.BarPic.Size = new System.Drawing.Size(220, 23);
            this.BarPic.Step = 1;
            this.BarPic.TabIndex = 8;
            this.BarPic.Value = 10;
            // 
            // CBCompiler
            // 
            this.CBCompiler.ForeColor = System.Drawing.Color.DarkOliveGreen;
            this.CBCompiler.FormattingEnabled = true;
            this.CBCompiler.Items.AddRange(new object[] {
            "CCS",
            "MikroC",
            "MPASM"});
            this.CBCompiler.Location = new System.Drawing.Point(115, 132);
            this.CBCompiler.Name = "CBCompiler";
            this.CBCompiler.Size = new System.Drawing.Size(121, 21);
            this.CBCompiler.TabIndex = 9;
            this.CBCompiler.Text = "CCS";
            this.CBCompiler.SelectedIndexChanged += new System.EventHandler(this.CBCompiler_SelectedIndexChanged);
            // 
            // BtnVerificar
            // 
            this.BtnVerificar.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("BtnVerificar.BackgroundImage")));
            this.BtnVerificar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.BtnVerificar.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.BtnVerificar.ForeColor = System.Drawing.Color.White;
            this.BtnVerificar.Location = new System.Drawing.Point(256, 88);
            this.BtnVerificar.Name = "BtnVerificar";
            this.BtnVerificar.Size = new System.Drawing.Size(104, 38);
            this.BtnVerificar.TabIndex = 10;
            this.BtnVerificar.Text = "Comprobar";
            this.BtnVerificar.UseVisualStyleBackColor = true;
            this.BtnVerificar.Click += new System.EventHandler(this.BtnVerificar_Click);
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.5F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label3.ForeColor = System.Drawing.Color.Green;
            this.label3.Location = new System.Drawing.Point(7, 135);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(89, 15);
            this.label3.TabIndex = 11;
            this.label3.Text = "Compilador :";
            // 
            // Form1
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.LightGreen;
            this.ClientSize = new System.Drawing.Size(362, 200);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.BtnVerificar);
            this.Controls.Add(this.CBCompiler);
            this.Controls.Add(this.BarPic);
            this.Controls.Add(this.BtnSend);
            this.Controls.Add(this.BtnConect);
            this.Controls.Add(this.CbBaudios);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.Puertos_Com);
            this.Controls.Add(this.FileText);
            this.Controls.Add(this.BtnOpen);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.Name = "Form1";
            this.Text = "Bootloader PIC16f887";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        /// <summary>
        /// Adds every port name the system reports; a Win32Exception from the lookup is shown as a
        /// balloon instead of stopping the form from loading.
        /// </summary>
        private void Agregar_Ports()
        {
            // Stays empty if GetPortNames throws, and the loop below then has nothing to enumerate.
            string[] puertos = new string[0];
            try
            {
                puertos = SerialPort.GetPortNames();
            }
            catch (System.ComponentModel.Win32Exception ex)
            {
                MSJ.ShowBalloonTip(10, "BRIRIRIO", ex.Message, ToolTipIcon.Info);
            }
            foreach (string puerto in puertos)
            {
                Puertos_Com.Items.Add(puerto);
            }
        }

        /// <summary>
        /// Offers fixed rates, but baudio changes only when an entry is selected, not when a rate
        /// is typed into the box.
        /// </summary>
        private void Agregar_Baud()
        {
            string[] baudios = new string[] { "2400", "4800", "9600", "19200", "38400", "57600", "115200", "128000" };
            for (int i = 0; i < baudios.Length; i++)
            {
                CbBaudios.Items.Add(baudios[i]);
            }
        }

        private void Mensaje(string Text)
        {
            // Every status message in the form goes through this one balloon call.
            MSJ.ShowBalloonTip(10, "BRIRIRIO", Text, ToolTipIcon.Info);
        }

        /// <summary>
        /// Blocks the caller while pumping messages with DoEvents until timer1_Tick sets exitFlag,
        /// so clicks and other UI events can run during the wait. Pause(20) returns no sooner than
        /// the first tick, about 20 ms later.
        /// </summary>
        private void Pause(int time_ms)
        {
            exitFlag = false;
            timer1.Enabled = true;
            // The interval is set before Start so that this call's wait time is used.
            timer1.Interval = time_ms;
            timer1.Start();
            while (!exitFlag)
            {
                Application.DoEvents();
            }
        }

        private void Send_Byte(byte dat)
        {
            // Only buffer[0] is written. A write that passes the 500 ms WriteTimeout is reported,
            // and the caller goes on to the next byte.
            byte[] buffer = new byte[2];
            buffer[0] = dat;
            try
            {
                PortPic.Write(buffer, 0, 1);
            }
            catch (TimeoutException ex)
            {
                Mensaje(ex.Message);
            }
        }

        private void Puertos_Com_SelectedIndexChanged(object sender, EventArgs e)
        {
            Puerto = Puertos_Com.Text;
        }

        private void CbBaudios_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Every listed entry is a digit string, so a selection converts straight to its rate.
            baudio = Convert.ToInt32(CbBaudios.Text);
        }

        private void BtnConect_Click(object sender, EventArgs e)
        {
            try
            {
                // Toggles the connection. PortName and BaudRate are set before Open so the current
                // selections take effect. If the port is busy or missing, Open throws IOException
                // or UnauthorizedAccessException, the error is shown and the button keeps its
                // state.
                if (!PortPic.IsOpen)
                {
                    PortPic.PortName = Puerto;
                    PortPic.BaudRate = baudio;
                    PortPic.Open();
                    Sounds(1);
                    Mensaje("Conecxion Check");
                    BtnConect.ForeColor = Color.Red;
                    BtnConect.Text = "Desconectar";
                    Draw(Color.LimeGreen);
                }
                else
                {
                    PortPic.Close();
                    Mensaje("Conexion End");
                    BtnConect.ForeColor = Color.Gold;
                    BtnConect.Text = "Conectar";
                    Draw(Color.Red);
                    Conect = false;
                }
            }
            catch (IOException ex)
            {
                Mensaje(ex.Message);
            }
            catch (UnauthorizedAccessException ex)
            {
                Mensaje(ex.Message);
            }
        }

        private void BtnOpen_Click(object sender, EventArgs e)
        {
            // A cancelled dialog skips straight to counting whatever path FileText already holds;
            // with the initial text "File Hex", opening fails and the error is shown.
            if (openHex.ShowDialog() == DialogResult.OK)
            {
                // The stream from OpenFile is closed at once; the count below reopens the file by
                // path.
                Stream abierto = openHex.OpenFile();
                if (abierto != null)
                {
                    abierto.Dispose();
                    FileText.Text = openHex.FileName;
                    Sounds(2);
                }
                else
                {
                    Mensaje("No Abierto");
                    return;
                }
            }
            try
            {
                FileHex = new StreamReader(FileText.Text);
                nlineas = 0;
                // Counts every line, including blank ones.
                while (FileHex.ReadLine() != null)
                {
                    nlineas++;
                }
                if (Compilador == "CCS")
                {
                    nlineas -= 2;
                }
                if (FileHex != null)
                {
                    FileHex.Dispose();
                }
            }
            catch (Exception ex)
            {
                Mensaje("Hex no puede ser leido:" + ex.Message);
            }
            // Clamps at zero because ProgressBar rejects a negative Maximum. A one-line CCS file
            // gives nlineas -1, so Maximum becomes 0.
            BarPic.Maximum = Math.Max(nlineas, 0);
        }

        private void timer1_Tick(object sender, EventArgs e)
        {
            // Stopping on the first tick makes each Pause end after one interval.
            timer1.Stop();
            timer1.Enabled = false;
            exitFlag = true;
        }

        /// <summary>
        /// Turns two hex digit characters into one byte, high digit first. Codes of 65 or more are
        /// read as letters from 'A' = 10, and others as digits from '0'. For example, 'A' and '3'
        /// give 0 * 16 + 10 = 10, then 10 * 16 + 3 = 163.
        /// </summary>
        private byte atoi_b16(sbyte x1, sbyte x2)
        {
            byte resultado = 0;
            if (x1 >= 65)
            {
                resultado = (byte)(resultado * 16 + x1 - 65 + 10);
            }
            else
            {
                resultado = (byte)(resultado * 16 + x1 - 48);
            }
            if (x2 >= 65)
            {
                resultado = (byte)(resultado * 16 + x2 - 65 + 10);
            }
            else
            {
                resultado = (byte)(resultado * 16 + x2 - 48);
            }
            return resultado;
        }

        private void PortPic_ErrorReceived(object sender, SerialErrorReceivedEventArgs e)
        {
            // Only reports the error; a transfer in progress keeps going.
            Mensaje("Error En puerto Serie");
        }

        /// <summary>
        /// Runs on a serial port worker thread, so the balloons, sound and BackColor that answer the
        /// byte are handed to the UI thread.
        /// </summary>
        private void PortPic_DataReceived(object sender, SerialDataReceivedEventArgs e)
        {
            // Reads one character, decoded by the port's encoding, and narrows it to sbyte before
            // handing it to the UI thread.
            sbyte dato = (sbyte)PortPic.ReadChar();
            this.BeginInvoke((MethodInvoker)delegate
            {
                // Only 56 and 62 name a device and set DevicePIC; other values leave it as it was.
                switch (dato)
                {
                    case 56:
                        Mensaje("Pic18f2550 Conectado");
                        DevicePIC = "18f";
                        break;
                    case 62:
                        Mensaje("Pic16f887 Conectado");
                        DevicePIC = "16f";
                        break;
                }
                // Every value other than 75, including the two device codes, is treated as a
                // connection: it sets Conect, paints the strip yellow, chimes and turns the form
                // Peru.
                if (dato == 75)
                {
                    Mensaje("PIC OK");
                }
                else
                {
                    Conect = true;
                    Draw(Color.Yellow);
                    Sounds(1);
                    this.BackColor = Color.Peru;
                }
            });
        }

        /// <summary>
        /// 1 and any unlisted value play the system chime. Load reads the file here, so a missing
        /// sound is reported and not thrown on the player's thread; Play then plays asynchronously.
        /// </summary>
        private void Sounds(byte tipo)
        {
            // Callers use 2 after a file is opened, 3 after a send and 4 when a balloon is
            // clicked.
            switch (tipo)
            {
                case 2:
                    Sonido.SoundLocation = "P:/Documentos/Visual Studio 2013/Projects/Bootloader/Bootloader/hexload.wav";
                    break;
                case 3:
                    Sonido.SoundLocation = "P:/Documentos/Visual Studio 2013/Projects/Bootloader/Bootloader/HexSend.wav";
                    break;
                case 4:
                    Sonido.SoundLocation = "P:/Musica/verAmor.wav";
                    break;
                default:
                    Sonido.SoundLocation = "C:/Windows/Media/chimes.wav";
                    break;
            }
            try
            {
                Sonido.Load();
                Sonido.Play();
            }
            catch (Exception ex)
            {
                Mensaje(ex.Message);
            }
        }

        private void MSJ_Click(object sender, EventArgs e)
        {
            // Clicking the tray icon switches the window between minimised and normal.
            if (WindowState == FormWindowState.Minimized)
            {
                WindowState = FormWindowState.Normal;
            }
            else
            {
                WindowState = FormWindowState.Minimized;
            }
        }

        private void CBCompiler_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Only affects the next line count; a file counted earlier keeps its nlineas.
            Compilador = CBCompiler.Text;
        }

        private void MSJ_BalloonTipClicked(object sender, EventArgs e)
        {
            Sounds(4);
            try
            {
                // The using block disposes the dialog once ShowDialog returns.
                using (About about = new About())
                {
                    about.ShowDialog();
                }
            }
            catch (Exception ex)
            {
                Mensaje("Error: " + ex.ToString());
            }
        }

        /// <summary>
        /// Paints straight onto the form, so the strip is lost on the next repaint.
        /// </summary>
        private void Draw(Color ColorElipse)
        {
            using (SolidBrush brocha = new SolidBrush(ColorElipse))
            using (Graphics grafico = this.CreateGraphics())
            {
                // Fills the strip just under the port box, at the same x and width.
                grafico.FillRectangle(brocha, 115, 80, 121, 10);
            }
        }

        private void BtnVerificar_Click(object sender, EventArgs e)
        {
            if (PortPic.IsOpen)
            {
                // The PIC's answer is handled in PortPic_DataReceived, not here.
                Send_Byte(105);
                BarPic.Value = 0;
            }
            else
            {
                Mensaje("Primero Conecte a Puerto: " + Puerto);
            }
        }

        /// <summary>
        /// Sends the first nlineas lines of the hex file, as counted by BtnOpen_Click, one record at
        /// a time: the ':' is skipped and each pair of hex digits goes out as one byte. Pause gives
        /// the PIC time to write its flash before the next record.
        /// </summary>
        private void BtnSend_Click(object sender, EventArgs e)
        {
            if (!PortPic.IsOpen)
            {
                Mensaje("Primero Conecte a Puerto: " + Puerto);
                return;
            }
            try
            {
                // With Step 1, each sent line advances the bar by one, so it reaches Maximum =
                // nlineas at the end.
                BarPic.Value = 0;
                // The shared FileHex field is replaced and disposed when the using block ends.
                using (FileHex = new StreamReader(FileText.Text))
                {
                    string linea;
                    // Stops at nlineas lines or at the end of the file, whichever comes first.
                    for (int n = 0; n < nlineas && (linea = FileHex.ReadLine()) != null; n++)
                    {
                        // Starts at 1 to skip the leading character and steps over digit pairs.
                        // For ":0A1B" (length 5), i = 1 sends 0x0A, i = 3 sends 0x1B, and i = 5
                        // ends the loop; an odd trailing character is never sent.
                        for (int i = 1; i + 1 < linea.Length; i += 2)
                        {
                            Send_Byte(atoi_b16((sbyte)linea[i], (sbyte)linea[i + 1]));
                        }
                        Pause(20);
                        BarPic.PerformStep();
                    }
                }
                // Runs only if the whole loop finished without an exception.
                Sounds(3);
                Mensaje("Hex Enviado");
            }
            catch (Exception ex)
            {
                Mensaje("Hex no puede ser leido:" + ex.Message);
            }
        }
    }
}

#pragma warning restore 1591
