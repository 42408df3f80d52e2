// Stand-in for the ActiveUp.Mail POP3 client, which no package registry serves: only the members that
// ZalteRexWebBugByEmail's MailProcessor and BugByEmailModule call. It speaks POP3 (RFC 1939) over TCP to the server named in
// the BugByEmail settings ("host" on port 110, or "host:port").
namespace ActiveUp.Mail.Common
{
    using System;
    using System.Text;

    public delegate void ConnectedEventHandler(object sender, ConnectedEventArgs e);
    public delegate void DisconnectedEventHandler(object sender, DisconnectedEventArgs e);
    public class ConnectedEventArgs : EventArgs { }
    public class DisconnectedEventArgs : EventArgs { }

    public static class LicenseInfo
    {
        public static string License;
    }

    public class Address
    {
        public Address(string merged) { Merged = merged; }
        public string Merged { get; private set; }
    }

    public class MessageBody
    {
        public MessageBody(string text) { Text = text; }
        public string Text { get; private set; }
    }

    public class Message
    {
        public Address From { get; private set; }
        public string Subject { get; private set; }
        public MessageBody BodyText { get; private set; }

        // Splits an RFC 5322 message into its unfolded headers and its body.
        public static Message Parse(string raw)
        {
            // This stub does no MIME decoding. A multipart or transfer-encoded body comes back as
            // raw text, and encoded-word headers stay encoded. ActiveUp.Mail's parser decodes both
            // into readable parts.
            string[] parts = raw.Replace("\r\n", "\n").Split(new[] { "\n\n" }, 2, StringSplitOptions.None);
            string headers = parts[0].Replace("\n ", " ").Replace("\n\t", " ");
            Message m = new Message { From = new Address(""), Subject = "" };
            foreach (string line in headers.Split('\n'))
            {
                int colon = line.IndexOf(':');
                if (colon <= 0) continue;
                string name = line.Substring(0, colon).Trim().ToLowerInvariant(), value = line.Substring(colon + 1).Trim();
                if (name == "from") m.From = new Address(value);
                else if (name == "subject") m.Subject = value;
            }
            string body = parts.Length > 1 ? parts[1] : "";
            m.BodyText = new MessageBody(body.Replace("\n", Environment.NewLine).TrimEnd());
            return m;
        }
    }
}

namespace ActiveUp.Mail.Pop3
{
    using System;
    using System.IO;
    using System.Net.Sockets;
    using System.Text;
    using ActiveUp.Mail.Common;

    public class Pop3Client
    {
        private TcpClient tcp;
        private StreamReader reader;
        private StreamWriter writer;
        private int messageCount;

        public event ConnectedEventHandler Connected;
        public event DisconnectedEventHandler Disconnected;

        public string Connect(string server, string user, string password)
        {
            string host = server;
            int port = 110, colon = server.LastIndexOf(':');
            if (colon > 0) { host = server.Substring(0, colon); port = int.Parse(server.Substring(colon + 1)); }
            tcp = new TcpClient(host, port);
            NetworkStream stream = tcp.GetStream();
            reader = new StreamReader(stream, Encoding.GetEncoding("ISO-8859-1"));
            writer = new StreamWriter(stream, Encoding.GetEncoding("ISO-8859-1")) { NewLine = "\r\n", AutoFlush = true };
            Expect(reader.ReadLine());
            Command("USER " + user);
            string response = Command("PASS " + password);
            messageCount = int.Parse(Command("STAT").Split(' ')[1]);
            if (Connected != null) Connected(this, new ConnectedEventArgs());
            return response;
        }

        // The count at login: messages marked for deletion keep their numbers until QUIT.
        public int MessageCount
        {
            get { return messageCount; }
        }

        public Message RetrieveMessageObject(int index, bool deleteMessage)
        {
            Command("RETR " + index);
            StringBuilder raw = new StringBuilder();
            for (string line = reader.ReadLine(); line != "."; line = reader.ReadLine())
                raw.Append(line.StartsWith("..") ? line.Substring(1) : line).Append("\r\n");
            if (deleteMessage) DeleteMessage(index);
            return Message.Parse(raw.ToString());
        }

        public void DeleteMessage(int index)
        {
            Command("DELE " + index);
        }

        public void Disconnect()
        {
            if (tcp == null) return;
            try { Command("QUIT"); }
            finally
            {
                tcp.Close();
                tcp = null;
                if (Disconnected != null) Disconnected(this, new DisconnectedEventArgs());
            }
        }

        private string Command(string text)
        {
            writer.WriteLine(text);
            return Expect(reader.ReadLine());
        }

        private static string Expect(string response)
        {
            if (response == null || !response.StartsWith("+OK"))
                throw new IOException("POP3 server answered: " + response);
            return response;
        }
    }
}
