/*
 * Sets up and tears down the test instruments through the shared Plugin.Instruments object, which
 * every task here reads or calls. Each config task initializes a GPIB board by address and then
 * one or more devices by type and address on the same object. A cleanup-tagged task shuts that
 * object down. Every task returns a default RunStatus without checking any result.
 */
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using CALTERIX.Factory.Core;
using CALTERIX.Factory.Core.ScriptingSupport.FactoryScript;
using static CALTERIX.Factory.Core.PluginTypes;
using CALTERIX.PMBus;
using CALTERIX.PMBus.CommandSets;
using CALTERIX.PMBus.CommandSets.TI.PowerConverters.STP40XXX;
using CALTERIX.PMBus.Commands.DataTypes;
using CALTERIX.SAA;


namespace CALTERIX.Factory.Instrumentation
{
    public class Task_Instrumentation_Settings
    {
        
		
		/// <summary>
		/// Configures both instruments in one task. The board is initialized first, then the power
		/// supply, then the DC load, all on the same instrument object.
		/// </summary>
		public static RunStatus GPIB_CrLoad_PowerSupply_Config(
			  [DefaultValue(0)] int Board_Address
			, int DC_Load_Address
			, int Power_Supply_Address)		    
		{
		    
			IFactoryInstrumentation inst = Plugin.Instruments;
			inst.Initialize_Board(Board_Address);
			inst.Initialize_Device(FactoryInstrumentationType.FactoryInstrumentationUnitType.Power_Supply,  Power_Supply_Address);	
			inst.Initialize_Device(FactoryInstrumentationType.FactoryInstrumentationUnitType.DC_Load, DC_Load_Address);	
			            
            return new RunStatus();
		}
		
		/// <summary>
		/// Tagged as a cleanup task type; it only calls Shutdown on the shared instrument object.
		/// </summary>
		[TaskAttribute(TaskAttribute.TaskType.Task_cleanup,"1.0.0","")]
		public static RunStatus Shutdown_Instrumentation()
		{
		    
			Plugin.Instruments.Shutdown();
			            
            return new RunStatus();
		}
		
	

		
		public static RunStatus GPIB_Board_Config(
			  [DefaultValue(0)] int Board_Address)	    
		{
		    
			Plugin.Instruments.Initialize_Board(Board_Address);
			            
            return new RunStatus();
		}
		
		/// <summary>
		/// Same as the combined task above but for the DC load only. The object read from Plugin is
		/// written back once both calls are done.
		/// </summary>
		public static RunStatus GPIB_CrLoad_Config(
			  [DefaultValue(0)] int Board_Address
			, int DC_Load_Address)		    
		{
		    
		    IFactoryInstrumentation inst = Plugin.Instruments;
			inst.Initialize_Board(Board_Address);	
			inst.Initialize_Device(FactoryInstrumentationType.FactoryInstrumentationUnitType.DC_Load, DC_Load_Address);	
					
			Plugin.Instruments = inst;
			
            return new RunStatus();
		}
		
		public static RunStatus GPIB_PowerSupply_Config(
			  [DefaultValue(0)] int Board_Address
			, int Power_Supply_Address)		    
		{
		    
			IFactoryInstrumentation inst = Plugin.Instruments;
			inst.Initialize_Board(Board_Address);			
			inst.Initialize_Device(FactoryInstrumentationType.FactoryInstrumentationUnitType.Power_Supply,  Power_Supply_Address);						
			Plugin.Instruments = inst;

           return new RunStatus();
		}

		/// <summary>
		/// Board_Address is taken as a parameter, but only the multimeter device is initialized
		/// here.
		/// </summary>
		public static RunStatus GPIB_Multimeter_Config(
			  int Board_Address
			, int Multimeter_Address)
		{
			IFactoryInstrumentation inst = Plugin.Instruments;

			inst.Initialize_Device(FactoryInstrumentationType.FactoryInstrumentationUnitType.Multimeter, Multimeter_Address);

			Plugin.Instruments = inst;

			return new RunStatus();
		}
	

    }
}
