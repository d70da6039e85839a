using System.Collections;
using System.Xml;

namespace Bentley.EC.DBStructure
{
    /// <summary>
    /// The class provides additional help functionality when parsing XML documents with XMLReader.
    /// </summary>
	public sealed class XmlHelper
	{
        /// <summary>
        /// Initializes a new instance of the <see cref="XmlHelper"/> class.
        /// </summary>
        private XmlHelper()
        { }

        #region Methods that check the current node

        /// <summary>
        /// Checks if the current node is node the expected one
        /// </summary>
        /// <param name="reader"><see cref="XmlReader"/></param>
        /// <param name="expectedNode">name of the expected node as a string</param>
        /// <exception cref="Exception">if the check fails</exception>
        public static void CheckNodeName(XmlReader reader, string expectedNode)
		{
			// The comparison uses LocalName, so a namespace prefix on the element is ignored, and
			// the match is case-sensitive.
			if (reader.LocalName != expectedNode)
			{
				string msg = string.Format(LocalizedStrings.ExpectedNode0FoundNode1, expectedNode, reader.LocalName);
				ThrowException(reader, msg);
			}
		}

        /// <summary>
        /// Checks if it's one of a number of allowed nodes.
        /// </summary>
        /// <param name="reader"><see cref="XmlReader"/></param>
        /// <param name="allowedNodes">ArrayList of strings that contain nodes names</param>
        /// <exception cref="Exception">if the check fails</exception>
        public static void CheckNodeName(XmlReader reader, ArrayList allowedNodes)
		{
			// ArrayList.Contains compares with Equals, so string names match by value and not by
			// reference.
			if (!allowedNodes.Contains(reader.LocalName))
			{
				string msg = string.Format(LocalizedStrings.Node0IsNotAllowed, reader.LocalName);
				ThrowException(reader, msg);
			}
		}

        #endregion Methods that check the current node

        #region Methods for attributes

        /// <summary>
        /// Reads attribute and verifies if it's obligatory
        /// </summary>
        /// <param name="reader"><see cref="XmlReader"/></param>
        /// <param name="attributeName">attribute name as string</param>
        /// <param name="obligatory">true if attribute is obligatory</param>
        /// <returns>attribute value as a string</returns>
        /// <exception cref="Exception">if the attribute is obligatory and is not found for the node</exception>
        public static string GetAttribute(XmlReader reader, string attributeName, bool obligatory)
		{
			// XmlReader.GetAttribute returns null only when the attribute is absent. A present but
			// empty attribute returns "" and passes the obligatory check.
			string strval = reader.GetAttribute(attributeName);
			if (obligatory && strval == null)
			{
				string msg = string.Format(LocalizedStrings.ObligatoryAttribute0NotFoundIn1Node, attributeName, reader.LocalName);
				ThrowException(reader, msg);
			}

			return strval;
		}
        #endregion Methods for attributes

        #region Methods for tags

        /// <summary>
		/// Starts a tag, call a custom method to read internal content and ends the tag.
		/// </summary>
		/// <param name="writer"><see cref="XmlWriter"/></param>
		/// <param name="tag">name of the output tag in which the content will be placed</param>
		/// <param name="callback">a delegate of <see cref="WriteXmlDelegate"/> that should be invoked to write content</param>
		public static void WriteToTag(XmlWriter writer, string tag, WriteXmlDelegate callback)
		{
			// The callback writes between the start and end tags. It must close every element it
			// opens, or WriteEndElement closes the wrong one.
			writer.WriteStartElement(tag);
			callback(writer);
			writer.WriteEndElement();
		}

        /// <summary>
        /// Obligatory read of a node.
        /// </summary>
        /// <param name="reader"><see cref="XmlReader"/></param>
        /// <param name="tag">name of the node to read</param>
        /// <param name="callback">delegate <see cref="ReadXmlDelegate"/> that reads internal contents of the node</param>
        public static void ReadMandatoryTag(XmlReader reader, string tag, ReadXmlDelegate callback)
        {
            ReadMandatoryTag(reader, tag, callback, false);
        }
        
        /// <summary>
		/// Obligatory read of a node.
		/// </summary>
		/// <param name="reader"><see cref="XmlReader"/></param>
		/// <param name="tag">name of the node to read</param>
		/// <param name="callback">delegate <see cref="ReadXmlDelegate"/> that reads internal contents of the node</param>
		/// <param name="willReadAttributes">true if the method is going to read node attributes</param>
		public static void ReadMandatoryTag(XmlReader reader, string tag, ReadXmlDelegate callback, bool willReadAttributes)
		{
			// The name is checked while the reader still sits on the start element, before
			// anything below moves it.
			CheckNodeName(reader, tag);
			// IsEmptyElement must be captured now. Once the start tag is consumed the reader is on
			// a different node and the flag no longer describes this element.
			bool isEmpty = reader.IsEmptyElement;
            // When willReadAttributes is true the reader stays on the start element so the
            // callback can read attributes. In that case the callback is responsible for moving
            // into the content.
            if (!willReadAttributes)
            {
                ReadStartTag(reader, tag);
            }
			callback(reader);
			// An empty element such as <X/> has no end tag, so the reader just steps past it
			// instead of calling ReadEndTag.
			if (isEmpty)
			{
				if (willReadAttributes)
				{
					XmlHelper.GoToNextTag(reader);
				}
			}
			else
			{
				ReadEndTag(reader, tag);
			}
		}

