/*
 * Nests TopFilterItem, a read-only pair of value and label whose ToString returns the label, so
 * whatever displays it by ToString shows the description while Value keeps the code.
 */
namespace AcnViewerControl
{
    class Filters
    {
        internal class TopFilterItem
        {
            public TopFilterItem(string value, string description)
            {
                _value = value;
                _description = description;
            }

            private string _value;
            public string Value { get { return _value; } }

            private string _description;
            public string Description { get { return _description; } }

            public override string ToString()
            {
                return _description;
            }
        }
    }
}
