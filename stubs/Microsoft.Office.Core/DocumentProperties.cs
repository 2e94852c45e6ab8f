// Stand-in for Excel (Office core): a workbook's custom document properties, saved with the .xlsx.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;

namespace Microsoft.Office.Core
{
    public enum MsoDocProperties
    {
        msoPropertyTypeNumber = 1,
        msoPropertyTypeBoolean = 2,
        msoPropertyTypeDate = 3,
        msoPropertyTypeString = 4,
        msoPropertyTypeFloat = 5
    }

    public class DocumentProperties : IEnumerable
    {
        internal readonly List<DocumentProperty> Items = new List<DocumentProperty>();

        public int Count => Items.Count;

        /// <summary>By 1-based position or by name (any case).</summary>
        public DocumentProperty this[object Index]
        {
            get
            {
                if (Index is string name)
                    return Items.Find(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase))
                           ?? throw new ArgumentException("No document property named " + name);
                return Items[Convert.ToInt32(Index) - 1];
            }
        }

        /// <summary>
        /// LinkToContent and LinkSource are ignored: the property is never tied to a range's
        /// content as in Excel, and keeps the Value given.
        /// </summary>
        public DocumentProperty Add(string Name, bool LinkToContent, object Type = null, object Value = null, object LinkSource = null)
        {
            if (Items.Exists(p => string.Equals(p.Name, Name, StringComparison.OrdinalIgnoreCase)))
                throw new ArgumentException("A document property named " + Name + " exists");
            var kind = Type == null || Type is Missing ? MsoDocProperties.msoPropertyTypeString : (MsoDocProperties)Convert.ToInt32(Type);
            var prop = new DocumentProperty(this, Name, kind) { Value = Value };
            Items.Add(prop);
            return prop;
        }

        public IEnumerator GetEnumerator() => Items.GetEnumerator();
    }

    public class DocumentProperty
    {
        private readonly DocumentProperties owner;
        private object value;

        public DocumentProperty(DocumentProperties owner, string name, MsoDocProperties type)
        {
            this.owner = owner;
            Name = name;
            Type = type;
        }

        public string Name { get; }
        public MsoDocProperties Type { get; }

        public object Value
        {
            get => value;
            set
            {
                switch (Type)
                {
                    case MsoDocProperties.msoPropertyTypeNumber: this.value = Convert.ToInt32(value); break;
                    case MsoDocProperties.msoPropertyTypeFloat: this.value = Convert.ToDouble(value); break;
                    case MsoDocProperties.msoPropertyTypeBoolean: this.value = Convert.ToBoolean(value); break;
                    case MsoDocProperties.msoPropertyTypeDate: this.value = Convert.ToDateTime(value); break;
                    default: this.value = Convert.ToString(value); break;
                }
            }
        }

        public void Delete() => owner.Items.Remove(this);
    }
}
