using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;

using Bentley.EC.SchemaMapping;
using Bentley.EC.SchemaMapping.SQLBuilder;
using Bentley.EC.DBStructure;

namespace Bentley.EC.SQLAdapter
{
    /// <summary>
    /// SQLPersistenceProvider class is an interface object which provides services (such as inserting,
    /// updating, deleting etc) based on the mapping specified using DataProvider builder and the requests
    /// coming from the user
    /// </summary>
    [CLSCompliant(false)]
    public class SQLPersistenceProvider : IDisposable, IPrimaryKeyGenerator
    {
		#region delegates

		#region after select delegate

		/// <summary>
		/// This stand-alone after select delegate doesn't have database parameter in its signature. We make the implicit
		/// assumption that the user knows which database(s) his class spans over and therefore knows which
		/// columns and thus database(s) the delegate has been applied to. If an after select delegate that needs
		/// database information is required, one can use the chain of responsibility approach, store (void) delegates
		/// into a dictionary indexed by <see cref="TableColumn" /> name and create a master delegate which
		/// routes database names from data columns into the sub-delegates.
		/// </summary>
		public delegate object AfterSelectDelegate(ListOfColumns columns, List<object> columnValues, Dictionary<string, string> parameters);

		#endregion

		#region before commit delegate

		/// <summary>
		/// This stand-alone before commit delegate doesn't have database parameter in its signature. We make the implicit
		/// assumption that the user knows which database(s) his class spans over and therefore knows which
		/// columns and thus database(s) the delegate has been applied to. If an before commit delegate that needs
		/// database information is required, one can use the chain of responsibility approach, store (void) delegates
		/// into a dictionary indexed by <see cref="TableColumn" /> name and create a master delegate which
		/// routes database names from data columns into the sub-delegates.
		/// </summary>
		public delegate List<object> BeforeCommitDelegate(ListOfColumns columns, object value, Dictionary<string, string> parameters);

        #endregion

        #endregion

        #region properties
        /// <summary>
        /// Dictionary of class name to after select delegate
        /// </summary>
        public Dictionary<string, Dictionary<string, AfterSelectDelegate>> AfterSelectDelegates
        {
            get { return m_afterSelectDelegates; }
        }

        /// <summary>
        /// Dictionary of class name to before commit delegate
        /// </summary>
        public Dictionary<string, Dictionary<string, BeforeCommitDelegate>> BeforeCommitDelegates
        {
            get { return m_beforeCommitDelegates; }
        }


		#region after select delegates

		/// <summary>
		/// This throws instead of returning null, so callers never receive a missing delegate to
		/// invoke.
		/// </summary>
		private AfterSelectDelegate GetAfterSelectDelegate(string className, string propertyName)
		{
			Dictionary<string, AfterSelectDelegate> classDelegates;
			AfterSelectDelegate propertyDelegate;
			if (m_afterSelectDelegates.TryGetValue(className, out classDelegates) &&
				classDelegates.TryGetValue(propertyName, out propertyDelegate))
				return propertyDelegate;
			throw new SQLPersistenceProviderException(
				string.Format(CultureInfo.InvariantCulture, LocalizedStrings.AfterSelectDelegateForClass0AndProperty1IsNotRegistered, className, propertyName));
		}

		/// <summary>
		/// Returns true if we already have an after select delegate for a given EC Class and property.
		/// </summary>
		/// <param name="className"></param>
		/// <param name="propertyName"></param>
		/// <returns></returns>
		public bool IsAfterSelectDelegateSet(string className, string propertyName)
		{
			// A missing registration is reported by the lookup as an exception, and that exception
			// is turned into false here.
			try
			{
				GetAfterSelectDelegate(className, propertyName);
			}
			catch (Exception)
			{
				return false;
			}
			return true;
		}

		/// <summary>
		/// Register the after select delegate for a property - EC.
		/// </summary>
		/// <param name="className"></param>
		/// <param name="propertyName"></param>
		/// <param name="afterSelectDelegate"></param>
		public void SetAfterSelectDelegate(string className, string propertyName, AfterSelectDelegate afterSelectDelegate)
		{
			if (!m_afterSelectDelegates.ContainsKey(className))
				m_afterSelectDelegates.Add(className, new Dictionary<string,AfterSelectDelegate>());

			// Registering a property twice is an error. To replace a delegate, remove it first or
			// use the class-level overload.
			if (m_afterSelectDelegates[className].ContainsKey(propertyName))
			{
				throw new ArgumentException(string.Format(CultureInfo.InvariantCulture, LocalizedStrings.Property0OfClass1AlreadyHasARegisteredAfterInsertDelegate, propertyName, className));
			}
			m_afterSelectDelegates[className].Add(propertyName, afterSelectDelegate);
		}

		/// <summary>
		/// Register or replace the after select delegate for a class.
		/// </summary>
		/// <param name="classMap"></param>
		/// <param name="afterSelectDelegate"></param>
		public void SetAfterSelectDelegate(ECClassMap classMap, AfterSelectDelegate afterSelectDelegate)
		{
			if (!m_afterSelectDelegates.ContainsKey(classMap.ECClassName))
				m_afterSelectDelegates.Add(classMap.ECClassName, new Dictionary<string, AfterSelectDelegate>());

			// Every property of the class is marked and given the same delegate. An existing
			// per-property delegate is replaced here, whereas the per-property overload rejects
			// duplicates.
			foreach (ECPropertyMap fieldMap in classMap.PropertyMaps)
			{
				// This marker string routes ProcessAfterSelect and ProcessBeforeCommit to the
				// registered delegate and not to a named processor. It must stay identical to the
				// string compared there.
				fieldMap.TableColumnProcessor = "Upper-Layer Plug-in";

				if (m_afterSelectDelegates[classMap.ECClassName].ContainsKey(fieldMap.ECPropertyName))
					m_afterSelectDelegates[classMap.ECClassName][fieldMap.ECPropertyName] = afterSelectDelegate;
				else
					m_afterSelectDelegates[classMap.ECClassName].Add(fieldMap.ECPropertyName, afterSelectDelegate);
			}
		}

		/// <summary>
		/// Removing a delegate that is not registered throws. The class entry stays in place even
		/// after its last property is removed.
		/// </summary>
		public void RemoveAfterSelectDelegate(string className, string propertyName)
		{
			Dictionary<string, AfterSelectDelegate> classDelegates;
			AfterSelectDelegate propertyDelegate;
			if (m_afterSelectDelegates.TryGetValue(className, out classDelegates) &&
				classDelegates.TryGetValue(propertyName, out propertyDelegate))
			{
				classDelegates.Remove(propertyName);
				return;
			}
			throw new SQLPersistenceProviderException(
				string.Format(CultureInfo.InvariantCulture, LocalizedStrings.AfterSelectDelegateForClass0AndProperty1IsNotRegistered, className, propertyName));
		}

		#endregion

		#region before commit delegates

		private BeforeCommitDelegate GetBeforeCommitDelegate(string className, string propertyName)
		{
			Dictionary<string, BeforeCommitDelegate> classDelegates;
			BeforeCommitDelegate propertyDelegate;
			if (m_beforeCommitDelegates.TryGetValue(className, out classDelegates) &&
				classDelegates.TryGetValue(propertyName, out propertyDelegate))
				return propertyDelegate;
			throw new SQLPersistenceProviderException(
				string.Format(CultureInfo.InvariantCulture, LocalizedStrings.BeforeCommitDelegateForClass0AndProperty1IsNotRegistered, className, propertyName));
		}

