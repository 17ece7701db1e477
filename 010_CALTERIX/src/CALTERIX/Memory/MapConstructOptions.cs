/*
 * Serializable settings for building a memory map, adding to the inherited union and enum flags
 * the memory types to include, where the map and source files come from, and the CPU and
 * toolchain. Each convenience constructor sets one source-files mode and fills only the paths that
 * mode uses, leaving the other fields at their defaults.
 */
using System;

namespace CALTERIX.Memory
{
  [Serializable]
  public class MapConstructOptions : MapOptions
  {
    public CMemoryMap.MemoryType        Include = CMemoryMap.MemoryType.All;
    public bool                         Filter_Unknown_Addresses = true;
    public DeviceMemory                 Memory;
    public SourceFilesMode              Source_Files_Mode;
    public string                       Source_Files_Dir;
    public string                       Map_File;
    public string                       Cpp_File;
    public string                       Saved_Cpp_And_Map_Xml_File;
    public byte[]                       Saved_Cpp_And_Map_Compressed_Xml;
    public bool                         Is_Wrapper_API_Mode;
    /// <summary>
    /// With this default, Map_Identifiers_Start_With_Underscore reads true until the value is
    /// changed.
    /// </summary>
    public CpuAndToolsID                CPU_And_Tools = CpuAndToolsID.CodeComposerARM7;


    public MapConstructOptions() { }

    public MapConstructOptions(string map_and_cpp_folder)
    {
      Source_Files_Mode = SourceFilesMode.FlatFolder;
      Source_Files_Dir = map_and_cpp_folder;
    }

    public MapConstructOptions(string cpp_file, string map_file)
    {
      Source_Files_Mode = SourceFilesMode.IndividualMapAndCppFile;
      Cpp_File = cpp_file;
      Map_File = map_file;
    }

    public bool Map_Identifiers_Start_With_Underscore
    {
      // CodeComposerARM7 gives true and CodeComposerMSP430 gives false; any other CpuAndToolsID
      // throws, so each new value needs a case here.
      get
      {
        switch (CPU_And_Tools)
        {
        case CpuAndToolsID.CodeComposerARM7:
          return true;
        case CpuAndToolsID.CodeComposerMSP430:
          return false;
        default:
          throw new Exception("unexpected CpuAndToolsID");
        }
      }
    }
  }
}
