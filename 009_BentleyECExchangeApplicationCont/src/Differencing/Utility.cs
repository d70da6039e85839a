/*
 * Helpers that turn diff data into display text and decide whether a single property difference
 * counts. Status strings follow the same precedence as the text styles, tooltips read the compared
 * pair for an instance key through the DiffManager, and DifferenceIgnored isolates one property on
 * fresh instances before hashing and comparing them.
 */
using System;
using System.Collections.Generic;
using Bentley.ECObjects.Instance;
using Bentley.ECExchange.Differencing;
using Bentley.ECSystem.Repository;
using Bentley.ECObjects.Schema;
using Bentley.Exceptions;

namespace Bentley.ECExchangeApplication.Controls.Differencing
{
    abstract class Utility
    {
        public static string ConnectionToString(RepositoryConnection connection)
        {
            // Yields "provider : location", with the provider's display label looked up from the
            // connection service by the connection's plug-in id; a null connection gives the
            // localized empty value instead.
            if (null != connection)
            {
                RepositoryConnectionService service = RepositoryConnectionServiceFactory.GetService();
                // Connection provider as DisplayLabel
                string provider = service.GetECPluginIdentifier(connection.Session, connection.RepositoryIdentifier.ECPluginID).DisplayLabel;
                return provider + " : " + connection.RepositoryIdentifier.Location;
            }

            return LocalizedStrings.EmptyValue;
        }

        public static string GetStatusString(DiffNodeStatus status)
        {
            // Changed is checked before Inserted and Deleted, so a combined status reads as
            // Modified; a status with none of these bits reads as Equal.
            if ((status & DiffNodeStatus.Changed) > 0)
            {
                return LocalizedStrings.Modified;
            }
            if ((status & DiffNodeStatus.Inserted) > 0)
            {
                return LocalizedStrings.New;
            }
            if ((status & DiffNodeStatus.Deleted) > 0)
            {
                return LocalizedStrings.Deleted;
            }
            return LocalizedStrings.Equal;
        }

        public static string GetStatusString(DiffStatus status)
        {
            switch(status)
            {
                case DiffStatus.Inserted:
                    return LocalizedStrings.New;
                case DiffStatus.Deleted:
                    return LocalizedStrings.Deleted;
                case DiffStatus.Changed:
                    return LocalizedStrings.Modified;
                case DiffStatus.Identical:
                    return LocalizedStrings.Equal;
                default:
                    // Any value not listed, including values outside the enum, gives an empty
                    // string rather than Equal.
                    return String.Empty;
            }
        }

        public static string GetInstanceToolTipText(DiffManager manager, ECKey key)
        {
            ComparedPair pair = manager.Comparer.GetPair(key);
            // The target instance is preferred when present, falling back to the source; the
            // tooltip has three lines: the name, the instance id and the class name.
            IECInstance instance = ( (pair.Target != null) ? pair.Target.Instance : pair.Source.Instance);
            string typePrefix = (instance is IECRelationshipInstance) ? LocalizedStrings.RelationshipOnToolTipWithTab :  LocalizedStrings.InstanceOnToolTipWithTab ;
            string tip = typePrefix + manager.NamingProvider.GetName(key);
            tip += "\n";
            tip += LocalizedStrings.IDOnToolTipWithTab + key.InstanceId;
            tip += "\n";
            tip += LocalizedStrings.ClassOnToolTipWithTab + manager.NamingProvider.GetName( instance.ClassDefinition );
            return tip;
        }

        public static string GetInstanceToolTipText(DiffManager manager, IECInstance instance )
        {
            return GetInstanceToolTipText(manager, manager.Comparer.GetSyncKey(instance));
        }

        public static bool DifferenceIgnored(DiffManager manager, IECPropertyValue sourceValue, IECPropertyValue targetValue)
        {
            // Both values are required; a missing side is treated as a programming error rather
            // than as a real difference.
            if (sourceValue == null || targetValue == null)
                throw new ProgrammerException(LocalizedStrings.SourceAndTargetValuesShouldBeNotNull);

            // Each value is copied alone onto a fresh instance of its class, so the hash and
            // comparison below see only this property and not the rest of the owning instances.
            IECInstance sourceInstance = GetCloneWithSingleValue(sourceValue);
            IECInstance targetInstance = GetCloneWithSingleValue(targetValue);
            // Uses the manager's external hasher when one is set, otherwise a default
            // InstanceHasher.
            InstanceHasher hasher = manager.ExternHasher != null ? manager.ExternHasher : new InstanceHasher();
            InstanceComparer comparer = manager.Comparer.InstanceComparer;

            // The difference is ignored when the hashes match, or failing that, when the manager's
            // instance comparer exists and reports the two as equal.
            return hasher.GetHashValue(sourceInstance) == hasher.GetHashValue(targetInstance) ||
                 comparer != null && comparer.Compare(sourceInstance, targetInstance);
        }

        private static IECInstance GetCloneWithSingleValue(IECPropertyValue value)
        {
            IECInstance instance = value.Instance.ClassDefinition.CreateInstance(1);
            // Only the property at the value's access string is copied from the owning instance,
            // leaving every other property of the new instance as created.
            Bentley.ECExchange.Differencing.Utility.CopyProperties(
                new List<string>(new string[]{value.AccessString}), value.Instance, instance);
            return instance;
        }

    }
}