		/// <summary>
		/// Returns true if we already have a before commit delegate for a given EC Class and property.
		/// </summary>
		/// <param name="className"></param>
		/// <param name="propertyName"></param>
		/// <returns></returns>
		public bool IsBeforeCommitDelegateSet(string className, string propertyName)
		{
			// A missing registration is reported by the lookup as an exception, and that exception
			// is turned into false here.
			try
			{
				GetBeforeCommitDelegate(className, propertyName);
			}
			catch (Exception)
			{
				return false;
			}
			return true;
		}

		/// <summary>
		/// Register the before commit delegate for a property - EC.
		/// </summary>
		/// <param name="className"></param>
		/// <param name="propertyName"></param>
		/// <param name="beforeCommitDelegate"></param>
		public void SetBeforeCommitDelegate(string className, string propertyName, BeforeCommitDelegate beforeCommitDelegate)
		{
			if (!m_beforeCommitDelegates.ContainsKey(className))
				m_beforeCommitDelegates.Add(className, new Dictionary<string, BeforeCommitDelegate>());

			// Registering a property twice is an error. To replace a delegate, remove it first or
			// use the class-level overload.
			if (m_beforeCommitDelegates[className].ContainsKey(propertyName))
			{
				throw new ArgumentException(string.Format(CultureInfo.InvariantCulture, LocalizedStrings.Property0OfClass1AlreadyHasARegisteredBeforeCommitDelegate, propertyName, className));
			}
			m_beforeCommitDelegates[className].Add(propertyName, beforeCommitDelegate);
		}

		/// <summary>
		/// Register or replace the before commit delegate for a class.
		/// </summary>
		/// <param name="classMap"></param>
		/// <param name="beforeCommitDelegate"></param>
		public void SetBeforeCommitDelegate(ECClassMap classMap, BeforeCommitDelegate beforeCommitDelegate)
		{
			if (!m_beforeCommitDelegates.ContainsKey(classMap.ECClassName))
				m_beforeCommitDelegates.Add(classMap.ECClassName, new Dictionary<string, BeforeCommitDelegate>());

			// Every property of the class is marked and given the same delegate, and any existing
			// delegate for a property is replaced.
			foreach (ECPropertyMap fieldMap in classMap.PropertyMaps)
			{
				fieldMap.TableColumnProcessor = "Upper-Layer Plug-in";

				if (m_beforeCommitDelegates[classMap.ECClassName].ContainsKey(fieldMap.ECPropertyName))
					m_beforeCommitDelegates[classMap.ECClassName][fieldMap.ECPropertyName] = beforeCommitDelegate;
				else
					m_beforeCommitDelegates[classMap.ECClassName].Add(fieldMap.ECPropertyName, beforeCommitDelegate);
			}
		}

		/// <summary>
		/// Unregister the before commit delegate.
		/// </summary>
		/// <param name="className"></param>
		/// <param name="propertyName"></param>
		public void RemoveBeforeCommitDelegate(string className, string propertyName)
		{
			Dictionary<string, BeforeCommitDelegate> classDelegates;
			BeforeCommitDelegate propertyDelegate;
			if (m_beforeCommitDelegates.TryGetValue(className, out classDelegates) &&
				classDelegates.TryGetValue(propertyName, out propertyDelegate))
			{
				classDelegates.Remove(propertyName);
				return;
			}
			throw new SQLPersistenceProviderException(
				string.Format(CultureInfo.InvariantCulture, LocalizedStrings.BeforeCommitDelegateForClass0AndProperty1IsNotRegistered, className, propertyName));
		}

		#endregion

		#region SQLBuilder's delegates

		/// <summary>
		/// Sets SQLBuilder's <see cref="SQLStatementBuilder.SubstituteTableNameDelegate"/> for a given database
		/// </summary>
		/// <param name="substituteTableNameDelegate"></param>
		/// <param name="database"></param>
		public void SetSubstituteTableNameDelegate(SubstituteTableName substituteTableNameDelegate, string database)
		{
			// Setting the delegate creates this database's builder if it does not exist yet, so
			// the delegate applies to every later statement for that database.
			SQLStatementBuilder builder = GetSQLBuilder(database);
			builder.SubstituteTableNameDelegate = substituteTableNameDelegate;
		}

		/// <summary>
		/// Sets SQLBuilder's <see cref="SQLStatementBuilder.SubstituteTableNameDelegate"/> for all databases
		/// </summary>
		/// <param name="substituteTableNameDelegate"></param>
		public void SetSubstituteTableNameDelegate(SubstituteTableName substituteTableNameDelegate)
		{
			// This covers only databases that have an adapter. It creates their builders if they
			// do not exist yet.
			foreach (string database in _sqlAdapters.Keys)
				SetSubstituteTableNameDelegate(substituteTableNameDelegate, database);
		}

		/// <summary>
		/// Gets or sets the modify where clause delegate
		/// </summary>
		public ModifyWhereClause ModifyWhereClauseDelegate
		{
			get
			{
				return m_modifyWhereClauseDelegate;
			}
			set
			{
				m_modifyWhereClauseDelegate = value;
			}
		}

		/// <summary>
		/// Sets SQLBuilder's <see cref="SQLStatementBuilder.ModifyTokenSequenceDelegate"/> for a given database
		/// </summary>
		/// <param name="modifyTokenSequenceDelegate"></param>
		/// <param name="database"></param>
		public void SetModifyTokenSequenceDelegate(ModifyTokenSequence modifyTokenSequenceDelegate, string database)
		{
			SQLStatementBuilder builder = GetSQLBuilder(database);
			builder.ModifyTokenSequenceDelegate = modifyTokenSequenceDelegate;
		}

		/// <summary>
		/// Sets SQLBuilder's <see cref="SQLStatementBuilder.ModifyTokenSequenceDelegate"/> for all databases
		/// </summary>
		/// <param name="modifyTokenSequenceDelegate"></param>
		public void SetModifyTokenSequenceDelegate(ModifyTokenSequence modifyTokenSequenceDelegate)
		{
			// This covers only databases that have an adapter. It creates their builders if they
			// do not exist yet.
			foreach (string database in _sqlAdapters.Keys)
				SetModifyTokenSequenceDelegate(modifyTokenSequenceDelegate, database);
		}

		/// <summary>
		/// Sets SQLBuilder's <see cref="SQLStatementBuilder.AdditionalWhereClauseDelegate"/> for a given database
		/// </summary>
		/// <param name="additionalWhereClauseDelegate"></param>
		/// <param name="database"></param>
		public void SetAdditionalWhereClauseDelegate(AdditionalWhereClause additionalWhereClauseDelegate, string database)
		{
			SQLStatementBuilder builder = GetSQLBuilder(database);
			builder.AdditionalWhereClauseDelegate = additionalWhereClauseDelegate;
		}

		/// <summary>
		/// Sets SQLBuilder's <see cref="SQLStatementBuilder.AdditionalWhereClauseDelegate"/> for all databases
		/// </summary>
		/// <param name="additionalWhereClauseDelegate"></param>
		public void SetAdditionalWhereClauseDelegate(AdditionalWhereClause additionalWhereClauseDelegate)
		{
			// This covers only databases that have an adapter. It creates their builders if they
			// do not exist yet.
			foreach (string database in _sqlAdapters.Keys)
				SetAdditionalWhereClauseDelegate(additionalWhereClauseDelegate, database);
		}

		/// <summary>
		/// Sets SQLBuilder's <see cref="SQLStatementBuilder.AdditionalColumnsDelegate"/> for a given database
		/// </summary>
		/// <param name="additionalColumnsDelegate"></param>
		/// <param name="database"></param>
		public void SetAdditionalColumnsDelegate(AdditionalColumns additionalColumnsDelegate, string database)
		{
			SQLStatementBuilder builder = GetSQLBuilder(database);
			builder.AdditionalColumnsDelegate = additionalColumnsDelegate;
		}

