#pragma warning disable 1591, 1587
using System;

namespace Bentley.ECExchangeApplication.Controls.Differencing
{
    ///<summary>Options for rendering presentation objects.</summary>
    /// <remarks>Consumers should not construct instances of this object. This class is provided to avoid version conflicts
    /// when new presentation methods are added to the view models that consume ControlOptions.  Please construct
    /// an instance of this object and set the desired properties by using syntax such as:
    /// <para>PresentationOptions options = new PresentationOptions();</para>
    /// <para>options.UseClassDisplayLabels = false;</para>
    /// </remarks>
    public class PresentationOptions
    {
        public PresentationOptions()
        {
        }
        /// <summary>
        /// Every display switch in this class starts as true, so a new instance shows everything
        /// until a consumer turns items off.
        /// </summary>
        private bool _showClassesInHierarchicalMode = true;

        public bool ShowClassesInHierarchicalMode
        {
            get { return _showClassesInHierarchicalMode; }
            set { _showClassesInHierarchicalMode = value; }
        }

        private bool _useClassDisplayLabels = true;
        ///<summary>Gets or sets whether to use the DiplayLabel of a Class.</summary>
        public bool UseClassDisplayLabels
        {
            get { return _useClassDisplayLabels; }
            set { _useClassDisplayLabels = value; }
        }

        private bool _showDomainImages = true;

        public bool ShowDomainImages
        {
            get { return _showDomainImages; }
            set { _showDomainImages = value; }
        }

        private bool _showClassTypeInFlatMode = true;

        public bool ShowClassTypeInFlatMode
        {
            get { return _showClassTypeInFlatMode; }
            set { _showClassTypeInFlatMode = value; }
        }

        private bool _showRelationshipsInFlatMode = true;

        public bool ShowRelationshipsInFlatMode
        {
            get { return _showRelationshipsInFlatMode; }
            set { _showRelationshipsInFlatMode = value; }
        }
        /// <summary>
        /// This has no initializer, so it holds the enum's zero value until a consumer sets it.
        /// </summary>
        private ValuesOrientation _valuesOrientation;

        ///<summary>Gets/sets orientation for displaying init and new values.</summary>
        public ValuesOrientation ValuesOrientation
        {
            get { return _valuesOrientation; }
            set { _valuesOrientation = value; }
        }
        private string _sourceValueLabel;

        ///<summary>Gets/sets title for Valuees coming from instance being compared against.</summary>
        public string SourceValueLabel
        {
            get
            {
                // Null and empty both fall back to the localized default, so assigning an empty
                // string restores the default title rather than showing a blank heading.
                if (!string.IsNullOrEmpty(_sourceValueLabel))
                    return _sourceValueLabel;
                else return LocalizedStrings.NewValue;
            }
            set { _sourceValueLabel = value; }
        }
        private string _targetValueLabel;
        ///<summary>Gets/sets title for Values coming from instance being compared to.</summary>
        public string TargetValueLabel
        {
            get
            {
                // Same rule as SourceValueLabel: null or empty yields the localized default title.
                if (!string.IsNullOrEmpty(_targetValueLabel))
                    return _targetValueLabel;
                else return LocalizedStrings.InitValue;
            }
            set { _targetValueLabel = value; }
        }
    }

    /// <summary>
    /// EventArgs class for progress information
    /// </summary>
    public class ProgressEventArgs : EventArgs
    {
        private string _status;
        private int _progress;
        /// <summary>
        /// Only the Abort setter changes this, and only when aborting is supported.
        /// </summary>
        private bool _cancel = false;
        private bool _supportsAborting;

        /// <summary>
        /// Ctor
        /// </summary>
        /// <param name="status"></param>
        /// <param name="progress"></param>
        /// <param name="supportsAborting"></param>
        public ProgressEventArgs(string status, int progress, bool supportsAborting)
        {
            _status = status;
            // This is stored as given with no range check, so readers should not assume it lies
            // between 0 and 100.
            _progress = progress;
            _supportsAborting = supportsAborting;
        }

        /// <summary>
        /// gets the operation description
        /// </summary>
        public string Status
        {
            get { return _status; }
        }

        /// <summary>
        /// Returns the operation completion percentage
        /// </summary>
        public int Progress
        {
            get { return _progress; }
        }

        /// <summary>
        /// Gets or sets whether to abort the operation
        /// </summary>
        public bool Abort
        {
            get { return _cancel; }
            // Writes are ignored unless the instance was created with supportsAborting true, so
            // Abort stays false for operations that cannot be interrupted. A handler should check
            // SupportsAborting rather than assume the value it set took effect.
            set { if (_supportsAborting) _cancel = value; }
        }

        /// <summary>
        /// Returns whether the consumer support interupting the operation
        /// </summary>
        public bool SupportsAborting
        {
            get { return _supportsAborting; }
        }
#pragma warning restore
    }
}
