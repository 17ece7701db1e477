/*
 * Supplies the console behaviour for a command-line program whose options type is TOpt: running
 * the program body, reporting failures, printing usage and version text, and terminating.
 * Execute_Wrapper is the entry path; it calls Execute and turns the outcome into a process exit
 * code. Error reporting goes through Com.Elbetec.ConsoleApp, with Die and Die_Bad_Usage as the
 * common exits. The Write, WriteLine and Warn wrappers are virtual so subclasses can redirect
 * output.
 */
using System;
using System.Collections.Generic;
using Free.CommandLine.OptParse;
using System.Diagnostics;

namespace CALTERIX
{
    public abstract class ConsoleProgram<TOpt>
        : CommandLineProgram<TOpt>
        where TOpt : CommandLineProgramOptions, new()
    {
        public override void  Execute_Wrapper()
        {
            int exit_code;
            // With a debugger attached, exceptions from Execute are left uncaught so the debugger
            // stops where they were thrown; otherwise they are reported and mapped to exit code 1.
            if (Debugger.IsAttached)
            {
                Execute();
                exit_code = 0;
            }
            else
            {
                try
                {
                    Execute();
                    exit_code = 0;
                }
                catch (Exception e)
                {
                    Handle_Exception(e);
                    exit_code = 1;
                }
            }

            // Under a debugger, waits for return so the console stays readable before
            // Environment.Exit ends the process.
            if (Debugger.IsAttached)
            {
                Com.Elbetec.ConsoleApp.WriteLine();
                Com.Elbetec.ConsoleApp.WriteLine("Press return to exit ...");
                Console.ReadLine();
            }

            Environment.Exit(exit_code);
        }
        public override void Opt_Parser_Error(Exception ex)
        {
 	         Com.Elbetec.ConsoleApp.CWarn("command line error: {}", ex.Message);
        }
        public virtual void Handle_Exception(Exception ex)
        {
            Com.Elbetec.ConsoleApp.CWarn("a fatal error occured while running the program");
            // Prints the concatenated exception messages as a warning, then the stack traces on
            // standard error.
            Com.Elbetec.ConsoleApp.CWarn(Com.Elbetec.MiscUtils.Concat_Exceptions(ex));
            Console.Error.WriteLine(Environment.NewLine + "Stack Trace:" + Environment.NewLine);
            Console.Error.WriteLine(Com.Elbetec.MiscUtils.Concat_Stack_Traces(ex));
        }

        public override void Usage_Error()
        {
            // Reports every collected usage error before the hint and the final Die call.
            foreach (var err in Usage_Errors)
                Com.Elbetec.ConsoleApp.CWarn(err);

            Com.Elbetec.ConsoleApp.CWarn("pass --help for usage information");
            Die();
        }

        public override void Usage()
        {
            UsageBuilder usage = Gen_Usage_Builder();
            Console.WriteLine();
            Console.WriteLine(usage.ToText(OptStyle.Unix, false));
        }

        public override void Version()
        {
            // Name and version come from a fresh TIProgramEngine, not from this program's options.
            TIProgramEngine engine = new TIProgramEngine();
            Com.Elbetec.ConsoleApp.WriteLine("{} {}", engine.Long_Name, engine.Verson_And_Timestamp);
        }

        public virtual void Write(string format, params object[] args)
        {
            Com.Elbetec.ConsoleApp.Write(format, args);
        }

        public virtual void WriteLine(string format, params object[] args)
        {
            Com.Elbetec.ConsoleApp.WriteLine(format, args);
        }

        public virtual void WriteLine()
        {
            Com.Elbetec.ConsoleApp.WriteLine();
        }
        public virtual void WriteLine(string text)
        {
            Com.Elbetec.ConsoleApp.WriteLine(text);
        }

        public virtual void WriteLine(object obj)
        {
            Com.Elbetec.ConsoleApp.WriteLine(obj);
        }

        public virtual void Warn(string format, params object[] args)
        {
            // Prefixes "warning: " to the format before it reaches CWarn, so args still fill the
            // same placeholders.
            Com.Elbetec.ConsoleApp.CWarn("warning: " + format, args);
        }

        /// <summary>
        /// Prints the caller's message, then the generic failure line through the parameterless
        /// Die.
        /// </summary>
        public override void Die(String format, params object[] args)
        {
            Com.Elbetec.ConsoleApp.CWarn(format, args);
            Die();
        }

        public void Die_Bad_Usage(String format, params object[] args)
        {
            Com.Elbetec.ConsoleApp.CDie_Bad_Usage(format, args);
        }

        public override void Die()
        {
            Com.Elbetec.ConsoleApp.CDie("FAIL: exiting due to error");
        }

        public T Parse_Enum_Opt<T>(string arg_name, string arg_value)
        {
            // A null or empty value is reported as a missing option, for example "you must specify
            // the --mode option".
            if (String.IsNullOrEmpty(arg_value))
                Die_Bad_Usage("you must specify the --{} option", arg_name);

            T answer;
            
            try
            {
                answer = TIUtils.Parse_Enum<T>(false, arg_value);
            }
            catch
            {
                // Any parse failure becomes a message such as "--mode foo is not valid"; the throw
                // after it means answer is assigned on every path that reaches the return.
                Die_Bad_Usage("--{} {} is not valid", arg_name, arg_value);
                throw new Exception("will never get here");
            }

            return answer;
        }
    }
}