		/// <summary>
		/// Sets SQLBuilder's <see cref="SQLStatementBuilder.AdditionalColumnsDelegate"/> for all databases
		/// </summary>
		/// <param name="additionalColumnsDelegate"></param>
		public void SetAdditionalColumnsDelegate(AdditionalColumns additionalColumnsDelegate)
		{
			// This covers only databases that have an adapter. It creates their builders if they
			// do not exist yet.
			foreach (string database in _sqlAdapters.Keys)
				SetAdditionalColumnsDelegate(additionalColumnsDelegate, database);
		}

		#endregion

		#region instance converter's stuff

		/// <summary>
		/// Sets the given modify instance after select delegate.
		/// </summary>
		/// <param name="modifyInstanceAfterSelectDelegate"></param>
		public void SetModifyInstanceAfterSelectDelegate(ModifyInstanceAfterSelect modifyInstanceAfterSelectDelegate)
		{
			// The delegate is stored on the converter, so a provider built without a converter
			// cannot accept it.
			if (_instanceConverter == null)
				throw new SQLPersistenceProviderException(
					String.Format(CultureInfo.InvariantCulture, LocalizedStrings.NoInstanceConverterProvidedButItIsNeededToSetADelegate));
			_instanceConverter.ModifyInstanceAfterSelectDelegate = modifyInstanceAfterSelectDelegate;
		}

		/// <summary>
		/// Sets the given modify instance before commit delegate.
		/// </summary>
		/// <param name="modifyInstanceBeforeCommitDelegate"></param>
		public void SetModifyInstanceBeforeCommitDelegate(ModifyInstanceBeforeCommit modifyInstanceBeforeCommitDelegate)
		{
			// The delegate is stored on the converter, so a provider built without a converter
			// cannot accept it.
			if (_instanceConverter == null)
				throw new SQLPersistenceProviderException(
					String.Format(CultureInfo.InvariantCulture, LocalizedStrings.NoInstanceConverterProvidedButItIsNeededToSetADelegate));
			_instanceConverter.ModifyInstanceBeforeCommitDelegate = modifyInstanceBeforeCommitDelegate;
		}

		#endregion

		#region conflict resolution delegate

		public MappingConflictResolution MappingConflictResolutionDelegate
		{
			get
			{
				return m_mappingConflictResolutionDelegate;
			}
			set
			{
				m_mappingConflictResolutionDelegate = value;
			}
		}

		#endregion

		#endregion

		#region methods

		/// <summary>
		/// Calls the appropriate column processor's method for the given <paramref name="map"/>.
		/// </summary>
		/// <param name="className"></param>
		/// <param name="propertyName"></param>
		/// <param name="map"></param>
		/// <param name="columnValues"></param>
		/// <returns></returns>
		public object ProcessAfterSelect(string className, string propertyName, MultiFieldMap map, List<object> columnValues)
		{
			// A map with no processor name cannot turn column values into a property value, so it
			// is rejected before any lookup.
			if (map.TableColumnProcessor == null)
				throw new SQLStatementBuilderException(
					String.Format(CultureInfo.InvariantCulture, LocalizedStrings.Property0OfClass1DoesnTHaveTheValuesProcessor, propertyName, className));
			// This must match the marker string written by the class-level SetAfterSelectDelegate
			// and SetBeforeCommitDelegate. Any other name is looked up as a registered
			// ITableColumnProcessor implementation.
			if (map.TableColumnProcessor == "Upper-Layer Plug-in")
			{
				// upper layer plugin delegate
				AfterSelectDelegate asDelegate = GetAfterSelectDelegate(className, propertyName);
				return asDelegate(map.Columns, columnValues, map.ProcessorParameters);
			}
			else
			{
				// setup value processor implementation
				ITableColumnProcessor columnProcessor = InterfaceImplementationsManager<ITableColumnProcessor>.Instance.GetImplementationInstance(map.TableColumnProcessor);
				// The processor name must be registered as an ITableColumnProcessor
				// implementation, otherwise this throws.
				if (columnProcessor == null)
					throw new SQLPersistenceProviderException(
						String.Format(CultureInfo.InvariantCulture, LocalizedStrings.ValueProcessor0IsNotFound, map.TableColumnProcessor));
				return columnProcessor.ProcessAfterSelect(map.Columns, columnValues, map.ProcessorParameters);
			}
		}

		/// <summary>
		/// Calls the appropriate column processor's method for the given <paramref name="map"/>.
		/// </summary>
		/// <param name="className"></param>
		/// <param name="propertyName"></param>
		/// <param name="map"></param>
		/// <param name="value"></param>
		/// <returns></returns>
		public List<object> ProcessBeforeCommit(string className, string propertyName, MultiFieldMap map, object value)
		{
			if (map.TableColumnProcessor == null)
				throw new SQLStatementBuilderException(
					String.Format(CultureInfo.InvariantCulture, LocalizedStrings.Property0DoesnTHaveTheValuesProcessor, propertyName));
			// This uses the same marker as the after-select path. A map marked this way needs a
			// before-commit delegate for this class and property, otherwise the lookup throws.
			if (map.TableColumnProcessor == "Upper-Layer Plug-in")
			{
				// upper layer plugin delegate
				BeforeCommitDelegate bcDelegate = GetBeforeCommitDelegate(className, propertyName);
				return bcDelegate(map.Columns, value, map.ProcessorParameters);
			}
			else
			{
				// setup value processor implementation
				ITableColumnProcessor columnProcessor = InterfaceImplementationsManager<ITableColumnProcessor>.Instance.GetImplementationInstance(map.TableColumnProcessor);
				// The processor name must be registered as an ITableColumnProcessor
				// implementation, otherwise this throws.
				if (columnProcessor == null)
					throw new SQLPersistenceProviderException(
						String.Format(CultureInfo.InvariantCulture, LocalizedStrings.ValueProcessor0IsNotFound, map.TableColumnProcessor));
				return columnProcessor.ProcessBeforeCommit(map.Columns, value, map.ProcessorParameters);
			}
		}

		#region SQLBuilder

		/// <summary>
		/// Gets the sql builder (create a new instance if necessary)
		/// </summary>
		public SQLStatementBuilder GetSQLBuilder(string database)
		{
			// Builders are created on first use and cached by database name, so delegates set on a
			// builder persist for later statements against that database.
			if (_sqlBuilders.ContainsKey(database) == true)
				return _sqlBuilders[database];
			// The adapter for the database must already exist, because the builder takes its
			// options from that adapter.
			SQLStatementBuilder Builder = CreateSQLBuilder(database, GetSQLAdapter(database).DatabaseOptions);
			_sqlBuilders.Add(database, Builder);
			return Builder;
		}

		#endregion

		#region SQLAdapter

		/// <summary>
		/// Gets the SQL adapter
		/// </summary>
		public SQLAdapter GetSQLAdapter(string dataBase)
		{
			return _sqlAdapters[dataBase];
		}

		#endregion

