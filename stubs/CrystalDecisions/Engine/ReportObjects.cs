// Stand-in for CrystalDecisions.CrystalReports.Engine.ReportObjects (report engine runtime, not served by any registry).
// Holds the objects a typed report declares (layouts are absent).
using System;
using System.Collections;
using System.Collections.Generic;

namespace CrystalDecisions.CrystalReports.Engine
{
    public class ReportObjects : IEnumerable
    {
        private readonly List<ReportObject> mOggetti = new List<ReportObject>();

        public int Count { get { return mOggetti.Count; } }
        public ReportObject this[int index] { get { return mOggetti[index]; } }

        /// <summary>The object of that name (case-insensitive), or null when the report has none.</summary>
        public ReportObject this[string name]
        {
            get
            {
                foreach (ReportObject o in mOggetti)
                    if (string.Equals(o.Name, name, StringComparison.OrdinalIgnoreCase)) return o;
                return null;
            }
        }

        internal void Add(ReportObject o) { mOggetti.Add(o); }
        public IEnumerator GetEnumerator() { return mOggetti.GetEnumerator(); }
    }
}
