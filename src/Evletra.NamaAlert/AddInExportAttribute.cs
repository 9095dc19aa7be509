/*
 * Marks a class as a MEF export and attaches a fixed set of descriptive values to it. Because the
 * attribute is a metadata attribute, MEF copies each public property into the export's metadata,
 * so importers can read these values without creating the class. The constructor fills the
 * identifier and name, and the other properties are set through named arguments in the attribute
 * usage.
 */
using System;
using System.ComponentModel.Composition;
using System.Diagnostics;


namespace Evletra.NamaAlert
{
    /// <summary>
    /// MEF turns each public property below into a metadata entry keyed by the property's name; it
    /// can only be placed on classes.
    /// </summary>
    [MetadataAttribute, AttributeUsage(AttributeTargets.Class)]
    public class AddInExportAttribute : ExportAttribute
    {
        /// <summary>
        /// Backing fields are hidden from the debugger so only the properties appear in watch
        /// windows.
        /// </summary>
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private string _Guid;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private string _Name;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private string _Description;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private string _Publisher;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private bool _HasSetting;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private bool _HasContent;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private bool _HasSidebar;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private string _IconUri;


        /// <summary>
        /// The accessors are marked as non-user code so the debugger steps over them.
        /// </summary>
        public string Guid { [DebuggerNonUserCode()]
            get { return this._Guid; } [DebuggerNonUserCode()]
            set { this._Guid = value; } }
        public string Name { [DebuggerNonUserCode()]
            get { return this._Name; } [DebuggerNonUserCode()]
            set { this._Name = value; } }
        public string Description { [DebuggerNonUserCode()]
            get { return this._Description; } [DebuggerNonUserCode()]
            set { this._Description = value; } }
        public string Publisher { [DebuggerNonUserCode()]
            get { return this._Publisher; } [DebuggerNonUserCode()]
            set { this._Publisher = value; } }
        /// <summary>
        /// These flags stay false unless set by a named argument, for example HasSidebar = true.
        /// </summary>
        public bool HasSetting { [DebuggerNonUserCode()]
            get { return this._HasSetting; } [DebuggerNonUserCode()]
            set { this._HasSetting = value; } }
        public bool HasContent { [DebuggerNonUserCode()]
            get { return this._HasContent; } [DebuggerNonUserCode()]
            set { this._HasContent = value; } }
        public bool HasSidebar { [DebuggerNonUserCode()]
            get { return this._HasSidebar; } [DebuggerNonUserCode()]
            set { this._HasSidebar = value; } }
        public string IconUri { [DebuggerNonUserCode()]
            get { return this._IconUri; } [DebuggerNonUserCode()]
            set { this._IconUri = value; } }


        /// <summary>
        /// The parameterless base constructor exports the decorated class under its own type as the
        /// contract; guid and name are stored as given, with no check.
        /// </summary>
        public AddInExportAttribute(string guid, string name)
        {
            this.Guid = guid;
            this.Name = name;
        }
    }
}
