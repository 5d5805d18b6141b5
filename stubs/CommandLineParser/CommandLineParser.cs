// Stands in for the CommandLineParser library (namespaces CommandLineParser and
// CommandLineParser.Exceptions), which NuGet does not serve here: only the parser members that
// RunElevation calls.
using System;
using System.Collections.Generic;
using System.Linq;
using CommandLineParser.Arguments;
using CommandLineParser.Exceptions;
using CommandLineParser.Validation;

namespace CommandLineParser
{
    /// <summary>
    /// Binds the words of a command line to the properties of an object marked with argument
    /// attributes, then checks the object's certification attributes.
    /// </summary>
    public class CommandLineParser
    {
        private readonly List<Argument> arguments = new List<Argument>();
        private readonly List<ArgumentCertification> certifications = new List<ArgumentCertification>();

        public bool ShowUsageOnEmptyCommandline { get; set; }
        public string ShowUsageHeader { get; set; }
        public List<string> ShowUsageCommands { get; } = new List<string>();
        public AdditionalArgumentsSettings AdditionalArgumentsSettings { get; } = new AdditionalArgumentsSettings();
        public bool ParsingSucceeded { get; private set; }

        public void ExtractArgumentAttributes(object target)
        {
            foreach (var property in target.GetType().GetProperties())
            {
                foreach (Argument argument in property.GetCustomAttributes(typeof(Argument), true))
                {
                    argument.Target = target;
                    argument.Property = property;
                    if (argument is SwitchArgument)
                    {
                        property.SetValue(target, ((SwitchArgument)argument).DefaultValue);
                    }
                    this.arguments.Add(argument);
                }
            }
            this.certifications.AddRange(target.GetType()
                .GetCustomAttributes(typeof(ArgumentCertification), true).Cast<ArgumentCertification>());
        }

        /// <summary>
        /// Shows the usage instead of parsing for an empty command line (when asked) or a usage
        /// command. Every value that passes its own check is bound before the first failure is
        /// thrown; words that name no argument are kept as additional arguments.
        /// </summary>
        public void ParseCommandLine(string[] args)
        {
            this.ParsingSucceeded = false;
            if ((args.Length == 0 && this.ShowUsageOnEmptyCommandline) || args.Any(this.ShowUsageCommands.Contains))
            {
                this.ShowUsage();
                return;
            }

            var used = new List<Argument>();
            var additional = new List<string>();
            CommandLineException error = null;
            for (int i = 0; i < args.Length; i++)
            {
                Argument argument = this.arguments.FirstOrDefault(
                    a => args[i] == "-" + a.ShortName || args[i] == "--" + a.LongName);
                if (argument == null)
                {
                    additional.Add(args[i]);
                    continue;
                }
                used.Add(argument);
                string text = null;
                if (argument.TakesValue)
                {
                    if (i + 1 == args.Length)
                    {
                        error = error ?? new CommandLineException(string.Format("Argument {0} needs a value", args[i]));
                        continue;
                    }
                    text = args[++i];
                }
                try
                {
                    argument.Property.SetValue(argument.Target, argument.Parse(text));
                }
                catch (CommandLineException e)
                {
                    error = error ?? e;
                }
            }
            this.AdditionalArgumentsSettings.AdditionalArguments = additional.ToArray();

            if (error != null)
            {
                throw error;
            }
            Argument missing = this.arguments.FirstOrDefault(a => !a.Optional && !used.Contains(a));
            if (missing != null)
            {
                throw new CommandLineException(string.Format("Argument -{0} (--{1}) is required", missing.ShortName, missing.LongName));
            }
            ArgumentCertification broken = this.certifications.FirstOrDefault(c => !c.Certify(used));
            if (broken != null)
            {
                throw new CommandLineException(broken.Description);
            }
            this.ParsingSucceeded = true;
        }

        public void ShowUsage()
        {
            if (this.ShowUsageHeader != null)
            {
                Console.WriteLine(this.ShowUsageHeader);
            }
            Console.WriteLine("Usage:");
            foreach (Argument argument in this.arguments)
            {
                Console.WriteLine("  -{0}, --{1,-28}{2}{3}",
                    argument.ShortName,
                    argument.LongName + (argument.TakesValue ? " <value>" : ""),
                    argument.Description,
                    argument.Optional ? "" : " (required)");
            }
        }
    }

    public class AdditionalArgumentsSettings
    {
        /// <summary>
        /// The words of the last parsed command line that named no argument and were no value.
        /// </summary>
        public string[] AdditionalArguments { get; set; }
    }
}

namespace CommandLineParser.Exceptions
{
    public class CommandLineException : Exception
    {
        public CommandLineException(string message)
            : base(message)
        { }
    }
}
