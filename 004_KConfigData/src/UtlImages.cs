/*
 * Manages a folder of button images under the working directory: it fills the folder from embedded
 * resources, adds user images under ASCII-only names without overwriting different files, checks
 * size limits, and moves images over from a legacy per-user folder. SetWorkingDirectory drives
 * this whenever the directory changes. Most file errors are swallowed, so callers see null, false
 * or an unchanged folder rather than an exception.
 */
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;

namespace KConfigData {
	public static class UtlImages {
		/// <summary>
		/// Limits are 20,480,000 bytes for the folder and 2,048,000 for one image, and both image
		/// sides must be under 5000 pixels.
		/// </summary>
		private static int MAX_FOLDER_SIZE = 20480000;
		private static int MAX_IMAGE_SIZE = 2048000;
		private static int MAX_IMAGE_WIDTH = 5000;
		private static int MAX_IMAGE_HEIGHT = 5000;
		private static string BUTTON_IMAGES_DIRECTORY = "ButtonImages";
		public static event EventHandler ClearImagesDirectoryEvent;
		private static string _workDirectory;

		public static void IfNeedPopulateButtonImagesDirectory() {
			string dstDirectory = GetButtonImagesDirectory();
			string[] existingImages = GetExistingButtonImages();

			var resources = Assembly.GetExecutingAssembly().GetManifestResourceNames().ToList();

			foreach (var resource in resources) {
				try {
					var resourceParts = resource.Split('.');
					// The last two dot-separated parts form the file name, so "A.B.icon.png"
					// becomes "icon.png"; a name with no dot throws, and that resource is skipped.
					var resourceName = resourceParts[resourceParts.Length - 2] + "." + resourceParts[resourceParts.Length - 1];

					// Resources already in the folder are never overwritten; if the folder listing
					// came back null, Count throws and the resource is skipped.
					if (existingImages.Count() == 0 || !existingImages.Any(x => Path.GetFileName(x) == resourceName)) {

						using (var stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(resource)) {
							using (var file = new FileStream(Path.Combine(dstDirectory, resourceName), FileMode.Create, FileAccess.Write)) {
								stream.CopyTo(file);
							}
						}
					}
				}
				catch { }
			}
		}

		public static string[] GetExistingButtonImages() {
			try {
				string directory = GetButtonImagesDirectory();

				// The folder is created on first use; any failure, such as an unset working
				// directory giving an empty path, returns null.
				if (!Directory.Exists(directory)) {
					Directory.CreateDirectory(directory);
				}

				string[] existingImages = Directory.GetFiles(directory);

				return existingImages;
			}
			catch { }

			return null;
		}

		public static void SetWorkingDirectory(string newWorkDirectory) {
			// The order matters: the previous folder is read from _workDirectory before the field
			// is replaced, and both calls after it read the new value. On the first call nothing
			// is copied, because the old path is empty.
			if (_workDirectory != newWorkDirectory) {
				CopyImages(GetButtonImagesDirectory(_workDirectory), GetButtonImagesDirectory(newWorkDirectory));
				_workDirectory = newWorkDirectory;

				IfNeedPopulateButtonImagesDirectory();
				CopyImagesAndDeleteOldVersionImagesDirectory();
			}
		}

		public static string GetButtonImagesDirectory() {
			return GetButtonImagesDirectory(_workDirectory);
		}

		public static string GetButtonImagesDirectory(string directory) {
			return (!string.IsNullOrWhiteSpace(directory)) ? Path.Combine(directory, BUTTON_IMAGES_DIRECTORY) : string.Empty;
		}

		public static string AddImageToButtonImagesDirectory(string srcImagePath) {
			try {
				string imageFile = GetFileNameWithEnglishOnlyChars(Path.GetFileName(srcImagePath));
				string newImageFilePath = Path.Combine(GetButtonImagesDirectory(), imageFile);

				if (!File.Exists(newImageFilePath)) {
					File.Copy(srcImagePath, newImageFilePath);
				}
				else {
					// A same-name file of the same size counts as the same image, so its path is
					// returned without copying; otherwise names such as "logo_1.png" up to _99 are
					// tried. If all of them exist, the existing file's path is returned.
					if (IsDifferentFiles(srcImagePath, newImageFilePath)) {
						for (int i = 1; i < 100; i++) {
							string path = Path.Combine(GetButtonImagesDirectory(), Path.GetFileNameWithoutExtension(srcImagePath) + "_" + i + Path.GetExtension(srcImagePath));
							if (!File.Exists(path)) {
								newImageFilePath = path;
								File.Copy(srcImagePath, newImageFilePath);
								break;
							}
						}
					}
				}

				return newImageFilePath;
			}
			catch { }

			return null;
		}

