/*
 * Copies one file into a target directory named on the command line, keeping the source file's
 * name; any argument count other than two prints usage and echoes the arguments instead.
 */
using System;
using System.IO;



namespace GenericFileCopier
{
    class Program
    {
        static void Main(string[] args)
        {
            try
            {
                if (args.Length == 2)
                {
                    var sourceFile = args[0];
                    var fileName = Path.GetFileName(sourceFile);
                    // For example, "C:\a\report.txt" and "D:\out" give "D:\out\report.txt".
                    var targetFile = Path.Combine(args[1],fileName);
                    Console.WriteLine(string.Format("Copying \"{0}\" to \"{1}\"", sourceFile, targetFile));
                    // Passing true overwrites a file that already exists at the target.
                    File.Copy(sourceFile,targetFile,true);

                }
                else
                {
                    Console.WriteLine("FileCopier Usage: FileCopier [source file] [target path]");
                    foreach (var arg in args)
                    {
                        Console.WriteLine(string.Format("Was passed parameter {0}",arg ));
                    }
                    
                }
               
            }catch(Exception ex)
                

                {
                // Any failure in the copy only prints its message, and Main still returns
                // normally.
                Console.WriteLine(ex.Message);
            }
        }
    }
}
