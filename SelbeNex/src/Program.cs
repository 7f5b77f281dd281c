/*
 * Runs a Nancy self-hosted web service on the loopback address, at a port taken from the
 * "localport" app setting. It then keeps the process alive in a console loop until the user types
 * Q. The culture is fixed before hosting starts. Any line other than Q reprints the start-up
 * banner.
 */
using System;
using System.Globalization;

namespace SelbeNex
{
    class Program
    {
        static void Main(string[] args)
        {
            // Both UI and formatting cultures of the main thread are set to en-US, so dates and
            // numbers formatted on this thread do not follow the machine's regional settings.
            System.Threading.Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("en-US");
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("en-US");
            // Get returns null for a missing key, so a missing "localport" throws here before any
            // hosting starts.
            string port = System.Configuration.ConfigurationSettings.AppSettings.Get("localport").ToString();

            string vAnsExit = "";

            using (var host = new Nancy.Hosting.Self.NancyHost(new Uri("http://127.0.0.1:" + port.Trim())))
            {
                host.Start();  // start hosting
                // Captured once, so every reprinted banner shows the original start time.
                string startDateTime = System.DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss");

                Console.WriteLine("====================================================================");
                Console.WriteLine("Linkage Center Web Service Interface. Version 1.3.1 @ 22/03/2021");
                Console.WriteLine("====================================================================");
                Console.WriteLine("Start Date Time : " + startDateTime);
                Console.WriteLine("Listening Port : " + port.Trim());
                Console.WriteLine("Remark :");
                Console.WriteLine(" Please do not close this application when you want to interface with Linkage Center !!!");
                Console.WriteLine(" or");
                Console.WriteLine(" Press Q to exit the application");
                Console.WriteLine("====================================================================");
                Console.WriteLine("");

                // The match on Q is exact and case-sensitive, so "q" or "Q " only reprints the
                // banner.
                while (vAnsExit == "")
                {
                    // ReadLine returns null at end of input, where no "Q" can follow: the service
                    // then goes on hosting without reading again.
                    vAnsExit = Console.ReadLine();
                    if (vAnsExit == "Q") { host.Stop(); break; }
                    if (vAnsExit == null) System.Threading.Thread.Sleep(System.Threading.Timeout.Infinite);
                    // Resetting to empty keeps the loop condition true for the next read.
                    vAnsExit = "";
                    Console.WriteLine("====================================================================");
                    Console.WriteLine("Linkage Center Web Service Interface. Version 1.3.1 @ 22/03/2021");
                    Console.WriteLine("====================================================================");
                    Console.WriteLine("Start Date Time : " + startDateTime);
                    Console.WriteLine("Listening Port : " + port.Trim());
                    Console.WriteLine("Remark :");
                    Console.WriteLine(" Please do not close this application when you want to interface with Linkage Center !!!");
                    Console.WriteLine(" or");
                    Console.WriteLine(" Press Q to exit the application");
                    Console.WriteLine("====================================================================");
                    Console.WriteLine("");
                }

            }
            
        }
    }
}
