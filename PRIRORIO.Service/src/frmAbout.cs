/*
 * Shows a fixed-size dialog with the application's product name and the executing assembly's
 * version, closed by a single OK button that is also the accept button, so Enter closes it too.
 */
using System;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;

namespace PRIRORIO.Service
{
	/// <summary>
	/// "Informazioni su ...": product name and version.
	/// </summary>
	public class frmAbout : Form
	{
		public frmAbout()
		{
			Text = "Informazioni su " + Application.ProductName;
			FormBorderStyle = FormBorderStyle.FixedDialog;
			MaximizeBox = false;
			MinimizeBox = false;
			StartPosition = FormStartPosition.CenterParent;
			ClientSize = new Size(360, 120);

			var lblProdotto = new Label
			{
				Text = string.Format("{0}\r\nVersione {1}", Application.ProductName, Assembly.GetExecutingAssembly().GetName().Version),
				Location = new Point(12, 12),
				Size = new Size(336, 60)
			};
			var btnOk = new Button { Text = "OK", DialogResult = DialogResult.OK, Location = new Point(273, 85) };
			// With ShowDialog the button's DialogResult already closes the form; the explicit
			// Close also closes it when the form is shown with Show.
			btnOk.Click += (s, e) => Close();
			Controls.Add(lblProdotto);
			Controls.Add(btnOk);
			AcceptButton = btnOk;
		}
	}
}
