/*
 * Holds the parts of an outgoing e-mail: attachment file names, recipient addresses, subject and
 * message body.
 */
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Windows;

namespace Rallato.Shared.Nondb
{
    public class EmailData
    {
        public List<string> strAttachmentFileNames;
        public List<string> strRecipientToNames;
        public string strSubject;
        public string message;


        /// <summary>
        /// Lists start empty and text starts as empty strings, so the Add methods need no null
        /// check; they append without removing duplicates.
        /// </summary>
        public EmailData() : base()
        {
            this.strAttachmentFileNames = new List<string>();
            this.strRecipientToNames = new List<string>();
            this.strSubject = "";
            this.message = "";
        }

        public void AddAttachmentFileName(string fileName)
        {
            this.strAttachmentFileNames.Add(fileName);
        }

        public void AddRecipientToName(string eMailAddress)
        {
            this.strRecipientToNames.Add(eMailAddress);
        }
    }
}
