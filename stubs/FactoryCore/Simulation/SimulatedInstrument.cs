// Stands in for a GPIB lab instrument (the thing a VISA session talks to): it parses each message
// written to it into program message units "HEADER argument" (';' separates units), keeps the
// replies of queries in an output queue and the errors in an error queue. This base answers the
// IEEE 488.2 identification query only; the simulated supplies, load and meter add their commands.
using System;
using System.Collections.Generic;
using System.Globalization;

namespace CALTERIX.Factory.Core.Instrumentation.Simulation
{
    public class SimulatedInstrument
    {
        /// <summary>An error a command raises; Code is its SCPI number, Arps_Code its ARPS number.</summary>
        protected class CommandError : Exception
        {
            public readonly int Code, Arps_Code;
            public CommandError(int code, int arps_code, string text) : base(text) { Code = code; Arps_Code = arps_code; }
        }

        protected static CommandError Undefined_Header() { return new CommandError(-113, 1, "Undefined header"); }
        protected static CommandError Data_Type_Error() { return new CommandError(-104, 2, "Data type error"); }
        protected static CommandError Out_Of_Range() { return new CommandError(-222, 4, "Data out of range"); }

        private readonly Queue<string> replies = new Queue<string>();
        protected readonly Queue<CommandError> Errors = new Queue<CommandError>();

        public string Identity { get; }

        public SimulatedInstrument(string identity)
        {
            Identity = identity;
        }

        internal void Receive(string message)
        {
            foreach (string unit in message.Split(';'))
            {
                string text = unit.Trim();
                if (text.Length == 0) continue;
                int space = text.IndexOf(' ');
                string header = (space < 0 ? text : text.Substring(0, space)).TrimStart(':').ToUpperInvariant();
                string argument = space < 0 ? "" : text.Substring(space + 1).Trim();
                try
                {
                    string reply = Execute(header, argument);
                    if (reply != null) replies.Enqueue(reply);
                }
                catch (CommandError e)
                {
                    Errors.Enqueue(e);
                }
            }
        }

        internal string Next_Reply()
        {
            return replies.Count > 0 ? replies.Dequeue() : null;
        }

        /// <summary>Carries out one command; returns the reply of a query, null for a setting command.</summary>
        protected virtual string Execute(string header, string argument)
        {
            if (header == "*IDN?") return Identity;
            throw Undefined_Header();
        }

        /// <summary>The oldest error in SCPI form ("code,\"text\""), or 0 when the queue is empty.</summary>
        protected string Next_Scpi_Error()
        {
            if (Errors.Count == 0) return "+0,\"No error\"";
            CommandError e = Errors.Dequeue();
            return e.Code + ",\"" + e.Message + "\"";
        }

        protected static double Number(string argument)
        {
            double value;
            if (!double.TryParse(argument, NumberStyles.Float, CultureInfo.InvariantCulture, out value)) throw Data_Type_Error();
            return value;
        }

        protected static double Number(string argument, double max)
        {
            double value = Number(argument);
            if (value < 0 || value > max) throw Out_Of_Range();
            return value;
        }

        /// <summary>ON/OFF or 1/0.</summary>
        protected static bool Switch(string argument)
        {
            switch (argument.ToUpperInvariant())
            {
                case "ON": case "1": return true;
                case "OFF": case "0": return false;
            }
            throw Data_Type_Error();
        }

        protected static string Scpi_Number(double value)
        {
            return value.ToString("+0.00000000E+00;-0.00000000E+00", CultureInfo.InvariantCulture);
        }
    }
}
