/*
 * Mutable value type grouping two DateTime and two string fields.
 */
using System;

namespace GallaLia
{
    public struct CRClubInfo
    {
        public DateTime ClubDate;
        /// <summary>
        /// Defaults to null in a default-constructed instance.
        /// </summary>
        public string ClubID;
        public string ClubName;
        public DateTime ClubTime;
    }

}
