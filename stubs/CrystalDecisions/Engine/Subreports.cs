// Stand-in for CrystalDecisions.CrystalReports.Engine.Subreports (report engine runtime, not served by any registry).
using System;
using System.Collections;
using System.Collections.Generic;

namespace CrystalDecisions.CrystalReports.Engine
{
    public class Subreports : IEnumerable
    {
        private readonly List<ReportDocument> mSottoreport = new List<ReportDocument>();

        public int Count { get { return mSottoreport.Count; } }
        public ReportDocument this[int index] { get { return mSottoreport[index]; } }

        /// <summary>
        /// An unknown subreport name gives null in this stub, whereas Crystal Reports raises an
        /// error.
        /// </summary>
        public ReportDocument this[string name]
        {
            get
            {
                foreach (ReportDocument r in mSottoreport)
                    if (string.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase)) return r;
                return null;
            }
        }

        internal void Add(ReportDocument r) { mSottoreport.Add(r); }
        public IEnumerator GetEnumerator() { return mSottoreport.GetEnumerator(); }
    }
}
