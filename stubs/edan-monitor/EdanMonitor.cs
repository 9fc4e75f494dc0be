// Stand-in for an EDAN patient monitor (the device the EDAN client 003 connects to on the profile's
// PORT). To whoever connects it pushes one XML ORU_R01 document, built at that moment from the
// patient and readings given on the command line: flat MSH, PID, PV1, OBR and OBX elements whose
// fields hold components named segment.field.component (e.g. OBX.3.1); each OBX has OBX-2 NM,
// OBX-3.1 the reading's name and OBX-5.1 its value. It then waits for the client to hang up.
// Usage: mono EdanMonitor.exe [--port 4601] [--patient ID^LAST^FIRST^DOB^GENDER] [--reading NAME=VALUE]...
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Security;
using System.Text;
using System.Threading;

namespace EdanMonitor
{
    static class Program
    {
        static string[] Patient = new string[5];
        static readonly List<string[]> Readings = new List<string[]>(); // name, value

        static int Main(string[] args)
        {
            int port = 4601;
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                switch (args[i])
                {
                    case "--port": port = int.Parse(args[i + 1]); break;
                    case "--patient": args[i + 1].Split('^').CopyTo(Patient, 0); break;
                    case "--reading":
                        string[] nv = args[i + 1].Split(new[] { '=' }, 2);
                        Readings.Add(new[] { nv[0], nv.Length > 1 ? nv[1] : "" });
                        break;
                    default: Console.Error.WriteLine("Unknown option " + args[i]); return 2;
                }
            }
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine("EDAN monitor stand-in listening on 127.0.0.1:" + port);
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }

        static void Serve(TcpClient client)
        {
            using (client)
            {
                try
                {
                    string xml = BuildDocument(DateTime.Now);
                    byte[] data = Encoding.UTF8.GetBytes(xml);
                    NetworkStream ns = client.GetStream();
                    ns.Write(data, 0, data.Length);
                    Console.WriteLine(DateTime.Now.ToString("HH:mm:ss") + " sent ORU_R01 (" + data.Length + " bytes) to " + client.Client.RemoteEndPoint);
                    // Hold the connection until the client hangs up (or 10 s pass).
                    ns.ReadTimeout = 10000;
                    var buf = new byte[1024];
                    while (ns.Read(buf, 0, buf.Length) > 0) { }
                }
                catch (Exception ex) when (ex is System.IO.IOException || ex is SocketException) { }
            }
        }

        static string BuildDocument(DateTime now)
        {
            string ts = now.ToString("yyyyMMddHHmmss");
            var sb = new StringBuilder("<ORU_R01>");
            Segment(sb, "MSH", new[] { "3", "EDAN" }, new[] { "7", ts }, new[] { "9", "ORU", "R01" },
                new[] { "11", "P" }, new[] { "12", "2.3.1" });
            Segment(sb, "PID", new[] { "3", Patient[0] }, new[] { "5", Patient[1], Patient[2] },
                new[] { "7", Patient[3] }, new[] { "8", Patient[4] });
            Segment(sb, "PV1", new[] { "2", "I" });
            Segment(sb, "OBR", new[] { "1", "1" }, new[] { "7", ts });
            for (int i = 0; i < Readings.Count; i++)
                Segment(sb, "OBX", new[] { "1", (i + 1).ToString() }, new[] { "2", "NM" },
                    new[] { "3", Readings[i][0] }, new[] { "5", Readings[i][1] }, new[] { "11", "F" });
            return sb.Append("</ORU_R01>").ToString();
        }

        // Each field is { number, component 1, component 2, ... }; empty components are left out.
        static void Segment(StringBuilder sb, string name, params string[][] fields)
        {
            sb.Append('<').Append(name).Append('>');
            foreach (string[] f in fields)
            {
                string tag = name + "." + f[0];
                sb.Append('<').Append(tag).Append('>');
                for (int c = 1; c < f.Length; c++)
                    if (!string.IsNullOrEmpty(f[c]))
                        sb.Append('<').Append(tag).Append('.').Append(c).Append('>')
                          .Append(SecurityElement.Escape(f[c]))
                          .Append("</").Append(tag).Append('.').Append(c).Append('>');
                sb.Append("</").Append(tag).Append('>');
            }
            sb.Append("</").Append(name).Append('>');
        }
    }
}
