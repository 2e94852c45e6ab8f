/*
 * Collects FTP upload settings (server, port, user name and password) plus output file details,
 * through a WPF user control that embeds a ucFileOutput in its grdFileSave grid. The constructor
 * loads an existing FTPDirective into the fields. The Directive getter reads them back into a
 * fresh FTPDirective, taking file details from the embedded control and defaulting the port. Its
 * setter pushes a directive back into the fields.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using Evdavia.NET.Publishing;
using Evdavia.NET.Publishing.Interfaces;



namespace Evdavia.NET.WpfUi.Publishing
{
	/// <summary>
	/// Interaction logic for ucFileTransfer.xaml
	/// </summary>
	public partial class ucFileTransfer : UserControl
	{
		/// <summary>
		/// Overwritten on every read of Directive, so it holds only the most recently built
		/// directive.
		/// </summary>
		FTPDirective _Directive;
		/// <summary>
		/// Gets or sets the directive.
		/// </summary>
		/// <value>
		/// The directive.
		/// </value>
		public FTPDirective Directive
		{
			get
			{
				// A new object is built on each read, so changing a returned directive does not
				// change the controls.
				_Directive = new FTPDirective();
				_Directive.FileDetails = _mucFileOut.FileOutputDetails;
				_Directive.Username = txtUserName.Text;
				_Directive.Server = txtRemoteServer.Text;
				_Directive.Password = txtPassword.Password;
				// Copies the public FileTransferIsEnabled field; nothing in this control assigns
				// it, so it stays false unless a caller sets it.
				_Directive.isEnabled = FileTransferIsEnabled;

                // A failed parse leaves 0, and 0 or negative falls back to 21: "abc" or "-5" give
                // 21, while "2121" gives 2121.
                var iPort = 0;
                Int32.TryParse(this.txtPortNumber.Text, out iPort);
                if (iPort <= 0)
                    iPort = 21;

                _Directive.PortNumber = iPort;

				return _Directive;
			}
			set
			{
				// Updates the embedded file control and the text fields only;
				// FileTransferIsEnabled is left untouched.
				_mucFileOut.FileOutputDetails = value.FileDetails;
				this.txtUserName.Text = value.Username;
				this.txtPassword.Password = value.Password;
                this.txtRemoteServer.Text = value.Server;
                this.txtPortNumber.Text = value.PortNumber.ToString();
			}
		}

		/// <summary>
		/// Gets the muc file out.
		/// </summary>
		/// <value>
		/// The muc file out.
		/// </value>
		public ucFileOutput MucFileOut
		{
			get
			{
				return _mucFileOut;
			}
		}
		/// <summary>
		/// Created at field initialisation, before the constructor body runs, so the constructor
		/// can load it before placing it in the grid.
		/// </summary>
		private ucFileOutput _mucFileOut = new ucFileOutput();

		/// <summary>
		/// A value indicating whether [file transfer is enabled].
		/// </summary>
		public bool FileTransferIsEnabled;

		/// <summary>
		/// Initializes a new instance of the <see cref="ucFileTransfer"/> class.
		/// </summary>
        public ucFileTransfer(FTPDirective FtpDirect)
        {
            this.InitializeComponent();

            // Reads FtpDirect's members immediately, so a null argument throws. The child is added
            // only after InitializeComponent, because grdFileSave exists only from then on.
            _mucFileOut.FileOutputDetails = FtpDirect.FileDetails;
			_mucFileOut.HorizontalAlignment = HorizontalAlignment.Stretch;
            grdFileSave.Children.Add(_mucFileOut);
            this.txtUserName.Text = FtpDirect.Username;
            this.txtPassword.Password = FtpDirect.Password;
            this.txtPortNumber.Text = FtpDirect.PortNumber.ToString();
            this.txtRemoteServer.Text = FtpDirect.Server;

				label91.Content = LangResource.GetResValue("PUBLISHUI_FILETRANSFER_SERVERINFOHEADING", "Server Information");
				label21.Content = LangResource.GetResValue("PUBLISHUI_FILETRANSFER_REMOTESERVER", "Remote server:");
				tbRemoteServerWatermark.Text = LangResource.GetResValue("PUBLISHUI_FILETRANSFER_REMOTESERVEREXAMPLE", "e.g. ftp.servername.com/ftpfolder");
				label24.Content = LangResource.GetResValue("PUBLISHUI_FILETRANSFER_PORTNUMBER", "Port number:");
				label912.Content = LangResource.GetResValue("PUBLISHUI_FILETRANSFER_LOGONINFOHEADING", "Logon Information");
				label61.Content = LangResource.GetResValue("PUBLISHUI_FILETRANSFER_LOGONINFO_USER", "User name:");
				label71.Content = LangResource.GetResValue("PUBLISHUI_FILETRANSFER_LOGONINFO_PWD", "Password:");
				lblFileDetails.Content = LangResource.GetResValue("PUBLISHUI_FILETRANSFER_FILEDETAILSHEADING", "File Details");
            
        }

        /// <summary>
        /// Puts the caret in the port box once the control is shown.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            txtPortNumber.Focus();
        }


    }
}
