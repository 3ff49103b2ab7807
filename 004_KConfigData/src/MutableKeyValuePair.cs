using System;
namespace KConfigData {
	/// <summary>
	/// Волшебный класс - при изменении Value - событие автоматически выстреливает.
	/// Был сделан по образу и подобию KeyValuePair, но мутабельный
	/// </summary>
	public class MutableKeyValuePair<TKey, TValue> {
		/// <summary>
		/// Raised only when the assigned value differs from the stored one; reassigning an equal
		/// value fires nothing.
		/// </summary>
		public event EventHandler ValueChanged;

		public TKey Key { get; set; }

		private TValue _value;
		public TValue Value {
			get { return _value; }
			set {
				// A null current value always counts as a change, so setting null over null still
				// raises ValueChanged.
				if (_value == null || !_value.Equals(value)) {
					_value = value;

					if (ValueChanged != null) {
						ValueChanged(this, new EventArgs());
					}
				}
			}
		}

		public int Id { get; set; }

		public MutableKeyValuePair() { }

		public MutableKeyValuePair(TKey key, TValue value) {
			Key = key;
			Value = value;
		}

		/// <summary>
		/// A null source leaves Key, Value and Id at their defaults instead of throwing.
		/// </summary>
		public MutableKeyValuePair(MutableKeyValuePair<TKey, TValue> mutableKeyValuePair) {
			if (mutableKeyValuePair != null) {
				Key = mutableKeyValuePair.Key;
				Value = mutableKeyValuePair.Value;
				Id = mutableKeyValuePair.Id;
			}
		}
	}
}
