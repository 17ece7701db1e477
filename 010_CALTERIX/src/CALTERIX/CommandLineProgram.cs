/*
 * Runs a command-line program from raw arguments: Dispatch builds the options object and its
 * parser, lets a subclass configure options, parses, then either shows help or version, reports
 * usage errors, or calls Execute_Wrapper. Options whose text must become another value are
 * registered as DynamicParsedOpt entries; after parsing, DynamicOptParser reads each raw string
 * field by reflection, decodes it and writes the result into a second field of the same options
 * object. Parser warnings and decode failures collect in Usage_Errors, which decides whether the
 * program runs. Gen_Usage_Builder reads Opt_Parser and Opts, so it only works after Dispatch has
 * created them.
 */
using System;
using Com.Elbetec;
using Com.Elbetec.Testing;
using CALTERIX;
using System.Collections.Generic;
using Free.CommandLine;
using Free.CommandLine.OptParse;

namespace CALTERIX
{
    /// <summary>
    /// TOpt needs a parameterless constructor because Dispatch creates a fresh options object on
    /// each call.
    /// </summary>
    public abstract class CommandLineProgram<TOpt> where TOpt : CommandLineProgramOptions, new()
    {
        public Parser Opt_Parser;
        /// <summary>
        /// When true, Dispatch runs Execute_Wrapper even if warnings or decode failures were
        /// recorded.
        /// </summary>
        public bool Ignore_Usage_Errors = false;
        public DynamicOptParser Dynamic_Opt_Parser;
        protected TOpt _Opts;
        public string Examples = "";
        public string Synopsis = "";
        public string Description = "";
        protected Logger Log = new Logger();
        /// <summary>
        /// Filled by parser warnings and by the first decode failure; a non-empty list sends
        /// Dispatch to Usage_Error instead of Execute_Wrapper.
        /// </summary>
        protected List<string> Usage_Errors = new List<string>();

        /// <summary>
        /// Describes options in which the values must be decoded from string form into a another value.  
        /// This other value will be stored to a decoded field.
        /// </summary>
        public abstract class DynamicParsedOpt
        {
            public string Argument_Label;            
            public string Opt_Field;
            public string Decoded_Field;

            public string Encoded;
            public DynamicParsedOpt(string opt_field, string decoded_field)
            {
                this.Opt_Field = opt_field;
                this.Decoded_Field = decoded_field;
            }

            /// <summary>
            /// Called before parsing so a misspelled field name fails at startup with a TIException
            /// rather than when the option is used; both the raw and the decoded member must exist
            /// on the options object.
            /// </summary>
            public virtual void Verify(object opts)
            {
                if (ReflectionUtils.Field_Or_Property_Info(opts, this.Opt_Field) == null) throw new TIException("the 'encoded' field/property {} must be defined in your {} class", Opt_Field, opts.GetType());
                if (ReflectionUtils.Field_Or_Property_Info(opts, this.Decoded_Field) == null) throw new TIException("the 'decoded' field/property {} must be defined in your {} class", Decoded_Field, opts.GetType());
            }

            public abstract object Decode(string encoded);
        }

        public class EnumListParsedOpt<TEnumType> : DynamicParsedOpt
        {
            public EnumListParsedOpt(string opt_field, string decoded_field)
                : base(opt_field, decoded_field)
            {
            }

            public override object Decode(string encoded)
            {
                // The word all, in any letter case, selects every value of the enum instead of
                // parsing a list.
                if (encoded.ToLower() == "all")
                {
                    TIList<TEnumType> list = new TIList<TEnumType>();

                    list.AddRange(TIUtils.Enum_Values<TEnumType>());

                    return list;
                }
                return TIUtils.Parse_Enum_List<TEnumType>(false, encoded);
            }
        }

        public class EnumParsedOpt<TEnumType> : DynamicParsedOpt
        {
            public EnumParsedOpt(string opt_field, string decoded_field)
                : base(opt_field, decoded_field)
            {
            }

