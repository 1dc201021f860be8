// Stand-in for CrystalDecisions.Shared.ParameterField (report engine runtime, not served by any registry).
// Layouts are absent, so a parameter exists once it is named.
using System;
using System.Collections;
using System.Collections.Generic;

namespace CrystalDecisions.Shared
{
    public class ParameterField
    {
        public ParameterField() { CurrentValues = new ParameterValues(); }
        public string Name { get; set; }
        public ParameterValues CurrentValues { get; set; }
        public bool HasCurrentValue { get { return CurrentValues.Count > 0; } }
    }
}