		#region database methods
		/// <summary>
		/// InstanceExists function determines if the instance already exists.
		/// </summary>
		public bool InstanceExists(object ecInstance)
		{
			if (!(ecInstance is SQLInstance) && _instanceConverter == null)
				throw new SQLPersistenceProviderException(LocalizedStrings.CannotCheckExistenceOfNonSQLInstanceWithoutAnyIIsntanceConverterProvided);

			SQLInstance SqlIns = (_instanceConverter != null) ? _instanceConverter.ToSQLInstance(ecInstance) : (SQLInstance)ecInstance;
			ECClassMap classMap = GetClassMap(SqlIns.FullName);
			// Relationships stored as foreign keys are reported as not existing here.
			if (classMap is ECRelationshipMap && (classMap as ECRelationshipMap).IsFKRelationship)
				return false;
			// The instance exists when at least one row matches its ID.
			return InstancesCount(BuildInstanceIdWhereClause(classMap, new object[] { SqlIns.ID }), SqlIns.FullName) > 0;
		}

		/// <summary>
		/// Returns instance if it exists. 
		/// </summary>
		public object ExistingInstance(object ecInstance)
		{
			SQLInstance sqlInstance = _instanceConverter.ToSQLInstance(ecInstance);
			ECClassMap classMap = GetClassMap(sqlInstance.FullName);
			// Relationships stored as foreign keys give null here and are never looked up.
			if (classMap is ECRelationshipMap && (classMap as ECRelationshipMap).IsFKRelationship)
				return null;

			// Only the first retrieved instance that converts to a non-null value is returned. Any
			// later matches are ignored.
			List<IInstanceReader> readerEnumerables = GetInstances(null, new object[] {sqlInstance.ID}, sqlInstance.FullName);
			foreach (IInstanceReader reader in readerEnumerables)
			{
				foreach (SQLInstance retrievedSqlInstance in reader)
				{
					object retrievedInstance = _instanceConverter.FromSQLInstance(retrievedSqlInstance);
					if (retrievedInstance != null)
						return retrievedInstance;
				}
			}
			return null;
		}

		/// <summary>
		/// Gets a count of the instances that will be retrieved by calls to <see cref="GetInstances" />.
		/// </summary>
		/// <param name="rootWhereTokenSequence"> A TokenSequence to use as the condition for the query. Null is valid.
		///     This is often created by implementing an API (such as a C# API) and translating nodes with the grammar.</param>
		/// <param name="mappedClasses">A list of EC Classes.  They must be mapped.</param>
		/// <returns>If classes are found based on the condition and the TokenSequence, count is returned.</returns>
		public int InstancesCount(TokenSequence rootWhereTokenSequence, params string[] mappedClasses)
		{
			int ret = 0;

			if (mappedClasses != null)
			{
				foreach (string mappedClass in mappedClasses)
				{
					IInstanceCounter counter = GetInstanceCounter(GetClassMap(mappedClass), rootWhereTokenSequence);
					// Counts are summed over the classes and no deduplication is done. A null
					// class array gives 0.
					ret += counter.Count;
				}
			}
			return ret;
		}

		/// <summary>
		/// This method can be used to create SQLInstances from a list of what is asked for.
		/// SELECT [ClassNames] FROM ... WHERE [propertyWhereClause, InstanceIDWhereClause]
		/// </summary>
		/// <param name="propertyWhereClause"> A TokenSequence to use as the condition for the query. Null is valid.
		///     This is often created by implementing an API (such as a C# API) and translating nodes with the grammar.
		///     Remember that this is only used for properties, which can be anywhere in the joining or extended classes.
		///     By nature, the table depth is ignored.</param>
		/// <param name="instanceIDs"> instance IDs to select</param>
		/// <param name="classes">Any number of Strings that are <see cref="ECClassMap"/>.
		/// If more than one class is provided, all instances of the class will be returned, so be careful.
		///      The returned instances are ECInstances, one for each class. These must be mapped.</param>
		/// <returns>List of data readers where each reader is reader over all instances of one of the passed classes (thus
		///      by calling <see cref="InstancesReader"/>'s <see cref="System.Collections.IEnumerable.GetEnumerator"/> 
		///      one can retrieve all instances.</returns>
		public List<IInstanceReader> GetInstances(TokenSequence propertyWhereClause, object[] instanceIDs, params string[] classes)
		{
			if (classes == null)
				throw new ArgumentNullException("classes", "Specify class names for retrieving.");

			List<ECClassMap> classMaps = new List<ECClassMap>(classes.Length);
			foreach (string clsStr in classes)
			{
				// A class name that is not mapped fails on the collection indexer here.
				// GetClassMap would report it with the provider's own exception instead.
				classMaps.Add(_schemaMap.ClassMaps[clsStr]);
			}
			if (classMaps.Count > 1 && SQLConfig.EnablePolymorphicOptimization)
			{
				string derivedClassesMapName = GetPolymorphicMappingName(classMaps);
				// Polymorphic maps are registered under the schema's full name, a colon and the
				// joined class names. The lookup must build the key the same way for a map created
				// earlier to be found again.
				if (_schemaMap.ClassMaps.ContainsMap(_schemaMap.ECSchemaFullName + ":" + derivedClassesMapName))
				{
					classMaps.Clear();
					classMaps.Add(_schemaMap.ClassMaps[_schemaMap.ECSchemaFullName + ":" + derivedClassesMapName]);
				}
				else
				{
                    // When no union map can be built, the class maps stay as they are, and one
                    // reader is returned for each class.
                    if (ECPolymorphicClassMap.CanCreatePolymorphicMapping(classMaps))
					{
						// The union map is added to the schema map, so later requests for the same
						// set of classes reuse it through the lookup above and do not build it
						// again.
						ECPolymorphicClassMap unionMap =
							new ECPolymorphicClassMap(derivedClassesMapName, classMaps, Databases);
						_schemaMap.ClassMaps.Add(unionMap);
						classMaps.Clear();
						classMaps.Add(unionMap);
					}
				}
			}
			List<IInstanceReader> ret = new List<IInstanceReader>();
			// One reader is returned for each remaining class map. After polymorphic merging this
			// can be a single reader that covers all the requested classes.
			foreach (ECClassMap classMap in classMaps)
			{
				// The instance ID condition is ANDed onto the caller's property condition, and the
				// combined condition is then resolved against this class map.
				TokenSequence classWhereClause = propertyWhereClause;
				if (instanceIDs != null && instanceIDs.Length > 0)
				{
					// Append InstanceID Condition to a copy of the Where Clause
					TokenSequence whereCopy = new TokenSequence();
					if (propertyWhereClause != null)
						whereCopy.AppendSequence(propertyWhereClause);
					classWhereClause = AppendInstanceIdWhereClause(classMap, whereCopy, instanceIDs);
				}
				TokenSequence actualizedWhereTokenSequence = ActualizeWhereTokenSequence(classMap, classWhereClause);
				IInstanceReader instanceReader = GetInstanceReader(classMap, actualizedWhereTokenSequence);
				ret.Add(instanceReader);
			}
			return ret;
		}

		/// <summary>
		/// Get the list of EC Relationship instances according to the given parameters.
		/// </summary>
		/// <param name="propertyWhereClause"> A TokenSequence to use as the condition for the query. Null is valid.
		///     This is often created by implementing an API (such as a C# API) and translating nodes with the grammar.
		///     Remember that this is only used for properties, which can be anywhere in the joining or extended classes.
		///     The table depth is ignored.</param>
		/// <param name="isForward"></param>
		/// <param name="querySourceClass"></param>
		/// <param name="queryTargetClass"></param>
		/// <param name="relationshipClass"></param>
		/// <param name="sourceInstanceIDs"></param>
		/// <returns></returns>
		/// <example>
		/// The following would get instances of some class called "W" where "NameOfW" is not NULL that have a relationship "XD" to some
		/// "Y" whose NameOfY is later restricted by an API that calls this.
		///
		/// IInstanceReader returnVal = provider.GetRelationshipInstances(GetTokenSequenceForConditionals(),
		/// "Test_XD_RelationshipName", "W", "Y");
		///
		/// </example>
		public IInstanceReader GetRelationshipInstances(string relationshipClass, string querySourceClass, string queryTargetClass, TokenSequence propertyWhereClause, bool isForward, params object[] sourceInstanceIDs)
		{
			ECRelationshipMap relClassMap = GetClassMap(relationshipClass) as ECRelationshipMap;
			ECClassMap sourceMap = GetClassMap(isForward ? querySourceClass : queryTargetClass);
			ECClassMap targetMap = GetClassMap(isForward ? queryTargetClass : querySourceClass);
			TokenSequence actualizedWhereTokenSequence = AppendRelationshipInstanceIdWhereClause(
				relClassMap, sourceMap, targetMap, propertyWhereClause, isForward, sourceInstanceIDs);
			return GetRelationshipReader(relClassMap, sourceMap, targetMap, actualizedWhereTokenSequence);
		}

