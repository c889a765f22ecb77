using System;
using System.Collections.Generic;

using DevExpress.XtraEditors;

namespace Telmevio.Docuware.Controls
{
    /// <summary>
    /// Provides data for the SelectListOpening event.
    /// </summary>
    public class SelectListOpenEventArgs : System.EventArgs
    {
        /// <summary>
        /// A flag, indicating, if the item is selective.
        /// </summary>
        public bool IsSelective { get; set; }

        /// <summary>
        /// Field name.
        /// </summary>
        public string FieldName { get; set; }

        /// <summary>
        /// Field value.
        /// </summary>
        public string FieldValue { get; set; }

        /// <summary>
        /// A reference to the dropdown control.
        /// </summary>
        public PopupBaseEdit Control { get; set; }

        /// <summary>
        /// Select list values.
        /// </summary>
        public List<string> SelectListValues { get; set; }

        /// <summary>
        /// Initializes a new instance of SelectListOpenEventArgs.
        /// </summary>
        public SelectListOpenEventArgs() { }
    }
}