            public override object Decode(string encoded)
            {
                return (TIUtils.Parse_Enum<TEnumType>(false, encoded));
            }
        }

        public class DynamicOptParser
        {
            public Parser Parser { get { return _Parser; } }
            public object Opts { get { return _Opts; } }
            public PropertyFieldParserHelper Parser_Helper { get { return Parser.Property_Field_Helper; } }

            TIList<DynamicParsedOpt> Dynamic_Opts = new TIList<DynamicParsedOpt>();

            private Parser _Parser;
            private object _Opts;

            public void Add(DynamicParsedOpt parsed_opt)
            {
                Dynamic_Opts.Add(parsed_opt);
            }

            /// <summary>
            /// Set Argument_Label on parsed_opt before calling, since it is copied into the
            /// option's ArgLabel here; the option itself is bound to Opt_Field, so the parser
            /// stores the raw string there.
            /// </summary>
            public OptionDefinition Add_Value_Req(DynamicParsedOpt parsed_opt, string description)
            {
                this.Dynamic_Opts.Add(parsed_opt);

                OptionDefinition opt = this.Parser_Helper.AddValueReq(this.Opts, parsed_opt.Opt_Field, description);

                opt.ArgLabel = parsed_opt.Argument_Label;

                return opt;
            }

            public DynamicOptParser(Parser parser, object opts)
            {
                _Parser = parser;
                _Opts = opts;
            }

            public void Verify()
            {
                foreach (DynamicParsedOpt opt in Dynamic_Opts) opt.Verify(Opts);

            }

            /// <summary>
            /// Runs after parsing; the first option that fails to decode throws, so later options
            /// in the list are left undecoded.
            /// </summary>
            public void Decode()
            {
                foreach (DynamicParsedOpt opt in Dynamic_Opts)
                {
                    string encoded = ReflectionUtils.Get<string>(Opts, opt.Opt_Field);

                    // A null raw value means the option was not given, so its decoded field keeps
                    // whatever value the options object already holds.
                    if (encoded != null)
                    {
                        try
                        {
                            object decoded = opt.Decode(encoded);

                            ReflectionUtils.Set(Opts, opt.Decoded_Field, decoded);
                        }
                        catch (Exception ex)
                        {
                            // Example: opt field format with value xyz gives the message error
                            // parsing --format xyz: followed by the inner message.
                            throw new TIException("error parsing --{} {}: {}",opt.Opt_Field, encoded, ex.Message);
                        }
                    }
                }
            }
        }

        public abstract void Opt_Parser_Error(Exception ex);
        public abstract void Execute_Wrapper();
        public abstract void Usage_Error();
        public abstract void Usage();
        public abstract void Version();
        public abstract void Execute();
        public abstract void Die(string format, params object[] args);
        public abstract void Die();

        public TOpt Opts { get { return _Opts; } }

        public PropertyFieldParserHelper Opt_Parser_Helper { get { return Opt_Parser.Property_Field_Helper; } }

        public void Dispatch(string[] args)
        {
            _Opts = new TOpt();

            // The parser is built from the options object, and the dynamic parser below shares it,
            // so both write into the same Opts instance.
            Opt_Parser = ParserFactory.BuildParser(Opts);

            Dynamic_Opt_Parser = new DynamicOptParser(Opt_Parser, Opts);

            Opt_Parser.OptionWarning += new WarningEventHandler(parser_OptionWarning);

            // Runs after Dynamic_Opt_Parser exists, so an override may register dynamic options
            // here, as Add_Opt_For_Line_Format does.
            Configure_Opt_Parser(Opt_Parser);

            Dynamic_Opt_Parser.Verify();

            try
            {
                Opts.Args = Opt_Parser.Parse(args);
            }
            catch (Exception ex)
            {
                // A parse failure ends Dispatch here; nothing is decoded or executed.
                Opt_Parser_Error(ex);
                return;
            }

            // Help and version are checked before decoding, so a bad dynamic option value does not
            // stop them.
            if (Opts.help)
            {
                Usage();
                return;
            }
            if (Opts.version)
            {
                Version();
                return;
            }

            try
            {
                Dynamic_Opt_Parser.Decode();
            }
            catch (Exception ex)
            {
                // Only the message is kept; it joins any parser warnings already recorded.
                Usage_Errors.Add(ex.Message);
            }

            if (Usage_Errors.Count == 0 || Ignore_Usage_Errors)
            {
                Execute_Wrapper();
            }
            else Usage_Error();
        }


