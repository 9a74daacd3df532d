// Stands in for the licence server the add-in's licence check asks. It listens on 127.0.0.1 only,
// over TCP and UDP, on the port in USEPORT (12000 when unset), until it is stopped, and it ALWAYS
// refuses: it answers the connection check, answers the product check with the code the client
// reads as 22 ("License NOT available or License NOT activated"), and refuses every other request.
// A request is "CODE[,arguments],<EOF>"; a TCP reply ends with a zero byte, a UDP reply is the datagram.
using System;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

static class Program
{
    static string Reply(string request)
    {
        string code = request.Split(',')[0].Trim();
        if (code == "10")
            return "OK";
        if (code == "20")
            return "2D2"; // 0x2D - 0x17 = 22
        return "Error, License NOT available (licence server stand-in)";
    }

    static void ServeTcp(TcpListener listener)
    {
        while (true)
        {
            try
            {
                using (TcpClient client = listener.AcceptTcpClient())
                {
                    NetworkStream stream = client.GetStream();
                    StringBuilder request = new StringBuilder();
                    byte[] buffer = new byte[1024];
                    int n;
                    while (request.ToString().IndexOf("<EOF>") == -1 && (n = stream.Read(buffer, 0, buffer.Length)) > 0)
                        request.Append(Encoding.Default.GetString(buffer, 0, n));
                    byte[] reply = Encoding.Default.GetBytes(Reply(request.ToString()) + "\0");
                    stream.Write(reply, 0, reply.Length);
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("TCP: " + ex.Message);
            }
        }
    }

    static void ServeUdp(UdpClient server)
    {
        while (true)
        {
            try
            {
                IPEndPoint from = new IPEndPoint(IPAddress.Any, 0);
                string request = Encoding.ASCII.GetString(server.Receive(ref from));
                byte[] reply = Encoding.ASCII.GetBytes(Reply(request));
                server.Send(reply, reply.Length, from);
            }
            catch (Exception ex)
            {
                Console.WriteLine("UDP: " + ex.Message);
            }
        }
    }

    static void Main()
    {
        string useport = Environment.GetEnvironmentVariable("USEPORT");
        int port = string.IsNullOrEmpty(useport) ? 12000 : int.Parse(useport);
        TcpListener listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        UdpClient udp = new UdpClient(new IPEndPoint(IPAddress.Loopback, port));
        new Thread(() => ServeUdp(udp)) { IsBackground = true }.Start();
        Console.WriteLine("Licence server stand-in (always refuses) on 127.0.0.1:" + port + " TCP and UDP");
        ServeTcp(listener);
    }
}
