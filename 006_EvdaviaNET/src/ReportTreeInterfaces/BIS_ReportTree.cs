/*
 * Generic tree model for report trees: a string-based XML serializer helper, collections keyed by
 * entity ID, and TreeEntity, a node linked to its parent and children. AddChild builds the links
 * and ClearParent undoes both sides. Only ID, Name and ParentID are written as XML attributes, so
 * a serialized node records its place in the tree only through ParentID.
 */
namespace Evdavia.NET.ReportTreeInterfaces
{
    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.IO;
    using System.Xml;
    using System.Xml.Serialization;
	using Evdavia.NET.ReportingTrees;

    /// <summary>
    /// Abstract with only static members, so it is used through the class name; each call builds a
    /// new XmlSerializer for the type given.
    /// </summary>
    public abstract class ObjectSerializer
    {
        protected ObjectSerializer()
        {
        }

        /// <summary>
        /// Writes objSave as XML into an in-memory StringWriter and returns the text; objType is
        /// the type XmlSerializer uses for the root element.
        /// </summary>
        public static string Serialize(object objSave, System.Type objType)
        {
            System.Xml.Serialization.XmlSerializer objXMLSerialize = new System.Xml.Serialization.XmlSerializer(objType);
            System.IO.StringWriter sw = new System.IO.StringWriter();
            objXMLSerialize.Serialize(sw, objSave);
            string sXML = sw.ToString();
            return sXML;
        }

        /// <summary>
        /// Inverse of Serialize: parses the XML text into an instance of objType, which the caller
        /// must cast.
        /// </summary>
        public static object Deserialize(string XML, System.Type objType)
        {
            System.Xml.Serialization.XmlSerializer s = new System.Xml.Serialization.XmlSerializer(objType);
            System.IO.TextReader r = new System.IO.StringReader(XML);
            return s.Deserialize(r);
        }
    }

    /// <summary>
    /// Keyed by each item's ID, so items can be looked up by ID string, and adding a second item
    /// with an ID already present throws.
    /// </summary>
    [Serializable]
    public class EntityCollection : KeyedCollection<string, IEntityObject>
    {
        public EntityCollection()
        {
        }

        protected override string GetKeyForItem(IEntityObject item)
        {
            return item.ID;
        }
    }

    [Serializable]
    public class TreeEntityCollection : EntityCollection
    {
        public TreeEntityCollection()
        {
        }
    }

    [Serializable, XmlRoot("TreeEntity")]
    public class TreeEntity : ITreeEntity
    {
        private TreeEntityCollection _children;
        private string _ID = "0";
        private string _Name = "";
        private IEntityObject _parent;
        private string strParentID = "";

        public TreeEntity()
        {
        }

        public TreeEntity(string ID, string Name)
        {
            this.ID = ID;
            this.Name = Name;
        }

        /// <summary>
        /// Stays null until AddChild or an explicit set, so callers must check for null before
        /// iterating; not written to XML.
        /// </summary>
        [XmlIgnore]
        public TreeEntityCollection Children
        {
            get
            {
                if (_children == null)
                {
                    return null;
                }
                else
                {
                    return _children;
                }
            }
            set
            {
                _children = value;
            }
        }

        [XmlAttribute("ID")]
        public string ID
        {
            get
            {
                return _ID;
            }
            set
            {
                _ID = value;
            }
        }

        [XmlAttribute("Name")]
        public string Name
        {
            get
            {
                return _Name;
            }
            set
            {
                _Name = value;
            }
        }

        [XmlIgnore]
        public IEntityObject Parent
        {
            get
            {
                return _parent;
            }
            // Keeps ParentID in step with the parent object: a parent's ID is copied at assignment
            // time, and null clears ParentID.
            set
            {
                _parent = value;
                if (_parent != null)
                {
                    strParentID = _parent.ID;
                }
                else
                {
                    strParentID = "";
                }
            }
        }
        /// <summary>
        /// Can be set independently of Parent, which is how a node read back from XML gets its
        /// value, since Parent is not serialized.
        /// </summary>
        [XmlAttribute("ParentID")]
        public string ParentID
        {
            get
            {
                return strParentID;
            }
            set
            {
                strParentID = value;
            }
        }

        /// <summary>
        /// Rejects IDs that are empty or only whitespace, adds the child, then makes this node its
        /// parent; if the add throws on a duplicate ID, the child's Parent is left unchanged.
        /// </summary>
        public void AddChild(ITreeEntity child)
        {
            if (_children == null)
            {
                _children = new TreeEntityCollection();
            }
            if (child.ID.Trim().Length <= 0)
            {
                throw new System.Exception(LangResource.GetResValue("REPTREEDLL_ERRMSG_NOID_SPECIFIED", "No Id Specified for item"));
            }
            _children.Add(child);
            child.Parent = this;
        }

        public void ClearParent()
        {
            ITreeEntity parent = null;
            if (Parent != null)
            {
                parent = (ITreeEntity)Parent;
                parent.Children.Remove(this);
                Parent = null;
            }
            // Cleared even when Parent is null, which covers a node whose ParentID was set
            // directly, such as one deserialized from XML.
            strParentID = "";
        }
    }
}
