using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace Hygrolink
{
	public class CAppAboutDlg : Form
	{
		private Container components;

		private Button BnOK;

		private GroupBox GbFileDescription;

		private Label LbVersion;

		private Label LbRelease;

		private Label LbBuild;

		private Label LbComments;

		private Label LbCopyright;

		public CAppAboutDlg()
		{
			FileVersionInfo fileVersionInfo = null;
			string fileName = null;
			bool flag = false;
			// If any step below throws, the finally releases the partly built form before the
			// exception leaves the constructor.
			try
			{
				InitializeComponent();
				fileName = Application.ExecutablePath;
				fileVersionInfo = FileVersionInfo.GetVersionInfo(fileName);
				GbFileDescription.Text = fileVersionInfo.ProductName;
				// Only major and minor form the version; build and private parts fill the Release
				// and Build labels.
				LbVersion.Text = $"{fileVersionInfo.ProductMajorPart}.{fileVersionInfo.ProductMinorPart}";
				LbRelease.Text = fileVersionInfo.ProductBuildPart.ToString();
				LbBuild.Text = fileVersionInfo.ProductPrivatePart.ToString();
				LbComments.Text = fileVersionInfo.Comments;
				LbCopyright.Text = fileVersionInfo.LegalCopyright;
				flag = true;
			}
			finally
			{
				if (!flag)
				{
					// Calls the base directly because the override is not needed for a form that
					// never finished construction.
					base.Dispose(true);
				}
			}
		}

		private void DisposeComponents()
		{
			if (components != null)
			{
				IDisposable obj = components;
				obj.Dispose();
			}
		}

		private void InitializeComponent()
		{
			GroupBox groupBox = null;
			GroupBox groupBox2 = null;
			Label label = null;
			Label label2 = null;
			Label label3 = null;
			BnOK = new Button();
			LbCopyright = new Label();
			LbComments = new Label();
			GbFileDescription = new GroupBox();
			LbBuild = new Label();
			LbRelease = new Label();
			LbVersion = new Label();
			groupBox = new GroupBox();
			groupBox2 = new GroupBox();
			label3 = new Label();
			label2 = new Label();
			label = new Label();
			groupBox.SuspendLayout();
			groupBox2.SuspendLayout();
			GbFileDescription.SuspendLayout();
			SuspendLayout();
			groupBox.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			groupBox.CausesValidation = false;
			groupBox.Controls.Add(BnOK);
			groupBox.Controls.Add(groupBox2);
			groupBox.Controls.Add(GbFileDescription);
			groupBox.Location = new Point(3, 0);
			groupBox.Name = "GroupBox1";
			groupBox.Size = new Size(268, 155);
			groupBox.TabIndex = 1;
			groupBox.TabStop = false;
			BnOK.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			BnOK.Location = new Point(176, 12);
			BnOK.Name = "BnOK";
			BnOK.Size = new Size(80, 25);
			BnOK.TabIndex = 1;
			BnOK.Text = "OK";
			BnOK.UseVisualStyleBackColor = true;
			BnOK.Click += new EventHandler(BnOK_Click);
			groupBox2.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			groupBox2.Controls.Add(LbCopyright);
			groupBox2.Controls.Add(LbComments);
			groupBox2.Location = new Point(6, 82);
			groupBox2.Name = "GroupBox3";
			groupBox2.Size = new Size(256, 65);
			groupBox2.TabIndex = 1;
			groupBox2.TabStop = false;
			LbCopyright.CausesValidation = false;
			LbCopyright.Location = new Point(3, 44);
			LbCopyright.Name = "LbCopyright";
			LbCopyright.Size = new Size(241, 15);
			LbCopyright.TabIndex = 1;
			LbCopyright.Text = "[Copyright]";
			LbComments.CausesValidation = false;
			LbComments.Location = new Point(3, 11);
			LbComments.Name = "LbComments";
			LbComments.Size = new Size(241, 30);
			LbComments.TabIndex = 0;
			LbComments.Text = "[Comments]";
			GbFileDescription.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			GbFileDescription.Controls.Add(LbBuild);
			GbFileDescription.Controls.Add(LbRelease);
			GbFileDescription.Controls.Add(LbVersion);
			GbFileDescription.Controls.Add(label3);
			GbFileDescription.Controls.Add(label2);
			GbFileDescription.Controls.Add(label);
			GbFileDescription.Location = new Point(6, 7);
			GbFileDescription.Name = "GbFileDescription";
			GbFileDescription.Size = new Size(160, 75);
			GbFileDescription.TabIndex = 0;
			GbFileDescription.TabStop = false;
			GbFileDescription.Text = "[File description]";
			LbBuild.CausesValidation = false;
			LbBuild.Location = new Point(100, 53);
			LbBuild.Name = "LbBuild";
			LbBuild.Size = new Size(55, 15);
			LbBuild.TabIndex = 6;
			LbBuild.Text = "[Build]";
			LbBuild.TextAlign = ContentAlignment.TopRight;
			LbRelease.CausesValidation = false;
			LbRelease.Location = new Point(100, 35);
			LbRelease.Name = "LbRelease";
			LbRelease.Size = new Size(55, 15);
			LbRelease.TabIndex = 5;
			LbRelease.Text = "[Release]";
			LbRelease.TextAlign = ContentAlignment.TopRight;
			LbVersion.CausesValidation = false;
			LbVersion.Location = new Point(100, 17);
			LbVersion.Name = "LbVersion";
			LbVersion.RightToLeft = RightToLeft.No;
			LbVersion.Size = new Size(55, 15);
			LbVersion.TabIndex = 4;
			LbVersion.Text = "[Version]";
			LbVersion.TextAlign = ContentAlignment.TopRight;
			label3.CausesValidation = false;
			label3.Location = new Point(55, 53);
			label3.Name = "StaticText3";
			label3.Size = new Size(50, 15);
			label3.TabIndex = 3;
			label3.Text = "Build:";
			label2.CausesValidation = false;
			label2.Location = new Point(55, 35);
			label2.Name = "StaticText2";
			label2.Size = new Size(50, 15);
			label2.TabIndex = 2;
			label2.Text = "Release:";
			label.CausesValidation = false;
			label.Location = new Point(55, 17);
			label.Name = "StaticText1";
			label.Size = new Size(50, 15);
			label.TabIndex = 1;
			label.Text = "Version:";
			AcceptButton = BnOK;
			AutoScaleDimensions = new SizeF(6f, 13f);
			AutoScaleMode = AutoScaleMode.Font;
			AutoSizeMode = AutoSizeMode.GrowAndShrink;
			CausesValidation = false;
			ClientSize = new Size(274, 160);
			Controls.Add(groupBox);
			FormBorderStyle = FormBorderStyle.FixedDialog;
			MaximizeBox = false;
			MinimizeBox = false;
			Name = "CAppAboutDlg";
			ShowIcon = false;
			ShowInTaskbar = false;
			SizeGripStyle = SizeGripStyle.Hide;
			StartPosition = FormStartPosition.CenterParent;
			Text = "About Hygrolink";
			groupBox.ResumeLayout(false);
			groupBox2.ResumeLayout(false);
			GbFileDescription.ResumeLayout(false);
			ResumeLayout(false);
		}

		private void BnOK_Click(object sender, EventArgs e)
		{
			Close();
		}

		protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			if (disposing)
			{
				try
				{
					DisposeComponents();
				}
				finally
				{
					// Runs even if releasing the components throws.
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
