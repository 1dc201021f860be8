// Stand-in for CrystalDecisions.Shared.ParameterValues (report engine runtime, not served by any registry).
// Layouts are absent, so a parameter exists once it is named.
using System;
using System.Collections;
using System.Collections.Generic;

namespace CrystalDecisions.Shared
{
    public class ParameterValues : IEnumerable
    {
        private readonly List<ParameterDiscreteValue> mValori = new List<ParameterDiscreteValue>();

        public int Count { get { return mValori.Count; } }
        public ParameterDiscreteValue this[int index] { get { return mValori[index]; } }
        public void Add(ParameterDiscreteValue value) { mValori.Add(value); }
        public void AddValue(object value) { mValori.Add(new ParameterDiscreteValue { Value = value }); }
        public void Clear() { mValori.Clear(); }
        public IEnumerator GetEnumerator() { return mValori.GetEnumerator(); }
    }
}
