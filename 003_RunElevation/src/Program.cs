/*
 * Reads command-line options into an Options object through the CommandLineParser attributes, then
 * starts the chosen program through the shell, waits for it to end and prints the outcome. Main
 * reads the product version before calling Parse, because Parse puts that version into the usage
 * header. Parse returns null when parsing reports no success, and Main then does nothing more. Run
 * builds the start request from the properties derived on Options. Extra arguments that no option
 * claims are requoted and handed on to the started program.
 */
using System;
using CommandLineParser;
using CommandLineParser.Arguments;
using CommandLineParser.Exceptions;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Text.RegularExpressions;
using CommandLineParser.Validation;

namespace RunElevation
{
    /// <summary>
    /// -w can't be combined with -s or -m, and -s and -m can't both be given.
    /// </summary>
    [DistinctGroupsCertification("s,m", "w", Description= "You can't set the working directory if you already specified it")]
    [ArgumentGroupCertification("s,m", EArgumentGroupCondition.OneOreNoneUsed, Description = "You can't set the working directory to the program and the exe directory, too")]
    class Options
    {
        /// <summary>
        /// This is required and must exist, so after a successful parse Main can read
        /// options.Program.Name without a null check.
        /// </summary>
        [FileArgument('p', "program", FileMustExist= true, Optional= false,
            Description="The program to run as administrator")]
        public FileInfo Program { get; set; }

        [SwitchArgument('x', "no-xp", false, Optional=true,
            Description = "Set to disable elevation on XP and previous versions of Windows")]
        public bool NoXp { get; set; }

        [DirectoryArgument('w', "working-directory", DirectoryMustExist=true, Optional = true,
            Description = "The working directory into which run the program")]
        public string WorkingDirectory { get; set; }
       
        [SwitchArgument('s', "set-wd-program", false, Optional = true,
            Description = "Set the working directory to the directory of the program")]
        public bool SetWdProgram { get; set; }

        [SwitchArgument('m', "set-wd-me", false, Optional = true,
            Description = "Set the working directory to this exe directory")]
        public bool SetWdMe { get; set; }

        [SwitchArgument('v', "version", false, Optional = true,
            Description = "Print version info and exit")]
        public bool Version { get; set; }

        /// <summary>
        /// Elevation is skipped only when -x is given and the build number is below 6000. So -x on
        /// build 2600 gives false, while -x on build 7601 still gives true.
        /// </summary>
        public bool AsAdmin
        {
            get
            {
                return !NoXp  || Environment.OSVersion.Version.Build >= 6000;
            }
        }

        /// <summary>
        /// An explicit -w wins over -m, and -m wins over -s. A null result leaves the start
        /// request's working directory at its default.
        /// </summary>
        public string WorkDir 
        {
            get
            {
                if (WorkingDirectory != null)
                    return WorkingDirectory;
                else if (SetWdMe)
                    return Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                else if (SetWdProgram && Program != null)
                    return Program.DirectoryName;
                else
                    return null;
            }
        }

        public string AdditionalArguments { get; set; }

    } // Options

    class Program
    {
        /// <summary>
        /// This is set first thing in Main, because Parse reads it for the usage header.
        /// </summary>
        private static string version;
        static void Main(string[] args)
        {
            version = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).ProductVersion;
            
            Options options = null;
            try
            {
                options = Parse(args);
            }
            catch (Exception e)
            {
                // Parse has already shown the usage text by the time its exception reaches here.
                Console.WriteLine(String.Format("{0} - ERROR", e.Message));
                return;
            }

            if (options != null)
            {
                if (options.Version)
                {
                    Console.WriteLine(version);
                    return;
                }

                // Write leaves the line open, so the DONE or ERROR from below completes it.
                Console.Write(String.Format("Running program \"{0}\"... ", options.Program.Name));

                try
                {
                    int result = Run(options);
                    // Any nonzero exit code of the started program is reported with its number.
                    if (result == 0)
                        Console.WriteLine("DONE");
                    else
                        Console.WriteLine(String.Format("ERROR - ExitCode: {0}", result));
                }
                catch (Exception e)
                {
                    Console.WriteLine(String.Format("ERROR - {0}", e.Message));
                }
                
                Console.WriteLine();
                Console.WriteLine("Finish - EXIT");
            }
        } // Main

