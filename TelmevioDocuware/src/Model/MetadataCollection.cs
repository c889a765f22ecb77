using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Telmevio.Docuware
{
    /// <summary>Index values by field name; names compare without regard to case.</summary>
    public class MetadataCollection : IEnumerable<Metadata>
    {
        private readonly List<Metadata> _items = new List<Metadata>();

        public Metadata this[string fieldName] => _items.FirstOrDefault(m => Same(m.FieldName, fieldName));

        public int Count => _items.Count;

        public bool Contains(string fieldName)
        {
            return this[fieldName] != null;
        }

        /// <summary>Sets the value of the field; a field not in the collection is added only when addIfMissing.</summary>
        public void SetValue(string fieldName, string value, bool addIfMissing)
        {
            var item = this[fieldName];
            if (item != null)
                item.FieldValue = value;
            else if (addIfMissing)
                _items.Add(new Metadata { FieldName = fieldName, FieldValue = value });
        }

        public void Clear()
        {
            _items.Clear();
        }

        public void ClearEmptyEntries()
        {
            _items.RemoveAll(m => string.IsNullOrWhiteSpace(m.FieldValue));
        }

        /// <summary>Removes the entries whose value contains the text, such as a search operator.</summary>
        public void ClearEntriesContains(string text)
        {
            _items.RemoveAll(m => m.FieldValue != null && m.FieldValue.IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0);
        }

        /// <summary>Takes over the values of the other collection; addIfMissing adds its fields that this one lacks.</summary>
        public void Merge(MetadataCollection other, bool addIfMissing)
        {
            foreach (var item in other)
                SetValue(item.FieldName, item.FieldValue, addIfMissing);
        }

        public MetadataCollection Clone()
        {
            var clone = new MetadataCollection();
            clone.Merge(this, true);
            return clone;
        }

        /// <summary>The fields whose value is the same in every collection.</summary>
        public static MetadataCollection GetIntersectingCollection(List<MetadataCollection> collections)
        {
            var result = new MetadataCollection();
            if (collections == null || collections.Count == 0)
                return result;
            foreach (var item in collections[0])
                if (collections.All(c => c.Contains(item.FieldName) && string.Equals(c[item.FieldName].FieldValue ?? "", item.FieldValue ?? "")))
                    result.SetValue(item.FieldName, item.FieldValue, true);
            return result;
        }

        public IEnumerator<Metadata> GetEnumerator()
        {
            return _items.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        private static bool Same(string a, string b)
        {
            return string.Equals(a, b, StringComparison.OrdinalIgnoreCase);
        }
    }
}
