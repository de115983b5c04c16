using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Windows.Forms;
using ExcelTools;
using NetOffice.ExcelApi;
using FenbeRo;
using UISupport;
using SpreadsheetGear;
using IRange = SpreadsheetGear.IRange;

namespace ModelMaker.Issues
{
    /// <summary>
    /// Defines one issue. This is the base type. Others may need
    /// to inherit from this issue.
    /// 
    /// The first 4 parameters are common to all the issues.
    /// </summary>
    class Issue : IIssue
    {
        #region Constructor
        public Issue()
        {
            // Parameters starts empty, so callers can add to it without a null check.
            this.Parameters = new List<IIssueParameter>();
        }
        #endregion

        #region Properties
        public string Description { get; set; }
        public string RaisedBy { get; set; }
        public DateTime DateRaised { get; set; }
        /// <summary>
        /// Held as a bool, while the sheet log writes "N" for an unresolved issue.
        /// </summary>
        public bool Resolved { get; set; }
        public List<IIssueParameter> Parameters { get; set; }
        #endregion
    }

    /// <summary>
    /// Two issues that conflict, with text describing the conflict.
    /// </summary>
    public class IssuePair
    {
        #region Fields
        public readonly IIssue Issue1;
        public readonly IIssue Issue2;
        public readonly string conflict;
        #endregion

        #region Constructor
        public IssuePair(IIssue issue1, IIssue issue2, string conflictDescription)
        {
            this.Issue1 = issue1;
            this.Issue2 = issue2;
            this.conflict = conflictDescription;
        }
        #endregion
    }
}
