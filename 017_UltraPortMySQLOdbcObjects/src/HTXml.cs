/*
 * Wraps one XmlDocument that is loaded from a string or a file, read through its root element and
 * attributes, extended with parsed XML fragments and saved back to disk. Most methods catch their
 * own exceptions and signal failure through a false, null or default return value, recording the
 * message on LastException, so callers check IsError or LastError after a call. OpenFromString and
 * OpenFromFile set IsLoaded only once a root element can be read, and the other members expect one
 * of them to have succeeded first. XMLAddNode and SetAttribute change the same document that Value
 * returns and Save writes.
 */
using System;
using System.IO;
using System.Security;
using System.Xml;

namespace UltraPortMySQLOdbcObjects
{
    /// <summary>
    /// Basic XML utilities to add an element to an existing xml doc.
    /// </summary>
    public class HTXml
    {
        /// <summary>
        /// Reset to false at the start of each load attempt, so a failed load leaves it false even
        /// when an earlier load succeeded.
        /// </summary>
        public bool IsLoaded { get; private set; } = false;

        /// <summary>
        /// The single document every member reads and changes; OpenFromFile swaps in a new
        /// instance, while OpenFromString loads into the existing one.
        /// </summary>
        private XmlDocument _Document = new XmlDocument();
        /// <summary>
        /// Methods that begin with ClearErrors reset it, but SetAttribute, GetAttribute and Save
        /// only write to it on failure, so an older error can still be visible after one of those
        /// succeeds.
        /// </summary>
        public HTException LastException { get; private set; } = new HTException();

        public string Value
        {
            get
            {
                try
                {
                    // Returns only the root element's markup, so an XML declaration or comments
                    // outside the root are not included; with no root the exception is swallowed
                    // and an empty string comes back.
                    return _Document.DocumentElement.OuterXml;
                }
                catch { return ""; }
            }
            set
            {
                // An empty string is ignored and leaves the current document as it was; other text
                // goes through OpenFromString, whose outcome shows only in IsLoaded and
                // LastException.
                if (value.Length > 0)
                {
                    OpenFromString(value);
                }
            }
        }


        public HTXml()
        {

        }
        /// <summary>
        /// A malformed value does not throw here, so check IsLoaded or IsError after constructing.
        /// </summary>
        public HTXml(string xmlValue)
        {
            OpenFromString(xmlValue);
        }

        public void ClearErrors()
        {
            LastException.Clear();
        }

        public bool IsError()
        {
            return LastException.HasException();
        }

        public string LastError()
        {
            return LastException.ExceptionMessage;
        }

        public bool OpenFromString(string xmlValue)
        {
            try
            {
                ClearErrors();
                IsLoaded = false;

                _Document.LoadXml(xmlValue);
                string sTest = GetRootElement().Name;  // This will error out if not loaded properly.

                // Reached only when parsing succeeded and the document has a root element.
                IsLoaded = true;
                return true;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "OpenFromString()");
                return false;
            }
        }