		/// <summary>
		/// Get polymorphic mapping name from class names
		/// </summary>
		/// <param name="classMaps">Class names, sorted alphabetically</param>
		/// <returns>polymorphic mapping string</returns>
		private static string GetPolymorphicMappingName(ICollection<ECClassMap> classMaps)
		{
			List<string> mappingNames = new List<string>(classMaps.Count);
			foreach (ECClassMap elem in classMaps)
				mappingNames.Add(elem.ECClassName);

			// The names are sorted so that the same set of classes gives the same map name in any
			// order. For example, classes "Pipe" and "Valve" passed in either order give
			// "PipeValve".
			mappingNames.Sort();
			string result = String.Empty;
			foreach (string elem in mappingNames)
				result += elem;
			return result;
		}

		/// <summary>
		/// Calls InstanceWriter to actually insert the instance.
		/// </summary>
		public void InsertInstance(object ecInstance)
		{
			CommitInstance(ecInstance, CommitOperationType.Insert);
		}

		/// <summary>
		/// Calls InstanceWriter to actually update the instance.
		/// </summary>
		public void UpdateInstance(object ecInstance)
		{
			CommitInstance(ecInstance, CommitOperationType.Update);
		}

		/// <summary>
		/// Calls InstanceWriter to actually delete the instance.
		/// </summary>
		public void DeleteInstance(object ecInstance)
		{
			CommitInstance(ecInstance, CommitOperationType.Delete);
		}

		private void CommitInstance(object ecInstance, CommitOperationType type)
		{
			// Every commit goes through the converter, so a provider without a converter cannot
			// write any instance.
			if (_instanceConverter == null)
				throw new SQLPersistenceProviderException(
					String.Format(CultureInfo.InvariantCulture, LocalizedStrings.NoInstanceConverterProvidedToConvertType0ToSQLInstance, ecInstance.GetType().Name));
			SQLInstance sqlInstance = _instanceConverter.ToSQLInstance(ecInstance);
			ECClassMap classMap = GetClassMap(sqlInstance.FullName);
			IInstanceWriter writer;
			// A relationship instance needs the maps of both its source and target classes to be
			// mapped before a writer can be created.
			if (sqlInstance is SQLRelationshipInstance)
			{
				SQLRelationshipInstance relInstance = sqlInstance as SQLRelationshipInstance;
				ECClassMap sourceMap = GetClassMap(relInstance.Source.FullName);
				ECClassMap targetMap = GetClassMap(relInstance.Target.FullName);
				writer = CreateRelationshipWriter(classMap as ECRelationshipMap, sourceMap, targetMap);
			}
			else
				writer = CreateInstanceWriter(classMap);

			switch (type)
			{
				case CommitOperationType.Insert:
					writer.InsertInstance(sqlInstance);
					break;
				case CommitOperationType.Update:
					writer.UpdateInstance(sqlInstance);
					break;
				case CommitOperationType.Delete:
					writer.DeleteInstance(sqlInstance);
					break;
			}
		}

		#endregion

		#region SQLBuilder's methods

		/// <summary>
		/// Builds a TokenSequence that selects the given InstanceIDs of the class mapped by
		/// <paramref name="classMap"/>.
		/// </summary>
		/// <param name="classMap">The <see cref="ECClassMap"/> that contains the Instance IDs in the database</param>
		/// <param name="instanceIDs">A number of InstanceIDs to add to the where clause</param>
		private TokenSequence BuildInstanceIdWhereClause(ECClassMap classMap, object[] instanceIDs)
		{
			TokenSequence instanceIDWhereClause = new TokenSequence();
			// With no IDs, an empty sequence is returned. Callers treat an empty sequence as "no
			// ID condition", so every row matches.
			if (instanceIDs == null || instanceIDs.Length == 0)
				return instanceIDWhereClause;

			// Selecting by ID requires the class's instance ID to be mapped to at least one
			// column.
			if (classMap.Instance.ID.Empty)
				throw new SQLStatementBuilderException(
					String.Format(CultureInfo.InvariantCulture, LocalizedStrings.CannotSelectSpecifiedInstanceOfClass0BecauseItsInstanceIDColumnAreNotMapped, classMap.ECClassName));

			List<object> translatedInstanceIDs = new List<object>();
			// Now add conditions here.
			for (int i = 0; i < instanceIDs.Length; i++)
			{
				// Null IDs are skipped. The remaining IDs are converted to their stored form by
				// the converter when there is one, and otherwise by ToString.
				if (instanceIDs[i] != null)
				{
					string instanceID = (_instanceConverter != null) ? _instanceConverter.FromSQLInstanceID(instanceIDs[i]) : instanceIDs[i].ToString();
					translatedInstanceIDs.Add(instanceID);
				}
			}
			// Several IDs are ORed through EQ_ANY. A single ID becomes plain equality.
			return BuildWhereForProperty(classMap.ECClassName, "InstanceID", (MultiFieldMap)classMap.Instance.ID,
                ValueComparisonOperation.ANY_OF /* OR */, translatedInstanceIDs);
		}

