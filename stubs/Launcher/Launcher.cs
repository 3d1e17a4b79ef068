// Stand-in for the framework's Launcher.exe, which Starter starts after the update:
// it writes the folder it was started in to Launcher.txt beside itself, then ends.
using System;
using System.IO;

class Launcher
{
    static void Main()
    {
        File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Launcher.txt"), Environment.CurrentDirectory);
    }
}
