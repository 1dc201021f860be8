// Stand-in for CrystalDecisions.CrystalReports.Engine.Sections (report engine runtime, not served by any registry).
using System;
using System.Collections;
using System.Collections.Generic;

namespace CrystalDecisions.CrystalReports.Engine
{
    public class Sections : IEnumerable
    {
        private readonly List<Section> mSezioni = new List<Section>();

        public int Count { get { return mSezioni.Count; } }
        public Section this[int index] { get { return mSezioni[index]; } }

        /// <summary>
        /// An unknown name gives null in this stub, whereas Crystal Reports raises an error.
        /// </summary>
        public Section this[string name]
        {
            get
            {
                foreach (Section s in mSezioni)
                    if (string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase)) return s;
                return null;
            }
        }

        internal void Add(Section s) { mSezioni.Add(s); }
        public IEnumerator GetEnumerator() { return mSezioni.GetEnumerator(); }
    }
}
