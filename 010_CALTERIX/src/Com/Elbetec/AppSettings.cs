/*
 * Reads typed values from the application's appSettings through one shared AppSettingsReader and
 * converts each result with the Visual Basic Conversions helpers. Each type has two overloads. One
 * returns the caller's default when the read or the conversion throws. The other lets that
 * exception reach the caller.
 */
using System;
using System.Configuration;
using Microsoft.VisualBasic.CompilerServices;

namespace Com.Elbetec
{
    // Helper class for accessing Application settings
    //
    // Example app.config file --> setting1 value will be returned as a string,
    // all others will be converted into their respective types
    //
    // <?xml version="1.0" encoding="utf-8" ?> 
    // <configuration>
    //  <appSettings>
    //    <add key="setting1" value="value1" />
    //    <add key="setting2" value="9999" />
    //    <add key="setting3" value="255.255" />
    //  </appSettings>
    // </configuration>
    public class AppSettings
    {
        /// <summary>
        /// Created once for the class and shared by every getter, so all calls read the same
        /// configuration section.
        /// </summary>
        static System.Configuration.AppSettingsReader Reader = new System.Configuration.AppSettingsReader();

        public static string GetString(string key, string @default)
        {
            try
            {
                // GetValue already converts to the requested type; the Conversions call only casts
                // the returned object.
                return Conversions.ToString(Reader.GetValue(key, typeof(string)));
            }
            catch (Exception)
            {
                // Any exception lands here, including a missing key or a value that cannot become
                // the requested type, and is replaced by the default.
                return @default;
            }
        }

        /// <summary>
        /// With no default, a missing key surfaces as the exception thrown by GetValue.
        /// </summary>
        public static string GetString(string key)
        {
            return Conversions.ToString(Reader.GetValue(key, typeof(string)));
        }

        public static bool GetBoolean(string key, bool @default)
        {
            try
            {
                // A value such as "true" reads as true, but a value like "yes" cannot be
                // converted, so the default comes back.
                return Conversions.ToBoolean(Reader.GetValue(key, typeof(bool)));
            }
            catch (Exception)
            {
                return @default;
            }
        }

        public static bool GetBoolean(string key)
        {
            return Conversions.ToBoolean(Reader.GetValue(key, typeof(bool)));
        }

        public static int GetInteger(string key, int @default)
        {
            try
            {
                // With the example config, setting2 yields 9999, while setting3 ("255.255") cannot
                // become an int and returns the default.
                return Conversions.ToInteger(Reader.GetValue(key, typeof(int)));
            }
            catch (Exception)
            {
                return @default;
            }
        }
        public static int GetInteger(string key)
        {
            return Conversions.ToInteger(Reader.GetValue(key, typeof(int)));
        }

        public static double GetDouble(string key, double @default)
        {
            try
            {
                return Conversions.ToDouble(Reader.GetValue(key, typeof(double)));
            }
            catch (Exception)
            {
                return @default;
            }
        }

        public static double GetDouble(string key)
        {
            return Conversions.ToDouble(Reader.GetValue(key, typeof(double)));
        }

        public static float GetSingle(string key, float @default)
        {
            try
            {
                return Conversions.ToSingle(Reader.GetValue(key, typeof(float)));
            }
            catch (Exception)
            {
                return @default;
            }
        }

        public static float GetSingle(string key)
        {
            return Conversions.ToSingle(Reader.GetValue(key, typeof(float)));
        }
    }
}
