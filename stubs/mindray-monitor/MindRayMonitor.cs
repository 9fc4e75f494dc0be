// Stand-in for a MindRay patient monitor (the device the MindRay client 009 queries on TCP port 4601).
// It takes an MLLP-framed HL7 query (QRD-9 lists the MSH-10 kinds asked for, separated by '~';
// QRD-3 "D" = keep answering every --interval seconds, the patient only the first time; otherwise
// answer once) and answers with
// MLLP-framed HL7 ORU^R01 messages built from the patient and readings given on the command line:
//   MSH-10 103: PID, PV1 and an OBX whose OBX-3.1 is 2301 holding the patient ID;
//   MSH-10 503, 204 (or any other value given): one OBX per reading, name in OBX-3.2, value in OBX-5.
// Usage: mono MindRayMonitor.exe [--port 4601] [--interval 5]
//          [--patient ID^LAST^FIRST^DOB^GENDER] [--reading [MSH10:]NAME=VALUE]...
// A reading without MSH10 goes into the 503 message.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace MindRayMonitor
{
    static class Program
    {
        const char BOM = '\x0b';
        const string EOM = "\x1c\r";
        static readonly Encoding Latin1 = Encoding.GetEncoding(28591);
        static string[] Patient = new string[5];
        static readonly List<string[]> Readings = new List<string[]>(); // msh10, name, value
        static int Interval = 5;

        static int Main(string[] args)
        {
            int port = 4601;
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                string v = args[i + 1];
                switch (args[i])
                {
                    case "--port": port = int.Parse(v); break;
                    case "--interval": Interval = int.Parse(v); break;
                    case "--patient": Array.Copy(v.Split('^'), Patient, Math.Min(5, v.Split('^').Length)); break;
                    case "--reading":
                        string kind = "503";
                        int c = v.IndexOf(':'), e = v.IndexOf('=');
                        if (c > 0 && c < e) { kind = v.Substring(0, c); v = v.Substring(c + 1); e = v.IndexOf('='); }
                        if (e <= 0) { Console.Error.WriteLine("Bad reading: " + args[i + 1]); return 2; }
                        Readings.Add(new[] { kind, v.Substring(0, e), v.Substring(e + 1) });
                        break;
                    default: Console.Error.WriteLine("Unknown option " + args[i]); return 2;
                }
            }
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine("MindRay monitor stand-in listening on 127.0.0.1:" + port);
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }

        static void Serve(TcpClient client)
        {
            try
            {
                using (client)
                {
                    NetworkStream ns = client.GetStream();
                    string query = ReadFrame(ns);
                    if (query == null) return;
                    Console.WriteLine("Query: " + query.Replace('\r', '|'));
                    string[] qrd = query.Split('\r').Select(s => s.Split('|')).FirstOrDefault(f => f[0] == "QRD");
                    if (qrd == null || qrd.Length < 10) { Console.WriteLine("Not a query (no QRD-9); closing."); return; }
                    string[] kinds = qrd[9].Split('~');
                    bool keepGoing = qrd[3] == "D";
                    bool first = true;
                    do
                    {
                        foreach (string kind in kinds)
                        {
                            string msg = kind == "103" ? (first ? PatientMessage() : null) : MeasurementMessage(kind);
                            if (msg == null) continue;
                            byte[] b = Latin1.GetBytes(BOM + msg + EOM);
                            ns.Write(b, 0, b.Length);
                            Console.WriteLine("Sent MSH-10 " + kind);
                        }
                        first = false;
                    } while (keepGoing && !WaitForClose(client, Interval * 1000));
                    if (keepGoing) Console.WriteLine("Client closed the connection.");
                }
            }
            catch (Exception ex) { Console.WriteLine("Connection ended: " + ex.Message); }
        }

        // Waits the interval; true when the client has closed its side.
        static bool WaitForClose(TcpClient client, int ms)
        {
            Socket s = client.Client;
            if (!s.Poll(ms * 1000, SelectMode.SelectRead)) return false;
            return s.Available == 0;
        }

        static string ReadFrame(NetworkStream ns)
        {
            var sb = new StringBuilder();
            byte[] buf = new byte[4096];
            while (true)
            {
                string s = sb.ToString();
                int end = s.IndexOf(EOM, StringComparison.Ordinal);
                if (end >= 0) return s.Substring(s.IndexOf(BOM) + 1, end - s.IndexOf(BOM) - 1);
                int n = ns.Read(buf, 0, buf.Length);
                if (n == 0) return null;
                sb.Append(Latin1.GetString(buf, 0, n));
            }
        }

        static string Msh(string controlId) =>
            "MSH|^~\\&|MindRay|Monitor|||" + DateTime.Now.ToString("yyyyMMddHHmmss") + "||ORU^R01|" + controlId + "|P|2.3.1\r";

        static string P(int i) => Patient[i] ?? "";

        static string PatientMessage() =>
            Msh("103") +
            "PID|1||" + P(0) + "||" + P(1) + "^" + P(2) + "||" + P(3) + "|" + P(4) + "\r" +
            "PV1|1|I\r" +
            "OBX|1|ST|2301^PatientID||" + P(0) + "||||||F\r";

        static string MeasurementMessage(string kind)
        {
            var rows = Readings.Where(r => r[0] == kind).ToList();
            if (rows.Count == 0) return null;
            string ts = DateTime.Now.ToString("yyyyMMddHHmmss");
            var sb = new StringBuilder(Msh(kind));
            for (int i = 0; i < rows.Count; i++)
                sb.Append("OBX|" + (i + 1) + "|NM|" + (i + 1) + "^" + rows[i][1] + "||" + rows[i][2] + "||||||F|||" + ts + "\r");
            return sb.ToString();
        }
    }
}