        /// <summary>
        /// Reads consecutive one name tags
        /// </summary>
        /// <param name="reader"><see cref="XmlReader"/></param>
        /// <param name="tag">name of the node to read</param>
        /// <param name="callback">delegate <see cref="ReadXmlDelegate"/> that reads internal contents of the node</param>
        public static void ReadConsecutiveOneNameTags(XmlReader reader, string tag, ReadXmlDelegate callback)
        {
            // The EOF check ends the loop at the end of the document, where LocalName no longer
            // names an element.
            while (!reader.EOF && reader.LocalName == tag)
            {
                ReadOptionalTag(reader, tag, callback, false);
            }
        }

        /// <summary>
        /// Reads consecutive one name tags
        /// </summary>
        /// <param name="reader"><see cref="XmlReader"/></param>
        /// <param name="embedingTag">name of the node that embeds the group of tags</param>
        /// <param name="tag">name of the node to read</param>
        /// <param name="callback">delegate <see cref="ReadXmlDelegate"/> that reads internal contents of the node</param>
        public static void ReadConsecutiveOneNameTagsEmbedded(XmlReader reader, string embedingTag, string tag, ReadXmlDelegate callback)
        {
            // A missing wrapper element is allowed. Nothing is read and the reader is left where
            // it was.
            if (reader.LocalName != embedingTag)
            {
                return;
            }

            bool isEmpty = reader.IsEmptyElement;
            ReadStartTag(reader, embedingTag);
            // For an empty wrapper <X/>, ReadStartTag has already consumed the whole element.
            // There are no children and no end tag to read.
            if (!isEmpty)
            {
                ReadConsecutiveOneNameTags(reader, tag, callback);
                ReadEndTag(reader, embedingTag);
            }
        }

		/// <summary>
		/// Optional read of a node.
		/// </summary>
		/// <param name="reader"><see cref="XmlReader"/></param>
		/// <param name="tag">name of the node to read</param>
		/// <param name="callback">delegate <see cref="ReadXmlDelegate"/> that reads internal contents of the node</param>
        /// <param name="skipAttributes">true if the caller will skip attributes<para/>see if it's not obvious
        /// try calling <see cref="ReadStartTag(XmlReader, string)"/> method  and
        /// check if the tag is empty</param>
		public static void ReadOptionalTag(XmlReader reader, string tag, ReadXmlDelegate callback, bool skipAttributes)
		{
			// An absent optional element is not an error. The reader is left unchanged.
			if (reader.LocalName != tag)
			{
				return;
			}
			bool isEmpty = reader.IsEmptyElement;

            // With skipAttributes the start tag is consumed here. An empty element is then fully
            // consumed, so the callback is not called for it.
            if (skipAttributes)
            {
                ReadStartTag(reader, tag);
                if (isEmpty)
                {
                    return;
                }
            }
			
			// Without skipAttributes the callback runs with the reader still on the start element,
			// so it can read attributes.
			callback(reader);
            
			if (isEmpty)
			{
				XmlHelper.GoToNextTag(reader);
			}
			else
			{
				ReadEndTag(reader, tag);
			}
		}

		/// <summary>
        /// Reads start tag and moves to content if needed
		/// </summary>
		/// <param name="reader"><see cref="XmlReader"/></param>
		/// <param name="element">name of the element which start tag needs to be read</param>
		public static void ReadStartTag(XmlReader reader, string element)
		{
			// ReadStartElement throws XmlException if the current element is not named "element".
			reader.ReadStartElement(element);
            // MoveToContent skips whitespace, comments and processing instructions, so the next
            // LocalName check sees a real element or end tag.
            reader.MoveToContent();
		}

		/// <summary>
		/// Reads an end tag and moves to content if needed
		/// </summary>
		/// <param name="reader"><see cref="XmlReader"/></param>
		/// <param name="element">expected element to read end tag</param>
		public static void ReadEndTag(XmlReader reader, string element)
		{
			// The name is checked first so a mismatch raises the localized message with line info
			// rather than a bare XmlException.
			CheckNodeName(reader, element);
			reader.ReadEndElement();
            reader.MoveToContent();
		}

        /// <summary>
        /// Move to the next element
        /// </summary>
        /// <param name="reader"><see cref="XmlReader"/></param>
        public static void GoToNextTag(XmlReader reader)
        {
            reader.Read();
            reader.MoveToContent();
        }

        #endregion Methods for tags

        #region Private helper methods

		/// <summary>
		/// Adds line and position info to <paramref name="message"/> if possible<para/>
		/// Throws an exception
		/// </summary>
		/// <param name="reader"><see cref="XmlReader"/></param>
		/// <param name="message">an error text</param>
		/// <exception cref="Exception">error when the method is invoked</exception>
		private static void ThrowException(XmlReader reader, string message)
		{
			// Only XmlTextReader exposes line and position here. Other readers get the message
			// without location.
			if (reader is XmlTextReader)
			{
				message += string.Format(LocalizedStrings.PleaseVerifyLine0Position1, (reader as XmlTextReader).LineNumber, (reader as XmlTextReader).LinePosition);
			}
			// A plain Exception is thrown, so callers that catch only XmlException will not see
			// these errors.
			throw new System.Exception(message);
		}

		#endregion Private helper methods

        #region Delegates
        /// <summary>
        /// A method of this type provides XML serialization for of an object
        /// </summary>
        /// <param name="writer"><see cref="XmlWriter"/></param>
        public delegate void WriteXmlDelegate(XmlWriter writer);
		
        /// <summary>
		/// A method of this type provides XML deserialization for of an object
		/// </summary>
		/// <param name="reader"><see cref="XmlReader"/></param>
		public delegate void ReadXmlDelegate(XmlReader reader);
		#endregion Delegates
	}
}
