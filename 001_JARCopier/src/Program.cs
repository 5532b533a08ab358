/*
 * Copies the file named by the second argument into the lib\ext folder of each subdirectory of the
 * first argument whose name starts with "JRE"; any other argument count prints usage and echoes
 * the arguments.
 */
using System;
using System.IO;

namespace JARCopier {

    internal class Program {
        private static void Main(string[] args) {
            try {
                if (args.Length == 2) {
                    // Only immediate subdirectories are searched.
                    foreach (string basedir in Directory.GetDirectories(args[0], "JRE*")) {
                        string fileName = Path.GetFileName(args[1]);
                        // For example, a JRE8 folder under C:\Java and file D:\a.jar give
                        // C:\Java\JRE8\lib\ext\a.jar.
                        string str = string.Format("{0}\\lib\\ext\\{1}", basedir, fileName);
                        string filepath = args[1];
                        Console.WriteLine(string.Format(
                            "Copying \"{0}\" to \"{1}\"", (object) filepath, (object) str));
                        // Existing copies are overwritten, and a missing lib\ext folder throws.
                        File.Copy(filepath, str, true);
                    }
                }
                else {
                    Console.WriteLine(
                        "JarCopier Usage: JarCopier [based target path] [path to jar file]");
                    foreach (string str in args) {
                        Console.WriteLine(string.Format(
                            "Was passed parameter {0}", (object) str));
                    }
                }
            }
            catch (Exception ex) {
                // The first failure ends all remaining copies, and only its message is printed.
                Console.WriteLine(ex.Message);
            }
        }
    }
}
