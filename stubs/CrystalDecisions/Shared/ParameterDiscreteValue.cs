// Stand-in for CrystalDecisions.Shared.ParameterDiscreteValue (report engine runtime, not served by any registry).
// Layouts are absent, so a parameter exists once it is named.
using System;
using System.Collections;
using System.Collections.Generic;

namespace CrystalDecisions.Shared
{
    public class ParameterDiscreteValue
    {
        public object Value { get; set; }
    }
}
