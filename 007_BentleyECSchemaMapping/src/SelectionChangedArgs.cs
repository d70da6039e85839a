/*
 * Event data carrying the name of the selected mapping as a string, which can also be changed
 * after construction.
 */
using System;

namespace Bentley.EC.SchemaMapping
{
    public class SelectionChangedArgs:EventArgs
    {
        private string m_selectedMapping;

        public SelectionChangedArgs(string selectedMapping)
        {
            m_selectedMapping = selectedMapping;
        }

        public string SelectedMapping
        {
            get
            {
                return m_selectedMapping;
            }
            set
            {
                m_selectedMapping = value;
            }
        }
    }
}
