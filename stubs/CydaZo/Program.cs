// Stand-in for the background process CydaZo.exe (not the real product): it says that it
// started, and with what, then ends.
using System;

static class Program
{
    static void Main(string[] args)
    {
        Console.WriteLine("CydaZo background process started with: " + string.Join(" ", args));
    }
}
