using System.Collections.Generic;
using System.Drawing;
using Bentley.ECExchange.Differencing;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    /// <summary>
    /// Validates a selection of compared instances.
    /// </summary>
    public interface IExternValidator
        {
        /// <summary>
        /// Validates the selected keys.
        /// </summary>
        /// <param name="comparer">Comparer holding the instance sets</param>
        /// <param name="selectedKeys">Keys of selected instances</param>
        /// <returns>Validation results</returns>
        ExternValiationResults Validate (ObjectSetComparer comparer, List<ECKey> selectedKeys);
        }

    /// <summary>
    /// Provides images for classes.
    /// </summary>
    public interface IImagingExtension
        {
        /// <summary>
        /// Gets the image for a class.
        /// </summary>
        /// <param name="ecClass">Class</param>
        /// <returns>Image</returns>
        Image GetImage (IECClass ecClass);
        }

    /// <summary>
    /// Provides child nodes for the navigation tree.
    /// </summary>
    internal interface IInstanceNavigator
        {
        /// <summary>
        /// Gets child nodes of a node.
        /// </summary>
        /// <param name="parent">Parent node</param>
        /// <returns>Child nodes</returns>
        List<InstanceNode> GetNodes (InstanceNode parent);
        }

    /// <summary>
    /// Provides display names for instances.
    /// </summary>
    public interface INamingExtension
        {
        /// <summary>
        /// Gets the name of an instance.
        /// </summary>
        /// <param name="instance">Instance</param>
        /// <returns>Name</returns>
        string GetName (IECInstance instance);
        }
    }
