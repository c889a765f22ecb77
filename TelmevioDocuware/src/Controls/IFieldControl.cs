using System;
using System.ComponentModel;

using DevExpress.XtraEditors.DXErrorProvider;

namespace Telmevio.Docuware.Controls
{
    /// <summary>
    /// Defines the interface of the class DocuWare field. 
    /// </summary>
    public interface IFieldControl
    {
        #region Events

        /// <summary>
        /// Triggered when opening a select list.
        /// </summary>
        event EventHandler<SelectListOpenEventArgs> SelectListOpening;

        #endregion

        #region Properties

        /// <summary>
        /// Gets or sets DMS proxy for current {IFieldControl}.
        /// </summary>
        [Browsable(false)]
        DocuwareProxyBase DmsProxy { get; set; }

        /// <summary>
        /// Gets or sets DMSField for current {IFieldControl}.
        /// </summary>
        [Browsable(false)]
        DocuwareField DmsField { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether the field is searchable.
        /// </summary>
        bool IsSearch { get; set; }

        /// <summary>
        /// Gets or sets whether the field value is selective.
        /// </summary>
        bool IsSelective { get; set; }

        /// <summary>
        /// Gets or sets whether the selective indicator should be hidden.
        /// </summary>
        bool HideSelectiveIndicator { get; set; }

        /// <summary>
        /// Gets or sets whether the field is read-only.
        /// </summary>
        bool IsReadOnly { get; set; }

        /// <summary>
        /// Gets or sets the name (caption) of the field, which should be displayed next to the field control.
        /// </summary>
        string FieldLabel { get; set; }

        /// <summary>
        /// Gets or sets the filed name.
        /// </summary>
        string FieldName { get; set; }

        /// <summary>
        /// Gets or sets field value.
        /// </summary>
        string LeftValue { get; set; }

        /// <summary>
        /// Gets or sets field value.
        /// </summary>
        string RightValue { get; set; }

        /// <summary>
        /// Gets formatted value of the field.
        /// </summary>
        string FormattedValue { get; }

        /// <summary>
        /// Gets or sets maximum number of symbols, which could be entered into the field edit control.
        /// </summary>
        int MaxInputLength { get; set; }

        /// <summary>
        /// Gets whether the text editor displays multiple lines.
        /// </summary>
        bool DisplayMultiLine { get; }

        /// <summary>
        /// Gets or sets DX ValidationProvider.
        /// </summary>
        DXValidationProvider ValidationProvider { get; set; }

        #endregion

        #region Methods

        /// <summary>
        /// Generates UI.
        /// </summary>
        void GenerateUi();

        #endregion
    }
}
