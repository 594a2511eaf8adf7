/*
 * Uploads a hex file to an AVR device over a serial port through an AVRBootLoader and shows its
 * progress in a dialog. Load reads the password, file path and the COM-port and baud-rate list
 * indexes from settings.cfg next to the executable, and Closing writes them back. OK opens the
 * port, locks the controls and starts a worker thread. The worker runs connect, program, verify
 * and disconnect in turn, polling Busy after each step and stopping on Aborted or a failed
 * Success. Progress events and the final control reset are marshalled back to the UI thread.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.IO;
using System.IO.Ports; //Serielle Schnittstelle
using System.Threading;
using Ini; //ini-Kern Funktionen
using Util;
using AVRBootLoaderNamespace;

namespace Bootloader
{
	public class frmBootloader : System.Windows.Forms.Form
	{

		#region "Windows Form Designer generated code "
		public frmBootloader()
		{
			//This call is required by the Windows Form Designer.
			InitializeComponent();
		}
		private System.ComponentModel.IContainer components;		
		private System.Windows.Forms.Label lblInfo0;
		private System.Windows.Forms.Button cmdCancel;
		private System.Windows.Forms.Button cmdOK;
		private System.Windows.Forms.TextBox txtDateiname;
		private System.Windows.Forms.Button cmdDatei;
		private System.Windows.Forms.ProgressBar proProgrammieren;
		private System.Windows.Forms.ProgressBar proUeberpruefen;
		private System.Windows.Forms.Label lblProgrammieren;
		private System.Windows.Forms.Label lblUeberpruefen;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.ComboBox selComport;
		private System.Windows.Forms.Button cmdSchliessen;
		private System.Windows.Forms.TextBox txtPass;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.ComboBox selBaudrate;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.Button btn_update_comport;
		private System.Windows.Forms.Label lblbootVersion;
		private System.Windows.Forms.Label label4;
		private System.Windows.Forms.TextBox txtbootversion;
		private System.Windows.Forms.TextBox txtboottarget;
		private System.Windows.Forms.Label label5;
		private System.Windows.Forms.TextBox txtbootinfo;
		
		
		/// <summary>
		/// Holds the saved list index of the COM port as text, not a port name. It is read once in
		/// Load and reused by btn_update_comport_Click.
		/// </summary>
		public string cport;

		/// <summary>
		/// One port shared by every handler. Load configures it, cmdOK_Click opens it, and
		/// ProgrammingThreadFinished or cmdSchliessen_Click close it.
		/// </summary>
		private SerialPort MySerialPort;
		/// <summary>
		/// Created in Load around MySerialPort. Its Busy, Aborted and Success flags drive every
		/// branch of ProgrammingThread.
		/// </summary>
		private AVRBootLoader MyAVRBootloader;
		ThreadStart ts;
		Thread t;

		/// <summary>
		/// Set in cmdOK_Click before the worker starts. The worker reads it for both programming
		/// and verifying, so the two always use the same file.
		/// </summary>
		private string sFilename = "";

		//Form overrides dispose to clean up the component list.
		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				if (!(components == null))
				{
					components.Dispose();
				}
			}
			base.Dispose(disposing);
		}
		private void InitializeComponent()
		{
			this.lblInfo0 = new System.Windows.Forms.Label();
			this.cmdCancel = new System.Windows.Forms.Button();
			this.cmdOK = new System.Windows.Forms.Button();
			this.txtDateiname = new System.Windows.Forms.TextBox();
			this.cmdDatei = new System.Windows.Forms.Button();
			this.proProgrammieren = new System.Windows.Forms.ProgressBar();
			this.proUeberpruefen = new System.Windows.Forms.ProgressBar();
			this.lblProgrammieren = new System.Windows.Forms.Label();
			this.lblUeberpruefen = new System.Windows.Forms.Label();
			this.cmdSchliessen = new System.Windows.Forms.Button();
			this.txtPass = new System.Windows.Forms.TextBox();
			this.label1 = new System.Windows.Forms.Label();
			this.selComport = new System.Windows.Forms.ComboBox();
			this.label2 = new System.Windows.Forms.Label();
			this.selBaudrate = new System.Windows.Forms.ComboBox();
			this.label3 = new System.Windows.Forms.Label();
			this.btn_update_comport = new System.Windows.Forms.Button();
			this.lblbootVersion = new System.Windows.Forms.Label();
			this.label4 = new System.Windows.Forms.Label();
			this.txtbootversion = new System.Windows.Forms.TextBox();
			this.txtboottarget = new System.Windows.Forms.TextBox();
			this.label5 = new System.Windows.Forms.Label();
			this.txtbootinfo = new System.Windows.Forms.TextBox();
			this.SuspendLayout();
			// 
			// lblInfo0
			// 
			this.lblInfo0.AutoSize = true;
			this.lblInfo0.Location = new System.Drawing.Point(12, 9);
			this.lblInfo0.Name = "lblInfo0";
			this.lblInfo0.Size = new System.Drawing.Size(134, 13);
			this.lblInfo0.TabIndex = 0;
			this.lblInfo0.Text = "Datei mit Software-Update:";
			// 
			// cmdCancel
			// 
			this.cmdCancel.Location = new System.Drawing.Point(9, 271);
			this.cmdCancel.Name = "cmdCancel";
			this.cmdCancel.Size = new System.Drawing.Size(75, 23);
			this.cmdCancel.TabIndex = 8;
			this.cmdCancel.Text = "&Abbrechen";
			this.cmdCancel.UseVisualStyleBackColor = true;
			this.cmdCancel.Visible = false;
			this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click);
			// 
			// cmdOK
			// 
			this.cmdOK.Location = new System.Drawing.Point(9, 271);
			this.cmdOK.Name = "cmdOK";
			this.cmdOK.Size = new System.Drawing.Size(75, 23);
			this.cmdOK.TabIndex = 7;
			this.cmdOK.Text = "&OK";
			this.cmdOK.UseVisualStyleBackColor = true;
			this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
			// 
			// txtDateiname
			// 
			this.txtDateiname.Location = new System.Drawing.Point(12, 25);
			this.txtDateiname.Name = "txtDateiname";
			this.txtDateiname.Size = new System.Drawing.Size(296, 20);
			this.txtDateiname.TabIndex = 1;
			// 
			// cmdDatei
			// 
			this.cmdDatei.Location = new System.Drawing.Point(311, 25);
			this.cmdDatei.Name = "cmdDatei";
			this.cmdDatei.Size = new System.Drawing.Size(25, 20);
			this.cmdDatei.TabIndex = 2;
			this.cmdDatei.Text = "...";
			this.cmdDatei.UseVisualStyleBackColor = true;
			this.cmdDatei.Click += new System.EventHandler(this.cmdDatei_Click);
			// 
			// proProgrammieren
			// 
			this.proProgrammieren.BackColor = System.Drawing.SystemColors.Control;
			this.proProgrammieren.Location = new System.Drawing.Point(12, 64);
			this.proProgrammieren.Name = "proProgrammieren";
			this.proProgrammieren.Size = new System.Drawing.Size(324, 13);
			this.proProgrammieren.TabIndex = 4;
			// 
			// proUeberpruefen
			// 
			this.proUeberpruefen.Location = new System.Drawing.Point(12, 96);
			this.proUeberpruefen.Name = "proUeberpruefen";
			this.proUeberpruefen.Size = new System.Drawing.Size(324, 13);
			this.proUeberpruefen.TabIndex = 6;
			// 
			// lblProgrammieren
			// 
			this.lblProgrammieren.Location = new System.Drawing.Point(102, 48);
			this.lblProgrammieren.Name = "lblProgrammieren";
			this.lblProgrammieren.Size = new System.Drawing.Size(144, 13);
			this.lblProgrammieren.TabIndex = 3;
			this.lblProgrammieren.Text = "Laden 0%";
			this.lblProgrammieren.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			// 
			// lblUeberpruefen
			// 
			this.lblUeberpruefen.Location = new System.Drawing.Point(102, 80);
			this.lblUeberpruefen.Name = "lblUeberpruefen";
			this.lblUeberpruefen.Size = new System.Drawing.Size(144, 13);
			this.lblUeberpruefen.TabIndex = 5;
			this.lblUeberpruefen.Text = "Prüfen 0%";
			this.lblUeberpruefen.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			// 
			// cmdSchliessen
			// 
			this.cmdSchliessen.Location = new System.Drawing.Point(261, 271);
			this.cmdSchliessen.Name = "cmdSchliessen";
			this.cmdSchliessen.Size = new System.Drawing.Size(75, 23);
			this.cmdSchliessen.TabIndex = 9;
			this.cmdSchliessen.Text = "&Schließen";
			this.cmdSchliessen.UseVisualStyleBackColor = true;
			this.cmdSchliessen.Click += new System.EventHandler(this.cmdSchliessen_Click);
			// 
			// txtPass
			// 
			this.txtPass.Location = new System.Drawing.Point(125, 188);
			this.txtPass.Name = "txtPass";
			this.txtPass.Size = new System.Drawing.Size(211, 20);
			this.txtPass.TabIndex = 5;
			this.txtPass.Text = "<bootloader-password>";
			this.txtPass.UseSystemPasswordChar = true;
			// 
			// label1
			// 
			this.label1.AutoSize = true;
			this.label1.Location = new System.Drawing.Point(12, 191);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(107, 13);
			this.label1.TabIndex = 11;
			this.label1.Text = "Bootloader Passwort:";
			// 
			// selComport
			// 
			this.selComport.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.selComport.Location = new System.Drawing.Point(125, 215);
			this.selComport.Name = "selComport";
			this.selComport.Size = new System.Drawing.Size(183, 21);
			this.selComport.Sorted = true;
			this.selComport.TabIndex = 6;
			// 
			// label2
			// 
			this.label2.AutoSize = true;
			this.label2.Location = new System.Drawing.Point(12, 218);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(104, 13);
			this.label2.TabIndex = 13;
			this.label2.Text = "Serielle Schnittstelle:";
			// 
			// selBaudrate
			// 
			this.selBaudrate.DropDownHeight = 130;
			this.selBaudrate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.selBaudrate.IntegralHeight = false;
			this.selBaudrate.Items.AddRange(new object[] {
            "115200",
            "57600",
            "38400",
            "19200",
            "14400",
            "9600",
            "4800",
            "2400",
            "1200"});
			this.selBaudrate.Location = new System.Drawing.Point(125, 239);
			this.selBaudrate.Name = "selBaudrate";
			this.selBaudrate.Size = new System.Drawing.Size(212, 21);
			this.selBaudrate.TabIndex = 7;
			// 
			// label3
			// 
			this.label3.AutoSize = true;
			this.label3.Location = new System.Drawing.Point(12, 239);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(53, 13);
			this.label3.TabIndex = 15;
			this.label3.Text = "Baudrate:";
			// 
			// btn_update_comport
			// 
			this.btn_update_comport.Location = new System.Drawing.Point(311, 215);
			this.btn_update_comport.Name = "btn_update_comport";
			this.btn_update_comport.Size = new System.Drawing.Size(25, 21);
			this.btn_update_comport.TabIndex = 9;
			this.btn_update_comport.Tag = "Update oder neuladen der Systemcomports";
			this.btn_update_comport.Text = "U";
			this.btn_update_comport.UseVisualStyleBackColor = true;
			this.btn_update_comport.Click += new System.EventHandler(this.btn_update_comport_Click);
			// 
			// lblbootVersion
			// 
			this.lblbootVersion.AutoSize = true;
			this.lblbootVersion.Location = new System.Drawing.Point(12, 118);
			this.lblbootVersion.Name = "lblbootVersion";
			this.lblbootVersion.Size = new System.Drawing.Size(99, 13);
			this.lblbootVersion.TabIndex = 17;
			this.lblbootVersion.Text = "Bootloader-Version:";
			// 
			// label4
			// 
			this.label4.AutoSize = true;
			this.label4.Location = new System.Drawing.Point(12, 141);
			this.label4.Name = "label4";
			this.label4.Size = new System.Drawing.Size(95, 13);
			this.label4.TabIndex = 18;
			this.label4.Text = "Bootloader-Target:";
			// 
			// txtbootversion
			// 
			this.txtbootversion.Location = new System.Drawing.Point(125, 115);
			this.txtbootversion.Name = "txtbootversion";
			this.txtbootversion.ReadOnly = true;
			this.txtbootversion.Size = new System.Drawing.Size(211, 20);
			this.txtbootversion.TabIndex = 19;
			this.txtbootversion.TabStop = false;
			// 
			// txtboottarget
			// 
			this.txtboottarget.Location = new System.Drawing.Point(125, 138);
			this.txtboottarget.Name = "txtboottarget";
			this.txtboottarget.ReadOnly = true;
			this.txtboottarget.Size = new System.Drawing.Size(211, 20);
			this.txtboottarget.TabIndex = 20;
			this.txtboottarget.TabStop = false;
			// 
			// label5
			// 
			this.label5.AutoSize = true;
			this.label5.Location = new System.Drawing.Point(12, 165);
			this.label5.Name = "label5";
			this.label5.Size = new System.Drawing.Size(116, 13);
			this.label5.TabIndex = 21;
			this.label5.Text = "Bootloader-Target-Info:";
			// 
			// txtbootinfo
			// 
			this.txtbootinfo.Location = new System.Drawing.Point(125, 162);
			this.txtbootinfo.Name = "txtbootinfo";
			this.txtbootinfo.ReadOnly = true;
			this.txtbootinfo.Size = new System.Drawing.Size(211, 20);
			this.txtbootinfo.TabIndex = 22;
			this.txtbootinfo.TabStop = false;
			// 
			// frmBootloader
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(348, 300);
			this.ControlBox = false;
			this.Controls.Add(this.txtbootinfo);
			this.Controls.Add(this.label5);
			this.Controls.Add(this.txtboottarget);
			this.Controls.Add(this.txtbootversion);
			this.Controls.Add(this.label4);
			this.Controls.Add(this.lblbootVersion);
			this.Controls.Add(this.btn_update_comport);
			this.Controls.Add(this.label3);
			this.Controls.Add(this.selBaudrate);
			this.Controls.Add(this.label2);
			this.Controls.Add(this.selComport);
			this.Controls.Add(this.label1);
			this.Controls.Add(this.txtPass);
			this.Controls.Add(this.cmdSchliessen);
			this.Controls.Add(this.lblUeberpruefen);
			this.Controls.Add(this.lblProgrammieren);
			this.Controls.Add(this.proUeberpruefen);
			this.Controls.Add(this.proProgrammieren);
			this.Controls.Add(this.cmdDatei);
			this.Controls.Add(this.txtDateiname);
			this.Controls.Add(this.cmdOK);
			this.Controls.Add(this.lblInfo0);
			this.Controls.Add(this.cmdCancel);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "frmBootloader";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "Firmware Upload Programm";
			this.Load += new System.EventHandler(this.frmBootloader_Load);
			this.Closing += new System.ComponentModel.CancelEventHandler(this.frmBootloader_Closing);
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion
		private void cmdDatei_Click(object sender, System.EventArgs e)
		{			
			OpenFileDialog ofdDatei = new OpenFileDialog();

			ofdDatei.CheckFileExists = true;
			ofdDatei.CheckPathExists = true;
			ofdDatei.Title = "Datei für Software Update auswählen";
			ofdDatei.Filter = "Hex Dateien (*.hex)|*.hex|Alle Dateien (*.*)|*.*";
			ofdDatei.FilterIndex = 1;
			// Both properties get the full path from the text box, so the dialog reopens at the
			// last chosen file.
			ofdDatei.InitialDirectory = txtDateiname.Text.Trim();
			ofdDatei.FileName = txtDateiname.Text.Trim();
			ofdDatei.RestoreDirectory = true;

			if (ofdDatei.ShowDialog() == DialogResult.OK) 
			{
				txtDateiname.Text = ofdDatei.FileName;
			}			
		}

		private void frmBootloader_Load(object sender, System.EventArgs e)
		{
			string sIniFilename = Application.StartupPath;
			sIniFilename = sIniFilename + @"\settings.cfg";

			IniFile myIni = new IniFile(sIniFilename);

			txtPass.Text = myIni.IniReadValue("Config", "Pass");
			txtDateiname.Text = myIni.IniReadValue("Config", "File");

			// Comport and Baudrate are stored as SelectedIndex values written by
			// frmBootloader_Closing, not as names or rates.
			this.cport = myIni.IniReadValue("Config","Comport");
			string baudrate = myIni.IniReadValue("Config","Baudrate");

			#region Serielle Schnittstelle setzen
			MySerialPort = new SerialPort();
			MySerialPort.ReadTimeout = 2000;
			MySerialPort.WriteTimeout = 2000;
			// Only a starting value. cmdOK_Click overwrites it with the selected baud rate before
			// opening the port.
			MySerialPort.BaudRate = 115200;
			MySerialPort.DataBits = 8;
			MySerialPort.Parity = Parity.None;
			MySerialPort.StopBits = StopBits.One;
			MySerialPort.Handshake = Handshake.None;
			#endregion
			#region Comports
			// selComport is Sorted, so the saved index refers to the sorted list, not to the order
			// GetPortNames returns.
			string[] portNames = SerialPort.GetPortNames();
			for (int i = 0; i < portNames.Length; i++ )
				selComport.Items.Add(portNames[i]);
		
			//Fehler abfangen wenn der Comport nicht mehr exisitert
			try
			{
				// The catch takes any failure here: an empty list, a non-numeric value or a stale
				// index. For example, a saved "3" with only two ports present throws, and the
				// catch falls back to index 0. If no ports exist, nothing gets selected.
				if (cport.Length == 0)
					selComport.SelectedIndex = 0;
				else
					selComport.SelectedIndex = Convert.ToInt32(cport);
			}
			catch
			{
				if (selComport.Items.Count > 0)
					selComport.SelectedIndex = 0;				
			}

			//Fehler abfangen wenn die Baudrate aus irgend einem Grund falsch ist
			try
			{
				// Indexes into the fixed rate list, where index 0 is 115200. A bad or out-of-range
				// value falls back to 115200 in the catch.
				if (baudrate.Length == 0)
					selBaudrate.SelectedIndex = 0;
				else
					selBaudrate.SelectedIndex = Convert.ToInt32(baudrate);
			}
			catch
			{
				if (selBaudrate.Items.Count > 0)
					selBaudrate.SelectedIndex = 0;
			}

		
			#endregion
			
			// Must come after MySerialPort is created, because the bootloader is bound to that
			// instance.
			MyAVRBootloader = new AVRBootLoader(MySerialPort);

		}

		/// <summary>
		/// Saves SelectedIndex as text. A -1 (nothing selected) is written as "-1" and leaves the
		/// list unselected on the next Load.
		/// </summary>
		private void frmBootloader_Closing(object sender, System.ComponentModel.CancelEventArgs e)
		{
			string sIniFilename = Application.StartupPath;
			sIniFilename = sIniFilename + @"\settings.cfg";

			IniFile myIni = new IniFile(sIniFilename);

			myIni.IniWriteValue("Config", "Pass", txtPass.Text);
			myIni.IniWriteValue("Config", "File", txtDateiname.Text);
			myIni.IniWriteValue("Config", "Comport", System.Convert.ToString(this.selComport.SelectedIndex));
			myIni.IniWriteValue("Config", "Baudrate", System.Convert.ToString(this.selBaudrate.SelectedIndex));
			
		}

		private void cmdOK_Click(object sender, System.EventArgs e)
		{
			sFilename = txtDateiname.Text.Trim();

			// Makes sure the file selcted exist before going any further
			if (!File.Exists(sFilename))
			{
				MyUtils.MessageInfo(string.Format("Die Datei '{0}' konnte nicht gefunden werden!", sFilename));
				txtDateiname.Focus();
				return;
			}

			#region Comport öffnen
			Cursor = Cursors.WaitCursor;
			// If the port is already open, its name and baud rate are left unchanged, so a new
			// selection only takes effect after the port has been closed.
			if (!MySerialPort.IsOpen)
			{
				try
				{
					MySerialPort.PortName = selComport.Text;
					// An empty selection makes Convert.ToInt32 throw. The catch resets the cursor
					// and reports an error naming the port.
					MySerialPort.BaudRate	= Convert.ToInt32(this.selBaudrate.Text);
					MySerialPort.Open(); //'open serial port
				}
				catch
				{
					Cursor = Cursors.Default;
					MyUtils.MessageError(string.Format("Fehler beim Öffnen des Com-Ports '{0}'!", MySerialPort.PortName));
					return;
				}
			}
			#endregion

			// Locks every setting while the worker runs. cmdCancel sits at the same position as
			// cmdOK, so it takes that button's place.
			txtDateiname.Enabled = false;
			cmdDatei.Enabled = false;
			cmdCancel.Visible = true;
			cmdOK.Visible = false;
			cmdSchliessen.Enabled = false;
			selComport.Enabled = false;
			selBaudrate.Enabled=false;
			btn_update_comport.Enabled = false;
			txtPass.Enabled = false;

			#region Version löschen
			// The boxes must be empty, because the worker fills them only while
			// txtbootversion.Text is empty.
			txtboottarget.Clear();
			txtbootversion.Clear();
			txtbootinfo.Clear();
			#endregion

			MyAVRBootloader.Password = txtPass.Text;			
			ProgressProgrammieren(0);
			ProgressUeberpruefen(0);

			// This modal message blocks until the user confirms, so the worker and its connect
			// attempt start only after that confirmation.
			MyUtils.MessageInfo("Bitte trennen Sie jetzt das Gerät von der Stromversorgung!\nKlicken Sie dann auf OK und schließen danach das Gerät wieder an die Stromversorgung an!");

			// Runs the blocking poll loops off the UI thread so the form stays responsive and
			// Cancel can be clicked.
			this.ts = new ThreadStart(this.ProgrammingThread);
			this.t = new Thread(this.ts);
			this.t.Start();
		}

		private void cmdCancel_Click(object sender, System.EventArgs e)
		{
			if (this.MyAVRBootloader.Busy)
			{
				if (MyUtils.MessageQuestion("Sind Sie sicher, dass Sie den laufenden Vorgang abbrechen möchten?\nDies könnte zu einem nicht funktionsfähigem Gerät führen!") == DialogResult.No)
					return;

				// Busy is checked again because the operation may have finished while the question
				// was open. After the abort, the UI thread polls every 100 ms until the bootloader
				// reports idle.
				if (this.MyAVRBootloader.Busy)
				{
					this.MyAVRBootloader.AVRBootloaderAbort();

					while (MyAVRBootloader.Busy)
						Thread.Sleep(100);
				}
			}
		}

		/// <summary>
		/// Each phase starts an operation, waits for Busy to clear, then checks Aborted before
		/// Success. An abort ends silently; a failure shows a message. Every exit path calls
		/// ProgrammingThreadFinished.
		/// </summary>
		private void ProgrammingThread()
		{
			// Connect to the bootloader
			this.MyAVRBootloader.AVRBootloaderConnect();
			
			// Wait while the thread is running
			while (this.MyAVRBootloader.Busy)
				Thread.Sleep(100);
			
			if (MyAVRBootloader.Aborted)
			{
				ProgrammingThreadFinished();
				return;
			}

			if (!MyAVRBootloader.Success)
			{
				MyUtils.MessageError("Beim Verbinden ist ein Fehler aufgetreten!\n'" + this.MyAVRBootloader.ErrorMessage + "'");
				ProgrammingThreadFinished();
				return;
			}

			//Attach delegate
			//Assigning an object to an event	
			AVRBootLoader.ProgressChangedEventHandler AvrBootloaderProgressChangedEventHandler = new AVRBootLoader.ProgressChangedEventHandler(this.ProgressProgrammieren);
			// Attached only for the programming and verify phases and detached on each of their
			// exits, so progress goes to the right bar and handlers don't pile up across runs.
			this.MyAVRBootloader.ProgressChanged += AvrBootloaderProgressChangedEventHandler; // Attaches the function that will be called when the bytes written has changed.
			this.MyAVRBootloader.AvrBootloaderProgram(sFilename);

			// Wait while the thread is running
			while (MyAVRBootloader.Busy)
            {
				Thread.Sleep(100);

				//Infos holen (the boxes belong to the UI thread)
				this.Invoke((MethodInvoker)delegate
				{
					// A nonzero BootloaderRevision signals that device data has arrived. The
					// empty-text check makes the boxes fill once per run instead of on every 100
					// ms pass.
					if(this.MyAVRBootloader.BootloaderRevision != 0 && txtbootversion.Text.Length<1)
					{
						txtbootversion.Text = this.MyAVRBootloader.BootloaderRevision.ToString("X");
						txtboottarget.Text = this.MyAVRBootloader.DeviceID.ToString("X");
						txtboottarget.Text = txtboottarget.Text +" - ["+this.MyAVRBootloader.AvrGetDeviceNameFromID("",this.MyAVRBootloader.DeviceID)+"]";
						txtbootinfo.Text = "Flash: " + this.MyAVRBootloader.FlashSize.ToString();
						txtbootinfo.Text = txtbootinfo.Text + " - Buffer: " + this.MyAVRBootloader.Buffersize.ToString();
					}
				});
			}

			if (MyAVRBootloader.Aborted)
			{
				this.MyAVRBootloader.ProgressChanged -= AvrBootloaderProgressChangedEventHandler; // Detaches the function that will be called when the bytes written has changed.
				ProgrammingThreadFinished();
				return;
			}

			if (!MyAVRBootloader.Success)
			{
				this.MyAVRBootloader.ProgressChanged -= AvrBootloaderProgressChangedEventHandler; // Detaches the function that will be called when the bytes written has changed.
				MyUtils.MessageError("Beim Programmieren ist ein Fehler aufgetreten!\nACHTUNG: Das Gerät könnte in einem nicht funktionsfähigen Zustand sein!");
				ProgrammingThreadFinished();
				return;
			}

			this.MyAVRBootloader.ProgressChanged -= AvrBootloaderProgressChangedEventHandler; // Detaches the function that will be called when the bytes written has changed.
			// Swaps in the verify bar's handler, so verify progress no longer moves the
			// programming bar.
			AvrBootloaderProgressChangedEventHandler = new AVRBootLoader.ProgressChangedEventHandler(this.ProgressUeberpruefen);
			this.MyAVRBootloader.ProgressChanged += AvrBootloaderProgressChangedEventHandler; // Attaches the function that will be called when the bytes written has changed.
			this.MyAVRBootloader.AvrBootloaderVerify(this.sFilename);

			// Wait while the thread is running
			while (MyAVRBootloader.Busy)
				Thread.Sleep(100);

			if (MyAVRBootloader.Aborted)
			{
				this.MyAVRBootloader.ProgressChanged -= AvrBootloaderProgressChangedEventHandler; // Detaches the function that will be called when the bytes written has changed.
				ProgrammingThreadFinished();
				return;
			}

			if (!MyAVRBootloader.Success)
			{
				this.MyAVRBootloader.ProgressChanged -= AvrBootloaderProgressChangedEventHandler; // Detaches the function that will be called when the bytes written has changed.
				MyUtils.MessageError("Beim Überprüfen ist ein Fehler aufgetreten!\nACHTUNG: Das Gerät könnte in einem nicht funktionsfähigem Zustand sein!");
				ProgrammingThreadFinished();
				return;
			}

			this.MyAVRBootloader.ProgressChanged -= AvrBootloaderProgressChangedEventHandler; // Detaches the function that will be called when the bytes written has changed.

			// Disconnect also waits on Busy and reports its own failure. Success after this step
			// decides whether the byte count is shown.
			this.MyAVRBootloader.AVRBootloaderDisconnect();
			
			// Wait while the thread is running
			while (this.MyAVRBootloader.Busy)
				Thread.Sleep(100);

			if (MyAVRBootloader.Aborted)
			{
				ProgrammingThreadFinished();
				return;
			}

			if (!MyAVRBootloader.Success)
			{
				MyUtils.MessageError("Beim Trennen ist ein Fehler aufgetreten!");
				ProgrammingThreadFinished();
				return;
			}

			ProgrammingThreadFinished();
		}

		private delegate void ProgrammingThreadFinishedHandler();
		/// <summary>
		/// Re-invokes itself on the UI thread when called from the worker, because it touches
		/// controls. It undoes the locking done in cmdOK_Click.
		/// </summary>
		private void ProgrammingThreadFinished()
		{
			if (this.InvokeRequired) 
			{
				this.Invoke(new ProgrammingThreadFinishedHandler(this.ProgrammingThreadFinished));
				return;
			}

			this.txtDateiname.Enabled = true;
			this.cmdDatei.Enabled = true;
			this.cmdOK.Visible = true;
			this.cmdCancel.Visible = false;
			this.cmdSchliessen.Enabled = true;
			this.selComport.Enabled = true;
			this.selBaudrate.Enabled=true;
			this.btn_update_comport.Enabled = true;
			this.txtPass.Enabled = true;
			Cursor = Cursors.Default;

			// The byte count appears only when the last step succeeded. The port is closed in
			// either case.
			if (MyAVRBootloader.Success)
			{
				if (this.MySerialPort.IsOpen)
				{
					this.MySerialPort.Close();
				}
				MyUtils.MessageInfo(string.Format("{0} Bytes erfolgreich geschrieben!", MyAVRBootloader.BytesWritten));
			}

			if (this.MySerialPort.IsOpen)
				this.MySerialPort.Close();
		}

		/// <summary>
		/// BeginInvoke queues the update without waiting, so the worker is not blocked by painting.
		/// nProgress must lie within the bar's Minimum and Maximum (0 to 100 unless changed) or
		/// setting Value throws.
		/// </summary>
		private void ProgressProgrammieren(int nProgress)
		{
			if (this.proProgrammieren.InvokeRequired)
			{
				// It's on a different thread, so use Invoke
				AVRBootLoader.ProgressChangedEventHandler avrbootloaderProgressChangedEventHandler = new AVRBootLoader.ProgressChangedEventHandler(this.ProgressProgrammieren);
				object[] args = { nProgress };
				this.proProgrammieren.BeginInvoke(avrbootloaderProgressChangedEventHandler, args);
				return;
			}
			
			lblProgrammieren.Text = "Laden " + nProgress.ToString() + "%";
			this.proProgrammieren.Value = nProgress;
			this.proProgrammieren.Refresh();
		}

		/// <summary>
		/// Same marshalling as ProgressProgrammieren, for the verify bar.
		/// </summary>
		private void ProgressUeberpruefen(int nProgress)
		{
			if (proUeberpruefen.InvokeRequired)
			{
				// It's on a different thread, so use Invoke
				AVRBootLoader.ProgressChangedEventHandler avrbootloaderProgressChangedEventHandler = new AVRBootLoader.ProgressChangedEventHandler(this.ProgressUeberpruefen);
				object[] args = {nProgress};
				this.proUeberpruefen.BeginInvoke(avrbootloaderProgressChangedEventHandler, args);
				return;
			}
			
			lblUeberpruefen.Text = "Prüfen " + nProgress.ToString() + "%";
			this.proUeberpruefen.Value = nProgress;
			this.proUeberpruefen.Refresh();
		}

		/// <summary>
		/// Closes the port before closing the form. frmBootloader_Closing then saves the settings.
		/// </summary>
		private void cmdSchliessen_Click(object sender, System.EventArgs e)
		{			
			if(this.MySerialPort.IsOpen)				
				this.MySerialPort.Close();

			this.Close();
		}

		/// <summary>
		/// Rebuilds the port list after devices change. It reselects the index stored in cport at
		/// Load, not the selection made before the refresh, with the same fallback to index 0.
		/// </summary>
		private void btn_update_comport_Click(object sender, System.EventArgs e)
		{
			#region Comports
			this.selComport.Items.Clear();
			string[] portNames = SerialPort.GetPortNames();
			for (int i = 0; i < portNames.Length; i++ )
				selComport.Items.Add(portNames[i]);
		

			//Fehler abfangen wenn der Comport nicht mehr exisitert
			try
			{
				if (cport.Length == 0)
					selComport.SelectedIndex = 0;
				else
					selComport.SelectedIndex = Convert.ToInt32(cport);
			}
			catch
			{
				if (selComport.Items.Count > 0)
					selComport.SelectedIndex = 0;
			}


		
			#endregion
		}
	}
}
