using System;

namespace Rallato.Shared.Nondb
{
    /// <summary>
    /// The DocumentCenterAttachment class acts as a container for the information shared between
    /// Pelnero and the Document Center
    /// </summary>
    public class DocumentCenterAttachment
    {
        /// <summary>
        /// The type of Document Center Attachment
        /// </summary>
        /// 
        public string Type;

        /// <summary>
        /// The AttachmentId (if the type is correct)
        /// </summary>
        /// 
        public int Key;

        /// <summary>
        /// Class Constructor
        /// </summary>
        /// 
        public DocumentCenterAttachment()
        {

        }
    }
}
