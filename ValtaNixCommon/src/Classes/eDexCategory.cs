using System;
using ValtaNix.Common.Interfaces;
using Rallato.Persist.Core;
using Rallato.PORep.eDex;

namespace ValtaNix.Common.Classes
{
    /// <summary>
    /// Editable wrapper over an address-book category. The setters change only the in-memory
    /// record, and nothing reaches storage until Update or Delete is called.
    /// </summary>
    class eDexCategory : IRallatoContactCategory
    {
        private eDexCategoryRecord _categoryRec;
        /// <summary>
        /// Assigned only by the constructor that takes an ID. It stays null when the wrapper is
        /// built from a record already in hand.
        /// </summary>
        private Connection _connection;

        public eDexCategory(eDexCategoryRecord rec)
        {
            _categoryRec = rec; 
        }

        public eDexCategory(int id)
        {
            // Loading by ID opens a new connection here, and that connection is kept in
            // _connection for the life of the object.
            _connection = new Manager().CreateConnection();
            _categoryRec = _connection.GetEntity<eDexCategoryRecord>(id);
        }

        /// <summary>
        /// The ContactCategory ID Unique value.
        /// </summary>
        public long ContactCategoryId
        {
            get { return _categoryRec.ContactcategoryId; }
        }
        /// <summary>
        /// The description of the category.
        /// </summary>
        public string Description
        {
            get
            {
                return _categoryRec.Description;
            }
            set
            {
                _categoryRec.Description = value;
            }
        }
        /// <summary>
        /// The RGB value for the color used in the patient's dental file.
        /// </summary>
        public int RGBColor
        {
            get 
            {
                return _categoryRec.RGBvalue;
            }
            set
            {
                _categoryRec.RGBvalue = value;
            }
        }
        /// <summary>
        /// The reservation type:
        /// 0 - None
        /// 8 - Conflict
        /// 9 - Reserved
        /// </summary>
        public int ReserveType
        {
            get
            {
                return _categoryRec.ReserveType;
            }
            set
            {
                // Any int is written. Nothing here restricts the value to the codes listed above.
                _categoryRec.ReserveType = value;
            }
        }
        /// <summary>
        /// Set to TRUE if Contact is included in search results
        /// </summary>
        public bool IncludeInSearches
        {
            get
            {
                return _categoryRec.IncludeInSearches;
            }
            set
            {
                _categoryRec.IncludeInSearches = value;
            }
        }
        /// <summary>
        /// Image displayed in the dental file
        /// </summary>
        public int ImageIndex
        {
            get
            {
                return _categoryRec.ImageIndex;
            }
            set
            {
                _categoryRec.ImageIndex = value;
            }
        }
        /// <summary>
        /// The time that this record was last modified.
        /// </summary>
        public DateTime ModifiedTime { get { return _categoryRec.AutoModifiedTime; } }

        /// <summary>
        /// Save or change this Contact Category
        /// </summary>
        /// <returns></returns>
        public bool Update()
        {
            // An ID of 0 marks a category that has never been stored, so it is inserted with Save.
            // Any other ID is written over the existing row with Update.
            if (ContactCategoryId == 0)
            {
                return _categoryRec.Save(null);
            }
            else
            {
                return _categoryRec.Update(null);
            }
        }
        /// <summary>
        /// Delete this Contact Category.
        /// </summary>
        /// <returns></returns>
        public bool Delete()
        {
            // The record's own result is passed back unchanged.
            return _categoryRec.Delete();
        }
    }
}
