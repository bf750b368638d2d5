/*
 * Shows a fixed-size dialog with a message, a product name and four caption-and-link pairs, all
 * texts drawn from LicenseKeyStore by index. Clicking a link opens an address from the same store
 * through ShellFolderApi.OpenUrl.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace NativeInterop 
{
	internal class LinksForm : Form
	{
		private Label headingLabel;
		private Label productLabel;
		private Label messageLabel;
		private Label upperLeftLabel;
		private Label lowerLeftLabel;
		private Label lowerRightLabel;
		private Label upperRightLabel;
		private LinkLabel upperLeftLink;
		private LinkLabel upperRightLink;
		private LinkLabel lowerRightLink;
		private LinkLabel lowerLeftLink;
		private System.ComponentModel.Container components = null;

		public LinksForm()
		{
			InitializeComponent();
		}

		/// <summary>
		/// Replaces the designer texts of the message and product labels, so it must run after
		/// InitializeComponent.
		/// </summary>
		internal LinksForm( string message )
		{
			InitializeComponent();
			messageLabel.Text = message;
			productLabel.Text = LicenseKeyStore.GetString( 923 );
		}

		protected override void Dispose( bool disposing )
		{
			if( disposing )
				if ( components != null )
					components.Dispose();
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		private void InitializeComponent()
		{
			this.headingLabel = new System.Windows.Forms.Label();
			this.productLabel = new System.Windows.Forms.Label();
			this.messageLabel = new System.Windows.Forms.Label();
			this.upperLeftLabel = new System.Windows.Forms.Label();
			this.lowerLeftLabel = new System.Windows.Forms.Label();
			this.lowerRightLabel = new System.Windows.Forms.Label();
			this.upperRightLabel = new System.Windows.Forms.Label();
			this.upperLeftLink = new System.Windows.Forms.LinkLabel();
			this.upperRightLink = new System.Windows.Forms.LinkLabel();
			this.lowerRightLink = new System.Windows.Forms.LinkLabel();
			this.lowerLeftLink = new System.Windows.Forms.LinkLabel();
			this.SuspendLayout();
			this.headingLabel.Font = new System.Drawing.Font(LicenseKeyStore.GetString(1), 7.8F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.headingLabel.Location = new System.Drawing.Point(12, 11);
			this.headingLabel.Name = LicenseKeyStore.GetString(42);
			this.headingLabel.Size = new System.Drawing.Size(345, 33);
			this.headingLabel.TabIndex = 0;
			this.headingLabel.Text = LicenseKeyStore.GetString(55);
			this.productLabel.Font = new System.Drawing.Font(LicenseKeyStore.GetString(1), 7.8F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
			this.productLabel.Location = new System.Drawing.Point(425, 11);
			this.productLabel.Name = LicenseKeyStore.GetString(150);
			this.productLabel.Size = new System.Drawing.Size(210, 33);
			this.productLabel.TabIndex = 0;
			this.productLabel.Text = LicenseKeyStore.GetString(173);
			this.productLabel.TextAlign = System.Drawing.ContentAlignment.TopRight;
			this.messageLabel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
			this.messageLabel.Location = new System.Drawing.Point(15, 44);
			this.messageLabel.Name = LicenseKeyStore.GetString(192);
			this.messageLabel.Size = new System.Drawing.Size(620, 140);
			this.messageLabel.TabIndex = 1;
			this.messageLabel.Text = LicenseKeyStore.GetString(213);
			this.upperLeftLabel.Location = new System.Drawing.Point(42, 184);
			this.upperLeftLabel.Name = LicenseKeyStore.GetString(226);
			this.upperLeftLabel.Size = new System.Drawing.Size(246, 27);
			this.upperLeftLabel.TabIndex = 0;
			this.upperLeftLabel.Text = LicenseKeyStore.GetString(239);
			this.upperLeftLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			this.lowerLeftLabel.Location = new System.Drawing.Point(42, 259);
			this.lowerLeftLabel.Name = LicenseKeyStore.GetString(260);
			this.lowerLeftLabel.Size = new System.Drawing.Size(246, 27);
			this.lowerLeftLabel.TabIndex = 0;
			this.lowerLeftLabel.Text = LicenseKeyStore.GetString(273);
			this.lowerLeftLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			this.lowerRightLabel.Location = new System.Drawing.Point(352, 259);
			this.lowerRightLabel.Name = LicenseKeyStore.GetString(320);
			this.lowerRightLabel.Size = new System.Drawing.Size(246, 27);
			this.lowerRightLabel.TabIndex = 0;
			this.lowerRightLabel.Text = LicenseKeyStore.GetString(333);
			this.lowerRightLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			this.upperRightLabel.Location = new System.Drawing.Point(352, 184);
			this.upperRightLabel.Name = LicenseKeyStore.GetString(356);
			this.upperRightLabel.Size = new System.Drawing.Size(246, 27);
			this.upperRightLabel.TabIndex = 0;
			this.upperRightLabel.Text = LicenseKeyStore.GetString(369);
			this.upperRightLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			this.upperLeftLink.Location = new System.Drawing.Point(42, 211);
			this.upperLeftLink.Name = LicenseKeyStore.GetString(406);
			this.upperLeftLink.Size = new System.Drawing.Size(246, 27);
			this.upperLeftLink.TabIndex = 2;
			this.upperLeftLink.TabStop = true;
			this.upperLeftLink.Text = LicenseKeyStore.GetString(427);
			this.upperLeftLink.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			this.upperLeftLink.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.upperLeftLink_LinkClicked);
			this.upperRightLink.Location = new System.Drawing.Point(352, 211);
			this.upperRightLink.Name = LicenseKeyStore.GetString(470);
			this.upperRightLink.Size = new System.Drawing.Size(246, 27);
			this.upperRightLink.TabIndex = 2;
			this.upperRightLink.TabStop = true;
			this.upperRightLink.Text = LicenseKeyStore.GetString(491);
			this.upperRightLink.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			this.upperRightLink.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.upperRightLink_LinkClicked);
			this.lowerRightLink.Location = new System.Drawing.Point(352, 286);
			this.lowerRightLink.Name = LicenseKeyStore.GetString(558);
			this.lowerRightLink.Size = new System.Drawing.Size(246, 27);
			this.lowerRightLink.TabIndex = 2;
			this.lowerRightLink.TabStop = true;
			this.lowerRightLink.Text = LicenseKeyStore.GetString(581);
			this.lowerRightLink.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			this.lowerRightLink.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.lowerRightLink_LinkClicked);
			this.lowerLeftLink.Location = new System.Drawing.Point(42, 286);
			this.lowerLeftLink.Name = LicenseKeyStore.GetString(650);
			this.lowerLeftLink.Size = new System.Drawing.Size(246, 26);
			this.lowerLeftLink.TabIndex = 2;
			this.lowerLeftLink.TabStop = true;
			this.lowerLeftLink.Text = LicenseKeyStore.GetString(673);
			this.lowerLeftLink.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			this.lowerLeftLink.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.lowerLeftLink_LinkClicked);
			this.AutoScaleBaseSize = new System.Drawing.Size( 6, 15 );
			this.ClientSize = new System.Drawing.Size(647, 328);
			this.Controls.AddRange(new System.Windows.Forms.Control[] {
																		  this.lowerLeftLink,
																		  this.lowerRightLink,
																		  this.upperRightLink,
																		  this.upperLeftLink,
																		  this.messageLabel,
																		  this.upperRightLabel,
																		  this.lowerRightLabel,
																		  this.lowerLeftLabel,
																		  this.upperLeftLabel,
																		  this.productLabel,
																		  this.headingLabel});
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
			this.Name = LicenseKeyStore.GetString(736);
			this.Text = LicenseKeyStore.GetString(753);
			this.Load += new System.EventHandler(this.LinksForm_Load);
			this.ResumeLayout(false);

		}
		#endregion

		private void LinksForm_Load(object sender, System.EventArgs e)
		{
		
		}

		/// <summary>
		/// Opens the same store entry that the link displays as its text.
		/// </summary>
		private void upperLeftLink_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			ShellFolderApi.OpenUrl( LicenseKeyStore.GetString( 427 ) );
		}

		private void upperRightLink_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			ShellFolderApi.OpenUrl( LicenseKeyStore.GetString( 491 ) );
		}

		/// <summary>
		/// Unlike the other three handlers, this one opens entry 816 rather than entry 673, which
		/// is shown as the link's text.
		/// </summary>
		private void lowerLeftLink_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			ShellFolderApi.OpenUrl( LicenseKeyStore.GetString( 816 ) );
		}

		private void lowerRightLink_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
		{
			ShellFolderApi.OpenUrl( LicenseKeyStore.GetString( 581 ) );
		}
	}
}
