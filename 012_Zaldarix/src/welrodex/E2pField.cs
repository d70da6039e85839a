using System;
using System.Collections;

namespace Zaldarix.welrodex
{
    /// <summary>
    /// One extra field ("e2p") the licence server asks for after a login: its position, label,
    /// whether it is required, its length limits, its value and the values offered for it.
    /// </summary>
    public class E2pField
    {
        private int index;
        private String name;
        private bool required;
        private int min;
        private int max;
        private String value;
        private ArrayList values;

        public E2pField(int index, String name, bool required)
        {
            this.index = index;
            this.name = name;
            this.required = required;
        }

        public int getIndex()
        {
            return index;
        }

        public String getName()
        {
            return name;
        }

        public bool getRequired()
        {
            return required;
        }

        public int getMin()
        {
            return min;
        }

        public void setMin(int min)
        {
            this.min = min;
        }

        public int getMax()
        {
            return max;
        }

        public void setMax(int max)
        {
            this.max = max;
        }

        public String getValue()
        {
            return value;
        }

        public void setValue(String value)
        {
            this.value = value;
        }

        public ArrayList getValues()
        {
            return values;
        }

        public void setValues(ArrayList values)
        {
            this.values = values;
        }
    }
}
