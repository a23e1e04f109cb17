/*
 * Finds a domain's mail servers by sending hand-built DNS MX queries over UDP to the DNS servers
 * set on the local network interfaces, then parsing the answer section of a reply whose ID matches
 * the query. GetMXServersFromEmail tries each DNS server up to three times, with a longer receive
 * timeout on each try, and stops at the first non-empty result. CreateMXQuery builds the request.
 * GetMXRecords walks the reply using GetDomain and GetMXRecord, which share a moving index, and
 * returns host names sorted by ascending preference. If no server gives a usable answer, the
 * result is an empty array.
 */
namespace PridaDex
{
  using System;
  using System.Collections.Generic;
  using System.Text;
  using System.Net;
  using System.Net.NetworkInformation;
  using System.Net.Sockets;
  using System.IO;
  using System.Security.Cryptography;

  /// <summary>
  /// Gets the SMTP server address from MX DNS record
  /// </summary>
  internal class MailServerNameResolver
  {
    /// <summary>
    /// Pairs a parsed MX preference with its host name so the list can be sorted.
    /// </summary>
    private struct MailServer
    {
      public readonly int Preference;
      public readonly string Server;

      public MailServer(int preference, string server)
      {
        Preference = preference;
        Server = server;
      }
    }

    /// <summary>
    /// Built on the first parse and then reused; a lower preference sorts first.
    /// </summary>
    private static Comparison<MailServer> preferenceComparison;
    private static readonly RandomNumberGenerator rng = RandomNumberGenerator.Create();

