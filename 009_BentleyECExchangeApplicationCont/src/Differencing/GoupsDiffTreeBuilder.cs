/*
 * Builds a three-level difference tree from a DiffManager: schema nodes at the top, class nodes
 * under each schema and instance nodes under each class. The first access to RootNodes builds two
 * maps from the comparer's keys: a sorted class list per schema and a key list per
 * schema-plus-class. Later expansions read from these maps. Instance nodes take their status from
 * the comparer and are checkable only when the policy provider reports them committable. Schema
 * and class folders become checkable once a difference reaches them, and checking a folder passes
 * the check on to its children.
 */
#region Using Clauses
using System;
using System.Collections;
using System.Collections.Generic;

using System.Windows.Forms;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Instance;
using Bentley.ECExchange.Differencing;

#endregion

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    internal class GoupsDiffTreeBuilder : DiffTreeBuilder
        {
        /// <summary>
        /// Schema name to its class names, sorted by name; when shown, relationship classes are
        /// appended after the others.
        /// </summary>
        Dictionary<string, List<string>> _classMap;
        /// <summary>
        /// Schema name joined to class name, mapped to that class's keys in the order the comparer
        /// listed them.
        /// </summary>
        Dictionary<string, List<ECKey>> _typeMap;
        
        DiffManager _manager;
       
        public GoupsDiffTreeBuilder(DiffManager diffManager)
            {
            this._manager = diffManager;
            }

        protected override void DoPopulateChildNodes(DiffNode node)
            {
            // Null marks the top level, which RootNodes asks for once.
            if (node == null)
                {
                this.CreateMaps();

                List<string> schemaNames = new List<string>(this._classMap.Keys);
                schemaNames.Sort();

                foreach (string schemaName in schemaNames)
                    {
                    DiffNode schemaDiffNode = new DiffNode(schemaName);
                    // Schema nodes start as Indefinite; UpdateParentNodesStatuses clears this once
                    // their children are known.
                    schemaDiffNode.Status = DiffNodeStatus.Indefinite;
                    schemaDiffNode.HasChildren = true;
                    schemaDiffNode.Tag = new SchemaContext(schemaName);
                    this.SetNodeImage(schemaDiffNode);
                    this.RootNodes.Add(schemaDiffNode);
                    }
                }
            else
                {
                // The Tag type tells the level. Instance nodes carry an ECKeyContext and have
                // HasChildren false, so they are never expanded.
                if (node.Tag is SchemaContext)
                    {
                    this.PopulateClassNodes(node);
                    }
                else if (node.Tag is ClassContext)
                    {
                    this.PopulateInstanceNodes(node);
                    }
                }
            }

        private void PopulateClassNodes(DiffNode schemaNode)
            {
            string schemaName = ((SchemaContext)schemaNode.Tag).Schema;

            foreach (string className in this._classMap[schemaName])
                {
                // The class caption comes from the instance behind the class's first key, looked
                // up in the target set and then in the source set.
                ECKey firstKey = this._typeMap[schemaName + className][0];
                IECInstance classDefinition = this._manager.TargetSet.GetInstance(firstKey);
                if (classDefinition == null)
                    {
                    classDefinition = this._manager.SourceSet.GetInstance(firstKey);
                    }

                String caption = this._manager.NamingProvider.GetName(classDefinition.ClassDefinition);
                DiffNode classDiffNode = new DiffNode(caption);
                string typeName = classDefinition is IECRelationshipInstance ? LocalizedStrings.Relationship : LocalizedStrings.Class;
                // The type suffix changes only the caption; the order of classes was already set
                // by class name in the maps.
                if (this._manager.Options.ShowClassTypeInFlatMode)
                    {
                    classDiffNode.Text += " : " + typeName;
                    }

                classDiffNode.Status = DiffNodeStatus.Indefinite;
                classDiffNode.Tag = new ClassContext(schemaName, className, typeName);                
                schemaNode.Nodes.Add(classDiffNode);
                classDiffNode.HasChildren = true;
                this.SetNodeImage(classDiffNode);
                }
            }

        private void PopulateInstanceNodes(DiffNode classNode)
            {
            ClassContext classContext = (ClassContext)classNode.Tag;
            List<DiffNode> instanceNodes = new List<DiffNode>(5000);

            foreach (ECKey key in this._typeMap[classContext.Schema + classContext.Class])
                {
                DiffNode instanceNode = new DiffNode(this._manager.NamingProvider.GetName(key));
                // The comparer's DiffStatus for the key is mapped across, with unknown values
                // becoming Indefinite.
                instanceNode.Status = DiffTreeBuilder.GetStatus(this._manager.Comparer.GetStatus(key));
                instanceNode.Tag = new ECKeyContext(instanceNode.Text, key);
                instanceNode.BackedKeys.Add(key);

                instanceNodes.Add(instanceNode);
                instanceNode.HasChildren = false;
                instanceNode.IsResourceBacked = this._manager.Comparer.GetPair(key).IsResourceBacked;

                instanceNode.IsCommitable = this._manager.PolicyProvider.IsCommitable(key);
                // Only committable instances can be checked.
                instanceNode.IsCheckable = instanceNode.IsCommitable;

                this.SetNodeImage(instanceNode);
                }

            // Sorted by Text through DiffNode.CompareTo (ordinal), then attached in one AddRange.
            instanceNodes.Sort();

            classNode.Nodes.AddRange(instanceNodes);
            }

        private void CreateMaps()
            {
            this._typeMap = new Dictionary<string, List<ECKey>>();
            this._classMap = GetSchemaClassMap(this._manager.Comparer.GetAllInstanceKeys(), this._typeMap);

            if (this._manager.Options.ShowRelationshipsInFlatMode)
                {
                Dictionary<string, List<string>> relMap = GetSchemaClassMap(this._manager.Comparer.GetAllRelationshipKeys(), this._typeMap);                

                foreach (string schemaName in relMap.Keys)
                    {
                    List<string> classes;
                    if (this._classMap.TryGetValue(schemaName, out classes))
                        {
                        // When relationships are shown, their classes are appended after the
                        // schema's instance classes without re-sorting, or they form a new schema
                        // entry.
                        classes.AddRange(relMap[schemaName]);
                        }
                    else
                        {
                        this._classMap.Add(schemaName, relMap[schemaName]);
                        }
                    }
                }
            }

        static private Dictionary<string, List<string>> GetSchemaClassMap(List<ECKey> keys, Dictionary<string, List<ECKey>> overallTypeMap)
            {
            // The inner dictionary is used as a set of class names for each schema.
            Dictionary<string, Dictionary<string, string>> map = new Dictionary<string, Dictionary<string, string>>();

            foreach (ECKey key in keys)
                {
                Dictionary<string, string> classNames;
                if (!map.TryGetValue(key.SchemaName, out classNames))
                    {
                    classNames = new Dictionary<string, string>();
                    map.Add(key.SchemaName, classNames);
                    }

                if (!classNames.ContainsKey(key.ClassName))
                    {
                    classNames.Add(key.ClassName, key.ClassName);
                    }

                // Every key is also appended to its schema-plus-class list. For example, keys A.X,
                // A.Y, A.X give classes X and Y for schema A, with lists of two keys and one key.
                if (overallTypeMap.ContainsKey(key.SchemaName + key.ClassName))
                    {
                    overallTypeMap[key.SchemaName + key.ClassName].Add(key);
                    }
                else
                    {
                    overallTypeMap.Add(key.SchemaName + key.ClassName, new List<ECKey>(new ECKey[] { key }));
                    }
                }

            Dictionary<string, List<string>> result = new Dictionary<string, List<string>>();

            foreach (KeyValuePair<string, Dictionary<string, string>> pair in map)
                {
                List<string> classNameList = new List<string>(pair.Value.Values);
                classNameList.Sort();
                result.Add(pair.Key, classNameList);
                }

            return result;
            }

        protected override void SetNodeImage(DiffNode dn)
            {
            // Folder images reflect only the DifferentByChild bit.
            bool isDiff = ((dn.Status & DiffNodeStatus.DifferentByChild) > 0);

            if (dn.Tag is SchemaContext || dn.Tag is ClassContext)
                {
                dn.ExpandedImageIndex = this._manager.ImageProvider.GetExpandedFolderImageIndex(isDiff);
                dn.CollapsedImageIndex = this._manager.ImageProvider.GetCollapsedFolderImageIndex(isDiff);
                }
            else
                {
                // A node that is not a folder must carry an ECKeyContext. Its image comes from the
                // class of its instance, looked up in the target set first, and only the collapsed
                // index is set.
                ECKey key = ((ECKeyContext)dn.Tag).Key;
                IECInstance sourceInstance = this._manager.TargetSet.GetInstance(key);
                if (sourceInstance == null)
                    {
                    sourceInstance = this._manager.SourceSet.GetInstance(key);
                    }

                dn.CollapsedImageIndex = this._manager.ImageProvider.GetImageIndex(sourceInstance.ClassDefinition, isDiff, dn.IsResourceBacked);
                }
            }
        
        protected internal override void OnNodeChecked(DiffNode node)
            {
            base.OnNodeChecked(node);

            // A folder without keys passes its new state to its direct children only. A child
            // folder that is checkable and DifferentByChild then does the same through this
            // override, so checking a schema reaches its classes and their instances.
            if (node.IsDifferentByChild && !node.HasBackedKeys)
                {
                this.CheckUncheckSubNodes(node, node.IsChecked, false);
                }
            }

        protected override bool UpdateCheckableState(DiffNode dn)
            {            
            // A folder becomes checkable once a child difference has reached it and it is no
            // longer Indefinite; nothing here makes it uncheckable again.
            if (!dn.IsCheckable && !dn.IsIndefinite && dn.IsDifferentByChild)
                {
                dn.IsCheckable = true;                
                return true;
                }

            return false;
            }
        }
    }
