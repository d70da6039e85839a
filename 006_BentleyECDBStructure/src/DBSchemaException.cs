using System;
using System.Collections;
using System.Collections.Specialized;

namespace Bentley.EC.DBStructure
{
    /// <summary>
    /// Base of the errors raised by the database structure and its loading.
    /// </summary>
    public class DBSchemaException : Exception
    {
        public DBSchemaException(string message) : base(message) { }
        public DBSchemaException(string message, Exception innerException) : base(message, innerException) { }
    }

    /// <summary>
    /// The connection to the database could not be opened or its schema could not be read.
    /// </summary>
    public class FailedToOpenConnectionException : DBSchemaException
    {
        public FailedToOpenConnectionException(Exception innerException)
            : base(string.Format(LocalizedStrings.FailedToOpenConnectionBecauseSpecifiedConnectionStringIsInvalidSeeDetailedDescriptionBelow0, innerException.Message), innerException) { }
    }

    /// <summary>
    /// A table already has its primary key.
    /// </summary>
    public class PrimaryKeyAlreadyExistException : DBSchemaException
    {
        public PrimaryKeyAlreadyExistException() : base(LocalizedStrings.PrimaryKeyAlreadyExists) { }
    }

    /// <summary>
    /// A foreign key is malformed.
    /// </summary>
    [CLSCompliant(false)]
    public class ForeignKeyException : DBSchemaException
    {
        private ForeignKey _foreignKey;

        public ForeignKeyException(ForeignKey foreignKey) : this(foreignKey, LocalizedStrings.ForeignKeyIsMalformed) { }

        protected ForeignKeyException(ForeignKey foreignKey, string message)
            : base(string.Format(LocalizedStrings.ForeignKey01, foreignKey.Name, message))
        {
            _foreignKey = foreignKey;
        }

        public ForeignKey ForeignKey
        {
            get { return _foreignKey; }
        }
    }

    [CLSCompliant(false)]
    public class FKParentTalbeNotSetException : ForeignKeyException
    {
        public FKParentTalbeNotSetException(ForeignKey foreignKey) : base(foreignKey, LocalizedStrings.ParentTableIsNotSet) { }
    }

    /// <summary>
    /// The key has more or fewer columns than its parent key.
    /// </summary>
    [CLSCompliant(false)]
    public class ForeignKeyCollectionsDifferentSizeException : ForeignKeyException
    {
        public ForeignKeyCollectionsDifferentSizeException(ForeignKey foreignKey)
            : base(foreignKey, string.Format(LocalizedStrings.ChildColumnsListHave0ItemsThanTheParentOne,
                foreignKey.Columns.Count > foreignKey.ParentColumns.Count ? LocalizedStrings.More : LocalizedStrings.Less)) { }
    }

    /// <summary>
    /// Column pairs of the key, by position, whose types differ.
    /// </summary>
    [CLSCompliant(false)]
    public class ForeignKeyColumnTypeMismatchException : ForeignKeyException
    {
        public ForeignKeyColumnTypeMismatchException(ForeignKey foreignKey, ArrayList positions)
            : base(foreignKey, Describe(foreignKey, positions)) { }

        private static string Describe(ForeignKey foreignKey, ArrayList positions)
        {
            string message = LocalizedStrings.SomeOfChildColumnsAreNotCompatibleWithTheCorrespondingParentOnes;
            foreach (int i in positions)
            {
                message += Environment.NewLine + string.Format(LocalizedStrings.Column0HasTheFollowingTypeDescription1Column2HasAnotherTypeDescription3,
                    foreignKey.Columns[i].Name, foreignKey.Columns[i].Type.FullDescription,
                    foreignKey.ParentColumns[i].Name, foreignKey.ParentColumns[i].Type.FullDescription);
            }
            return message;
        }
    }

    /// <summary>
    /// Parent columns named in the XML of a foreign key that its parent table lacks.
    /// </summary>
    [CLSCompliant(false)]
    public class ForeignKeyBrokenParentColumnReferenceException : ForeignKeyException
    {
        public ForeignKeyBrokenParentColumnReferenceException(ForeignKey foreignKey, StringCollection missingColumns)
            : base(foreignKey, LocalizedStrings.SomeColumnsThatAreReferencedInTheForeignKeySerializationAreNotPresentInTheParentTable
                + " " + string.Join(", ", ToArray(missingColumns))) { }

        private static string[] ToArray(StringCollection names)
        {
            string[] result = new string[names.Count];
            names.CopyTo(result, 0);
            return result;
        }
    }
}