		/// <summary>
		/// Augment the given WhereTokenSequence so that it fits the context of the given class map if any
		/// property references occurred.
		/// </summary>
		/// <param name="classMap"></param>
		/// <param name="wts"></param>
		/// <returns></returns>
		public TokenSequence ActualizeWhereTokenSequence(ECClassMap classMap, TokenSequence wts)
		{
			if (classMap == null)
				throw new SQLPersistenceProviderException(
					String.Format(CultureInfo.InvariantCulture, LocalizedStrings.CannotConvertWhereClause0IntoSQLBecauseNoClassMappingHasBeenProvided,
						wts));

			TokenSequence actualizedTokenSequence = new TokenSequence();

			string errorMessageTemplate = LocalizedStrings.CannotConvertWhereClause0ForTheMappingOfTheClass2IntoSQLBecause;

			for (int i = 0; i < wts.Length; i++)
			{
				#region Token Sequence Replacement

				if (wts[i] is PropertyMappingReferenceToken)
				{
					PropertyMappingReferenceToken pmrt = wts[i] as PropertyMappingReferenceToken;
					if (i + 1 >= wts.Length && pmrt != null)
						throw new SQLPersistenceProviderException(
							String.Format(CultureInfo.InvariantCulture, errorMessageTemplate + LocalizedStrings.ReferenceToThe1PropertyIsNotFollowedByARelationalOperator, wts, pmrt.PropertyName, classMap.ECClassName));

					RelationalOperatorToken rt = wts[i + 1] as RelationalOperatorToken;
					ValuesListToken vt = wts[i + 2] as ValuesListToken;

					if (rt == null && pmrt != null)
						throw new SQLPersistenceProviderException(
							String.Format(CultureInfo.InvariantCulture, errorMessageTemplate + LocalizedStrings.ReferenceToThe1PropertyIsNotFollowedByARelationalOperator, wts, pmrt.PropertyName, classMap.ECClassName));

					if (vt == null && pmrt != null)
						throw new SQLPersistenceProviderException(
							String.Format(CultureInfo.InvariantCulture, errorMessageTemplate + LocalizedStrings.RelationalOperatorAfterReferenceToThe1PropertyIsNotFollowedByAListOfValues, wts, pmrt.PropertyName, classMap.ECClassName));

					MultiFieldMap keyMap = null;
					if (null != pmrt)
					{
						// The reserved name INSTANCE_ID refers to the class's instance ID map and
						// not to a mapped property.
						if (pmrt.PropertyName == "INSTANCE_ID")
						{
							keyMap = classMap.Instance.ID;
						}
						else if (classMap.PropertyMaps.ContainsMap(pmrt.PropertyName))
						{
							ECPropertyMap propertyMap = classMap.PropertyMaps[pmrt.PropertyName];
							// A property whose mapping is switched off cannot be used in a
							// condition.
							if (propertyMap.State == States.Inactive)
								throw new SQLPersistenceProviderException(
									String.Format(CultureInfo.InvariantCulture, errorMessageTemplate + LocalizedStrings.TheMappingOfThe1PropertyIsNotActive, wts, pmrt.PropertyName, classMap.ECClassName));

							keyMap = propertyMap;
						}
						else
							throw new SQLPersistenceProviderException(
								String.Format(CultureInfo.InvariantCulture, errorMessageTemplate + LocalizedStrings.TheMappingOfThe1PropertyIsNotDefined, wts, pmrt.PropertyName, classMap.ECClassName));
					}
					// Each resolved comparison is wrapped in brackets, so OR-joined multi-column
					// conditions keep their grouping inside the surrounding expression.
					actualizedTokenSequence.AppendOpenBracket();
					if (null != pmrt)
					{
                        actualizedTokenSequence.AppendSequence(
                            BuildWhereForProperty(classMap.ECClassName,
								pmrt.PropertyName,
								keyMap,
								rt.Operator,
								vt.Values));
                    }
					actualizedTokenSequence.AppendCloseBracket();
					// The sequence is consumed three tokens at a time (property reference,
					// relational operator, values list), so the counter skips the operator and
					// values here and the loop's own increment moves past the values list.
					i += 2; // because we took 3 tokens, decide to omit them by moving our counter here

					// conditions have been built, we skip this step
					continue;
				}

				#endregion

				// append the token from original token sequence by default
				actualizedTokenSequence.AppendToken(wts[i]);
			}
			return actualizedTokenSequence;
		}

		/// <summary>
		/// Creates a <see cref="TokenSequence"/> that will be used as a Where clause in queries or update calls
		/// with actual mapped commands and values replaced by the map.
		/// </summary>
		/// <param name="className">the name of the class.  Used for error messages.</param>
		/// <param name="map">A map for a property or the ID.</param>
		/// <param name="propertyName"></param>
		/// <param name="op">A logical operator used to compare the MultiFieldMap's data with the value.</param>
		/// <param name="values">The values to compare with; they must have a representation that
        /// is compatible with the field map.</param>
		/// <returns>A <see cref="TokenSequence"/> equal to something like <c>COLUMN_NAME = 'value'</c></returns>
		public TokenSequence BuildWhereForProperty(string className, string propertyName, MultiFieldMap map, ValueComparisonOperation op, List<object> values)
		{
			TokenSequence tokenSequence = new TokenSequence();

			// A single value gets plain equality or inequality, so one ID produces COLUMN = value
			// rather than a one-element list form. For example, EQ_ANY with values ["7"] is built
			// as EQ "7".
			if (1 == values.Count)
			{
				if (op == ValueComparisonOperation.ANY_OF)
					op = ValueComparisonOperation.EQUAL;
				if (op == ValueComparisonOperation.NONE_OF)
					op = ValueComparisonOperation.NOT_EQUAL;
			}

			if (map.Columns.Count == 1)
			{
				tokenSequence.AppendSequence(BuildWhereForOneColumn(((ListOfColumns)(map.Columns))[0], op, values));
				return tokenSequence;
			}

			// A property spread over several columns can only be compared for equality or
			// inequality, because each value is split into per-column values and the column
			// conditions are joined together. Ordering operators have no meaning across a column
			// tuple.
			if (ValueComparisonOperation.ANY_OF != op && ValueComparisonOperation.NONE_OF != op
				   && ValueComparisonOperation.EQUAL != op && ValueComparisonOperation.NOT_EQUAL != op)
				throw new SQLStatementBuilderException(
					String.Format(CultureInfo.InvariantCulture, LocalizedStrings.RelationalOperator0IsNotSupportedForMultiFieldMappingsPropertyName1, op, propertyName));

			// Each value goes through the property's before-commit processor to become one value
			// per column, and the per-value conditions are joined with OR. For example, two values
			// on a two-column map give (c1 = a1 AND c2 = a2) OR (c1 = b1 AND c2 = b2).
			foreach (object value in values)
			{
                List<object> columnValues = ProcessBeforeCommit(className, propertyName, map, value);

				tokenSequence.OrWhere(SQLBuilderHelper.BuildWhereForMultiFieldMapping(map, columnValues));
			}

			return tokenSequence;
		}

		/// <summary>
		/// Creates a first level composition <see cref="TokenSequence"/> that will be used as a Where clause in queries or update calls with ALL
		/// tokens mapped with the correct names and values.
		/// </summary>
		/// <example>
		/// Calling
		///     builder.BuildWhereForOneColumn(your pk value column map, ValueComparisonOperation.EQUAL, "56")
		/// Returns a TokenSequence equal to something like
		///     COLUMN_NAME = '56'
		/// </example>
		public static TokenSequence BuildWhereForOneColumn(TableColumn tc, ValueComparisonOperation op, List<object> values)
		{
			TokenSequence tokenSequence = new TokenSequence();

			// Comparing against more than one value is only allowed for the list operators. For
			// example, EQ with values ["1", "2"] throws.
			if (values.Count > 1 && ValueComparisonOperation.ANY_OF != op && ValueComparisonOperation.NONE_OF != op)
				throw new SQLStatementBuilderException(
					String.Format(CultureInfo.InvariantCulture, LocalizedStrings.Operator0IsNotApplicableToCompareWithMoreThanOneValue, op));

			tokenSequence.AppendTableColumn(tc);
			tokenSequence.AppendRelationalOperator(op);

			// A list operator writes the whole values list. Any other operator writes only the
			// first value.
			if (ValueComparisonOperation.ANY_OF != op && ValueComparisonOperation.NONE_OF != op)
				tokenSequence.AppendValue(values[0]);
			else
				tokenSequence.AppendValues(values.GetEnumerator());
			return tokenSequence;
		}

