using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Reflection;

namespace Sollavo.Efc.TransmissionUtils
{
    /// <summary>
    /// Builds the lookup tables of the enumeration-like classes (Bank, Product, Period, ...) from their
    /// public static fields, so the tables need not list the fields by hand.
    /// </summary>
    public static class StaticFieldLookupGenerator
    {
        /// <summary>
        /// Creates a read-only lookup of T's public static fields of type T, keyed by the selector
        /// </summary>
        public static IDictionary<TKey, T> CreateLookup<TKey, T>(Converter<T, TKey> keySelector)
        {
            return CreateLookup(keySelector, EqualityComparer<TKey>.Default);
        }

        /// <summary>
        /// Creates a read-only lookup of T's public static fields of type T, keyed by the selector and
        /// compared with the comparer; where two fields give one key, the first declared stays.
        /// </summary>
        public static IDictionary<TKey, T> CreateLookup<TKey, T>(Converter<T, TKey> keySelector, IEqualityComparer<TKey> comparer)
        {
            FieldInfo[] fields = typeof(T).GetFields(BindingFlags.Public | BindingFlags.Static);
            Array.Sort(fields, delegate(FieldInfo x, FieldInfo y) { return x.MetadataToken.CompareTo(y.MetadataToken); });

            Dictionary<TKey, T> lookup = new Dictionary<TKey, T>(comparer);
            foreach (FieldInfo field in fields)
            {
                if (field.FieldType != typeof(T))
                    continue;

                T value = (T)field.GetValue(null);
                if (value == null)
                    continue;

                TKey key = keySelector(value);
                if (!lookup.ContainsKey(key))
                    lookup.Add(key, value);
            }
            return new ReadOnlyDictionary<TKey, T>(lookup);
        }
    }
}
