/*
 * Sends one e-mail over SMTP with one of two engines, chosen by the implicit-SSL flag: late-bound
 * CDO COM objects created by name, or System.Net.Mail's MailMessage and SmtpClient. Both paths
 * take recipients and attachment paths as semicolon-separated strings. Each engine has a pair of
 * helpers that trim every entry, drop addresses that fail a loose pattern check and skip files
 * that do not exist. After a successful send, the listed attachment files can be deleted. If
 * sending throws, the exception leaves the method before that step.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;
using Microsoft.VisualBasic;

namespace GoSendMailMessage
{
	public static class GoSendMessageSMTP
	{
		/// <summary>
		/// On the CDO path MailSsl and MailProtocol are not read, SSL is always requested and the
		/// port is passed even when zero; on the .NET path a zero port keeps SmtpClient's default
		/// port.
		/// </summary>
		public static void SendMessageSMTP(string MailServer, string MailUser, string MailPassword, short MailPort, bool MailSsl, bool MailImpSsl, string MailProtocol, string MailFrom,
			string MailTo, string MailCC, string MailBcc, string MailSubject, string MailBody, bool MailBodyHtml, string MailAttachments, bool MailDeleteAttachments)
		{
			dynamic MailMessageObject;
			dynamic MailConfigurationObject;

			if (MailImpSsl)
			{
				// Utilizzo componenti CDO
				MailMessageObject = Interaction.CreateObject("CDO.Message");
				MailConfigurationObject = Interaction.CreateObject("CDO.Configuration");

				// Configurazione componente
				dynamic ConfigurationObjectFields = MailConfigurationObject.Fields;
				ConfigurationObjectFields["http://schemas.microsoft.com/cdo/configuration/smtpserver"] = MailServer;
				ConfigurationObjectFields["http://schemas.microsoft.com/cdo/configuration/smtpserverport"] = MailPort;
				ConfigurationObjectFields["http://schemas.microsoft.com/cdo/configuration/smtpusessl"] = true;
				ConfigurationObjectFields["http://schemas.microsoft.com/cdo/configuration/sendusername"] = MailUser;
				ConfigurationObjectFields["http://schemas.microsoft.com/cdo/configuration/sendpassword"] = MailPassword;
				ConfigurationObjectFields["http://schemas.microsoft.com/cdo/configuration/sendusing"] = 2;
				ConfigurationObjectFields["http://schemas.microsoft.com/cdo/configuration/smtpauthenticate"] = 1;
				// Update commits the field values to the configuration, and the configuration is
				// then attached to the message.
				ConfigurationObjectFields.Update();
				ConfigurationObjectFields = null;

				MailMessageObject.Configuration = MailConfigurationObject;
				MailMessageObject.From = MailFrom;

				// Each CDO recipient property is read into an object and passed to the helper,
				// which replaces it only if at least one address passes the check; it is then
				// written back, unchanged when nothing was accepted.
				object MailAddressColl = MailMessageObject.To;
				SetCdoMailAddresses(ref MailAddressColl, MailTo);
				MailMessageObject.To = MailAddressColl;

				MailAddressColl = MailMessageObject.CC;
				SetCdoMailAddresses(ref MailAddressColl, MailCC);
				MailMessageObject.CC = MailAddressColl;

				MailAddressColl = MailMessageObject.Bcc;
				SetCdoMailAddresses(ref MailAddressColl, MailBcc);
				MailMessageObject.Bcc = MailAddressColl;

				// The message object itself is passed here, because the CDO helper adds
				// attachments by calling AddAttachment on the message rather than on a collection.
				object MailAttachmentColl = MailMessageObject;
				SetCdoMailAttachments(ref MailAttachmentColl, MailAttachments);

				MailMessageObject.Subject = MailSubject;

				if (MailBodyHtml)
				{
					MailMessageObject.HtmlBody = MailBody;
				}
				else
				{
					MailMessageObject.TextBody = MailBody;
				}

				// Invio della mail
				MailMessageObject.Send();

				MailConfigurationObject = null;
				MailMessageObject = null;
			}
			else
			{
				// Utilizzo componenti .NET
				System.Net.Mail.MailMessage NetMessageObject = new System.Net.Mail.MailMessage();
				System.Net.Mail.SmtpClient SmtpClient;
				System.Net.Mail.MailAddressCollection MailAddressColl;
				System.Net.Mail.AttachmentCollection MailAttachmentColl;

				NetMessageObject.From = new System.Net.Mail.MailAddress(MailFrom);

				MailAddressColl = NetMessageObject.To;
				SetNetMailAddresses(ref MailAddressColl, MailTo);

				MailAddressColl = NetMessageObject.CC;
				SetNetMailAddresses(ref MailAddressColl, MailCC);

				MailAddressColl = NetMessageObject.Bcc;
				SetNetMailAddresses(ref MailAddressColl, MailBcc);

				MailAttachmentColl = NetMessageObject.Attachments;
				SetNetMailAttachments(ref MailAttachmentColl, MailAttachments);

				NetMessageObject.Subject = MailSubject;
				NetMessageObject.Body = MailBody;
				NetMessageObject.IsBodyHtml = MailBodyHtml;

				SmtpClient = new System.Net.Mail.SmtpClient(MailServer);
				// Zero means no port was chosen, so the client keeps the port it was created with.
				if (MailPort != 0)
				{
					SmtpClient.Port = MailPort;
				}

				SmtpClient.EnableSsl = MailSsl;

				// This sets the process-wide protocol used by System.Net connections; an empty or
				// unrecognised code leaves the current setting untouched.
				switch (MailProtocol)
				{
					case "1":
						System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Ssl3;
						break;

					case "2":
						System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls;
						break;

					case "3":
						System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls11;
						break;

					case "4":
						System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12;
						break;
				}

				// A non-empty user name sends explicit credentials; an empty or null one falls
				// back to the default credentials of the account running the process.
				if (string.IsNullOrEmpty(MailUser) == false)
				{
					SmtpClient.UseDefaultCredentials = false;
					SmtpClient.Credentials = new System.Net.NetworkCredential(MailUser, MailPassword);
				}
				else
				{
					SmtpClient.UseDefaultCredentials = true;
				}

				// Invio della mail
				SmtpClient.Send(NetMessageObject);

				// Disposing each attachment releases the file it opened, which the deletion step
				// below needs before it can remove those files.
				if (NetMessageObject.Attachments != null)
				{
					for (short i = 0; i <= NetMessageObject.Attachments.Count - 1; i++)
					{
						NetMessageObject.Attachments[i].Dispose();
					}
					NetMessageObject.Attachments.Clear();
				}

				NetMessageObject.Dispose();
			}

			// Cancello allegati
			if (MailDeleteAttachments)
			{
				// Splits the same semicolon list used for attachments; paths missing on disk are
				// skipped, and an empty list yields one empty entry that File.Exists rejects.
				string[] Attachments = MailAttachments.Split(';');

				for (short i = 0; i <= Attachments.Length - 1; i++)
				{
					if (File.Exists(Attachments[i].Trim()))
					{
						File.Delete(Attachments[i].Trim());
					}
				}
			}
		}

		private static void SetNetMailAddresses(ref System.Net.Mail.MailAddressCollection MailAddressColl, string MailAddress)
		{
			if (string.IsNullOrEmpty(MailAddress.Trim()) == false)
			{
				Regex Check = new Regex("\\S+@\\S+\\.\\S+");
				string[] Addresses = MailAddress.Split(';');

				for (short i = 0; i <= Addresses.Length - 1; i++)
				{
					if (Check.IsMatch(Addresses[i].Trim()))
					{
						MailAddressColl.Add(Addresses[i].Trim());
					}
				}
			}
		}

		/// <summary>
		/// Wraps each existing trimmed path in an Attachment, which holds the file open until
		/// disposed; missing paths are dropped without error.
		/// </summary>
		private static void SetNetMailAttachments(ref System.Net.Mail.AttachmentCollection MailAttachmentColl, string MailAttachments)
		{
			if (string.IsNullOrEmpty(MailAttachments.Trim()) == false)
			{
				string[] Attachments = MailAttachments.Split(';');

				for (short i = 0; i <= Attachments.Length - 1; i++)
				{
					if (File.Exists(Attachments[i].Trim()))
					{
						MailAttachmentColl.Add(new System.Net.Mail.Attachment(Attachments[i].Trim()));
					}
				}
			}
		}

		private static void SetCdoMailAddresses(ref object MailAddressColl, string MailAddress)
		{
			if (string.IsNullOrEmpty(MailAddress.Trim()) == false)
			{
				Regex Check = new Regex("\\S+@\\S+\\.\\S+");
				string AddressesAccepted = "";
				string[] Addresses = MailAddress.Split(';');

				for (short i = 0; i <= Addresses.Length - 1; i++)
				{
					if (Check.IsMatch(Addresses[i].Trim()))
					{
						AddressesAccepted += (string.IsNullOrEmpty(AddressesAccepted) ? "" : ";") + Addresses[i].Trim();
					}
				}

				if (string.IsNullOrEmpty(AddressesAccepted) == false)
				{
					MailAddressColl = AddressesAccepted;
				}
			}
		}

		private static void SetCdoMailAttachments(ref object MailAttachmentColl, string MailAttachments)
		{
			if (string.IsNullOrEmpty(MailAttachments.Trim()) == false)
			{
				string[] Attachments = MailAttachments.Split(';');

				for (short i = 0; i <= Attachments.Length - 1; i++)
				{
					if (File.Exists(Attachments[i].Trim()))
					{
						((dynamic)MailAttachmentColl).AddAttachment(Attachments[i].Trim());
					}
				}
			}
		}
	}
}