		/// <summary>
		/// Appends a TokenSequence to the root token sequence's where clause for the Instances
		/// Can be either comparing the InstanceId column to a bunch of ORs, or a single value.
		/// </summary>
		/// <param name="classMap">The ECClassMap that contains the InstanceID.</param>
		/// <param name="whereTokenSequence">The TokenSequence to append the InstanceID where clause to.</param>
		/// <param name="instanceIDs">An array of InstanceIDs to append to the whereClause</param>
		/// <returns>The TokenSequence that was passed in appended with an InstanceID where clause TokenSequence, or a new TokenSequence
		/// that describes the InstanceID comparison, if the whereClause is empty.</returns>
		private TokenSequence AppendInstanceIdWhereClause(ECClassMap classMap, TokenSequence whereTokenSequence, object[] instanceIDs)
		{
			TokenSequence instanceIDWhereClause = BuildInstanceIdWhereClause(classMap, instanceIDs);

			// The ID condition is ANDed onto a non-empty caller condition, and the caller's
			// sequence object itself is extended. If the caller's condition is empty, the ID
			// condition alone is used.
			if (null != whereTokenSequence && whereTokenSequence.Length > 0 && instanceIDWhereClause != null && instanceIDWhereClause.Length > 0)
			{
				whereTokenSequence.AppendLogicalOperator("AND");
				whereTokenSequence.AppendSequence(instanceIDWhereClause);
				return whereTokenSequence;
			}

			if (instanceIDWhereClause != null && instanceIDWhereClause.Length > 0)
				return instanceIDWhereClause;

			return whereTokenSequence;
		}

		/// <summary>
		/// Builds the where clause for the Relationship Instances
		/// </summary>
		/// <param name="relMap">The <see cref="ECRelationshipMap"/> that contains the ECRelationshipInstance.</param>
		/// <param name="sourceMap">The <see cref="ECClassMap"/> that is the source EC instance in relationship.</param>
		/// <param name="targetMap">The <see cref="ECClassMap"/> that is the target EC instance in relationship.</param>
		/// <param name="relationshipWhereTokenSequence">The TokenSequence to append to the InstanceID where clause.</param>
		/// <param name="forward">
		/// Flag to indicate if the relationship should be followed "forward" (i.e. it goes from the source to the target, and
		/// source side -> source key and target-side -> targetkey) or not.
		/// </param>
		/// <param name="sourceInstanceIDs">An array of Instance IDs of the source class</param>
		/// <returns>A new TokenSequence that describes the InstanceID comparison, followed by the passed in where clause if it is not empty.</returns>
		private TokenSequence AppendRelationshipInstanceIdWhereClause(ECRelationshipMap relMap, ECClassMap sourceMap, ECClassMap targetMap, TokenSequence relationshipWhereTokenSequence, bool forward, params object[] sourceInstanceIDs)
		{			
			TokenSequence instanceIDWhereClause = new TokenSequence();

			MultiFieldMap sourceFieldMap = SQLBuilderHelper.GetSourceKey(relMap, sourceMap);
			MultiFieldMap targetFieldMap = SQLBuilderHelper.GetTargetKey(relMap, targetMap);
			// Following the relationship backward swaps the roles of the keys, so the given IDs
			// are matched against the target key.
			if (!forward)
			{
				// swap
				MultiFieldMap tmp = sourceFieldMap;
				sourceFieldMap = targetFieldMap;
				targetFieldMap = tmp;
			}

			List<object> sourceIDs = new List<object>();
			sourceIDs.AddRange(sourceInstanceIDs);
			// Several source IDs are matched as a list and one ID is matched by plain equality.
			// BuildWhereForProperty collapses a single-element list the same way.
			ValueComparisonOperation op = (sourceIDs.Count > 1) ? ValueComparisonOperation.ANY_OF : ValueComparisonOperation.EQUAL;

			// The key map is processed under the relationship class name with the property name
			// "SourceKey". A multi-column key therefore needs a column processor for that name.
			instanceIDWhereClause.AppendSequence(BuildWhereForProperty(relMap.ECClassName, "SourceKey", sourceFieldMap, op, sourceIDs));

			// Rows whose far-side key columns are null are excluded, so only rows that actually
			// link to an instance on that side are returned.
			foreach (TableColumn tc in targetFieldMap.Columns)
			{
				instanceIDWhereClause.AppendLogicalOperator("AND");
				instanceIDWhereClause.AppendTableColumn(tc);
				instanceIDWhereClause.AppendRelationalOperator(ValueComparisonOperation.IS_NOT_NULL);
			}
			// The caller's condition is added last, after the key conditions, joined with AND.
			if (null != relationshipWhereTokenSequence && relationshipWhereTokenSequence.Length > 0)
			{
				instanceIDWhereClause.AppendLogicalOperator("AND");
				instanceIDWhereClause.AppendSequence(relationshipWhereTokenSequence);
			}

			return instanceIDWhereClause;
		}

		#endregion

		#region protected
        /// <summary>
        /// Attempts to get the class map if the class name exists in schemaMap's ClassMaps
        /// </summary>
        public ECClassMap GetClassMap(string clsFullName)
        {
            // An unmapped class name, or a schema map with no class maps, gives the provider's own
            // exception instead of a collection lookup failure.
            if (_schemaMap.ClassMaps == null || !_schemaMap.ClassMaps.ContainsMap(clsFullName))
                throw new SQLPersistenceProviderException(
                    String.Format(CultureInfo.InvariantCulture, LocalizedStrings.CannotFindMappingForClass0, clsFullName));
            return _schemaMap.ClassMaps[clsFullName];
        }

		/// <summary>
		/// Binds the provider to an instance reader.
		/// </summary>
		/// <param name="classMap">The ECClassMap to use when mapping SQL to EC.</param>
		/// <param name="whereTokenSequence">An instance of a TokenSequence that will be appended to the where clause.</param>
		/// <returns>An instance of the reader that has the passed in parameters set.</returns>
		private IInstanceReader GetInstanceReader(ECClassMap classMap, TokenSequence whereTokenSequence)
		{
			// this is virtual method which can be overridden when needs to create customized reader
			return CreateInstanceReader(classMap, whereTokenSequence);
		}

		/// <summary>
		/// Binds the provider to an instance counter.
		/// </summary>
		/// <param name="classMap"></param>
		/// <param name="rootWhereTokenSequence"></param>
		/// <returns>An instance of IInstanceCounter that has the passed in parameters set.</returns>
		private IInstanceCounter GetInstanceCounter(ECClassMap classMap, TokenSequence rootWhereTokenSequence)
		{
			return CreateInstanceCounter(classMap, rootWhereTokenSequence);
		}

		/// <summary>
		/// Binds the provider to an instance reader for a relationship.
		/// </summary>
		/// <param name="relationshipClassMap">The ECClassMap to use when mapping SQL to EC.</param>
		/// <param name="sourceMap"></param>
		/// <param name="targetMap"></param>
		/// <param name="whereTokenSequence">An instance of a TokenSequence that will be appended to the where clause.</param>
		/// <returns>An instance of the reader that has the passed in parameters set.</returns>
		private IInstanceReader GetRelationshipReader(ECRelationshipMap relationshipClassMap, ECClassMap sourceMap, ECClassMap targetMap, TokenSequence whereTokenSequence)
		{
			// this is virtual method which can be overridden when needs to create customized reader
			return CreateRelationshipReader(relationshipClassMap, sourceMap, targetMap, whereTokenSequence);
		}

		/// <summary>
		/// Primary key generation. The base implementation doesn't generate keys and always throws;
		/// derived providers override it.
		/// </summary>
		/// <param name="caller">Instance of <see cref="SQLPersistenceProvider"/> that was instanciated for the project.</param>
		/// <param name="table">The table the key is generated for.</param>
		/// <param name="columns">The key columns.</param>
		/// <param name="classMap">The class map the key is generated for.</param>
		/// <returns>The new key values by column.</returns>
		public virtual Dictionary<string, object> GetNewPK(SQLPersistenceProvider caller, ECClassMap classMap, string table, params string[] columns)
		{
			// The base provider cannot generate keys. A provider that inserts into tables needing
			// generated keys must override this method.
			string str = string.Format(CultureInfo.InvariantCulture, LocalizedStrings.BaseSQLECPluginPrimaryKeyGenerationFunction, classMap.ECClassName, table);
			throw new NotImplementedException(str);
		}

