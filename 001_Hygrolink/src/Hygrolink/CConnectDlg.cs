/*
 * Shows a modal dialog that finds the devices answering on USB ports and returns the port address
 * of the one the user picks. InitDlg must run before the dialog is shown. It probes each port, may
 * write corrected properties back to the device, adds one combo entry per device that answers, and
 * stores that port at the same index in mActivePorts. Connect maps the selected index back to its
 * port, and GetConPortAdr then returns it; it stays empty after Cancel.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using Tellavan;
using Tellavan.HP23;

namespace Hygrolink
{
    public class CConnectDlg : System.Windows.Forms.Form
    {
    private System.ComponentModel.Container components = null;
    private System.Windows.Forms.Button BnConnect;
    private System.Windows.Forms.Button BnCancel;
    private System.Windows.Forms.ComboBox CbDevSelect;

    private readonly HP23 mDevice;
    /// <summary>
    /// Sized for every port found, but only the first entries are filled, one per combo item and in
    /// the same order; the slots after them stay null.
    /// </summary>
    private string[] mActivePorts;
    private String mConPortAdr;
 
    public CConnectDlg() : base()
    {
       mDevice = new HP23();
       try
       {
          InitializeComponent();			
 
          mDevice.PortType = ePortType.USB;
          mDevice.PortAddress = String.Empty;
          mActivePorts = null;
          mConPortAdr = string.Empty;
       }
       catch  // destroy any partially created object...
       {
          // Releases the partly built form before rethrowing, so a failed constructor does not
          // leave window resources behind.
          base.Dispose(true);
          throw;
       }
    }

    // --------------------------------
       public bool InitDlg()
       {   //View dlg elements according to available devices          
          IReadProperty pp = null;

          String[] tPorts = Tools.GetAvailableUSBPorts();
          if (tPorts == null) return false;

          HP23Properties tP = new HP23Properties();
          DeviceMeasurement tM = new DeviceMeasurement();

          mActivePorts = new string[tPorts.Length];
          
          String devTyp, devName=null;
          short i,j;
          // j counts only ports that answered. For ports A, B and C where B throws, the combo
          // holds entries for A and C, and mActivePorts is [A, C, null].
          for (i=0, j=0; i < tPorts.Length;i++)
          {
             mDevice.PortAddress = tPorts[i];
             try
             {
                Boolean mod=false;
                pp = tP;
                mDevice.Read(ref pp);
                // Spaces are stripped before the comparison, so a description of "HP 23" also
                // matches "HP23".
                devTyp = tP.Description.Replace(" ","");
                if (devTyp == "HP23")
                {
                   tP.Description = "Hygropin";
                   mod = true;
                }
                // This is an exact float comparison, so any other stored value triggers a
                // write-back.
                if (tP.DeltaTTrend != 0.2f)
                {
                   tP.DeltaTTrend = 0.2f;
                   mod = true;
                }
                // The device is written only when a property changed. A ReadDataException or
                // WriteDataException drops this port from the list.
                if (mod)
                {
                   IWriteProperty wp = tP;
                   mDevice.Write(ref wp);
                }
                pp = tM;
                mDevice.Read(ref pp);
                devTyp = tM.Description.Replace(" ","");
                devName = String.Format("{0}, Ser. no.: {1}",devTyp,tM.Serialnumber);

                CbDevSelect.Items.Add(devName);

                mActivePorts[j] = tPorts[i];
                j++;
             }
             catch (ReadDataException)
             {
             }
             catch (WriteDataException)
             {
             }
          }
          if (CbDevSelect.Items.Count > 0)
          {
             // Preselects the entry added last.
             CbDevSelect.SelectedItem = devName;
          }
          else
          {
             return false;
          }

          // Connect stays disabled from the designer until a device is listed, so the click
          // handler always has a valid index.
          BnConnect.Enabled=true;

          return true;
       }
    // --------------------------------
    public String GetConPortAdr()
    {
       return mConPortAdr;
    }


    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    private void InitializeComponent()
    {
           System.Drawing.Point tp = new System.Drawing.Point();
           this.BnConnect = new System.Windows.Forms.Button();
           this.BnCancel = new System.Windows.Forms.Button();
           this.CbDevSelect = new System.Windows.Forms.ComboBox();
           this.SuspendLayout();
           // 
           // BnConnect
           // 
           this.BnConnect.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
           this.BnConnect.Enabled=false;
           tp.X=12;
           tp.Y=44;
           this.BnConnect.Location = tp;
           this.BnConnect.Name = "BnConnect";
           this.BnConnect.Size = new System.Drawing.Size(80, 40);
           this.BnConnect.TabIndex = 0;
           this.BnConnect.Text = "Connect";
           this.BnConnect.UseVisualStyleBackColor = true;
           this.BnConnect.Click += new System.EventHandler(this.BnConnect_Click);
           // 
           // BnCancel
           // 
           this.BnCancel.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
           this.BnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
           tp.X=200;
           tp.Y=44;
           this.BnCancel.Location = tp;
           this.BnCancel.Name = "BnCancel";
           this.BnCancel.Size = new System.Drawing.Size(80, 40);
           this.BnCancel.TabIndex = 0;
           this.BnCancel.Text = "Cancel";
           this.BnCancel.UseVisualStyleBackColor = true;
           this.BnCancel.Click += new System.EventHandler(this.BnCancel_Click);
           // 
           // cbDevSelect
           // 
           this.CbDevSelect.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
           this.CbDevSelect.FormattingEnabled = true;
           tp.X=12;
           tp.Y=12;
           this.CbDevSelect.Location = tp;
           this.CbDevSelect.Name = "CbDevSelect";
           this.CbDevSelect.Size = new System.Drawing.Size(268, 21);
           this.CbDevSelect.TabIndex = 2;
           // 
           // CConnectDlg
           // 
           this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
           this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
           this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
           this.CausesValidation = false;
           this.ClientSize = new System.Drawing.Size(292, 93);
           this.Controls.Add(this.CbDevSelect);
           this.Controls.Add(this.BnCancel);
           this.Controls.Add(this.BnConnect);
           this.MaximizeBox = false;
           this.MinimizeBox = false;
           this.Name = "CConnectDlg";
           this.ShowIcon = false;
           this.ShowInTaskbar = false;
           this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
           this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
           this.Text = "Connect Hygropin";
           this.ResumeLayout(false);

    }

    
        private void BnConnect_Click(object sender, EventArgs e)
        {
            // The selected index maps directly into mActivePorts because both were filled in step.
            mConPortAdr = mActivePorts[CbDevSelect.SelectedIndex];                

            DialogResult = DialogResult.OK;
        }
        

        private void BnCancel_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
        }

        /// Clean up any resources being used.
        protected override void Dispose( bool disposing )
        {
           if( disposing )
           {
              try
              {
                 if( components != null )
                    components.Dispose();
              }
              finally
              {
                 base.Dispose( disposing );
              }
           }
           else
           {
              base.Dispose( disposing );
           }
        }
        
    }
}
