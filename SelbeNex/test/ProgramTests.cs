/*
 * Runs SelbeNex.exe under mono as a separate process with its input and output redirected. Output
 * lines arrive on a background thread and are collected into a StringWriter under a lock. Start
 * returns only once the root URL on port 8080 answers, polling every 100 ms. The tests then check
 * the console start time, port and "Q" exit, and that closed input leaves the process running
 * without flooding its output.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Threading;
using Xunit;

namespace SelbeNex.Tests
{
    /// <summary>SelbeNex started as a program, on the port of its own App.config.</summary>
    public class ProgramTests
    {
        private static Process Start(StringWriter output)
        {
            var program = Process.Start(new ProcessStartInfo("mono", "SelbeNex.exe")
            {
                WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory,
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true
            });
            program.OutputDataReceived += (sender, line) => { lock (output) output.WriteLine(line.Data); };
            program.BeginOutputReadLine();
            // The exception filter stops catching once tries reaches 100, so a host that never
            // answers fails the test instead of looping forever.
            for (int tries = 0; ; tries++)
            {
                try { using (var client = new WebClient()) { Assert.Equal("Linkage Center Web service Hosting", client.DownloadString("http://127.0.0.1:8080/")); break; } }
                catch (WebException) when (tries < 100) { Thread.Sleep(100); }
            }
            return program;
        }

        [Fact]
        public void StartShowsThePortAndQStopsIt()
        {
            var output = new StringWriter();
            using (Process program = Start(output))
            {
                // Waits over a second, then sends an unknown command before "Q"; the two
                // start-time lines must still be identical.
                Thread.Sleep(1100);
                program.StandardInput.WriteLine("x");
                program.StandardInput.WriteLine("Q");
                Assert.True(program.WaitForExit(10000));
                // The untimed wait also waits for the asynchronous output handler to finish, so
                // the output is complete before it is read.
                program.WaitForExit();
                string[] starts = Array.FindAll(output.ToString().Split('\n'), line => line.StartsWith("Start Date Time : "));
                Assert.Equal(2, starts.Length);
                Assert.Equal(starts[0], starts[1]);
                Assert.Contains("Listening Port : 8080", output.ToString());
            }
        }

        [Fact]
        public void ClosedInputKeepsHostingWithoutSpinning()
        {
            var output = new StringWriter();
            using (Process program = Start(output))
            {
                try
                {
                    // Closing input makes reads hit end of input; the process must stay up for two
                    // seconds and print at most 100 lines.
                    program.StandardInput.Close();
                    Thread.Sleep(2000);
                    Assert.False(program.HasExited);
                    lock (output) Assert.InRange(output.ToString().Split('\n').Length, 1, 100);
                }
                finally { program.Kill(); }
            }
        }
    }
}
