/*
 * Console entry point that reads option and value pairs from the command line into local settings,
 * which start from built-in defaults, and passes them to GoSendMessageSMTP.SendMessageSMTP. With
 * no arguments it prints usage text and exits. If From or To ends up empty, it prints a message
 * and exits without sending. Any exception from parsing or sending is caught and printed after the
 * "Errore:" prefix.
 */
using System;
using System.Linq;

namespace GoSendMailMessage
{
	internal static class Module1
	{
		[STAThread]
		public static void Main()
		{
			string SMTPServer = "smtps.aruba.it";
			string SMTPUser = "mailer@sender.example";
			string SMTPPassword = "<SMTP_PASSWORD>";
			short SMTPPort = 465;
			bool SMTPSsl = true;
			// Defaults to true, so unless -SmtpImplicitSSL is given another value, the CDO path is
			// taken.
			bool SMTPImpSsl = true;
			string SMTPProtocol = "";
			string MailFrom = "mailer@sender.example";
			string MailTo = "";
			string MailCC = "";
			string MailBcc = "";
			string MailSubject = "";
			string MailBody = "";
			bool MailBodyHtml = false;
			string MailAttachments = "";
			bool MailDeleteAttachments = false;

			try
			{
				// Index 0 of GetCommandLineArgs is the program path, so a count of one means no
				// options were given.
				if (Environment.GetCommandLineArgs().Count() <= 1)
				{
					Console.WriteLine("Utilizzo del programma GoSendMailMessage");
					Console.WriteLine("");
					Console.WriteLine("-SmtpServer:        Server SMTP");
					Console.WriteLine("-SmtpUser:          User SMTP");
					Console.WriteLine("-SmtpPassword:      Password SMTP");
					Console.WriteLine("-SmtpPort:          Numero porta");
					Console.WriteLine("-SmtpSSL:           TRUE utilizza SSL");
					Console.WriteLine("-SmtpImplicitSSL:   TRUE utilizza Implicit SSL");
					Console.WriteLine("-SmtpProtocol:      1=SSL3, 2=tls, 3=TLS11, 4=TLS12");
					Console.WriteLine("-From:              From");
					Console.WriteLine("-To:                To");
					Console.WriteLine("-CC:                CC");
					Console.WriteLine("-Bcc:               Bcc");
					Console.WriteLine("-Subject:           Subject");
					Console.WriteLine("-Body:              Body");
					Console.WriteLine("-BodyHtml:          TRUE indica Body in formato Html");
					Console.WriteLine("-Attachments:       Attachments - separati da ;");
					Console.WriteLine("-DeleteAttachments: TRUE cancella allegati al termine dell'invio");
					Console.WriteLine("");
					Console.WriteLine("Esempio: GoSendMailMessage -To user@recipient.example -Subject \"Mail di prova\" -Body \"Testo mail di prova\" - Attachments \"C:\\Backup\\Backup.log\"");

					return;
				}

				for (short i = 1; i <= Environment.GetCommandLineArgs().Length - 1; i += 2)
				{
					string Option = Environment.GetCommandLineArgs()[i].ToUpper().Trim();
					string Value = Environment.GetCommandLineArgs()[i + 1].Trim();

					switch (Option)
					{
						case "-SMTPSERVER":
							SMTPServer = Value;
							break;

						case "-SMTPUSER":
							SMTPUser = Value;
							break;

						case "-SMTPPASSWORD":
							SMTPPassword = Value;
							break;

						case "-SMTPPORT":
							// Convert.ToInt16 throws on non-numeric text or on values outside
							// -32768 to 32767; the catch below reports it.
							SMTPPort = Convert.ToInt16(Value);
							break;

						case "-SMTPSSL":
							// Boolean options are true only for the text TRUE in any letter case;
							// any other value, such as yes or 1, gives false.
							SMTPSsl = string.Compare(Value, "TRUE", true) == 0;
							break;

						case "-SMTPIMPLICITSSL":
							SMTPImpSsl = string.Compare(Value, "TRUE", true) == 0;
							break;

						case "-SMTPPROTOCOL":
							SMTPProtocol = Value;
							break;

						case "-FROM":
							MailFrom = Value;
							break;

						case "-TO":
							MailTo = Value;
							break;

						case "-CC":
							MailCC = Value;
							break;

						case "-BCC":
							MailBcc = Value;
							break;

						case "-SUBJECT":
							MailSubject = Value;
							break;

						case "-BODY":
							MailBody = Value;
							break;

						case "-BODYHTML":
							MailBodyHtml = string.Compare(Value, "TRUE", true) == 0;
							break;

						case "-ATTACHMENTS":
							MailAttachments = Value;
							break;

						case "-DELETEATTACHMENTS":
							MailDeleteAttachments = string.Compare(Value, "TRUE", true) == 0;
							break;
					}
				}

				// MailFrom has a non-empty default, so this check only fails when -From is given
				// an empty value.
				if (MailFrom == "")
				{
					Console.WriteLine("Paramentro -From non specificato");

					return;
				}

				if (MailTo == "")
				{
					Console.WriteLine("Paramentro -To non specificato");

					return;
				}

				GoSendMessageSMTP.SendMessageSMTP(SMTPServer, SMTPUser, SMTPPassword, SMTPPort, SMTPSsl, SMTPImpSsl, SMTPProtocol, MailFrom, MailTo, MailCC, MailBcc, MailSubject, MailBody, MailBodyHtml, MailAttachments, MailDeleteAttachments);
			}
			catch (Exception ex)
			{
				Console.WriteLine("Errore:" + ex.Message);
			}
		}
	}
}
