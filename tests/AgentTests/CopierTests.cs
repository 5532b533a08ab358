/*
 * Runs the JARCopier and GenericFileCopier programs inside the test process by loading each
 * assembly and invoking its entry point. It captures what each program prints and checks the files
 * left in a new GUID-named temporary folder made for each test.
 */
using System;
using System.IO;
using System.Reflection;
using Xunit;

namespace AgentTests
{
    public class CopierTests
    {
        /// <summary>
        /// Console.Out is swapped for a StringWriter around the call and restored in finally, so a
        /// throwing program still leaves the console intact; its exception then reaches the test
        /// wrapped in a TargetInvocationException.
        /// </summary>
        static string Run(string assembly, params string[] args)
        {
            var output = new StringWriter();
            var console = Console.Out;
            Console.SetOut(output);
            try { Assembly.Load(assembly).EntryPoint.Invoke(null, new object[] { args }); }
            finally { Console.SetOut(console); }
            return output.ToString();
        }

        static string TempDir()
        {
            return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName;
        }

        [Fact]
        public void JarCopierCopiesTheJarIntoEveryJreFolder()
        {
            string dir = TempDir(), jar = Path.Combine(dir, "a.jar");
            File.WriteAllText(jar, "jar");
            // JDK gets the same lib/ext layout as the JRE folders, yet the last assertion requires
            // that it does not receive the jar.
            foreach (var name in new[] { "JRE6", "JRE7", "JDK" })
                Directory.CreateDirectory(Path.Combine(dir, name, "lib", "ext"));

            Run("JARCopier", dir, jar);

            Assert.Equal("jar", File.ReadAllText(Path.Combine(dir, "JRE6", "lib", "ext", "a.jar")));
            Assert.Equal("jar", File.ReadAllText(Path.Combine(dir, "JRE7", "lib", "ext", "a.jar")));
            Assert.False(File.Exists(Path.Combine(dir, "JDK", "lib", "ext", "a.jar")));
        }

        [Fact]
        public void JarCopierPrintsUsageAndItsArguments()
        {
            // One argument instead of two makes the program print its usage and echo the argument
            // it got.
            string text = Run("JARCopier", "only");
            Assert.Contains("JarCopier Usage: JarCopier [based target path] [path to jar file]", text);
            Assert.Contains("Was passed parameter only", text);
        }

        [Fact]
        public void GenericFileCopierCopiesAndOverwrites()
        {
            string dir = TempDir(), target = Directory.CreateDirectory(Path.Combine(dir, "to")).FullName;
            string file = Path.Combine(dir, "f.txt");
            File.WriteAllText(file, "new");
            // A file with other text already at the target shows that the copy overwrites.
            File.WriteAllText(Path.Combine(target, "f.txt"), "old");

            Run("GenericFileCopier", file, target);

            Assert.Equal("new", File.ReadAllText(Path.Combine(target, "f.txt")));
        }

        [Fact]
        public void GenericFileCopierPrintsUsageAndReportsAMissingFolder()
        {
            Assert.Contains("FileCopier Usage: FileCopier [source file] [target path]", Run("GenericFileCopier"));
            string dir = TempDir(), file = Path.Combine(dir, "f.txt");
            File.WriteAllText(file, "x");
            // Copying into a missing folder only has to print "Copying" and create nothing there;
            // the test does not require an error.
            string text = Run("GenericFileCopier", file, Path.Combine(dir, "missing"));
            Assert.False(File.Exists(Path.Combine(dir, "missing", "f.txt")));
            Assert.Contains("Copying", text);
        }
    }
}