    public string[] GetMXServersFromEmail(string email, int timeout)
    {
      // Example: timeout 3000 gives (3000+150)/3 = 1050 ms, so the three tries wait 1050, 1150 and
      // 1250 ms.
      timeout = (timeout + 150) / 3;
      // The domain is everything after the first '@'; with no '@', IndexOf gives -1 and the whole
      // string is used.
      string domain = email.Substring(email.IndexOf('@') + 1);
      List<IPAddress> dnsServers = GetDnsList();
      string[] servers = new string[0];

      for (int j = 0; j < dnsServers.Count && servers.Length == 0; j++)
      {
        int i = 0;
        do
        {
          using (Socket sock = new Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp))
          {
            sock.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, timeout + i * 100);
            IPEndPoint dns = new IPEndPoint(dnsServers[j], 53);
            byte[] query = CreateMXQuery(domain);
            byte[] response = new byte[512];
            try
            {
              // A server this socket cannot reach (an IPv6 address) fails this try only.
              sock.SendTo(query, query.Length, SocketFlags.None, dns);
              sock.Receive(response);
              // Only a reply that echoes this query's random two-byte ID is parsed.
              if (response[0] == query[0] && response[1] == query[1])
                servers = GetMXRecords(response);
            }
            catch
            { }
            finally
            {
              // Kept in finally so a failed or timed-out try still counts toward the limit of
              // three.
              i++;
            }
          }
        }
        while (i < 3 && servers.Length == 0);
      }
      return servers;
    }

    private string[] GetMXRecords(byte[] response)
    {
      List<MailServer> servers = new List<MailServer>();
      // Skips the 12-byte header, reads the question name, then passes its 2-byte QTYPE and 2-byte
      // QCLASS.
      int idx = 12;
      GetDomain(response, ref idx); idx += 4;
      // Reads the first answer's name and passes its TYPE and CLASS; the loop below starts at the
      // TTL.
      GetDomain(response, ref idx); idx += 4;
      // ANCOUNT, taken from header bytes 6 and 7 as a big-endian number.
      int answers = response[6] * 256 + response[7];
      for (int i = 0; i < answers; i++)
      {
        idx += 4;
        int length = response[idx] * 256 + response[idx + 1];
        string server = "";
        int preference = GetMXRecord(response, idx, ref server);
        if (server != "") servers.Add(new MailServer(preference, server));
        idx += length + 2;
        GetDomain(response, ref idx);

        idx += 4;
      }

      // Sort by priority
      if (preferenceComparison == null)
        preferenceComparison = delegate(MailServer x, MailServer y) { return x.Preference - y.Preference; };

      servers.Sort(preferenceComparison);

      string[] list = new string[servers.Count];
      for (int i = 0; i < servers.Count; i++) list[i] = servers[i].Server;

      return list;
    }

    private byte[] CreateMXQuery(string domainName)
    {
      byte[] query;
      using (MemoryStream stream = new MemoryStream())
      {
        // ID
        byte[] id = new byte[2];
        // The random ID lets GetMXServersFromEmail match the reply to this query.
        rng.GetBytes(id);
        stream.Write(id, 0, 2);

        // Parameters
        stream.WriteByte(0x01); // QUERY, RD
        stream.WriteByte(0x00); // -

        // Entries 
        stream.WriteByte(0x00); stream.WriteByte(0x01); // QDCOUNT
        
        // Others
        stream.WriteByte(0x00); stream.WriteByte(0x00); // ANCOUNT
        stream.WriteByte(0x00); stream.WriteByte(0x00); // NSCOUNT
        stream.WriteByte(0x00); stream.WriteByte(0x00); // ARCOUNT

        // Query
        string[] parts = domainName.Split('.');
        // Each label is written as a length byte followed by its ASCII bytes, so "a.bc" becomes 1
        // 'a' 2 'b' 'c', closed by the zero byte below.
        for (int i = 0; i < parts.Length; i++)
        {
          byte[] buf = Encoding.ASCII.GetBytes(parts[i]);
          stream.WriteByte((byte)buf.Length);
          stream.Write(buf, 0, buf.Length);
        }
        // QNAME terminated with a zero-length label
        stream.WriteByte(0x00);

        // QTYPE - MX
        stream.WriteByte(0x00); stream.WriteByte(0x0f);
        // QCLASS - IN
        stream.WriteByte(0x00); stream.WriteByte(0x01);

        query = stream.ToArray();
      }

      return query;
    }

    private List<IPAddress> GetDnsList()
    {
      // Keying by text means a DNS server listed on several interfaces is queried only once.
      Dictionary<string, IPAddress> dnsServers = new Dictionary<string, IPAddress>();
      foreach (NetworkInterface ni in NetworkInterface.GetAllNetworkInterfaces())
      {
        foreach (IPAddress dns in ni.GetIPProperties().DnsAddresses)
          dnsServers[dns.ToString()] = dns;
      }
      return new List<IPAddress>(dnsServers.Values);
    }

    private int GetMXRecord(byte[] response, int idx, ref string server)
    {
      int pref = 0;
      // A zero length means no preference or name follows, so the server stays empty.
      int length = response[idx] * 256 + response[idx + 1]; idx += 2; // Data length, big-endian
      if (length == 0)
        server = "";
      else
      {
        pref = response[idx] * 256 + response[idx + 1]; idx += 2;
        server = GetDomain(response, ref idx);
      }
      return pref;
    }

    private string GetDomain(byte[] response, ref int idx)
    {
      // The start is the name's own position, so any pointer inside this name must point before
      // it.
      return GetDomain(response, ref idx, idx);
    }

    private string GetDomain(byte[] response, ref int idx, int start)
    {
      string domain = "";
      while (response[idx] != 0)
      {
        // Bytes 0xC0 0x0C, for example, give link 12, the question name that follows the header.
        if ((response[idx] & 0xC0) == 0xC0) // If the first two bits are set, it's a compression pointer
        {
          // Construct our 14 bits of displacement by turning off the first two bits
          // and then pushing the first part over by 8 bits and adding the second part
          int link = (response[idx] * 256 + response[idx + 1]) & 0x3FFF;

          // A compression pointer always refers to a name written earlier in the message
          if (link >= start)
            throw new InvalidDataException("Invalid compression pointer in DNS response");

          // Now pull that domain name (recursively if necessary)
          idx += 2;
          // The name at the pointer ends this name. Each recursive call starts below the last one,
          // so pointers cannot loop, and idx has already moved past the two pointer bytes.
          return domain + (domain == "" ? "" : ".") + GetDomain(response, ref link, link);
        }
        else
        {
          // Otherwise just copy it
          byte[] part = new byte[response[idx]];
          // Stops a label length byte from reading past the end of the buffer.
          if (idx + 1 + part.Length > response.Length)
            throw new InvalidDataException("Truncated label in DNS response");
          Array.Copy(response, idx + 1, part, 0, part.Length);
          domain += (domain != "" ? "." : "") + Encoding.ASCII.GetString(part);
          idx += 1 + part.Length;
        }
      }

      // Skip past the 0
      idx++;
      return domain;
    }
  }
}
