using System.Collections.Generic;
using System.Windows;

namespace MireRa.Class
{
    /// <summary>
    /// One row of the provisional session grid, bound by property name in
    /// ProvisionalSessionSummary.xaml.
    /// </summary>
    public class ProvsionalSessionGrid
    {
        public string SN { get; set; }
        public string StartTime { get; set; }
        public string EndTime { get; set; }
        public string Duration { get; set; }
        public string TestCondition { get; set; }
        public string O2FlowRate { get; set; }
        public string TestConditionDesc { get; set; }
        public List<comboBoxSource> TestConditionCombo { get; set; }
        public List<comboBoxSource> O2FlowRateCombo { get; set; }
        public Visibility O2FlowRateVisibility { get; set; }
    }
}
