// Entry of the OCPP 1.6-J stand-ins, loopback only (127.0.0.0/8):
//   station ...  stands in for a charging station that connects to a central system (Station.cs)
//   central ...  stands in for a central system that charge points connect to (Central.cs)
using System.Runtime.InteropServices;

namespace OcppStandIn;

static class Program
{
    static async Task<int> Main(string[] args)
    {
        Func<CancellationToken, Task<int>> run;
        try
        {
            run = args.FirstOrDefault() switch
            {
                "station" => Station.FromArgs(args[1..]).RunAsync,
                "central" => Central.FromArgs(args[1..]).RunAsync,
                _ => throw new ArgumentException("the first argument is station or central"),
            };
        }
        catch (Exception e) when (e is ArgumentException or UriFormatException)
        {
            Console.Error.WriteLine(e.Message);
            Console.Error.WriteLine("usage: " + Station.Usage);
            Console.Error.WriteLine("       " + Central.Usage);
            return 64;
        }
        using var stop = new CancellationTokenSource();
        Console.CancelKeyPress += (_, e) =>
        {
            e.Cancel = true;
            stop.Cancel();
        };
        using var term = PosixSignalRegistration.Create(PosixSignal.SIGTERM, c =>
        {
            c.Cancel = true;
            stop.Cancel();
        });
        return await run(stop.Token);
    }
}
