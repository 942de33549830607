/*
 * Displays an about box whose group caption and labels are filled from the running executable's
 * file version resource, replacing the bracketed placeholder texts set during layout. The OK
 * button, which is also the accept button, closes it.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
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
			// Stays false if any step throws, so the finally block disposes the half-built form
			// before the exception propagates.
			bool initialized = false;
			try
			{
				InitializeComponent();
				FileVersionInfo fileVersionInfo = FileVersionInfo.GetVersionInfo(Application.ExecutablePath);
				GbFileDescription.Text = fileVersionInfo.ProductName;
				LbVersion.Text = $"{fileVersionInfo.ProductMajorPart}.{fileVersionInfo.ProductMinorPart}";
				LbRelease.Text = fileVersionInfo.ProductBuildPart.ToString();
				LbBuild.Text = fileVersionInfo.ProductPrivatePart.ToString();
				LbComments.Text = fileVersionInfo.Comments;
				LbCopyright.Text = fileVersionInfo.LegalCopyright;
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
			if (components != null)
			{
				components.Dispose();
			}
		}

		private void InitializeComponent()
		{
			BnOK = new Button();
			LbCopyright = new Label();
			LbComments = new Label();
			GbFileDescription = new GroupBox();
			LbBuild = new Label();
			LbRelease = new Label();
			LbVersion = new Label();
			GroupBox groupBox1 = new GroupBox();
			GroupBox groupBox3 = new GroupBox();
			Label staticText3 = new Label();
			Label staticText2 = new Label();
			Label staticText1 = new Label();
			groupBox1.SuspendLayout();
			groupBox3.SuspendLayout();
			GbFileDescription.SuspendLayout();
			SuspendLayout();
			groupBox1.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			groupBox1.CausesValidation = false;
			groupBox1.Controls.Add(BnOK);
			groupBox1.Controls.Add(groupBox3);
			groupBox1.Controls.Add(GbFileDescription);
			groupBox1.Location = new Point(3, 0);
			groupBox1.Name = "GroupBox1";
			groupBox1.Size = new Size(268, 155);
			groupBox1.TabIndex = 1;
			groupBox1.TabStop = false;
			BnOK.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			BnOK.Location = new Point(176, 12);
			BnOK.Name = "BnOK";
			BnOK.Size = new Size(80, 25);
			BnOK.TabIndex = 1;
			BnOK.Text = "OK";
			BnOK.UseVisualStyleBackColor = true;
			BnOK.Click += new EventHandler(BnOK_Click);
			groupBox3.AutoSizeMode = AutoSizeMode.GrowAndShrink;
			groupBox3.Controls.Add(LbCopyright);
			groupBox3.Controls.Add(LbComments);
			groupBox3.Location = new Point(6, 82);
			groupBox3.Name = "GroupBox3";
			groupBox3.Size = new Size(256, 65);
			groupBox3.TabIndex = 1;
			groupBox3.TabStop = false;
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
			GbFileDescription.Controls.Add(staticText3);
			GbFileDescription.Controls.Add(staticText2);
			GbFileDescription.Controls.Add(staticText1);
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
			staticText3.CausesValidation = false;
			staticText3.Location = new Point(55, 53);
			staticText3.Name = "StaticText3";
			staticText3.Size = new Size(50, 15);
			staticText3.TabIndex = 3;
			staticText3.Text = "Build:";
			staticText2.CausesValidation = false;
			staticText2.Location = new Point(55, 35);
			staticText2.Name = "StaticText2";
			staticText2.Size = new Size(50, 15);
			staticText2.TabIndex = 2;
			staticText2.Text = "Release:";
			staticText1.CausesValidation = false;
			staticText1.Location = new Point(55, 17);
			staticText1.Name = "StaticText1";
			staticText1.Size = new Size(50, 15);
			staticText1.TabIndex = 1;
			staticText1.Text = "Version:";
			AcceptButton = BnOK;
			AutoScaleDimensions = new SizeF(6f, 13f);
			AutoScaleMode = AutoScaleMode.Font;
			AutoSizeMode = AutoSizeMode.GrowAndShrink;
			CausesValidation = false;
			ClientSize = new Size(274, 160);
			Controls.Add(groupBox1);
			FormBorderStyle = FormBorderStyle.FixedDialog;
			MaximizeBox = false;
			MinimizeBox = false;
			Name = "CAppAboutDlg";
			ShowIcon = false;
			ShowInTaskbar = false;
			SizeGripStyle = SizeGripStyle.Hide;
			StartPosition = FormStartPosition.CenterParent;
			Text = "About Hygrolink";
			groupBox1.ResumeLayout(false);
			groupBox3.ResumeLayout(false);
			GbFileDescription.ResumeLayout(false);
			ResumeLayout(false);
		}

		private void BnOK_Click(object sender, EventArgs e)
		{
			Close();
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				// Base disposal still runs if releasing the components throws.
				try
				{
					DisposeComponents();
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
