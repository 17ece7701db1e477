/*
 * Seven ways map and source inputs are supplied; FlatFolder is the default value.
 */
using System;

namespace CALTERIX.Memory {
	public enum SourceFilesMode {
		FlatFolder,
		IndividualMapAndCppFile,
		IndividualMapAndCppStrings,
		SavedCppAndMapXmlFile,
		SavedCppAndMapXmlString,
		SavedCppAndMapCompressedXmlBytes,
		UseStockMap
	}
}