        public bool OpenFromFile(string xmlFileName)
        {
            try
            {
                ClearErrors();
                IsLoaded = false;

                _Document = new XmlDocument();
                
                // Checked before Load so a missing path gets its own message and error number
                // instead of the IO exception text; the new empty document stays in place in that
                // case.
                if (File.Exists(xmlFileName) == false)
                {
                    LastException.SetException("File not found: " + xmlFileName, "OpenFromString()", 40019);
                    return false;
                }

                _Document.Load(xmlFileName);
                

                string sTest = GetRootElement().Name;  // This will error out if not loaded properly.

                IsLoaded = true;
                return true;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "OpenFromString()");
                return false;
            }
        }

        public XmlElement GetRootElement()
        {
            try
            {
                // Null when nothing is loaded or the last load produced no root, so callers must
                // test for null, as GetRootChildren does.
                return _Document.DocumentElement;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "OpenFromString()");
                return null;
            }
        }

        public XmlNodeList GetRootChildren()
        {
            try
            {
                ClearErrors();

                XmlElement iTmpRootElement = GetRootElement();
                if (iTmpRootElement == null)
                {
                    LastException.SetException("XML Document not initialized.", "GetRootChildren()", 32212);
                    return null;
                }

                // An empty root also returns null, so the return value alone does not separate
                // this from the uninitialized case; only LastError tells them apart.
                if (!iTmpRootElement.HasChildNodes)
                {
                    LastException.SetException("Root element has no child nodes.", "GetRootChildren()", 32231);
                    return null;
                }

                // The list is live and reflects later changes to the root's children, such as
                // nodes appended by XMLAddNode.
                return iTmpRootElement.ChildNodes;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "GetRootChildren()");
                return null;
            }
        }

        public bool SetAttribute(XmlElement iNode, string strAttributeName, string strAttributeValue)
        {
            try
            {
                // Adds the attribute or overwrites an existing one of the same name; a null node
                // ends in the catch and returns false.
                iNode.SetAttribute(strAttributeName, strAttributeValue);
                return true;
            }
            catch (Exception e)
            {
                LastException.SetException(e.Message, "SetAttribute()", 41123);
                return false;
            }
        }

        public string GetAttribute(XmlElement iNode, string strAttributeName, string strDefaultValue = "")
        {
            try
            {
                // An element with no attributes returns the default without recording an error.
                if (!iNode.HasAttributes)
                {
                    return strDefaultValue;
                }

                // Tries the name as given, then fully upper-cased, then fully lower-cased; for
                // example with "Id", an element carrying only ID="7" returns "7", while one
                // carrying iD="7" falls through to the default.
                if (iNode.HasAttribute(strAttributeName))
                {
                    return iNode.Attributes.GetNamedItem(strAttributeName).InnerText;
                }
                else if (iNode.HasAttribute(strAttributeName.ToUpper()))
                {
                    return iNode.Attributes.GetNamedItem(strAttributeName.ToUpper()).InnerText;
                }
                else if (iNode.HasAttribute(strAttributeName.ToLower()))
                {
                    return iNode.Attributes.GetNamedItem(strAttributeName.ToLower()).InnerText;
                }
                else
                {
                    return strDefaultValue;
                }
            }
            catch (Exception e)
            {
                // A failure such as a null node also yields the default, so the return value alone
                // cannot tell a missing attribute from a failed lookup.
                LastException.SetException("Parse Error for attribute [" + strAttributeName + "] " + e.Message, "GetAttribute()");
                return strDefaultValue;
            }
        }

        public bool Save(string FileName, bool OverwriteIfExists = false)
        {
            try
            {
                // XmlDocument.Save replaces an existing file anyway; the flag adds an explicit
                // delete whose success is checked before writing.
                if (OverwriteIfExists && File.Exists(FileName))
                {
                    File.Delete(FileName);
                    if (File.Exists(FileName))
                    {
                        LastException.SetException("Error overwriting file: " + FileName, "Save()", 10339);
                        return false;
                    }
                }

                _Document.Save(FileName);

                // Confirms only that a file exists after saving, not what it contains.
                if (File.Exists(FileName) == false)
                {
                    LastException.SetException("Error creating file: " + FileName, "Save()", 10339);
                    return false;
                }

                return true;
            }
            catch (Exception ex)
            {
                LastException.SetException(ex.Message, "Save()", 10339);
                return false;
            }
        }

        /// <summary>
        /// Adds xml to existing document (Does not work at multiple levels deep).
        /// </summary>
        /// <param name="iXMLParent">Parent element to attach the new child to.</param>
        /// <param name="strXMLValue">New child element xml text.</param>
        /// <returns></returns>
        public XmlNode XMLAddNode(XmlElement iXMLParent, string strXMLValue)
        {
            try
            {
                ClearErrors();

                XmlNode iTmpNode;
                XmlDocument iTMPDoc = new XmlDocument();
                // The fragment must parse as a whole document with a single root; anything else
                // throws, and the method returns null with the error recorded.
                iTMPDoc.LoadXml(strXMLValue);
                // ImportNode copies the node into this document, because a node owned by another
                // XmlDocument cannot be appended here. The root element is imported, so any XML
                // declaration, comment or processing instruction before it is skipped.
                iTmpNode = _Document.ImportNode(iTMPDoc.DocumentElement, true);
                iTMPDoc = null;

                // Returns the node as placed in this document; a null parent, or one belonging to
                // another XmlDocument, ends in the catch.
                return iXMLParent.AppendChild(iTmpNode);
            }
            catch (Exception e)
            {
                LastException.SetException(e.Message, "XMLAddNode()", 90767);
                return null;
            }
        }
    }
}
