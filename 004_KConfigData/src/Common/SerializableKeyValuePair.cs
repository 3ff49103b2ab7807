/*
 * A mutable, serializable key and value pair; the parameterless constructor leaves both at their
 * defaults, and the other sets both.
 */
using System;

namespace KConfigData.Common
{
    [Serializable]
    public class SerializableKeyValuePair<TKey, TValue>
    {
        public TKey Key { get; set; }

        public TValue Value { get; set; }

        #region Constructor

        public SerializableKeyValuePair()
        {
        }

        public SerializableKeyValuePair(TKey key, TValue value)
        {
            this.Key = key;
            this.Value = value;
        }

        #endregion //Constructor
    }
}
