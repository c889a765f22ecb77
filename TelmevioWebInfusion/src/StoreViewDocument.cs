/*
 * Stored document fields are round-tripped as Base64 text by binary-formatting a StoreViewDocument
 * and then reversing the process. While reading, StoreViewDocumentBinder resolves each type name
 * in the stream and refuses any type outside a fixed allowed set. Each field holds its value as an
 * object, tagged by an ItemChoiceType.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;

namespace Telmevio.WebInfusion
{
    [Serializable]
    public class StoreViewDocument
    {
        public int DocId { get; set; }
        /// <summary>
        /// Its comparer is serialized too, which is why the binder admits the default string
        /// comparer type.
        /// </summary>
        public Dictionary<string, StoreViewField> Fields { get; set; }

        public static string SerializeDocument(StoreViewDocument document)
        {
            using (MemoryStream ms = new MemoryStream())
            {
                BinaryFormatter bf = new BinaryFormatter();
                bf.Serialize(ms, document);
                // Base64 lets the binary payload travel as plain text.
                return Convert.ToBase64String(ms.ToArray());
            }
        }

        public static StoreViewDocument DeserializeDocument(string base64String)
        {
            Byte[] bytes = Convert.FromBase64String(base64String);

            using (MemoryStream ms = new MemoryStream(bytes, 0, bytes.Length))
            {
                ms.Write(bytes, 0, bytes.Length);
                ms.Position = 0;
                BinaryFormatter bf = new BinaryFormatter();
                // Every type named in the stream goes through the binder, so a disallowed type
                // raises a SerializationException.
                bf.Binder = new StoreViewDocumentBinder();
                return (StoreViewDocument)bf.Deserialize(ms);
            }
        }
    }

    /// <summary>
    /// Restricts deserialization to the types a stored document can contain.
    /// </summary>
    internal sealed class StoreViewDocumentBinder : SerializationBinder
    {
        public override Type BindToType(string assemblyName, string typeName)
        {
            // Passing false makes an unresolvable name yield null, so unknown and disallowed types
            // end in the same exception.
            Type type = Type.GetType(string.Format("{0}, {1}", typeName, assemblyName), false);
            if (type == null || !IsAllowed(type))
                throw new SerializationException("Unexpected type in serialized document: " + typeName);
            return type;
        }

        private static bool IsAllowed(Type type)
        {
            // Arrays are judged by their element type, so int[][] passes and object[] does not.
            if (type.IsArray) return IsAllowed(type.GetElementType());

            if (type.IsPrimitive || type == typeof(string) || type == typeof(decimal) ||
                type == typeof(DateTime) || type == typeof(TimeSpan) || type == typeof(Guid))
                return true;

            if (type == EqualityComparer<string>.Default.GetType()) return true;

            if (type.IsGenericType)
            {
                Type definition = type.GetGenericTypeDefinition();
                if (definition != typeof(Dictionary<,>) && definition != typeof(KeyValuePair<,>) && definition != typeof(List<>))
                    return false;
                // Dictionary<string, StoreViewField> passes because its definition is listed,
                // string is allowed, and StoreViewField lives under a Telmevio. namespace.
                return type.GetGenericArguments().All(IsAllowed);
            }

            // Types without a namespace are always refused here.
            return type.Namespace != null &&
                (type.Namespace.StartsWith("Telmevio.", StringComparison.Ordinal) ||
                 type.Namespace.StartsWith("DocuWare.", StringComparison.Ordinal));
        }
    }

    [Serializable]
    public class StoreViewField
    {
        public string FieldLabel { get; set; }
        public string FieldName { get; set; }
        /// <summary>
        /// Derived from Item, so it cannot disagree with the stored value.
        /// </summary>
        public bool IsNull { get { return Item == null; } }
        public object Item { get; set; }
        public ItemChoiceType ItemElementName { get; set; }
        public bool OverrideValue { get; set; }
        public bool ReadOnly { get; set; }

        /// <summary>
        /// helper method to communicate item type
        /// </summary>
        public string GetItemType() {
            // For example, ItemChoiceType.Decimal returns "Decimal".
            return ItemElementName.ToString();
        }
    }

    public enum ItemChoiceType
    {
        Date,
        DateTime,
        Decimal,
        Int,
        Keywords,
        Memo,
        String,
    }
}
