/*
 * Sends one HL7 message to a networked device over TCP and reports whether the device accepted it.
 * MindrayHL7Connect frames the text for transport, connects through ConnectSocket, reads a single
 * reply and treats an application-accept acknowledgement as success. Any failure along the way
 * becomes false. GetIPAddress reads the stored device address from the database.
 */
using System;
using System.Data;
using OpenDentBusiness;
using System.Net;
using System.Windows.Forms;
using System.Net.Sockets;
using System.Text;

namespace Anesthesia {
    class MindRayConnector {
        public static bool MindrayHL7Connect(String IPAddress, int port, String hl7message) {
            try {
                // This is Minimal Lower Layer Protocol framing: a vertical tab (0x0B) goes before
                // the message, and a file separator (0x1C) and a carriage return (0x0D) go after
                // it.
                String message = (Convert.ToChar(0x0b)).ToString() +
                                 hl7message +
                                 (Convert.ToChar(0x1c)).ToString() +
                                 (Convert.ToChar(0x0d)).ToString();
                Byte[] sendBytes = Encoding.ASCII.GetBytes(message);
                // Only one Receive of at most 256 bytes is made, so a longer or split reply is
                // judged on the part that was read.
                Byte[] bytesReceived = new Byte[256];
                Socket socket = ConnectSocket(IPAddress, port);
                if (socket == null)
                    return false;
                socket.Send(sendBytes, sendBytes.Length, 0);
                int bytes = 0;
                // If no reply arrives within 3000 ms, Receive throws and the catch returns false.
                socket.ReceiveTimeout = 3000;
                bytes = socket.Receive(bytesReceived, bytesReceived.Length, 0);
                String reply = Encoding.ASCII.GetString(bytesReceived, 0, bytes);
                socket.Close();
                // MSA|AA is the HL7 application-accept acknowledgement, and any other reply, such
                // as an error or reject code, returns false.
                if (reply.Contains("MSA|AA")) {
                    return true;
                }
                else {
                    return false;
                }
            }
            catch (Exception) {
                return false;
            }
        }

        /// <summary>
        /// Tries each address DNS returns for the host in order and returns the first socket that
        /// connects, or null if none does. A DNS failure throws to the caller.
        /// </summary>
        private static Socket ConnectSocket(string server, int port) {
            Socket s = null;
            IPHostEntry hostEntry = null;
            // Get host related information.
            hostEntry = Dns.GetHostEntry(server);
            // Loop through the AddressList to obtain the supported AddressFamily. This is to avoid  
            // an exception that occurs when the host IP Address is not compatible with the address family (typical in the IPv6 case).  
            foreach (IPAddress address in hostEntry.AddressList) {
                IPEndPoint ipe = new IPEndPoint(address, port);
                Socket tempSocket =
                new Socket(ipe.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
                try {
                    tempSocket.DontFragment = true;
                    tempSocket.Connect(ipe);
                }
                catch {
                }

                if (tempSocket.Connected) {
                    s = tempSocket;
                    break;
                }
                else {
                    continue;
                }
            }
            return s;
        }

        public static string GetIPAddress() {
            // Looks up the address by the fixed VSMName in the query, and the result is whatever
            // GetScalar returns for that row.
            string query = "SELECT IPAddress FROM anesthvsmdata WHERE VSMName = 'Mindray Passport'";
            return DataCore.GetScalar(query);
        }

    }//end of class
}//end of namespace
