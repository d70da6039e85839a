// Stand-in for the maker's EC property pane (Bentley.ECObjects.UI): the custom attributes that the
// pane reads from a class's properties (category, priority, extended type, hidden), and a pane that
// edits the first instance of its list set in a PropertyGrid, each property under its category and
// in priority order, extended types edited by the UI type editor registered for them. A value set in
// the pane raises the instance's ECPropertyValueChanged.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing.Design;
using System.Windows.Forms;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;

namespace Bentley.ECObjects.UI
{
    /// <summary>The category custom attribute: the pane groups a class's properties under it.</summary>
    public class ECCategory : ECInstance
    {
        internal ECCategory(IECClass categoryClass) : base(categoryClass) { }
    }

    /// <summary>A property of an instance as the pane's grid sees it.</summary>
    public class ECEnumerablePropertyDescriptor : PropertyDescriptor
    {
        private readonly IECInstance m_instance;
        private readonly IECProperty m_property;
        private readonly Attribute[] m_attributes;

        internal ECEnumerablePropertyDescriptor(IECInstance instance, IECProperty property, string category, Attribute[] attributes)
            : base(property.Name, attributes)
        {
            m_instance = instance;
            m_property = property;
            Category2 = category;
            m_attributes = attributes;
        }

        private string Category2 { get; set; }
        public override string Category { get { return Category2 ?? base.Category; } }
        public override string DisplayName { get { return m_property.DisplayLabel ?? m_property.Name; } }
        public IECPropertyValue PropertyValue { get { return m_instance[m_property.Name]; } }
        public override Type ComponentType { get { return typeof(InstanceTypeDescriptor); } }
        public override bool IsReadOnly { get { return false; } }
        public override Type PropertyType { get { return typeof(string); } }
        public override bool CanResetValue(object component) { return false; }
        public override void ResetValue(object component) { }
        public override bool ShouldSerializeValue(object component) { return false; }

        public override object GetValue(object component)
        {
            return PropertyValue.StringValue;
        }

        public override void SetValue(object component, object value)
        {
            IECPropertyValue propertyValue = PropertyValue;
            string text = value == null ? null : value.ToString();
            if (propertyValue.StringValue == text)
                return;
            propertyValue.StringValue = text;
            ECInstance instance = m_instance as ECInstance;
            if (instance != null)
                instance.OnECPropertyValueChanged(propertyValue);
        }
    }

    /// <summary>An instance as a component of the grid: one descriptor a property that is not hidden.</summary>
    internal class InstanceTypeDescriptor : CustomTypeDescriptor
    {
        private readonly IECInstance m_instance;

        public InstanceTypeDescriptor(IECInstance instance)
        {
            m_instance = instance;
        }

        public override PropertyDescriptorCollection GetProperties()
        {
            return GetProperties(null);
        }

        public override PropertyDescriptorCollection GetProperties(Attribute[] attributes)
        {
            List<KeyValuePair<int, PropertyDescriptor>> list = new List<KeyValuePair<int, PropertyDescriptor>>();
            foreach (IECProperty property in m_instance.ClassDefinition.AllProperties())
            {
                if (property.GetCustomAttribute(ECPropertyPane.HidePropertyClass) != null)
                    continue;
                IECInstance category = property.GetCustomAttribute(ECPropertyPane.CategoryClass);
                IECInstance priority = property.GetCustomAttribute(ECPropertyPane.PriorityClass);
                IECInstance extendedType = property.GetCustomAttribute(ECPropertyPane.ExtendTypeClass);
                List<Attribute> attrs = new List<Attribute>();
                Type editor;
                if (extendedType != null && ECPropertyPane.Editors.TryGetValue(extendedType["Name"].StringValue, out editor))
                    attrs.Add(new EditorAttribute(editor, typeof(UITypeEditor)));
                list.Add(new KeyValuePair<int, PropertyDescriptor>(priority == null ? 0 : priority["Priority"].IntValue,
                    new ECEnumerablePropertyDescriptor(m_instance, property, category == null ? null : category["DisplayLabel"].StringValue, attrs.ToArray())));
            }
            list.Sort((a, b) => b.Key.CompareTo(a.Key));
            return new PropertyDescriptorCollection(list.ConvertAll(p => p.Value).ToArray());
        }

        public override object GetPropertyOwner(PropertyDescriptor pd) { return this; }
    }

    /// <summary>The editor of an extended type, called with the instance's property value and its descriptor.</summary>
    public abstract class ECPropertyUITypeEditor : UITypeEditor
    {
        public abstract object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value, IECPropertyValue propertyValue, ECEnumerablePropertyDescriptor propertyDescriptor);

        public virtual bool GetPaintValueSupported(ITypeDescriptorContext context, IECPropertyValue propertyValue, ECEnumerablePropertyDescriptor propertyDescriptor)
        {
            return false;
        }

