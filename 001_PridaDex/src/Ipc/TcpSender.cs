/*
 * Sends one source-location record to a listener on localhost port 31415, opening a new connection
 * for each call and closing it through the using blocks once BinaryFormatter has written the
 * dictionary.
 */
using System.Collections.Generic;
using System.Net.Sockets;
using System.Runtime.Serialization.Formatters.Binary;

namespace PridaDex.Ipc
{
  public static class TcpSender
  {
    public static void SendMessage(string compileFile, string unitName, string className, string procName, int line, int offset)
    {
      using (TcpClient client = new TcpClient("localhost", 31415))
      using (NetworkStream stream = client.GetStream())
      {
        Dictionary<string, string> dict = new Dictionary<string, string>();
        dict.Add("compileFile", compileFile);
        dict.Add("unitName", unitName);
        dict.Add("className", className);
        dict.Add("procName", procName);
        // The numbers are sent as strings so that every entry fits the string-to-string
        // dictionary.
        dict.Add("line", line.ToString());
        dict.Add("offset", offset.ToString());
        new BinaryFormatter().Serialize(stream, dict);
      }
    }
  }
}
