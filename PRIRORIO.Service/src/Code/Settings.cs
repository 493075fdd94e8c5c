using System;
using System.IO;
using System.Net;
using System.Text;
using System.Xml.Linq;

namespace PRIRORIO.Service.Code
{
	/// <summary>
	/// The service's settings, in CommonApplicationData\GarriTro\Settings.xml (the folder that
	/// "Apri Percorso" opens); a missing file or value keeps the defaults below.
	/// </summary>
	public class Settings
	{
		public static readonly string Directory = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\GarriTro";
		public static readonly string FileName = Directory + @"\Settings.xml";

		public string Host { get; set; } = string.Empty;
		public string User { get; set; } = string.Empty;
		/// <summary>
		/// Encrypted with Encryption.EncryptString.
		/// </summary>
		public string Password { get; set; } = string.Empty;
		public string ConnessioneOracle { get; set; } = string.Empty;
		public string DirectoryScansione { get; set; } = string.Empty;
		public string ComandoNetUse { get; set; } = string.Empty;
		/// <summary>
		/// Milliseconds between requests to the portal.
		/// </summary>
		public int TimerPollingWeb { get; set; } = 30000;
		/// <summary>
		/// Milliseconds between scans of DirectoryScansione.
		/// </summary>
		public int TimerScansioneFile { get; set; } = 10000;

		public Settings()
		{
			if (!File.Exists(FileName)) return;
			XElement root = XDocument.Load(FileName).Root;
			Host = (string)root.Element(nameof(Host)) ?? Host;
			User = (string)root.Element(nameof(User)) ?? User;
			Password = (string)root.Element(nameof(Password)) ?? Password;
			ConnessioneOracle = (string)root.Element(nameof(ConnessioneOracle)) ?? ConnessioneOracle;
			DirectoryScansione = (string)root.Element(nameof(DirectoryScansione)) ?? DirectoryScansione;
			ComandoNetUse = (string)root.Element(nameof(ComandoNetUse)) ?? ComandoNetUse;
			TimerPollingWeb = (int?)root.Element(nameof(TimerPollingWeb)) ?? TimerPollingWeb;
			TimerScansioneFile = (int?)root.Element(nameof(TimerScansioneFile)) ?? TimerScansioneFile;
		}

		public void Save()
		{
			System.IO.Directory.CreateDirectory(Directory);
			new XElement("Settings",
				new XElement(nameof(Host), Host),
				new XElement(nameof(User), User),
				new XElement(nameof(Password), Password),
				new XElement(nameof(ConnessioneOracle), ConnessioneOracle),
				new XElement(nameof(DirectoryScansione), DirectoryScansione),
				new XElement(nameof(ComandoNetUse), ComandoNetUse),
				new XElement(nameof(TimerPollingWeb), TimerPollingWeb),
				new XElement(nameof(TimerScansioneFile), TimerScansioneFile)
			).Save(FileName);
		}

		public string UserBase64()
		{
			return Convert.ToBase64String(Encoding.UTF8.GetBytes(User ?? string.Empty));
		}

		/// <summary>
		/// The clear password, base64.
		/// </summary>
		public string PasswordBase64()
		{
			return Convert.ToBase64String(Encoding.UTF8.GetBytes(Encryption.DecryptString(Password)));
		}

		/// <summary>
		/// Posts user and password, base64, as a form body, so that they stay out of the URL.
		/// </summary>
		public void ScriviCredenziali(HttpWebRequest Request)
		{
			byte[] body = Encoding.UTF8.GetBytes("Username=" + Uri.EscapeDataString(UserBase64()) + "&Password=" + Uri.EscapeDataString(PasswordBase64()));
			Request.Method = "POST";
			Request.ContentType = "application/x-www-form-urlencoded";
			Request.ContentLength = body.Length;
			using (Stream requestStream = Request.GetRequestStream())
			{
				requestStream.Write(body, 0, body.Length);
			}
		}

		public bool OracleActive()
		{
			return !string.IsNullOrWhiteSpace(ConnessioneOracle);
		}
	}
}
