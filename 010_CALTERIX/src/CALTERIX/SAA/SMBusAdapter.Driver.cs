/*
 * Keeps the process-wide registry of adapter driver factories and each instance's link to one
 * driver. The static constructor seeds the registry with two built-in factories, and more can be
 * added directly or by reflecting over an assembly or a folder of DLLs. Discover later asks each
 * registered factory, in list order, for drivers. An instance's Driver is fixed when it is
 * constructed, and the typed views cast it to a concrete driver class so version checks and
 * driver-specific calls can pick their path.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using Com.Elbetec;
using Hid;

namespace CALTERIX.SAA {

  public partial class SMBusAdapter {

    /// <summary>
    /// A list of driver factories
    /// </summary>
    public class DriverFactoryList:TIList<IAdapterDriverFactory> { }

    #region "Static and Const Fields"

    /// <summary>
    /// Runs once, before any static member is used. The list must exist before Register_Driver adds
    /// to it, and the two built-ins go first so their adapters get the lowest numbers.
    /// </summary>
    static SMBusAdapter ()
    {
      Driver_Factories = new DriverFactoryList ();
      Register_Driver (new SAADriverFactory ());
      Register_Driver (new USB2GPIOFactory ());
    }

    #endregion

    #region "Factories"

    public static DriverFactoryList Driver_Factories { get; private set; }

    public IAdapterDriver Driver { get; private set; }

    public SAADriver Driver_SAA { get { return Driver as SAADriver; } }

    public USB2GPIODriver Driver_USB2GPIO { get { return Driver as USB2GPIODriver; } }

    public Version Version_Acceptable
    {
      get {
        var result = new Version (0,0,0,0);
        if (Driver_SAA != null) {
          result = SAADriver.Version_Acceptable;
        } else if(Driver_USB2GPIO!=null) {
          result = USB2GPIODriver.Version_Acceptable;
        }
        return result;
      }
    }

    public bool Firmware_Upgrade_Required {
      get {
        bool result=false;
        // Adapter is the static default adapter, so its reported Version is the one checked, and
        // with no adapter discovered the result stays false. For an SAA driver, a missing version
        // or any Major above 1 (for example 2.0) means an upgrade is required. For USB2GPIO, a
        // missing version means no upgrade is required.
        if(Adapter==null) {
          // pass
        } else if (Driver_SAA != null) {
          result = Adapter.Version == null || Adapter.Version < SAADriver.Version_Acceptable || Adapter.Version.Major > 1;
        } else if(Driver_USB2GPIO!=null) {
          result = Adapter.Version!=null && Adapter.Version < USB2GPIODriver.Version_Acceptable;
        }
        return result;
      }
    }

    public int Driver_Number { get; private set; }

    public static void Register_Driver(IAdapterDriverFactory factory)
    {
      // There is no duplicate check, so a factory registered twice is asked to discover twice.
      Driver_Factories.Add(factory);
    }

    #endregion

    #region "Add/Register Driver plugins"

    /// <summary>
    /// Find types which have the CALTERIX.SAA.IAdapterDriverFactory interface in an assembly and register each
    /// name with reflection.
    /// </summary>
    public static List<IAdapterDriverFactory> Find_And_Register_Driver (Assembly assembly)
    {
      var result = new List<IAdapterDriverFactory> ();
      var adapter_interface = typeof (IAdapterDriverFactory);
      foreach (var type in assembly.GetTypes()) {
        // Matching by simple name, ignoring case, also accepts a same-named interface from another
        // assembly, which IsAssignableFrom would reject.
        var interface_instance = type.GetInterface (adapter_interface.Name, true);
        bool instance_implements_interface = interface_instance != null;
        if (type.IsPublic && !type.IsInterface && !type.IsAbstract && (adapter_interface.IsAssignableFrom (type) || instance_implements_interface)) {
          // Needs a public parameterless constructor; otherwise CreateInstance throws and the scan
          // of this assembly stops.
          IAdapterDriverFactory instance = (IAdapterDriverFactory)Activator.CreateInstance (type);
          Log.Info ("Found SMBusAdapter driver plug-in {}:{}", assembly, type);
          Register_Driver (instance);
          result.Add (instance);
        }
      }
      return result;
    }   

    /// <summary>
    /// Execute Find_And_Register for each DLL found in the specified folder
    /// </summary>
    /// <param name="plugin_folder"></param>
    /// <returns></returns>
    public static List<IAdapterDriverFactory> Find_And_Register_Driver_From_Plugin_Folder (string plugin_folder) {
      var result=new List<IAdapterDriverFactory> ();
      // Only the folder itself is searched, not its subfolders. A file that fails to load throws,
      // and the files after it are not processed.
      foreach(var file_name in System.IO.Directory.GetFiles (plugin_folder,"*.dll")) {
        var assembly = Assembly.LoadFile (file_name);
        result.AddRange (Find_And_Register_Driver (assembly));
      }
      return result;
    }

    #endregion

  }

}