        public static Options Parse(string[] args)
        {
            Options options = new Options();

            CommandLineParser.CommandLineParser parser;
            parser = new CommandLineParser.CommandLineParser()
            {
                ShowUsageOnEmptyCommandline = true,
                ShowUsageHeader = String.Format("RunElevation version {0}.{1}Run program as administrator.{2}",
                version,Environment.NewLine,Environment.NewLine)
            };
            // Passing -h prints the usage text.
            parser.ShowUsageCommands.Add("-h");
            
            // This must come before ParseCommandLine, so that the parsed values land in this
            // options object's properties.
            parser.ExtractArgumentAttributes(options);
            try
            {
                parser.ParseCommandLine(args);
            }
            catch (Exception e)
            {
                // A version request still gets through when parsing threw, as long as the Version
                // switch was already set on options.
                if (options != null && options.Version)
                {
                    return options;
                }
                else
                {
                    parser.ShowUsage();
                    throw e;
                }
            }

                       
            if (options != null && parser.ParsingSucceeded)
            {
                if (parser.AdditionalArgumentsSettings.AdditionalArguments != null &&
                    parser.AdditionalArgumentsSettings.AdditionalArguments.Length > 0)
                {
                    // Starting from an empty string means the result always begins with a space.
                    options.AdditionalArguments = "";
                    foreach (string arg in parser.AdditionalArgumentsSettings.AdditionalArguments)
                    {
                        // Each argument gets a leading space, so a and b become " a b". An argument
                        // with spaces or quotes is quoted, so the started program gets it whole.
                        options.AdditionalArguments = options.AdditionalArguments + " " + Quote(arg);
                    }
                 }
                return options;
            }

            return null;
        } // Parse

        // Quotes by the Windows command-line rules: backslashes are doubled only before a quote,
        // the argument's own or the closing one.
        private static string Quote(string arg)
        {
            // An argument passes unchanged only when it is non-empty and has no whitespace or
            // quote. An empty argument becomes "", so it still counts as one argument.
            if (arg.Length > 0 && arg.IndexOfAny(new[] { ' ', '\t', '\n', '\v', '"' }) < 0)
                return arg;
            // Each quote is escaped, and the backslashes just before it are doubled. So a\"b
            // becomes a\\\"b.
            string quoted = Regex.Replace(arg, @"(\\*)""", @"$1$1\""");
            // Trailing backslashes are doubled so the closing quote is not escaped. For example, a
            // b\ becomes "a b\\".
            return "\"" + Regex.Replace(quoted, @"(\\+)$", "$1$1") + "\"";
        }

        public static int Run(Options options)
        {
            try
            {
                // The "runas" verb only takes effect when the start goes through the shell, so
                // UseShellExecute must be true.
                ProcessStartInfo processStartInfo = new ProcessStartInfo()
                {
                    UseShellExecute = true,
                    FileName = options.Program.FullName,
                    WindowStyle = ProcessWindowStyle.Normal
                };

                if (options.AsAdmin)
                    processStartInfo.Verb = "runas";
                    
                if (options.WorkDir != null)
                    processStartInfo.WorkingDirectory = options.WorkDir;
                if (options.AdditionalArguments != null)
                    processStartInfo.Arguments = options.AdditionalArguments;

                Process process = Process.Start(processStartInfo);

                // This blocks until the program ends, so that ExitCode can be read.
                process.WaitForExit();

                return process.ExitCode;
            }
            catch (Exception e)
            {
                // The exception goes back to Main, which prints its message after "ERROR -".
                throw e;
            }
        } // Run
    } // Program


} // RunElevation
