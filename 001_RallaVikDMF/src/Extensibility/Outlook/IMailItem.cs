/*
 * COM-imported mail item: settable body, subject, To, CC, BCC and From, plus read-only SMTP
 * address strings and transport headers; MailUtility runs workflow rules against one.
 */
using System;

using System.Runtime.InteropServices;



namespace RallaVik.DMF.Extensibility.Outlook

{

	[ComImport]

	[Guid("F3301947-DCF3-4444-9505-168175834177")]

	public interface IMailItem

	{

		string Body { get; set; }



		string Subject { get; set; }



		string To { get; set; }



		string CC { get; set; }



		string BCC { get; set; }



		string From { get; set; }



		string ToSMTPAddresses { get; }



		string FromSMTPAddresses { get; }



		string CCSMTPAddresses { get; }



		string BCCSMTPAddresses { get; }



		string TransportMessageHeaders { get; }

    }

}
