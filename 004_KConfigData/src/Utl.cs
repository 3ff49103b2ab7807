/*
 * Static helpers shared by the configuration projects: a working directory whose setter also moves
 * button images through UtlImages, a list of panel template files under that directory, enum
 * description lookup, JSON conversion with Newtonsoft.Json, and string settings kept in per-user,
 * per-assembly isolated storage. The template list stays empty until the working directory is set.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.IO.IsolatedStorage;
using System.Reflection;
using Newtonsoft.Json;

namespace KConfigData {
	/// <summary>
	/// Статический класс с полезными функциями для проектов KConfig
	/// </summary>
	public static class Utl {
		#region Fields

		private static string _workingDirectory;

		public static string WorkingDirectory {
			get { return _workingDirectory; }
			// Every assignment is passed to UtlImages, which copies and fills image folders when
			// the value changes, so setting this property can touch the disk.
			set { _workingDirectory = value; UtlImages.SetWorkingDirectory(_workingDirectory); }
		}

		public static string DEVICE_SPECIFIC = "Device-Specific";
		public static string PANEL_TEMPLATE_DIR = "PanelTemplates";
		public static string TEMPLATES_DIR = "Templates";
		public static string KTPL_EXTENSION = ".ktpl";
		#endregion

		public static List<string> PanelTemplatesList {
			get {
				List<string> list = new List<string>();

				if (!string.IsNullOrWhiteSpace(WorkingDirectory) && Directory.Exists(Path.Combine(WorkingDirectory, PANEL_TEMPLATE_DIR))) {
					string[] files = Directory.GetFiles(Path.Combine(WorkingDirectory, PANEL_TEMPLATE_DIR));
					// Only files whose extension is exactly ".ktpl" are kept; the comparison is
					// case-sensitive, so "a.KTPL" is skipped, and a missing folder gives an empty
					// list.
					if (files != null && files.Count() > 0 && files.Any(x => Path.GetExtension(x) == KTPL_EXTENSION)) {
						list = files.Where(x => Path.GetExtension(x) == KTPL_EXTENSION).ToList();
					}
				}

				return list;
			}
		}

		public static string GetEnumDescription(Enum value) {
			// Uses the first DescriptionAttribute on the enum field, and falls back to the value's
			// name when the field has none.
			FieldInfo fi = value.GetType().GetField(value.ToString());

			DescriptionAttribute[] attributes = (DescriptionAttribute[])fi.GetCustomAttributes(typeof(DescriptionAttribute), false);

			if (attributes.Length > 0)
				return attributes[0].Description;
			else
				return value.ToString();
		}

		public static string SerializedObjectToJson(object value) {
			return JsonConvert.SerializeObject(value, Formatting.None);
		}

		public static T DeserializedObjectToJson<T>(string json) {
			return JsonConvert.DeserializeObject<T>(json);
		}

		/// <summary>
		/// Keeps a user setting, under its key, in the user's isolated storage.
		/// </summary>
		public static void IsolatedStorageSet(string key, object value) {
			using (var store = IsolatedStorageFile.GetUserStoreForAssembly())
			using (var writer = new StreamWriter(new IsolatedStorageFileStream(key, FileMode.Create, store))) {
				// Convert.ToString stores the value's text form, and FileMode.Create replaces
				// earlier content under the key; a null value writes an empty file.
				writer.Write(Convert.ToString(value));
			}
		}

		/// <summary>
		/// The setting kept under the key, or null when there is none.
		/// </summary>
		public static string IsolatedStorageGet(string key) {
			using (var store = IsolatedStorageFile.GetUserStoreForAssembly()) {
				if (!store.FileExists(key))
					return null;
				using (var reader = new StreamReader(new IsolatedStorageFileStream(key, FileMode.Open, store))) {
					return reader.ReadToEnd();
				}
			}
		}
	}
}
