/*
 * Checks the licence exchange against a Listener on 127.0.0.1. It covers a refusal through each
 * command as Revit would run it, the same refusal over UDP, a server that cannot be reached, a
 * product reply that cannot be read, and decoding of the refusal code. Where requests are logged,
 * the client sends request 10 first and then 20 with the product path, and the log is compared in
 * that order.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Xunit;

namespace EXPORTPCF.Tests
{
    public class LicenceTests : TestBase
    {
        /// <summary>
        /// The text CheckLicense returns when the server's product answer is the refusal code.
        /// </summary>
        const string Refusal = "Error, License NOT available or License NOT activated";

        /// <summary>
        /// Sets Port directly, bypassing product.ini and USEPORT. LicenseServer keeps what the
        /// exporter read from the cleared server variable unless a test sets it.
        /// </summary>
        PCFExporter Exporter(int port) => new PCFExporter(null, null, Doc) { Port = port };

        // Each button as Revit runs it: the refusal is shown and the export stops before any dialog.
        [Theory]
        [InlineData(typeof(ExportPCFCommand))]
        [InlineData(typeof(FabExportPCFCommand))]
        public void ButtonIsRefusedByTheLicenceServer(Type commandClass)
        {
            using (var server = new Listener(Listener.Refusing))
            using (new BinFolder().Lay("product.ini", "useport=1\nport_type=tcp\n")
                .Lay("Revit/config_revit.ini", "Oper Temperature: Temperature\nOper Pressure: Pressure\nDry Weight: Weight\n")
                .Lay("Manuals/PCF.pdf", ""))
            {
                // Here the server address and port come from the environment, and USEPORT
                // overrides useport=1 in product.ini.
                Environment.SetEnvironmentVariable(ServerVariable, "127.0.0.1");
                Environment.SetEnvironmentVariable("USEPORT", server.Port.ToString());
                var command = (IExternalCommand)Activator.CreateInstance(commandClass);
                string message = "";

                Result result = command.Execute(new ExternalCommandData(new UIApplication(new UIDocument(Doc))), ref message, new ElementSet());

                // The command still reports Succeeded. The refusal shows only as the message on
                // the console, and nothing else is written.
                Assert.Equal(Result.Succeeded, result);
                Assert.Equal("Error" + Environment.NewLine + "License NOT available or License NOT activated" + Environment.NewLine, Output.ToString());
                // Only the connection check and one product check are sent, over TCP, the type
                // product.ini names.
                Assert.Equal(new[] { "tcp 10", @"tcp 20,SOFTWARE\PCF2KP" }, server.Requests);
            }
        }

        [Fact]
        public void CheckLicenseOverUdpIsRefused()
        {
            using (var server = new Listener(Listener.Refusing))
            {
                string dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
                Directory.CreateDirectory(dir);
                // The port and type come from this ini because TestBase left USEPORT and PORT_TYPE
                // unset.
                File.WriteAllText(Path.Combine(dir, "product.ini"), "useport=" + server.Port + "\nport_type=udp\n");
                // ReadProductIni replaces this port 0 with the one in the ini.
                PCFExporter exporter = Exporter(0);
                exporter.ReadProductIni(dir);
                exporter.LicenseServer = "127.0.0.1";

                Assert.Equal(Refusal, exporter.CheckLicense(@"SOFTWARE\PCF2KP", PCFExporter.PCF2KP));
                Assert.Equal(new[] { "udp 10", @"udp 20,SOFTWARE\PCF2KP" }, server.Requests);
                Directory.Delete(dir, true);
            }
        }

        // The server variable unset, or nothing listening on the port.
        [Theory]
        [InlineData(null)]
        [InlineData("127.0.0.1")]
        public void CheckLicenseCannotContactTheServer(string server)
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            // Takes a port the system has just handed out and frees it, so nothing should be
            // listening there.
            int freePort = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            PCFExporter exporter = Exporter(freePort);
            // The null row leaves LicenseServer as read from the cleared variable.
            if (server != null)
                exporter.LicenseServer = server;

            string msg = exporter.CheckLicense(@"SOFTWARE\PCF2KP", PCFExporter.PCF2KP);

            Assert.StartsWith("Error", msg);
            Assert.Contains("Not able to contact remote machine", msg);
        }

        [Fact]
        public void UnreadableProductReplyIsRefusedNotPassed()
        {
            // Answers OK to every request, so the product check gets a reply that is not a code.
            using (var server = new Listener(request => "OK"))
            {
                PCFExporter exporter = Exporter(server.Port);
                exporter.LicenseServer = "127.0.0.1";

                // The unreadable reply gives false and an Error message, not a pass.
                Assert.False(exporter.validateLicense(@"SOFTWARE\PCF2KP", PCFExporter.PCF2KP));
                Assert.Equal(new[] { "tcp 10", @"tcp 20,SOFTWARE\PCF2KP" }, server.Requests);
                Assert.StartsWith("Error" + Environment.NewLine, Output.ToString());
            }
        }

        [Fact]
        public void DecodeReadsTheRefusalReply()
        {
            // The reply Listener.Refusing gives to a product check must decode to 22.
            Assert.Equal(22, Exporter(0).Decode("2D2")); // the refusing server's CHECK_PRODUCT reply
        }
    }
}
