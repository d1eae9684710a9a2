// Stand-in for the LanteLin (Verge Ag) web service (see LanteLinServer.cs): runs it until Enter is pressed.
// Start: LanteLinServer [port] — prints the base URL for 027's setting LanteLinApi and the two lines of LP.txt.
using System;

namespace LanteLinServerStandIn
{
    static class Program
    {
        static void Main(string[] args)
        {
            using (var server = new LanteLinServer(args.Length > 0 ? int.Parse(args[0]) : 0))
            {
                server.AddCompany("Demo company");
                string token = "lp-" + Guid.NewGuid().ToString("N");
                server.AddAccessToken(token);
                Console.WriteLine("LanteLinApi=" + server.BaseUrl);
                Console.WriteLine("LP.txt line 1: " + token);
                Console.WriteLine("LP.txt line 2: any Vouch cookie, one word (the stand-in does not check it)");
                Console.WriteLine("press Enter to stop");
                Console.ReadLine();
                foreach (var import in server.Imports)
                    Console.WriteLine("imported for company " + import["companyId"] + ": " + ((string)import["xml"]).Length + " characters of XML");
            }
        }
    }
}
