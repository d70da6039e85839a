/*
 * Small holders stored in DiffNode.Tag that tell node kinds apart and carry what each kind needs.
 * They hold a schema name, a schema and class name with a type caption, an instance name with its
 * ECKey, or a name with a pair of InstanceNode values.
 */
using System;
using Bentley.ECExchange.Differencing;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    internal class SchemaContext
        {
        public string Schema;

        public SchemaContext (string schemaName)
            {
            this.Schema = schemaName;
            }
        }

    internal class ClassContext
        {
        public string Schema;
        public string Class;
        /// <summary>
        /// Caption for the kind of class (relationship or class), added after the class name when
        /// that option is on.
        /// </summary>
        public string Type;        

        public ClassContext (string schemaName, string className, string type)
            {              
            this.Schema = schemaName;
            this.Class = className;
            this.Type = type;
            }
        }

    internal class ECKeyContext
        {
        public string Name;
        /// <summary>
        /// Key used to find the node's instance, for example when choosing its image.
        /// </summary>
        public ECKey Key;        

        public ECKeyContext (string name, ECKey key)
            {
            this.Name = name;
            this.Key =  key;
            }
        }

    internal class NodePairContext
        {
        public string Name;
        public Pair<InstanceNode> Pair;

        public NodePairContext (string name, Pair<InstanceNode> pair)
            {
            this.Name = name;
            this.Pair = pair;
            }
        }
    }
