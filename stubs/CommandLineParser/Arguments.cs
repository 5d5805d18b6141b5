// Stands in for the argument attributes of the CommandLineParser library
// (namespace CommandLineParser.Arguments): only those and the members RunElevation uses.
using System;
using System.IO;
using System.Reflection;
using CommandLineParser.Exceptions;

namespace CommandLineParser.Arguments
{
    /// <summary>
    /// Marks a property as bound to "-ShortName" or "--LongName" on the command line.
    /// </summary>
    [AttributeUsage(AttributeTargets.Property)]
    public abstract class Argument : Attribute
    {
        internal object Target;
        internal PropertyInfo Property;

        protected Argument(char shortName, string longName)
        {
            this.ShortName = shortName;
            this.LongName = longName;
            this.Optional = true;
        }

        public char ShortName { get; }
        public string LongName { get; }
        public string Description { get; set; }
        public bool Optional { get; set; }

        internal virtual bool TakesValue
        {
            get { return true; }
        }

        /// <summary>
        /// Turns the word after the name into the value to bind; throws CommandLineException
        /// when the word is not acceptable.
        /// </summary>
        internal abstract object Parse(string text);
    }

    /// <summary>
    /// Binds a FileInfo.
    /// </summary>
    public class FileArgument : Argument
    {
        public FileArgument(char shortName, string longName)
            : base(shortName, longName)
        { }

        public bool FileMustExist { get; set; }

        internal override object Parse(string text)
        {
            var file = new FileInfo(text);
            if (this.FileMustExist && !file.Exists)
            {
                throw new CommandLineException(string.Format("File {0} given to -{1} does not exist", file.FullName, this.ShortName));
            }
            return file;
        }
    }

    /// <summary>
    /// Binds the directory's path as given, to a string property.
    /// </summary>
    public class DirectoryArgument : Argument
    {
        public DirectoryArgument(char shortName, string longName)
            : base(shortName, longName)
        { }

        public bool DirectoryMustExist { get; set; }

        internal override object Parse(string text)
        {
            if (this.DirectoryMustExist && !Directory.Exists(text))
            {
                throw new CommandLineException(string.Format("Directory {0} given to -{1} does not exist", text, this.ShortName));
            }
            return text;
        }
    }

    /// <summary>
    /// Takes no value: the bool property holds DefaultValue, and its opposite when the switch is
    /// given.
    /// </summary>
    public class SwitchArgument : Argument
    {
        public SwitchArgument(char shortName, string longName, bool defaultValue)
            : base(shortName, longName)
        {
            this.DefaultValue = defaultValue;
        }

        public bool DefaultValue { get; }

        internal override bool TakesValue
        {
            get { return false; }
        }

        internal override object Parse(string text)
        {
            return !this.DefaultValue;
        }
    }
}