		public static bool IsImageValidate(string imageFilePath) {
			bool isValidImage = false;

			// An image is valid only if it exists, is at most 2,048,000 bytes and loads as a
			// Bitmap with both sides under 5000 pixels.
			if (!string.IsNullOrWhiteSpace(imageFilePath) && File.Exists(imageFilePath)) {
				FileInfo info = new FileInfo(imageFilePath);
				if (info.Length <= MAX_IMAGE_SIZE) {
					try {
						Bitmap bitmap = new Bitmap(imageFilePath);

						isValidImage = (bitmap.Width < MAX_IMAGE_WIDTH && bitmap.Height < MAX_IMAGE_HEIGHT);

						bitmap.Dispose();
						bitmap = null;
					}
					catch {

					}
				}
			}

			return isValidImage;
		}

		public static bool IsButtonImagesDirectoryToBig() {
			var images = GetExistingButtonImages();

			// Stops as soon as the running total passes 20,480,000 bytes; a missing or empty
			// folder counts as not too big.
			if (images != null && images.Length > 0) {
				long totalSize = 0;

				foreach (var image in images) {
					totalSize += new FileInfo(image).Length;

					if (totalSize > MAX_FOLDER_SIZE) {
						return true;
					}
				}
			}

			return false;
		}

		public static void ClearImagesDirectory() {
			// The working directory string is passed as sender; this method deletes nothing
			// itself.
			if (ClearImagesDirectoryEvent != null) {
				ClearImagesDirectoryEvent(_workDirectory, new EventArgs());
			}
		}

		/// <summary>
		/// Copies images from the legacy per-user folder into the current one, then deletes the
		/// legacy files that the current folder holds; the folder itself remains.
		/// </summary>
		private static void CopyImagesAndDeleteOldVersionImagesDirectory() {
			string oldVersionDirectory = GetOldVersionButtonImagesDirectory();

			// A legacy file whose copy failed has no match in the current folder, so it is kept.
			if (!string.IsNullOrWhiteSpace(oldVersionDirectory) && Directory.Exists(oldVersionDirectory)) {
				string newVersionDirectory = GetButtonImagesDirectory();

				CopyImages(oldVersionDirectory, newVersionDirectory);

				try {
					string[] files = Directory.GetFiles(oldVersionDirectory);
					foreach (var file in files) {
						try {
							if (!string.IsNullOrWhiteSpace(newVersionDirectory) && File.Exists(Path.Combine(newVersionDirectory, Path.GetFileName(file)))) {
								File.Delete(file);
							}
						}
						catch { }
					}
				}
				catch { }
			}
		}

		private static void CopyImages(string srcDirectory, string dstDirectory) {
			if (!string.IsNullOrWhiteSpace(srcDirectory) && Directory.Exists(srcDirectory) && !string.IsNullOrWhiteSpace(dstDirectory)) {

				// A file is copied only when no file of that name is at the destination, and a
				// failure on one file does not stop the rest.
				if (!Directory.Exists(dstDirectory)) {
					Directory.CreateDirectory(dstDirectory);
				}

				try {
					string[] srcFiles = Directory.GetFiles(srcDirectory);

					if (srcFiles != null && srcFiles.Length > 0) {
						string[] dstExistingfiles = Directory.GetFiles(dstDirectory);

						if (dstExistingfiles != null) {
							foreach (var srcImg in srcFiles) {
								try {
									if (dstExistingfiles.Count() == 0 || !dstExistingfiles.Any(x => Path.GetFileName(x) == Path.GetFileName(srcImg))) {
										File.Copy(srcImg, Path.Combine(dstDirectory, Path.GetFileName(srcImg)));
									}
								}
								catch { }
							}
						}
					}
				}
				catch { }
			}
		}

		private static string GetOldVersionButtonImagesDirectory() {
			return (Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Telvilor Electronics" + Path.DirectorySeparatorChar + "KConfig" + Path.DirectorySeparatorChar + BUTTON_IMAGES_DIRECTORY));
		}

		private static bool IsDifferentFiles(string filePath1, string filePath2) {
			if (!string.IsNullOrWhiteSpace(filePath1) && !string.IsNullOrWhiteSpace(filePath2)) {
				try {
					var name1 = Path.GetFileName(filePath1);
					var name2 = Path.GetFileName(filePath2);

					var size1 = new FileInfo(filePath1).Length;
					var size2 = new FileInfo(filePath2).Length;

					// Only names and byte lengths are compared, not contents; errors or blank
					// paths return false.
					return !(name1 == name2 && size1 == size2);
				}
				catch {

				}
			}

			return false;
		}

		private static string GetFileNameWithEnglishOnlyChars(string srcFileName) {
			string newName = string.Empty;

			for (int i = 0; i < srcFileName.Length; i++) {
				// Each char above 127 is replaced by its decimal code, so "é.png" becomes
				// "233.png".
				if (srcFileName[i] > 127) {
					newName += ((int)srcFileName[i]).ToString();
				}
				else {
					newName += srcFileName[i];
				}
			}

			return newName;
		}
	}
}
