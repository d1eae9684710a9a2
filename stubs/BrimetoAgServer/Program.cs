// Stand-in for the Brimeto Ag cloud service (see BrimetoAgServer.cs): runs it until Enter is pressed.
// Start: BrimetoAgServer [port] — prints the settings BrimetoAgApi / BrimetoAgAuth that point 042 (ApiURLs._baseApi / _baseAuth) at it.
using System;
using Newtonsoft.Json.Linq;

namespace BrimetoAgServerStandIn
{
    static class Program
    {
        static void Main(string[] args)
        {
            using (var server = new BrimetoAgServer(args.Length > 0 ? int.Parse(args[0]) : 0))
            {
                var org = server.AddOrganization("Demo organization");
                var zone = server.AddItem(org, "cropzones", new JObject { ["name"] = "Corn 2024", ["fieldName"] = "North", ["cropYear"] = 2024 });
                server.AddItem(org, "equipmentactivities", new JObject { ["name"] = "Planting", ["cropZoneId"] = zone, ["operationType"] = "Planting" });
                Console.WriteLine("organization " + org);
                Console.WriteLine("BrimetoAgApi=" + server.ApiBase);
                Console.WriteLine("BrimetoAgAuth=" + server.AuthBase);
                Console.WriteLine("sign-in: no browser page is served; type any 35-character code in the code dialog, the token is made from it");
                Console.WriteLine("press Enter to stop");
                Console.ReadLine();
            }
        }
    }
}