        /// <summary>
        /// Overwrites each option's description with the entry in Opts.Descriptions keyed by its
        /// long name, so it changes the parser's definitions as a side effect.
        /// </summary>
        public virtual UsageBuilder Gen_Usage_Builder()
        {

            UsageBuilder usage = new UsageBuilder();

            usage.AddSectionIfDefined("NAME", ConsoleApp.Basename);

            // An empty Synopsis becomes the program base name followed by [options].
            usage.AddSectionIfDefined("SYNOPSIS", this.Synopsis == "" ? ConsoleApp.Basename + " [options]" : this.Synopsis);

            usage.AddSectionIfDefined("DESCRIPTION", this.Description);

            Add_Before_Options(usage);

            //insert dynamic descriptions
            foreach (OptionDefinition opt in Opt_Parser.GetOptions())
            {
                if (Opts.Descriptions.ContainsKey(opt.LongName)) {
                    opt.Description = Opts.Descriptions[opt.LongName];
                }
            }

            usage.BeginSection("OPTIONS");

            usage.AddOptions(Opt_Parser.GetOptions());

            usage.EndSection();

            Add_After_Options(usage);

            return usage;
        }

        /// <summary>
        /// Free_CL's file gen doesn't give us any hooks to inject extra docs
        /// so you can inject them here if you need to.
        /// </summary>
        /// <param name="usage"></param>
        public virtual void Add_Before_Options(UsageBuilder usage)
        {
        }
        /// <summary>
        /// Free_CL's file gen doesn't give us any hooks to inject extra docs
        /// so you can inject them here if you need to.
        /// </summary>
        /// <param name="usage"></param>
        public virtual void Add_After_Options(UsageBuilder usage)
        {
        }

        /// <summary>
        /// configures the option style and error handling of the parser
        /// </summary>
        /// <param name="parser"></param>
        public virtual void Configure_Opt_Parser(Parser parser)
        {
            //configure:
            parser.OptStyle = Free.CommandLine.OptParse.OptStyle.Unix;

            parser.UnixShortOption = UnixShortOption.CollapseShort;

            // Unknown and duplicate options only raise warnings here, but parser_OptionWarning
            // records each warning as a usage error, so they still block execution unless
            // Ignore_Usage_Errors is set.
            parser.UnknownOptHandleType = UnknownOptHandleType.Warning;

            parser.DupOptHandleType = DupOptHandleType.Warning;

            // Option names match regardless of case, and values are not looked up in environment
            // variables.
            parser.CaseSensitive = false;

            parser.SearchEnvironment = false;


        }

        /// <summary>
        /// Adds a required-value option whose text is decoded into a LineOutputFormat; it must be
        /// called after Dispatch has created Dynamic_Opt_Parser, for example from
        /// Configure_Opt_Parser.
        /// </summary>
        public void Add_Opt_For_Line_Format(string opt_field, string decoded_field, string base_description, string default_format)
        {
            EnumParsedOpt<LineOutputFormat> d = new EnumParsedOpt<LineOutputFormat>(opt_field, decoded_field);
            d.Argument_Label = "tab|csv";
            Dynamic_Opt_Parser.Add_Value_Req(d, base_description + " Should be either --format tab or --format csv. Default is " + default_format);
        }

        private void parser_OptionWarning(Parser sender, OptionWarningEventArgs e)
        {
            this.Usage_Errors.Add(e.WarningMessage);
            Log.Error(e.WarningMessage);
        }
    }
}
