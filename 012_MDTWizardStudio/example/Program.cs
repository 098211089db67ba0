using System;

namespace MDTWizardStudio
{
    // Looks for a file (second argument) for a wizard definition folder (first argument).
    static class Program
    {
        static void Main(string[] args)
        {
            Console.WriteLine("MDT install dir: \"{0}\"", Utility.InstallDir);
            Console.WriteLine("FindFile: \"{0}\"", Utility.FindFile(args[0], args[1]));
        }
    }
}
