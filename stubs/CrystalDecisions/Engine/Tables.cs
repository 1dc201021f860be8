// Stand-in for CrystalDecisions.CrystalReports.Engine.Tables (report engine runtime, not served by any registry).
// Layouts are absent: a table exists once it is named (declared by a typed report or asked for by a caller).
using System;
using System.Collections;
using System.Collections.Generic;

namespace CrystalDecisions.CrystalReports.Engine
{
    public class Tables : IEnumerable
    {
        private readonly List<Table> mTabelle = new List<Table>();

        public int Count { get { return mTabelle.Count; } }
        public Table this[int index] { get { return mTabelle[index]; } }

        public Table this[string name]
        {
            get
            {
                foreach (Table t in mTabelle)
                    if (string.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase)) return t;
                Table nuova = new Table(name);
                mTabelle.Add(nuova);
                return nuova;
            }
        }

        public IEnumerator GetEnumerator() { return mTabelle.GetEnumerator(); }
    }
}
