/*
 * Plain data types for the archive: cabinets and web baskets identified by Guid and name, the
 * logged-in user, and enums for rights, search mode and update mode.
 */
using System;

namespace Telmevio.Docuware
{
    public class DocuwareFileCabinet
    {
        public Guid Guid { get; set; }
        public string Name { get; set; }
    }

    public class DocuwareWebBasket
    {
        public Guid Guid { get; set; }
        public string Name { get; set; }
    }

    /// <summary>The logged-in user.</summary>
    public class DocuwareSessionInfo
    {
        public string UserDisplayName { get; set; }
        public string UserLogonName { get; set; }
    }

    public enum Rights
    {
        DWRIGHT_WRITEINDEXDATA,
        DWRIGHT_DELETEDOCUMENT,
        DWRIGHT_STOREDOCUMENT,
        DWRIGHT_UPDATEDOCUMENT
    }

    public enum SearchMode
    {
        ssmExact
    }

    public enum UpdateMode
    {
        /// <summary>The document's files are replaced, no new version is made.</summary>
        dwmReplace,
        /// <summary>
        /// Alias with the same underlying value, so it compares equal to dwmReplace.
        /// </summary>
        VersionFileOnly = dwmReplace
    }
}