        public virtual void PaintValue(PaintValueEventArgs args, IECPropertyValue propertyValue, ECEnumerablePropertyDescriptor propertyDescriptor)
        {
        }

        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
        {
            ECEnumerablePropertyDescriptor descriptor = context == null ? null : context.PropertyDescriptor as ECEnumerablePropertyDescriptor;
            if (descriptor == null)
                return value;
            return EditValue(context, provider, value, descriptor.PropertyValue, descriptor);
        }
    }

    /// <summary>A header of the pane's group panel.</summary>
    public class ECGroupPanelHeader
    {
        public bool Enabled { get; set; }
    }

    public class ECGroupPanel
    {
        private readonly ECGroupPanelHeader m_header = new ECGroupPanelHeader();
        public ECGroupPanelHeader Header { get { return m_header; } }
    }

    public class ECGroupPanelCollection : List<ECGroupPanel>
    {
        public ECGroupPanel First { get { return Count == 0 ? null : this[0]; } }
    }

    public partial class ECPropertyPane : UserControl
    {
        internal const string CategoryClass = "Category";
        internal const string PriorityClass = "PropertyPriority";
        internal const string ExtendTypeClass = "ExtendType";
        internal const string HidePropertyClass = "HideProperty";
        internal static readonly Dictionary<string, Type> Editors = new Dictionary<string, Type>();
        private static ECSchema s_attributeSchema;

        private ECInstanceListSet m_instanceListSet;
        private readonly PropertyGrid m_grid = new PropertyGrid();
        private readonly ECGroupPanelCollection m_groupPanels = new ECGroupPanelCollection();

        private static IECInstance CreateAttribute(string className, params object[] namesAndValues)
        {
            lock (Editors)
            {
                if (s_attributeSchema == null)
                {
                    s_attributeSchema = new ECSchema("EditorCustomAttributes", 1, 0, "beca");
                    foreach (string[] cls in new[] {
                        new[] { CategoryClass, "Name", "DisplayLabel", "Description", "Priority", "Expand" },
                        new[] { PriorityClass, "Priority" },
                        new[] { ExtendTypeClass, "Name" },
                        new[] { HidePropertyClass, "If", "IfReadOnly" } })
                    {
                        ECClass ecClass = new ECClass(cls[0]);
                        for (int i = 1; i < cls.Length; i++)
                            ecClass.Add(new ECProperty(cls[i], ECObjects.StringType));
                        s_attributeSchema.AddClass(ecClass);
                    }
                }
            }
            IECInstance instance = s_attributeSchema[className].CreateInstance();
            for (int i = 0; i < namesAndValues.Length; i += 2)
                instance[(string)namesAndValues[i]].NativeValue = namesAndValues[i + 1];
            return instance;
        }

        public static ECCategory CreateCategory(string name, string displayLabel, string description, int priority, bool expand)
        {
            ECCategory category = new ECCategory(CreateAttribute(CategoryClass).ClassDefinition);
            foreach (IECPropertyValue value in CreateAttribute(CategoryClass, "Name", name, "DisplayLabel", displayLabel, "Description", description, "Priority", priority, "Expand", expand))
                category[value.Property.Name].NativeValue = value.NativeValue;
            return category;
        }

        public static ECCategory CreateCategory(string name, string displayLabel, string description, int priority)
        {
            return CreateCategory(name, displayLabel, description, priority, true);
        }

        public static void SetPriority(IECProperty property, int priority)
        {
            property.SetCustomAttribute(CreateAttribute(PriorityClass, "Priority", priority));
        }

        public static IECInstance CreateExtendedType(string name)
        {
            return CreateAttribute(ExtendTypeClass, "Name", name);
        }

        public static IECInstance CreateHidePropertyAttribute(bool hide, bool hideIfReadOnly)
        {
            return CreateAttribute(HidePropertyClass, "If", hide, "IfReadOnly", hideIfReadOnly);
        }

        /// <summary>The UI type editor (an ECPropertyUITypeEditor) of the extended type.</summary>
        public static void SetExtendedTypeWinFormUIEditor(IECInstance extendedType, Type editorType)
        {
            Editors[extendedType["Name"].StringValue] = editorType;
        }

        /// <summary>The pane over the first instance of the set; the flags, state file and label width are not used here (the grid shows categories, no tool bar or description, so that a short pane shows its rows).</summary>
        public ECPropertyPane(ECInstanceListSet instanceListSet, object filter, object context, string title, bool flag1, bool flag2, bool flag3, string statePath, int labelWidth)
        {
            m_instanceListSet = instanceListSet;
            m_groupPanels.Add(new ECGroupPanel());
            m_grid.Dock = DockStyle.Fill;
            m_grid.ToolbarVisible = false;
            m_grid.HelpVisible = false;
            m_grid.PropertySort = PropertySort.Categorized;
            Controls.Add(m_grid);
            RefreshAllPropertyGrids();
        }

        public ECInstanceListSet InstanceListSet { get { return m_instanceListSet; } }
        public ECGroupPanelCollection GroupPanels { get { return m_groupPanels; } }
        internal PropertyGrid Grid { get { return m_grid; } }

        public void RefreshAllPropertyGrids()
        {
            bool any = m_instanceListSet != null && m_instanceListSet.Count > 0 && m_instanceListSet[0].Count > 0;
            m_grid.SelectedObject = any ? new InstanceTypeDescriptor(m_instanceListSet[0][0]) : null;
        }

        public void RefreshProperties()
        {
            m_grid.Refresh();
        }

        /// <summary>Selects the grid item of the property.</summary>
        public void SelectProperty(string className, string propertyName)
        {
            GridItem item = m_grid.SelectedGridItem;
            while (item != null && item.Parent != null)
                item = item.Parent;
            Select(item, propertyName);
        }

        private void Select(GridItem item, string propertyName)
        {
            if (item == null)
                return;
            foreach (GridItem child in item.GridItems)
            {
                if (child.PropertyDescriptor != null && child.PropertyDescriptor.Name == propertyName)
                {
                    child.Select();
                    return;
                }
                Select(child, propertyName);
            }
        }
    }
}
