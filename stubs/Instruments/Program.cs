// Stand-in for the instruments (HP23, HygroClip, HL20, HF5), which cannot be had here.
// Usage: Instruments.exe kind:port[:serial] ...   kind is hp23, hygroclip, hl20 or hf5.
// Each instrument listens on 127.0.0.1:port and runs until the program is stopped.
using System;
using System.Threading;

namespace Instruments
{
    internal static class Program
    {
        private static void Main(string[] args)
        {
            foreach (string arg in args)
            {
                string[] parts = arg.Split(':');
                Instrument instrument = new Instrument(parts[0], parts.Length > 2 ? parts[2] : "0000" + parts[1]);
                instrument.Listen(int.Parse(parts[1]));
                Console.WriteLine("{0} on 127.0.0.1:{1}, serial {2}", parts[0], parts[1], instrument.Serial);
            }
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
