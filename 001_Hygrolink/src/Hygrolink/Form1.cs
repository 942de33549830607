/*
 * Runs a small Windows Forms window that connects to a USB measuring device and shows its name,
 * serial, version and language. It also downloads the device's logged and batch readings into two
 * tab-separated text files, clears its batches and writes a language file to it. The connection
 * state lives in mIsConnected and the mDev* strings. Handlers change that state and then call
 * UpdateDlg, which copies it into the labels and enables or disables the device buttons. Every
 * device call goes through the single mDevice instance, and a port address is only set after a
 * device is picked in the connect dialog.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Text;
using System.Windows.Forms;
using Tellavan;
using Tellavan.HP23;
using AutoUpdateWrapper;

namespace Hygrolink
{
	public class Form1 : Form
	{
		private IContainer components;

		private ToolStripButton BnConnect;

		private ToolStripButton BnDisconnect;

		private ToolStripButton BnDownload;

		private ToolStripButton BnDelete;

		private ToolStripButton BnUpdate;

		private ToolStripButton BnAppAbout;

		private ToolStripButton BnPqLogo;

		private Label LbDeviceInfo;

		private LinkLabel LlbLanguage;

		private ToolStripStatusLabel LbStatusbar;

		/// <summary>
		/// The single device handle used by every read, write and clear call. Its port type is
		/// fixed to USB in the constructor, and its address is filled in from the connect dialog.
		/// </summary>
		private readonly HP23 mDevice = new HP23();

		/// <summary>
		/// When false, UpdateDlg disables the disconnect, download, delete and language controls,
		/// so the device actions cannot be started from the UI.
		/// </summary>
		private bool mIsConnected;

		private string mDevName;

		private string mDevSerNo;

		private string mDevVersion;

		private string mDevLanguage;

		public Form1()
		{
			// If InitializeComponent or UpdateDlg throws, the flag stays false and the finally
			// block disposes the partly built form before the exception leaves the constructor.
			bool initialized = false;
			try
			{
				this.InitializeComponent();
				this.mDevice.PortType = ePortType.USB;
				this.mDevice.PortAddress = string.Empty;
				this.mIsConnected = false;
				this.mDevName = string.Empty;
				this.mDevSerNo = string.Empty;
				this.mDevVersion = string.Empty;
				this.mDevLanguage = string.Empty;
				// Runs last, after the state fields are set, so the window opens showing the
				// disconnected state.
				this.UpdateDlg();
				initialized = true;
			}
			finally
			{
				if (!initialized)
				{
					base.Dispose(true);
				}
			}
		}

		private void DisposeComponents()
		{
			if (this.components != null)
			{
				this.components.Dispose();
			}
		}

		/// <summary>
		/// Refreshes the four mDev* strings with two reads, status info and then measurement, and
		/// returns false if either read throws ReadDataException. The fields are cleared first, so
		/// a failure part-way leaves only the values read before it; for example, the language can
		/// be set while the name stays empty.
		/// </summary>
		private bool GetDevInfo()
		{
			try
			{
				DeviceStatusInfo deviceStatusInfo = new DeviceStatusInfo();
				DeviceMeasurement deviceMeasurement = new DeviceMeasurement();
				this.mDevName = string.Empty;
				this.mDevSerNo = string.Empty;
				this.mDevVersion = string.Empty;
				this.mDevLanguage = string.Empty;
				IReadProperty readProp = deviceStatusInfo;
				this.mDevice.Read(ref readProp);
				// Spaces are removed from the language text before it is shown in the link label.
				this.mDevLanguage = deviceStatusInfo.Language.Replace(" ", "");
				readProp = deviceMeasurement;
				this.mDevice.Read(ref readProp);
				this.mDevName = deviceMeasurement.Description;
				this.mDevSerNo = deviceMeasurement.Serialnumber;
				this.mDevVersion = deviceMeasurement.Version;
			}
			catch (ReadDataException)
			{
				return false;
			}
			return true;
		}

		/// <summary>
		/// Only resets the local state; it makes no call to mDevice. The caller must run UpdateDlg
		/// afterwards to refresh the controls.
		/// </summary>
		private void Disconnect()
		{
			this.mIsConnected = false;
			this.mDevName = string.Empty;
			this.mDevSerNo = string.Empty;
			this.mDevVersion = string.Empty;
			this.mDevLanguage = string.Empty;
		}

		private void UpdateDlg()
		{
			this.LbDeviceInfo.Text = string.Format("{0}\n{1}\n{2}", this.mDevName, this.mDevSerNo, this.mDevVersion);
			this.LlbLanguage.Text = this.mDevLanguage;
			this.BnDisconnect.Enabled = this.mIsConnected;
			this.BnDownload.Enabled = this.mIsConnected;
			this.BnDelete.Enabled = this.mIsConnected;
			this.LlbLanguage.Enabled = this.mIsConnected;
			if (this.mIsConnected)
			{
				this.LbStatusbar.Text = "Connected";
				return;
			}
			this.LbStatusbar.Text = "Disconnected";
		}

		/// <summary>
		/// Overwrites DataStr rather than appending to it, so callers add the result to their own
		/// text after each call. Each log entry holds a Values array where Offset is the humidity
		/// slot and Offset + 1 the temperature slot. A negative value is written as "--.-", and the
		/// two derived columns are computed only from a non-negative humidity.
		/// </summary>
		private void FmtLoggData(ref string DataStr, DeviceMeasurement DevMeas, DeviceLogFile LogFile, int PrbNo, int Offset)
		{
			int entryNo = 1;
			DataStr = string.Format("{0}\t{1}\t{2}\r\n", DevMeas.Probe[PrbNo].ProbeDescription, DevMeas.Probe[PrbNo].ProbeSerialnumber, DevMeas.Probe[PrbNo].ProbeVersion);
			DataStr = DataStr + string.Format("n\tDate\tTime\tHumidity[{0}]\t[%M]\t[%CM]\tTemperature[{1}]\r\n", DevMeas.Probe[PrbNo].HumiUnit, DevMeas.Probe[PrbNo].TempUnit);
			foreach (DeviceLogFile.LoggEntry entry in LogFile.LoggData)
			{
				string dateText = entry.Time.ToString("dd.MM.yyyy");
				string timeText = entry.Time.ToString("HH:mm:ss");
				string humiText = "--.-";
				string moistureText = "--.-";
				string cmMoistureText = "--.-";
				string tempText = "--.-";
				if (entry.Values[Offset] >= 0.0)
				{
					humiText = string.Format("{0}", entry.Values[Offset]);
					// Worked example: a humidity of 50 gives 0.06 * 50 = 3.0, and 0.051449 * 9 +
					// 0.36 * 3 = 1.543041, which is written as 1.54.
					double moisture = 0.06 * entry.Values[Offset];
					double cmMoisture = 0.051449 * moisture * moisture + 0.36 * moisture;
					moisture = Math.Round(moisture, 2);
					moistureText = string.Format("{0}", moisture);
					cmMoisture = Math.Round(cmMoisture, 2);
					cmMoistureText = string.Format("{0}", cmMoisture);
				}
				if (entry.Values[Offset + 1] >= 0.0)
				{
					tempText = string.Format("{0}", entry.Values[Offset + 1]);
				}
				DataStr = DataStr + string.Format("{0}\t{1}\t{2}\t{3}\t{4}\t{5}\t{6}\r\n", entryNo, dateText, timeText, humiText, moistureText, cmMoistureText, tempText);
				entryNo++;
			}
			DataStr += "\r\n";
		}

		private void InitializeComponent()
		{
			ComponentResourceManager resources = new ComponentResourceManager(typeof(Form1));
			this.BnConnect = new ToolStripButton();
			this.BnDisconnect = new ToolStripButton();
			this.BnDownload = new ToolStripButton();
			this.BnDelete = new ToolStripButton();
			this.BnUpdate = new ToolStripButton();
			this.BnAppAbout = new ToolStripButton();
			this.BnPqLogo = new ToolStripButton();
			this.LbStatusbar = new ToolStripStatusLabel();
			this.LbDeviceInfo = new Label();
			this.LlbLanguage = new LinkLabel();
			ToolStrip toolStrip = new ToolStrip();
			ToolStripSeparator toolStripSeparator1 = new ToolStripSeparator();
			ToolStripSeparator toolStripSeparator2 = new ToolStripSeparator();
			Label staticText = new Label();
			StatusStrip statusStrip = new StatusStrip();
			PictureBox devicePic = new PictureBox();
			toolStrip.SuspendLayout();
			statusStrip.SuspendLayout();
			((ISupportInitialize)devicePic).BeginInit();
			base.SuspendLayout();
			toolStrip.BackColor = Color.Transparent;
			toolStrip.BackgroundImageLayout = ImageLayout.None;
			toolStrip.GripStyle = ToolStripGripStyle.Hidden;
			toolStrip.ImageScalingSize = new Size(32, 32);
			toolStrip.Items.AddRange(new ToolStripItem[]
			{
				this.BnConnect,
				this.BnDisconnect,
				toolStripSeparator1,
				this.BnDownload,
				this.BnDelete,
				toolStripSeparator2,
				this.BnUpdate,
				this.BnAppAbout,
				this.BnPqLogo
			});
			toolStrip.Location = new Point(0, 0);
			toolStrip.Name = "Toolbar";
			toolStrip.RenderMode = ToolStripRenderMode.System;
			toolStrip.Size = new Size(494, 45);
			toolStrip.TabIndex = 0;
			this.BnConnect.AutoSize = false;
			this.BnConnect.BackgroundImageLayout = ImageLayout.None;
			this.BnConnect.DisplayStyle = ToolStripItemDisplayStyle.Image;
			this.BnConnect.Image = (Image)resources.GetObject("BnConnect.Image");
			this.BnConnect.ImageTransparentColor = Color.Magenta;
			this.BnConnect.Name = "BnConnect";
			this.BnConnect.Size = new Size(36, 36);
			this.BnConnect.ToolTipText = "Connect Hygropin";
			this.BnConnect.Click += new EventHandler(this.BnConnect_Click);
			this.BnDisconnect.AutoSize = false;
			this.BnDisconnect.DisplayStyle = ToolStripItemDisplayStyle.Image;
			this.BnDisconnect.Image = (Image)resources.GetObject("BnDisconnect.Image");
			this.BnDisconnect.ImageTransparentColor = Color.Magenta;
			this.BnDisconnect.Name = "BnDisconnect";
			this.BnDisconnect.Size = new Size(36, 36);
			this.BnDisconnect.ToolTipText = "Disconnect Hygropin";
			this.BnDisconnect.Click += new EventHandler(this.BnDisconnect_Click);
			toolStripSeparator1.Name = "toolStripSeparator1";
			toolStripSeparator1.Size = new Size(6, 45);
			this.BnDownload.AutoSize = false;
			this.BnDownload.DisplayStyle = ToolStripItemDisplayStyle.Image;
			this.BnDownload.Image = (Image)resources.GetObject("BnDownload.Image");
			this.BnDownload.ImageTransparentColor = Color.Magenta;
			this.BnDownload.Name = "BnDownload";
			this.BnDownload.Size = new Size(36, 36);
			this.BnDownload.ToolTipText = "Download data";
			this.BnDownload.Click += new EventHandler(this.BnDownload_Click);
			this.BnDelete.AutoSize = false;
			this.BnDelete.DisplayStyle = ToolStripItemDisplayStyle.Image;
			this.BnDelete.Image = (Image)resources.GetObject("BnDelete.Image");
			this.BnDelete.ImageTransparentColor = Color.Magenta;
			this.BnDelete.Name = "BnDelete";
			this.BnDelete.Size = new Size(36, 36);
			this.BnDelete.ToolTipText = "Delete device memory";
			this.BnDelete.Click += new EventHandler(this.BnDelete_Click);
			toolStripSeparator2.Name = "toolStripSeparator2";
			toolStripSeparator2.Size = new Size(6, 45);
			this.BnUpdate.AutoSize = false;
			this.BnUpdate.BackColor = Color.Transparent;
			this.BnUpdate.BackgroundImageLayout = ImageLayout.None;
			this.BnUpdate.DisplayStyle = ToolStripItemDisplayStyle.Image;
			this.BnUpdate.Image = (Image)resources.GetObject("BnUpdate.Image");
			this.BnUpdate.ImageTransparentColor = Color.Magenta;
			this.BnUpdate.Name = "BnUpdate";
			this.BnUpdate.Size = new Size(36, 36);
			this.BnUpdate.ToolTipText = "Search for Hygrolink updates";
			this.BnUpdate.Click += new EventHandler(this.BnUpdate_Click);
			this.BnAppAbout.AutoSize = false;
			this.BnAppAbout.BackColor = Color.Transparent;
			this.BnAppAbout.BackgroundImageLayout = ImageLayout.None;
			this.BnAppAbout.DisplayStyle = ToolStripItemDisplayStyle.Image;
			this.BnAppAbout.Image = (Image)resources.GetObject("BnAppAbout.Image");
			this.BnAppAbout.ImageTransparentColor = Color.Magenta;
			this.BnAppAbout.Name = "BnAppAbout";
			this.BnAppAbout.Size = new Size(36, 36);
			this.BnAppAbout.ToolTipText = "About Hygrolink";
			this.BnAppAbout.Click += new EventHandler(this.BnAppAbout_Click);
			this.BnPqLogo.Alignment = ToolStripItemAlignment.Right;
			this.BnPqLogo.DisplayStyle = ToolStripItemDisplayStyle.Image;
			this.BnPqLogo.Image = (Image)resources.GetObject("BnPqLogo.Image");
			this.BnPqLogo.ImageScaling = ToolStripItemImageScaling.None;
			this.BnPqLogo.ImageTransparentColor = Color.Magenta;
			this.BnPqLogo.Name = "BnPqLogo";
			this.BnPqLogo.Size = new Size(204, 42);
			this.BnPqLogo.ToolTipText = "Go to www.melrebex.com";
			this.BnPqLogo.Click += new EventHandler(this.BnPqLogo_Click);
			staticText.Location = new Point(175, 50);
			staticText.Name = "StaticText";
			staticText.Size = new Size(60, 52);
			staticText.TabIndex = 10;
			staticText.Text = "Device:\r\nSerial:\r\nVersion:\r\nLanguage:";
			statusStrip.Items.AddRange(new ToolStripItem[]
			{
				this.LbStatusbar
			});
			statusStrip.Location = new Point(0, 153);
			statusStrip.Name = "StatusBar";
			statusStrip.Size = new Size(494, 22);
			statusStrip.SizingGrip = false;
			statusStrip.TabIndex = 10;
			this.LbStatusbar.DisplayStyle = ToolStripItemDisplayStyle.Text;
			this.LbStatusbar.Name = "LbStatusbar";
			this.LbStatusbar.Size = new Size(73, 17);
			this.LbStatusbar.Text = "Disconnected";
			devicePic.BackgroundImageLayout = ImageLayout.None;
			devicePic.Image = (Image)resources.GetObject("DevicePic.Image");
			devicePic.Location = new Point(0, 45);
			devicePic.Name = "DevicePic";
			devicePic.Size = new Size(170, 108);
			devicePic.SizeMode = PictureBoxSizeMode.Zoom;
			devicePic.TabIndex = 12;
			devicePic.TabStop = false;
			this.LbDeviceInfo.Location = new Point(235, 50);
			this.LbDeviceInfo.Name = "LbDeviceInfo";
			this.LbDeviceInfo.Size = new Size(100, 39);
			this.LbDeviceInfo.TabIndex = 10;
			this.LlbLanguage.Cursor = Cursors.Default;
			this.LlbLanguage.DisabledLinkColor = Color.Black;
			this.LlbLanguage.Enabled = false;
			this.LlbLanguage.Location = new Point(235, 89);
			this.LlbLanguage.Name = "LlbLanguage";
			this.LlbLanguage.Size = new Size(100, 13);
			this.LlbLanguage.TabIndex = 11;
			this.LlbLanguage.VisitedLinkColor = Color.Blue;
			this.LlbLanguage.LinkClicked += new LinkLabelLinkClickedEventHandler(this.LlbLanguage_LinkClicked);
			base.AutoScaleDimensions = new SizeF(6f, 13f);
			base.AutoScaleMode = AutoScaleMode.Font;
			this.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			base.ClientSize = new Size(494, 175);
			base.Controls.Add(devicePic);
			base.Controls.Add(this.LlbLanguage);
			base.Controls.Add(statusStrip);
			base.Controls.Add(this.LbDeviceInfo);
			base.Controls.Add(staticText);
			base.Controls.Add(toolStrip);
			base.FormBorderStyle = FormBorderStyle.FixedSingle;
			base.Icon = (Icon)resources.GetObject("$this.Icon");
			base.MaximizeBox = false;
			base.MinimizeBox = false;
			base.Name = "Form1";
			base.StartPosition = FormStartPosition.CenterScreen;
			this.Text = "MELREBEX Hygrolink";
			toolStrip.ResumeLayout(false);
			toolStrip.PerformLayout();
			statusStrip.ResumeLayout(false);
			statusStrip.PerformLayout();
			((ISupportInitialize)devicePic).EndInit();
			base.ResumeLayout(false);
			base.PerformLayout();
		}

		/// <summary>
		/// Shows the wait cursor and refreshes the window before the device search, which blocks
		/// the UI thread. UpdateDlg runs on every path before the dialog is disposed.
		/// </summary>
		private void BnConnect_Click(object sender, EventArgs e)
		{
			this.LbStatusbar.Text = "Search devices...";
			this.Cursor = Cursors.WaitCursor;
			this.Refresh();
			using (CConnectDlg connectDlg = new CConnectDlg())
			{
				if (!connectDlg.InitDlg())
				{
					MessageBox.Show(this, "No device found.\nPlease make sure the device is connected to your PC and switched on.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
					this.Disconnect();
					this.Cursor = Cursors.Default;
				}
				else
				{
					this.Cursor = Cursors.Default;
					DialogResult dialogResult = connectDlg.ShowDialog();
					if (dialogResult == DialogResult.OK)
					{
						this.mDevice.PortAddress = connectDlg.GetConPortAdr();
						this.LbStatusbar.Text = "Connecting...";
						this.mIsConnected = true;
					}
					// If the dialog is cancelled while a connection already exists, mIsConnected
					// is still true, so device info is read again from the previous port address.
					if (this.mIsConnected)
					{
						this.Refresh();
						if (!this.GetDevInfo())
						{
							MessageBox.Show(this, "Could not connect device.\nPlease make sure the device is connected to your PC and switched on.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
							this.mIsConnected = false;
						}
					}
				}
				this.UpdateDlg();
			}
		}

		private void BnDisconnect_Click(object sender, EventArgs e)
		{
			this.Disconnect();
			this.UpdateDlg();
		}

		/// <summary>
		/// Builds two texts that start from the same product and version header. logText collects
		/// the device info, the interval and the per-probe log tables, and batchText collects the
		/// device info and the batch tables. Both are then saved next to each other under one
		/// chosen file name.
		/// </summary>
		private void BnDownload_Click(object sender, EventArgs e)
		{
			IReadProperty readProp = null;
			string bothProbesData = null;
			string probe1Data = null;
			string probe2Data = null;
			StreamWriter streamWriter = null;
			// ProductVersion may use commas as separators, so they become dots before parsing, and
			// ToString(3) keeps only the first three parts.
			Version version = new Version(Application.ProductVersion.Replace(',', '.'));
			string logText = string.Format("{0}\tV{1}\r\n\r\n", Application.ProductName, version.ToString(3));
			string batchText = logText;
			DeviceMeasurement deviceMeasurement = new DeviceMeasurement();
			bool readOk = false;
			// The measurement read is tried up to three times. Failures on attempts 0 and 1 ask
			// whether to retry, and Cancel ends the download. A failure on attempt 2 disconnects
			// and ends the download.
			for (int attempt = 0; !readOk; attempt++)
			{
				readOk = true;
				try
				{
					readProp = deviceMeasurement;
					this.mDevice.Read(ref readProp);
				}
				catch (ReadDataException)
				{
					readOk = false;
					if (attempt < 2)
					{
						DialogResult dialogResult = MessageBox.Show(this, "Communication failed.\nRetry?", Application.ProductName, MessageBoxButtons.RetryCancel, MessageBoxIcon.Question);
						if (dialogResult == DialogResult.Cancel)
						{
							return;
						}
					}
					else
					{
						MessageBox.Show(this, "Communication failed.\nPlease reconnect device.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
						this.Disconnect();
						this.UpdateDlg();
						return;
					}
				}
			}
			string deviceInfo = string.Format("Device information:\r\nName\t{0}\r\nSerial no.\t{1}\r\nVersion\t{2}\r\n\r\n", deviceMeasurement.Description, deviceMeasurement.Serialnumber, deviceMeasurement.Version);
			logText = logText + deviceInfo;
			batchText += deviceInfo;
			this.LbStatusbar.Text = "Read log data...";
			this.Cursor = Cursors.WaitCursor;
			this.Refresh();
			DeviceStatusInfo deviceStatusInfo = new DeviceStatusInfo();
			DeviceLogFile deviceLogFile = new DeviceLogFile();
			try
			{
				// The log file's own status info is read first so its probe flags are known. The
				// device status supplies the log file size, which must be set before the log data
				// itself is read.
				readProp = deviceLogFile.StatusInfo;
				this.mDevice.Read(ref readProp);
				readProp = deviceStatusInfo;
				this.mDevice.Read(ref readProp);
				if (deviceLogFile.StatusInfo.Probe1 || deviceLogFile.StatusInfo.Probe2)
				{
					deviceLogFile.ReadFileSize = deviceStatusInfo.LoggFileSize;
					readProp = deviceLogFile;
					this.mDevice.Read(ref readProp);
				}
			}
			catch (ReadDataException)
			{
				// A read failure only shows a message; the code goes on with whatever LoggData
				// holds, and with nothing written when it is empty.
				MessageBox.Show(this, "Failed to read log data.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
			}
			if (deviceLogFile.LoggData.Count > 0)
			{
				TimeSpan intervall = deviceLogFile.StatusInfo.Intervall;
				logText = logText + string.Format("Interval\t{0}\r\n\r\n", intervall);
				// With both probes, probe 0 uses value slots 0 and 1 and probe 1 uses slots 2 and
				// 3. With a single probe, its values start at slot 0.
				if (deviceLogFile.StatusInfo.Probe1 && deviceLogFile.StatusInfo.Probe2)
				{
					this.FmtLoggData(ref bothProbesData, deviceMeasurement, deviceLogFile, 0, 0);
					logText += bothProbesData;
					this.FmtLoggData(ref bothProbesData, deviceMeasurement, deviceLogFile, 1, 2);
					logText += bothProbesData;
				}
				else if (deviceLogFile.StatusInfo.Probe1)
				{
					this.FmtLoggData(ref probe1Data, deviceMeasurement, deviceLogFile, 0, 0);
					logText += probe1Data;
				}
				else
				{
					this.FmtLoggData(ref probe2Data, deviceMeasurement, deviceLogFile, 1, 0);
					logText += probe2Data;
				}
			}
			this.LbStatusbar.Text = "Read data batches...";
			this.Refresh();
			DeviceBatchFile deviceBatchFile = new DeviceBatchFile();
			byte failedBatches = 0;
			bool noBatchData = true;
			// Reads the eight batches 0 to 7 through one reused batch object, re-reading its
			// status info before each batch. Batches are numbered from 1 in the output, and the
			// column units always come from probe 0.
			for (int i = 0; i <= 7; i++)
			{
				try
				{
					readProp = deviceBatchFile.StatusInfo;
					this.mDevice.Read(ref readProp);
					deviceBatchFile.BatchNumber = i;
					readProp = deviceBatchFile;
					this.mDevice.Read(ref readProp);
					if (deviceBatchFile.LoggData.Count > 0)
					{
						noBatchData = false;
						int entryNo = 1;
						batchText += string.Format("Batch {0}:\r\n", i + 1);
						batchText += string.Format("n\tDate\tTime\tHumidity[{0}]\t[%M]\t[%CM]\tTemperature[{1}]\r\n", deviceMeasurement.Probe[0].HumiUnit, deviceMeasurement.Probe[0].TempUnit);
						foreach (DeviceBatchFile.LoggEntry entry in deviceBatchFile.LoggData)
						{
							string dateText = entry.Time.ToString("dd.MM.yyyy");
							string timeText = entry.Time.ToString("HH:mm:ss");
							string humiText = "--.-";
							string moistureText = "--.-";
							string cmMoistureText = "--.-";
							string tempText = "--.-";
							if (entry.Humi >= 0.0)
							{
								humiText = string.Format("{0}", entry.Humi);
								double moisture = 0.06 * entry.Humi;
								double cmMoisture = 0.051449 * moisture * moisture + 0.36 * moisture;
								moisture = Math.Round(moisture, 2);
								moistureText = string.Format("{0}", moisture);
								cmMoisture = Math.Round(cmMoisture, 2);
								cmMoistureText = string.Format("{0}", cmMoisture);
							}
							if (entry.Temp >= 0.0)
							{
								tempText = string.Format("{0}", entry.Temp);
							}
							batchText += string.Format("{0}\t{1}\t{2}\t{3}\t{4}\t{5}\t{6}\r\n", entryNo, dateText, timeText, humiText, moistureText, cmMoistureText, tempText);
							entryNo++;
						}
						batchText += "\r\n";
					}
				}
				catch (ReadDataException)
				{
					// Sets bit i for a failed batch i. For example, failures in batches 0 and 3
					// give 9, which is reported below as Batch 1 and Batch 4.
					failedBatches |= (byte)(1 << i);
				}
			}
			if (noBatchData)
			{
				batchText += "No data saved\r\n";
			}
			if (failedBatches != 0)
			{
				byte bitMask = 1;
				string failedText = "Failed to read from:\n";
				// Walks bits 0 to 7 with a shifting mask and prints each set bit as j, its 1-based
				// batch number.
				for (int j = 1; j <= 8; j++)
				{
					if ((failedBatches & bitMask) != 0)
					{
						failedText += string.Format("Batch {0}\n", j);
					}
					bitMask <<= 1;
				}
				MessageBox.Show(this, failedText, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
			}
			this.LbStatusbar.Text = "Save data...";
			this.Cursor = Cursors.Default;
			this.Refresh();
			SaveFileDialog saveFileDialog = new SaveFileDialog();
			// The suggested name is a yyyyMMdd_HHmmss timestamp, an underscore and the device
			// description with its spaces removed, and the dialog starts in a data folder under
			// the program directory.
			string initialDirectory = Application.StartupPath + "\\data";
			string fileName = deviceMeasurement.Description;
			fileName = fileName.Replace(" ", "");
			DateTime now = DateTime.Now;
			fileName = string.Format("{0}_{1}", now.ToString("yyyyMMdd_HHmmss"), fileName);
			saveFileDialog.FileName = fileName;
			saveFileDialog.InitialDirectory = initialDirectory;
			saveFileDialog.Filter = "csv files (*.csv)|*.csv | txt files (*.txt)|*.txt";
			if (saveFileDialog.ShowDialog() == DialogResult.OK)
			{
				FileStream fileStream = null;
				// The chosen extension gets a suffix inserted before it, so a chosen "x.csv" is
				// saved as "x_log.csv" and later as "x_bat.csv".
				int extensionPos = saveFileDialog.FileName.LastIndexOf('.');
				string extension = saveFileDialog.FileName.Substring(extensionPos);
				string path = saveFileDialog.FileName.Replace(extension, string.Format("_log{0}", extension));
				try
				{
					try
					{
						fileStream = new FileStream(path, FileMode.Create, FileAccess.Write);
						// Both files are written as UTF-16 (Encoding.Unicode).
						streamWriter = new StreamWriter(fileStream, Encoding.Unicode);
						streamWriter.Write(logText);
					}
					catch (Exception ex)
					{
						// The error message names the file picked in the dialog, not the suffixed
						// path that failed.
						int separatorPos = saveFileDialog.FileName.LastIndexOf('\\');
						fileName = saveFileDialog.FileName.Substring(separatorPos + 1);
						string errorText = string.Format("Unable to save {0}", fileName);
						MessageBox.Show(this, string.Format("{0}\n{1}", errorText, ex.Message), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Hand);
					}
				}
				finally
				{
					// The writer and stream are closed here and then reset to null, so the second
					// file's finally block only sees objects opened for that file.
					if (streamWriter != null)
					{
						streamWriter.Close();
					}
					if (fileStream != null)
					{
						fileStream.Close();
					}
					streamWriter = null;
					fileStream = null;
				}
				path = saveFileDialog.FileName.Replace(extension, string.Format("_bat{0}", extension));
				try
				{
					try
					{
						fileStream = new FileStream(path, FileMode.Create, FileAccess.Write);
						streamWriter = new StreamWriter(fileStream, Encoding.Unicode);
						streamWriter.Write(batchText);
					}
					catch (Exception ex)
					{
						int separatorPos = saveFileDialog.FileName.LastIndexOf('\\');
						fileName = saveFileDialog.FileName.Substring(separatorPos + 1);
						string errorText = string.Format("Unable to save {0}", fileName);
						MessageBox.Show(this, string.Format("{0}\n{1}", errorText, ex.Message), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Hand);
					}
				}
				finally
				{
					if (streamWriter != null)
					{
						streamWriter.Close();
					}
					if (fileStream != null)
					{
						fileStream.Close();
					}
					streamWriter = null;
					fileStream = null;
				}
			}
			// Restores the status bar text, because the download may end with it still showing
			// "Save data...".
			this.UpdateDlg();
		}

		/// <summary>
		/// Runs only after a Yes answer, and tries all eight batches even after one fails. Any
		/// number of failures is reported in a single message at the end.
		/// </summary>
		private void BnDelete_Click(object sender, EventArgs e)
		{
			bool clearFailed = false;
			DialogResult dialogResult = MessageBox.Show(this, "Do you really want to clear all data batches on the device?", Application.ProductName, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question);
			if (dialogResult == DialogResult.Yes)
			{
				for (int i = 0; i < 8; i++)
				{
					try
					{
						this.mDevice.ClearBatch(i);
					}
					catch (ReadDataException)
					{
						clearFailed = true;
					}
				}
			}
			if (clearFailed)
			{
				MessageBox.Show(this, "Failed to clear data in one or more data batches.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
			}
		}

		/// <summary>
		/// When the update wizard returns true, the main form is closed after the updater is
		/// disposed.
		/// </summary>
		private void BnUpdate_Click(object sender, EventArgs e)
		{
			ManagedAutoUpdate managedAutoUpdate = new ManagedAutoUpdate();
			if (managedAutoUpdate.ShowWizzard(this.Handle, Application.ProductName, false))
			{
				managedAutoUpdate.Dispose();
				base.Close();
			}
			managedAutoUpdate.Dispose();
		}

		private void BnAppAbout_Click(object sender, EventArgs e)
		{
			CAppAboutDlg aboutDlg = new CAppAboutDlg();
			aboutDlg.ShowDialog();
			aboutDlg.Dispose();
		}

		/// <summary>
		/// Any exception from opening the web page is swallowed, so a failure to launch a browser
		/// is silent.
		/// </summary>
		private void BnPqLogo_Click(object sender, EventArgs e)
		{
			try
			{
				System.Diagnostics.Process.Start("http://www.melrebex.com/");
			}
			catch (Exception)
			{
			}
		}

		private void LlbLanguage_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
		{
			// The language folder is chosen by device version: "V1.0b" opens the V1.1 subfolder,
			// and any other version opens V2.1.
			string path = Application.StartupPath + "\\languages";
			string devVersion = this.mDevVersion.Replace(" ", "");
			if (devVersion == "V1.0b")
			{
				path += "\\V1.1";
			}
			else
			{
				path += "\\V2.1";
			}
			OpenFileDialog openFileDialog = new OpenFileDialog();
			openFileDialog.InitialDirectory = path;
			openFileDialog.Filter = "lng files (*.lng)|*.lng";
			if (openFileDialog.ShowDialog() == DialogResult.OK)
			{
				object languageData = new HP23LanguageData();
				path = openFileDialog.FileName;
				int extensionPos = path.IndexOf(".lng", StringComparison.OrdinalIgnoreCase);
				// Takes the four characters just before ".lng" as the file's version, so a file
				// named "German_V2.1.lng" yields "V2.1". A "V1.0b" device accepts only "V1.1"
				// files, and any other device rejects "V1.1" files.
				string fileVersion = path.Substring(extensionPos - 4, 4);
				if (devVersion == "V1.0b" && fileVersion != "V1.1")
				{
					MessageBox.Show(this, "Invalid language file for this device version.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
				}
				else if (devVersion != "V1.0b" && fileVersion == "V1.1")
				{
					MessageBox.Show(this, "Invalid language file for this device version.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
				}
				else
				{
					try
					{
						this.LbStatusbar.Text = "Download...";
						this.Cursor = Cursors.WaitCursor;
						this.Refresh();
						// Loads the file into the HP23LanguageData object, writes it to the device
						// and then reads the device info again so the language label shows the new
						// setting. If that re-read fails, the form disconnects.
						Tools.LoadFromXML(path, ref languageData);
						IWriteProperty writeProp = (IWriteProperty)languageData;
						this.mDevice.Write(ref writeProp);
						if (!this.GetDevInfo())
						{
							MessageBox.Show(this, "Failed to read device information", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
							this.Disconnect();
						}
					}
					catch (Exception)
					{
						MessageBox.Show(this, "Failed to download language setup.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
					}
				}
				// The cursor is restored and the controls are refreshed whether the file was
				// rejected, written or failed.
				this.Cursor = Cursors.Default;
				this.UpdateDlg();
			}
		}

		/// <summary>
		/// With disposing true, the designer components are disposed first, and the finally block
		/// still disposes the base form if that throws.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				try
				{
					this.DisposeComponents();
				}
				finally
				{
					base.Dispose(true);
				}
			}
			else
			{
				base.Dispose(false);
			}
		}
	}
}
