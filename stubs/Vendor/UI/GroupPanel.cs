// Stand-in for the maker's UI controls (Bentley.UI.Controls.WinForms): the grouped property panel,
// which lists the property values of the EC instances it is given, one group per instance.
using System.Windows.Forms;
using Bentley.ECObjects.Instance;

namespace Bentley.UI.Controls.WinForms
{
    public class GroupPanel : Panel
    {
        public enum GroupLayoutPreset { TwoColumns, Category }

        readonly ListView m_list;

        public GroupPanel()
        {
            m_list = new ListView { View = View.Details, Dock = DockStyle.Fill, FullRowSelect = true, HeaderStyle = ColumnHeaderStyle.None };
            m_list.Columns.Add("Property", 150);
            m_list.Columns.Add("Value", 250);
            Controls.Add(m_list);
        }

        public GroupLayoutPreset LayoutPreset { get; set; }

        public virtual void SetInstanceListSet(ECInstanceListSet instances)
        {
            m_list.BeginUpdate();
            m_list.Items.Clear();
            m_list.Groups.Clear();
            if (null != instances)
            {
                foreach (ECInstanceList list in instances)
                    foreach (IECInstance instance in list)
                    {
                        ListViewGroup group = new ListViewGroup(instance.ClassDefinition.DisplayLabel ?? instance.ClassDefinition.Name);
                        m_list.Groups.Add(group);
                        foreach (IECPropertyValue value in instance)
                            m_list.Items.Add(new ListViewItem(new[] { value.AccessString, value.StringValue ?? "" }, group));
                    }
            }
            m_list.EndUpdate();
        }
    }
}
