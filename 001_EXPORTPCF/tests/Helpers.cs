/*
 * Shared fixtures for the add-in's tests. TestBase gives each test cleared licence environment
 * variables, a captured console with empty input and the invariant culture, and puts the variables
 * and console back when xUnit disposes the test class. BinFolder writes files into the folder
 * above the add-in assembly's folder and deletes them again, removing each file's folder if that
 * is left empty. Listener runs a TCP and a UDP server on one loopback port, logs every request
 * with its protocol, and answers through a function the test supplies.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Autodesk.Revit.DB;
using EXPORTPCF;

namespace EXPORTPCF.Tests
{
    // Each test starts with the licence settings cleared, the console captured and no input to read.
    public abstract class TestBase : IDisposable
    {
        protected const string ServerVariable = "QUAROTO"; // the variable PCFExporter reads into LicenseServer
        /// <summary>
        /// The variables the exporter reads for server, port and protocol; each is cleared for the
        /// test and restored afterwards.
        /// </summary>
        static readonly string[] Variables = { ServerVariable, "USEPORT", "PORT_TYPE" };
        /// <summary>
        /// Values as found before the test. A null value means the variable was unset, and it is
        /// put back as unset.
        /// </summary>
        readonly Dictionary<string, string> saved = new Dictionary<string, string>();
        readonly TextWriter oldOut = Console.Out;
        readonly TextReader oldIn = Console.In;
        /// <summary>
        /// Collects everything the code under test writes to Console.Out, for tests that check
        /// messages.
        /// </summary>
        protected readonly StringWriter Output = new StringWriter();
        protected readonly Document Doc = new Document();

        /// <summary>
        /// Runs before a derived test's constructor body, so a test that sets variables does so on
        /// top of a cleared environment.
        /// </summary>
        protected TestBase()
        {
            foreach (string name in Variables)
            {
                saved[name] = Environment.GetEnvironmentVariable(name);
                Environment.SetEnvironmentVariable(name, null);
            }
            Console.SetOut(Output);
            // An empty reader: any read from Console.In gets end of input at once instead of
            // waiting.
            Console.SetIn(new StringReader(""));
            // Numbers then format with a dot, as the expected PCF lines are written.
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
        }

        /// <summary>
        /// Puts back the saved variables and the original console streams.
        /// </summary>
        public virtual void Dispose()
        {
            foreach (var pair in saved)
                Environment.SetEnvironmentVariable(pair.Key, pair.Value);
            Console.SetOut(oldOut);
            Console.SetIn(oldIn);
        }

        /// <summary>
        /// Builds a pipe fitting whose family carries the given name and whose instance is named
        /// "Standard". Each Connector adds itself to the fitting's connector set when constructed,
        /// so the loop needs no insert, and the connectors keep the order of ends.
        /// </summary>
        protected FamilyInstance Fitting(string family, params (XYZ origin, XYZ outward, double radius)[] ends)
        {
            var fitting = new FamilyInstance(Doc, BuiltInCategory.OST_PipeFitting, new FamilySymbol(Doc, new Family(Doc, family), "Standard")) { Name = "Standard" };
            foreach (var end in ends)
                new Connector(fitting, end.origin, end.outward, end.radius);
            return fitting;
        }
    }

    // Files laid in the folder InitProduct reads (the one above EXPORTPCF.dll's folder), removed afterwards.
    public sealed class BinFolder : IDisposable
    {
        /// <summary>
        /// Resolved once from where the add-in assembly was loaded: the parent of that assembly's
        /// folder.
        /// </summary>
        public static readonly string Path = Directory.GetParent(System.IO.Path.GetDirectoryName(typeof(PCFExporter).Assembly.Location)).FullName;
        readonly List<string> laid = new List<string>();

        /// <summary>
        /// Creates any subfolder named in relative (such as Revit/) and overwrites any existing
        /// file. It records the file for Dispose and returns this, so calls can be chained.
        /// </summary>
        public BinFolder Lay(string relative, string text)
        {
            string file = System.IO.Path.Combine(Path, relative);
            Directory.CreateDirectory(System.IO.Path.GetDirectoryName(file));
            File.WriteAllText(file, text);
            laid.Add(file);
            return this;
        }

        /// <summary>
        /// Deletes each laid file, then that file's own folder if it is now empty, but never Path
        /// itself; folders further up are not checked.
        /// </summary>
        public void Dispose()
        {
            foreach (string file in laid)
            {
                File.Delete(file);
                string dir = System.IO.Path.GetDirectoryName(file);
                if (dir != Path && Directory.GetFileSystemEntries(dir).Length == 0)
                    Directory.Delete(dir);
            }
        }
    }

    // A licence server of the tests' own on 127.0.0.1 (TCP and UDP on one free port); it logs each
    // request as "tcp CODE,args" or "udp CODE,args" and answers with the given function.
    public sealed class Listener : IDisposable
    {
        /// <summary>
        /// Port 0 lets the system choose a free port, and the UDP socket is then bound to the same
        /// number.
        /// </summary>
        readonly TcpListener tcp = new TcpListener(IPAddress.Loopback, 0);
        readonly UdpClient udp;
        readonly Func<string, string> reply;
        /// <summary>
        /// Filled from two server threads.
        /// </summary>
        public readonly List<string> Requests = new List<string>();
        public readonly int Port;

        // Answers as a refusing licence server does.
        public static string Refusing(string request) =>
            request == "10" ? "OK" : request.StartsWith("20,") ? "2D2" : "Error, License NOT available";

        public Listener(Func<string, string> reply)
        {
            this.reply = reply;
            tcp.Start();
            Port = ((IPEndPoint)tcp.LocalEndpoint).Port;
            udp = new UdpClient(new IPEndPoint(IPAddress.Loopback, Port));
            // Background threads do not keep the test process alive, and they end when Dispose
            // closes their sockets.
            new Thread(ServeTcp) { IsBackground = true }.Start();
            new Thread(ServeUdp) { IsBackground = true }.Start();
        }

        string Answer(string protocol, string request)
        {
            // Drops the ",<EOF>" terminator, so logged requests read as "tcp 10" or "udp 20,…".
            request = request.Replace(",<EOF>", "");
            // Locked because the TCP and UDP threads can log at the same time.
            lock (Requests)
                Requests.Add(protocol + " " + request);
            return reply(request);
        }

        void ServeTcp()
        {
            try
            {
                while (true)
                    using (TcpClient client = tcp.AcceptTcpClient())
                    {
                        NetworkStream stream = client.GetStream();
                        byte[] buffer = new byte[1025];
                        // A single read per connection, at most 1025 bytes, is taken as the whole
                        // request.
                        int n = stream.Read(buffer, 0, buffer.Length);
                        // TCP replies end with a zero byte.
                        byte[] answer = Encoding.Default.GetBytes(Answer("tcp", Encoding.Default.GetString(buffer, 0, n)) + "\0");
                        stream.Write(answer, 0, answer.Length);
                    }
            }
            catch (Exception) { } // stopped
        }

        void ServeUdp()
        {
            try
            {
                while (true)
                {
                    IPEndPoint from = new IPEndPoint(IPAddress.Any, 0);
                    // Each datagram is one request, answered to its sender with no terminator.
                    byte[] answer = Encoding.ASCII.GetBytes(Answer("udp", Encoding.ASCII.GetString(udp.Receive(ref from))));
                    udp.Send(answer, answer.Length, from);
                }
            }
            catch (Exception) { } // stopped
        }

        public void Dispose()
        {
            // Stopping and closing make the blocked accept and receive calls throw, which ends
            // both threads.
            tcp.Stop();
            udp.Close();
        }
    }
}
