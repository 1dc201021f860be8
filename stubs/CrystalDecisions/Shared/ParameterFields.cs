// Stand-in for CrystalDecisions.Shared.ParameterFields (report engine runtime, not served by any registry).
// Layouts are absent, so a parameter exists once it is named.
using System;
using System.Collections;
using System.Collections.Generic;

namespace CrystalDecisions.Shared
{
    public class ParameterFields : IEnumerable
    {
        private readonly List<ParameterField> mCampi = new List<ParameterField>();

        public int Count { get { return mCampi.Count; } }
        public ParameterField this[int index] { get { return mCampi[index]; } }

        /// <summary>The field of that name (case-insensitive); created on first use.</summary>
        public ParameterField this[string name]
        {
            get
            {
                foreach (ParameterField f in mCampi)
                    if (string.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase)) return f;
                ParameterField nuovo = new ParameterField { Name = name };
                mCampi.Add(nuovo);
                return nuovo;
            }
        }

        public void Add(ParameterField field) { mCampi.Add(field); }
        public IEnumerator GetEnumerator() { return mCampi.GetEnumerator(); }
    }
}
