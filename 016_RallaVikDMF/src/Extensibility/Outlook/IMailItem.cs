namespace RallaVik.DMF.Extensibility.Outlook
{
    using System.Collections.Generic;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Hidden from COM; the Guid only fixes the interface identity if that changes.
    /// </summary>
    [ComVisible(false)]
    [Guid("F3301947-DCF3-4444-9505-168175834177")]
    public interface IMailItem
    {
        #region Public Properties

        /// <summary>
        ///     Email's body
        /// </summary>        
        string Body { get; set; }

        /// <summary>
        ///     Email's subject
        /// </summary>        
        string Subject { get; set; }

        /// <summary>
        ///     Email's TO address in CSV 
        /// </summary>        
        string To { get; set; }

        /// <summary>
        ///     Email's CC address in CSV 
        /// </summary>        
        string CC { get; set; }

        /// <summary>
        ///     Email's BCC address in CSV 
        /// </summary>        
        string BCC { get; set; }

        /// <summary>
        /// Sender display value; the SMTP form is in FromSMTPAddresses.
        /// </summary>
        string From{ get; set; }

        string Location { get; set; }

        /// <summary>
        ///     Email's TO SMTP Address in CSV 
        /// </summary>        
        string ToSMTPAddresses { get; }

        /// <summary>
        ///     Email's TO Address in CSV 
        /// </summary>        
        string ToAddresses { get; }

        /// <summary>
        ///     Email's FROM SMTP Address
        /// </summary>        
        string FromSMTPAddresses { get; }

        /// <summary>
        ///     Email's FROM Address
        /// </summary>        
        string FromAddresses { get; }

        /// <summary>
        ///     Email's CC SMTP Address in CSV 
        /// </summary>        
        string CCSMTPAddresses { get; }

        /// <summary>
        ///     Email's CC Address in CSV 
        /// </summary>        
        string CCAddresses { get; }

        /// <summary>
        ///     Email's BCC SMTP Address in CSV 
        /// </summary>        
        string BCCSMTPAddresses { get; }

        /// <summary>
        ///     Email's BCC Address in CSV 
        /// </summary>        
        string BCCAddresses { get; }

        /// <summary>
        /// Name-value pairs that implementers start as an empty dictionary.
        /// </summary>
        IDictionary<string, string> DefaultMetadata { get; set; }

        /// <summary>
        /// Raw transport headers of the message, read-only.
        /// </summary>
        string TransportMessageHeaders { get; }

        #endregion
    }
}
