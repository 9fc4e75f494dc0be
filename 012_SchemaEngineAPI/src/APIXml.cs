/*
 * Wraps a single XmlDocument for reading and editing key and profile XML, recording failures in
 * LastException instead of throwing. OpenFromString or OpenFromFile loads the document and sets
 * IsLoaded, after which GetRootElement, GetAttribute, SetAttribute, XMLAddNode and Save work on
 * that document. Value returns the root's outer XML, so edits made through SetAttribute appear in
 * it, and assigning Value reloads the document from the given text.
 */
using System;
using System.Xml;
using System.IO;


namespace SchemaEngineAPI
{
    /// <summary>
    /// This class was built to read XML values from an API Key or API Profile Node
    /// </summary>
    public class APIXml
    {
        /// <summary>
        /// OpenFromFile replaces this document with a new one, while OpenFromString loads new
        /// content into the existing instance.
        /// </summary>
        private  XmlDocument _Document = new XmlDocument();
        public APIException LastException { get; private set; } = new APIException();
        public Boolean IsLoaded { get; private set; }
        /// <summary>
        /// Returns "" when no document element exists, because the resulting exception is caught.
        /// </summary>
        public String Value
        {
            get
            {
                try
                {
                    return _Document.DocumentElement.OuterXml;
                }
                catch
                {
                    return "";
                }
            }
            set
            {
                // An empty assignment is ignored and keeps the current document.
                if (value.Length > 0) OpenFromString(value);
            }
        }

        public APIXml() { }
        public APIXml(String xmlValue)
        {
            this.OpenFromString(xmlValue);
        }


        public void ClearErrors() { this.LastException.Clear(); }
        public Boolean IsError() { return (this.LastException.HasException()); }
        public String LastError() { return this.LastException.ExceptionMessage; }

        /// <summary>
        /// IsLoaded is cleared first, so a failed parse leaves it false and the error message in
        /// LastException.
        /// </summary>
        public Boolean OpenFromString(String xmlValue)
        {
            try
            {
                this.ClearErrors();
                this.IsLoaded = false;

                _Document.LoadXml(xmlValue);

                String RootName = this.GetRootElement().Name;

                this.IsLoaded = true;
                return true;
            }
            catch (System.Exception oErr)
            {
                this.LastException.SetException(oErr.Message, "OpenFromString()");
                return false;
            }
        }
        public Boolean OpenFromFile(String xmlFileName)
        {
            try
            {
                this.ClearErrors();
                this.IsLoaded = false;
                _Document = new XmlDocument();

                // A missing file is reported with error 40019 before any load is attempted.
                if (!File.Exists(xmlFileName))
                {
                    this.LastException.SetException("File not found: " + xmlFileName, "OpenFromString()", 40019);
                    return false;
                }

                _Document.Load(xmlFileName);

                String RootName = this.GetRootElement().Name;

                this.IsLoaded = true;
                return true;
            }
            catch (System.Exception oErr)
            {
                this.LastException.SetException(oErr.Message, "OpenFromString()");
                return false;
            }
        }

        /// <summary>
        /// Returns null when nothing has been loaded, since DocumentElement is then null.
        /// </summary>
        public XmlElement GetRootElement()
        {
            try
            {
                return _Document.DocumentElement;
            }
            catch (System.Exception oErr)
            {
                this.LastException.SetException(oErr.Message, "OpenFromString()");
                return null;
            }
        }

        /// <summary>
        /// Returns null and sets 32212 when nothing is loaded, or 32231 when the root has no
        /// children; otherwise it returns the root's live child list.
        /// </summary>
        public XmlNodeList GetRootChildren()
        {
            /// Returns a list of all the nodes. Node indexes start at Zero
            try
            {
                this.ClearErrors();
            
                XmlElement Root = this.GetRootElement();

                if (Root == null)
                {
                    this.LastException.SetException("XML Document not initialized.", "GetRootChildren()", 32212);
                    return null;
                }
                
                if (!Root.HasChildNodes)
                {
                    this.LastException.SetException("Root element has no child nodes.", "GetRootChildren()", 32231);
                    return null;
                }
                
                return Root.ChildNodes;
            }
            catch (System.Exception oErr)
            {
                this.LastException.SetException(oErr.Message, "GetRootChildren()");
                return null;
            }
        }

        public Boolean SetAttribute( XmlElement iNode, String strAttributeName, String strAttributeValue)
        {
            /// Sets attribute value on a node
            try
            {
                iNode.SetAttribute(strAttributeName, strAttributeValue);
                return true;
            }
            catch (System.Exception oErr)
            {
                this.LastException.SetException(oErr.Message, "SetAttribute()", 41123);
                return false;
            }
        }

        /// <summary>
        /// Looks for the name as given, then in upper case, then in lower case. "Key" finds "Key",
        /// "KEY" or "key", but not "kEy", which gives the default. A missing attribute is not an
        /// error; an exception such as a null node sets LastException and returns the default.
        /// </summary>
        public String GetAttribute(XmlElement iNode, String strAttributeName, String strDefaultValue = "")
        {
            try
            {
                if (!iNode.HasAttributes) return strDefaultValue;

                if (iNode.HasAttribute(strAttributeName)) return iNode.Attributes.GetNamedItem(strAttributeName).InnerText;

                if (iNode.HasAttribute(strAttributeName.ToUpper())) return iNode.Attributes.GetNamedItem(strAttributeName.ToUpper()).InnerText;

                if (iNode.HasAttribute(strAttributeName.ToLower())) return iNode.Attributes.GetNamedItem(strAttributeName.ToLower()).InnerText;

                return strDefaultValue;
            }
            catch (System.Exception oErr)
            {
                this.LastException.SetException("Parse Error for attribute [" + strAttributeName + "] " + oErr.Message, "GetAttribute()");
                return strDefaultValue;
            }

        }

        /// <summary>
        /// With OverwriteIfExists the existing file is deleted first, and a file still present
        /// afterwards fails with 10339; the file's existence is checked again after saving.
        /// </summary>
        public Boolean Save(String FileName, Boolean OverwriteIfExists = false)
        {
            try
            {
                if (OverwriteIfExists && File.Exists(FileName))
                {
                    File.Delete(FileName);
                    if (File.Exists(FileName))
                    {
                        this.LastException.SetException("Error overwriting file: " + FileName, "Save()", 10339);
                        return false;
                    }
                }

                _Document.Save(FileName);

                if (!File.Exists(FileName))
                {
                    this.LastException.SetException("Error creating file: " + FileName, "Save()", 10339);
                    return false;
                }
                
                return true;
            }
            catch (System.Exception oErr)
            {
                this.LastException.SetException(oErr.Message , "Save()" , 10339);
                return false;
            }
        }

        /// <summary>
        /// The text is parsed in a separate document, and the parsed element is deep-imported
        /// because a node from another document cannot be appended directly. The method returns the
        /// appended node, or null with error 90767.
        /// </summary>
        public XmlNode XMLAddNode(XmlElement iXMLParent, String strXMLValue)
        {
            /// Adds a node, appended at the end of the selected parent node.
            try
            {
                this.ClearErrors();

                XmlNode Child;
                XmlDocument Doc = new XmlDocument();
                Doc.LoadXml(strXMLValue);

                Child = _Document.ImportNode(Doc.DocumentElement, true);
                Doc = null;
                return iXMLParent.AppendChild(Child);
            }
            catch (System.Exception oErr)
            {
                this.LastException.SetException(oErr.Message, "XMLAddNode()", 90767);

                return null;
            }
        }
    }
}
