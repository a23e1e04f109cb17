// Stand-in for the IPC listener program that receives call-stack frames from PridaDex
// (Ipc/TcpSender): accepts on localhost:31415, deserializes each connection's BinaryFormatter
// Dictionary<string, string> and prints its keys and values, one "key=value" line each, followed
// by an empty line. Build: mcs -out:Listener.exe Listener.cs   Start: mono Listener.exe
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Runtime.Serialization.Formatters.Binary;

class Listener
{
	static void Main()
	{
		TcpListener listener = new TcpListener(IPAddress.Loopback, 31415);
		listener.Start();
		Console.WriteLine("listening on localhost:31415");
		while (true)
		{
			using (TcpClient client = listener.AcceptTcpClient())
			using (NetworkStream stream = client.GetStream())
			{
				try
				{
					Dictionary<string, string> dict = (Dictionary<string, string>)new BinaryFormatter().Deserialize(stream);
					foreach (KeyValuePair<string, string> pair in dict)
						Console.WriteLine(pair.Key + "=" + pair.Value);
				}
				catch (Exception e)
				{
					Console.WriteLine("error: " + e.Message);
				}
				Console.WriteLine();
			}
		}
	}
}
