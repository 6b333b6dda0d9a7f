using System;

namespace ValtaNix.Common.Interfaces
{
    /// <summary>
    /// Editable contact category, persisted through Update and Delete.
    /// </summary>
    public interface IRallatoContactCategory
    {
        /// <summary>
        /// The id is a long here, while IRallatoContact.ContactCategoryID and GetCategoryByID use int,
        /// so values above the int range cannot be looked up.
        /// </summary>
        long ContactCategoryId { get;}
        DateTime ModifiedTime { get;}

        string Description { get;set;}
        int RGBColor { get;set;}
        int ReserveType { get;set;}
        bool IncludeInSearches { get;set;}
        int ImageIndex { get;set;}

        bool Update();
        bool Delete();
    }
}
