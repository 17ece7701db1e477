using System;
using System.IO;

namespace CALTERIX {
	// A serializer the simplifies the saving and restoring data to a default file
	// When you save data, you want to allow callers to use a default file, but they may use a different file.

	#region IEasySerializerContainer
	public interface IEasySerializerContainer {

		#region New or Restore
		/// <summary>
		/// Restores from the default file, or creates a new object when restoring is not possible.
		/// </summary>
		void New_Or_Restore();
		/// <summary>
		/// When ignore_error is true, a failed restore falls back to a new object instead of
		/// failing.
		/// </summary>
		void New_Or_Restore(Boolean ignore_error);
		void New_Or_Restore(String filename);
		void New_Or_Restore(String filename, Boolean ignore_error);
		#endregion

		#region Save
		void Save();
		void Save(String filename);
		#endregion

		#region Resore
		void Restore();
		void Restore(String filename);
		#endregion
	}
	#endregion

	/// <summary>
	/// Saves and restores T to a default file that callers may override.
	/// </summary>
	public interface IEasySerializer<T> {

		string Default_Filename { get; set; }
		string Description { get; set; }

		#region Save methods
		void Save(T obj, String filename);
		void Save(T obj);
		void Save(T obj, Stream stream);
		#endregion
		#region Restore methods
		T Restore(String filename);
		T Restore();
		/// <summary>
		/// Produces a fresh instance without reading any file.
		/// </summary>
		T New();
		T Restore(Stream stream);
		#endregion
	}
}
