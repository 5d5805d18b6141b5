/*
 * Tests RunElevation both as a running process and through its parser alone. Each test gets its
 * own temp folder with a script that writes its working directory to the file named by its first
 * argument and exits with its second. From that file and the output a test can tell whether the
 * program ran, where it ran and what exit code was reported. Run starts the exe under Mono and
 * returns its standard output. The Parse tests check either the message of the failure or the
 * values kept.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace RunElevation.Tests
{
    /// <summary>
    /// Starts the built RunElevation.exe under Mono, as a user would, with a copy of /bin/sh in a
    /// temp folder as the program; the rules behind the jobs go through Program.Parse.
    /// </summary>
    public class ProgramTests : IDisposable
    {
        // CodeBase, not Location: xunit runs a shadow copy of the assembly alone.
        private static readonly string ExeDir = Path.GetDirectoryName(new Uri(typeof(Program).Assembly.CodeBase).LocalPath);
        /// <summary>
        /// A new GUID name per instance keeps tests apart, because xunit builds one instance per
        /// test. Dispose deletes the folder with everything in it.
        /// </summary>
        private readonly string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
        private readonly string sh;
        private readonly string script;
        private readonly string pwdFile;

        public ProgramTests()
        {
            Directory.CreateDirectory(this.dir);
            this.sh = Path.Combine(this.dir, "sh");
            // The copy is named sh inside the temp folder, so -s, which sets the working directory
            // to the program's folder, is expected to yield this.dir.
            File.Copy("/bin/sh", this.sh);
            this.script = Path.Combine(this.dir, "pwd.sh");
            // $1 is the file that receives the working directory and $2 the exit code; tests pass
            // the pwd file, then 0 or 3.
            File.WriteAllText(this.script, "pwd > \"$1\"\nexit $2\n");
            this.pwdFile = Path.Combine(this.dir, "pwd.txt");
        }

        public void Dispose()
        {
            Directory.Delete(this.dir, true);
        }

        private static string Run(params string[] args)
        {
            // Arguments are joined with single spaces and no quoting, so a caller must quote an
            // argument containing spaces itself.
            var info = new ProcessStartInfo("mono", "\"" + Path.Combine(ExeDir, "RunElevation.exe") + "\" " + string.Join(" ", args))
            {
                UseShellExecute = false,
                RedirectStandardOutput = true
            };
            // Tells Mono to map Windows-style paths, meaning backslashes and letter case, onto the
            // file system.
            info.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (Process process = Process.Start(info))
            {
                // Reading starts before the wait, so a full output pipe cannot stall the child.
                // Each run gets 30 seconds, and a timeout fails the test.
                var output = process.StandardOutput.ReadToEndAsync();
                Assert.True(process.WaitForExit(30000));
                return output.Result;
            }
        }

        [Theory]
        [InlineData("0", "DONE")]
        [InlineData("3", "ERROR - ExitCode: 3")]
        public void RunsProgramWithArgumentsAndReportsExitCode(string exitCode, string result)
        {
            string output = Run("-p", this.sh, this.script, this.pwdFile, exitCode);

            Assert.Contains("Running program \"sh\"... " + result, output);
            // The output must end with the finish line whatever exit code the program returned.
            Assert.EndsWith("Finish - EXIT" + Environment.NewLine, output);
            Assert.True(File.Exists(this.pwdFile));
        }

        [Fact]
        public void PassesAnArgumentWithSpacesWhole()
        {
            string file = Path.Combine(this.dir, "pwd file.txt");

            Run("-p", this.sh, this.script, "\"" + file + "\"", "0");

            Assert.True(File.Exists(file));
        }

        [Theory]
        [InlineData("-w")]
        [InlineData("-s")]
        [InlineData("-m")]
        public void SetsWorkingDirectory(string option)
        {
            // -m expects the exe directory. -w with the temp folder and -s both expect the temp
            // folder, since the sh copy lives there.
            string workDir = option == "-m" ? ExeDir : this.dir;

            // For -s and -m an empty string stands where -w takes its directory; it adds only an
            // extra space to the command line.
            Run("-p", this.sh, option, option == "-w" ? workDir : "", this.script, this.pwdFile, "0");

            // Trim drops the newline that pwd writes after the path.
            Assert.Equal(workDir, File.ReadAllText(this.pwdFile).Trim());
        }

        [Fact]
        public void PrintsVersionWithoutProgram()
        {
            // -v alone must print just the version and nothing else.
            Assert.Equal("1.0.0" + Environment.NewLine, Run("-v"));
        }

        [Theory]
        [InlineData("")]
        [InlineData("-h")]
        public void PrintsUsage(string args)
        {
            // An empty string adds no word, so this runs the exe with no arguments at all.
            string output = Run(args);

            Assert.StartsWith("RunElevation version 1.0.0.", output);
            Assert.Contains("-w, --working-directory", output);
            Assert.Contains("The program to run as administrator (required)", output);
            Assert.DoesNotContain("ERROR", output);
        }

        [Theory]
        [InlineData("-x", "Argument -p (--program) is required")]
        [InlineData("-p /bin/sh -s -m", "You can't set the working directory to the program and the exe directory, too")]
        public void PrintsUsageAndParserMessage(string args, string message)
        {
            string output = Run(args);

            Assert.Contains("Usage:", output);
            // The parser's message must be the last thing printed, followed by " - ERROR".
            Assert.EndsWith(message + " - ERROR" + Environment.NewLine, output);
        }

        [Theory]
        [InlineData("-p /bin/sh -w / -s", "You can't set the working directory if you already specified it")]
        [InlineData("-p /bin/sh -m --working-directory /", "You can't set the working directory if you already specified it")]
        [InlineData("-p /bin/sh --set-wd-program -m", "You can't set the working directory to the program and the exe directory, too")]
        [InlineData("-p /no/such/file", "File /no/such/file given to -p does not exist")]
        [InlineData("-p /bin/sh -w /no/such/dir", "Directory /no/such/dir given to -w does not exist")]
        [InlineData("-s", "Argument -p (--program) is required")]
        [InlineData("-s -p", "Argument -p needs a value")]
        public void RefusesCommandLine(string args, string message)
        {
            // Splitting on spaces hands Parse the words directly. ThrowsAny accepts any exception
            // type, so only the message is compared.
            Exception e = Assert.ThrowsAny<Exception>(() => Program.Parse(args.Split(' ')));

            Assert.Equal(message, e.Message);
        }

        [Fact]
        public void KeepsRecognizedValuesWhenACheckFails()
        {
            // Parse is expected to return here, and --version, which follows the failing -p, must
            // still read true.
            Assert.True(Program.Parse(new[] { "-p", "/no/such/file", "--version" }).Version);
        }

        [Fact]
        public void KeepsLeftOverWordsAsAdditionalArguments()
        {
            Options options = Program.Parse(new[] { "a", "--program", "/bin/sh", "b", "--no-xp", "c" });

            // Words that name no argument keep their order, each preceded by one space, including
            // the first.
            Assert.Equal(" a b c", options.AdditionalArguments);
            Assert.True(options.NoXp);
            Assert.Equal("/bin/sh", options.Program.FullName);
        }
    }
}