		#region Create

		/// <summary>
		/// Creates SQLStatementBuilder
		/// </summary>
		protected virtual SQLStatementBuilder CreateSQLBuilder(string dataBase, DBOptions options)
		{
			return new SQLStatementBuilder(_databases, options);
		}

		/// <summary>
		/// Creates the InstanceReader
		/// </summary>
		protected virtual IInstanceReader CreateInstanceReader(ECClassMap classMap, TokenSequence whereTokenSequence)
		{
			// A polymorphic map needs the reader that spans several classes. Every other map uses
			// the single-class reader.
			if (classMap is ECPolymorphicClassMap)
				return new PolymorphicInstanceReader(this, classMap, GetSQLAdapter(classMap.DatabaseName),
													 GetSQLBuilder(classMap.DatabaseName), whereTokenSequence);
			return new InstanceReader(this, classMap, GetSQLAdapter(classMap.DatabaseName),
				GetSQLBuilder(classMap.DatabaseName), whereTokenSequence);
		}

		/// <summary>
		/// Creates the InstanceCounter
		/// </summary>
		protected virtual IInstanceCounter CreateInstanceCounter(ECClassMap classMap, TokenSequence rootWhereTokenSequence)
		{
			return new InstanceCounter(classMap, GetSQLAdapter(classMap.DatabaseName), GetSQLBuilder(classMap.DatabaseName), rootWhereTokenSequence);
		}

		/// <summary>
		/// Creates the RelationshipReader
		/// </summary>
		protected virtual IInstanceReader CreateRelationshipReader(ECRelationshipMap relationshipMap, ECClassMap sourceMap, ECClassMap targetMap, TokenSequence whereTokenSequence)
		{
			return new RelationshipReader(relationshipMap, sourceMap, targetMap,
				this, GetSQLAdapter(relationshipMap.DatabaseName), GetSQLBuilder(relationshipMap.DatabaseName), whereTokenSequence);
		}

		/// <summary>
		/// Creates a new instance writer
		/// </summary>
		/// <param name="classMap">The ECClassMap to use when mapping SQL to EC.</param>
		/// <returns>An instance of the writer that has the passed in parameters set.</returns>
		protected virtual IInstanceWriter CreateInstanceWriter(ECClassMap classMap)
		{
			// The writer is given the database definition by the class map's database name, so
			// that name must exist in Databases.
			return new InstanceWriter(this, classMap, GetSQLAdapter(classMap.DatabaseName), GetSQLBuilder(classMap.DatabaseName), Databases[classMap.DatabaseName]);
		}

		/// <summary>
		/// Creates a new instance writer for relationship
		/// </summary>
		/// <param name="classMap"></param>
		/// <param name="sourceMap"></param>
		/// <param name="targetMap"></param>
		/// <returns>An instance of the writer that has the passed in parameters set.</returns>
		protected virtual IInstanceWriter CreateRelationshipWriter(ECRelationshipMap classMap, ECClassMap sourceMap, ECClassMap targetMap)
		{
			return new InstanceWriter(this, classMap, sourceMap, targetMap, GetSQLAdapter(classMap.DatabaseName), GetSQLBuilder(classMap.DatabaseName), Databases[classMap.DatabaseName]);
		}

		#endregion

		#endregion

		#endregion

		#region fields

		/// <summary>
		/// The adapters are keyed by database name and filled only by the public constructor, one
		/// for each database that has a connection string.
		/// </summary>
		protected Dictionary<string, SQLAdapter> _sqlAdapters = new Dictionary<string, SQLAdapter>();
		/// <summary>
		/// A <see cref="SQLStatementBuilder"/> used by methods.
		/// </summary>
		protected Dictionary<string, SQLStatementBuilder> _sqlBuilders = new Dictionary<string, SQLStatementBuilder>();

		private readonly Dictionary<string, Dictionary<string, AfterSelectDelegate>> m_afterSelectDelegates = new Dictionary<string, Dictionary<string, AfterSelectDelegate>>();
		private readonly Dictionary<string, Dictionary<string, BeforeCommitDelegate>> m_beforeCommitDelegates = new Dictionary<string, Dictionary<string, BeforeCommitDelegate>>();

		private readonly ECSchemaMap _schemaMap = null;
		private readonly DatabaseCollection _databases = null;
		/// <summary>
		/// Instance converter for the SQLPersistenceProvider.
		/// </summary>
		protected ISQLInstanceConverter _instanceConverter = null;

		
		private ModifyWhereClause m_modifyWhereClauseDelegate = null;
		private MappingConflictResolution m_mappingConflictResolutionDelegate = null;

        
		#endregion

		#region ctors

		/// <summary>
		/// Protected default constructor of SQLPersistenceProvider
		/// </summary>
		protected SQLPersistenceProvider(ECSchemaMap schemaMap, ISQLInstanceConverter instanceConverter, DatabaseCollection databases)
		{
			// Only the schema map is required. The converter may be null, in which case the commit
			// and delegate-setting paths throw when they are used.
			if (null == schemaMap)
				throw new ArgumentNullException("schemaMap", "SQLPersistenceProvider needs ECSchemaMap.");
			_schemaMap = schemaMap;
			_databases = databases;
			_instanceConverter = instanceConverter;
		}

		/// <summary>
		/// Parameterized constructor that takes in array of connection strings of length equal to 
		/// number of databases specified in deserialized databases object
		/// </summary>
		/// <param name="schemaMap"></param>
		/// <param name="instanceConverter"></param>
		/// <param name="databases"></param>
		/// <param name="connectionStrings"></param>
		public SQLPersistenceProvider(ECSchemaMap schemaMap, ISQLInstanceConverter instanceConverter, DatabaseCollection databases, string[] connectionStrings)
			: this(schemaMap, instanceConverter, databases)
		{
			// Connection strings are paired with databases by position, so both collections must
			// have the same length and the same order.
			if (databases.Count != connectionStrings.Length)
				throw new ArgumentException(LocalizedStrings.NumberOfProvidedDataBasesAndConnectionStringsIsNotTheSame);
			try
			{
				for (int iDatabase = 0; iDatabase < databases.Count; iDatabase++)
				{
					// A database with a null or empty connection string gets no adapter. Later
					// lookups for it through GetSQLAdapter fail on the dictionary indexer with
					// KeyNotFoundException.
					if (!string.IsNullOrEmpty(connectionStrings[iDatabase]))
					{
						SQLAdapter sqlAdapter = new SQLAdapter(connectionStrings[iDatabase]);
						_sqlAdapters.Add(databases[iDatabase].Name, sqlAdapter);
					}
				}
			}
			catch
			{
				// Adapters opened before the failure are disposed and the original exception is
				// rethrown, so a failed construction leaves no open adapters.
				foreach (SQLAdapter s in _sqlAdapters.Values)
					s.Dispose();
				throw;
			}
		}
		#endregion

		#region properties
		/// <summary>
		/// Gets the Schema Map serialized in
		/// </summary>
		public ECSchemaMap SchemaMap { get { return _schemaMap; } }
		/// <summary>
		/// Gets the Database Collection serialized in
		/// </summary>
		public DatabaseCollection Databases { get { return _databases; } }
		#endregion

		#region IDisposable
		/// <summary>
		/// Disposes the SQL adapters
		/// </summary>
		public void Dispose()
		{
			// Only the adapters are disposed here. The cached builders are not touched.
			foreach (SQLAdapter s in _sqlAdapters.Values)
				s.Dispose();
		}
		#endregion
	}
}
