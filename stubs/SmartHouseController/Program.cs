// Stand-in for the SmartHouse controller, a device that is not rebuilt here. It plays the
// controller's side of the protocol that SmartHouseControllerApiClass speaks on 127.0.0.1:30005:
// each command is its code as a little-endian UInt32, then its arguments, then one reply. It keeps
// the state that is set and answers it back, and prints one line for each command it receives.
//
// Usage: SmartHouseController [state file]
// The optional state file gives the initial state, one item a line ('#' starts a comment):
//   value   <function> <number> <integer>           operating value (command 24)
//   output  <function> <number> <0|1>               virtual output (command 22)
//   param   <function> <number> <index> <integer>   parameter value (commands 20, 21)
//   string  <function> <number> <index> <text>      parameter string, the rest of the line (50, 51)
//   counter <address> <integer>                     EM24 counter value (commands 25, 27)
//   analog  <address> <integer>                     EM24 analog value (command 26)
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace SmartHouseController
{
	public static class Program
	{
		static readonly object Sync = new object();
		static readonly Dictionary<string, int> Values = new Dictionary<string, int>();
		static readonly Dictionary<string, bool> Outputs = new Dictionary<string, bool>();
		static readonly Dictionary<string, bool> Inputs = new Dictionary<string, bool>();
		static readonly Dictionary<string, int> Parameters = new Dictionary<string, int>();
		static readonly Dictionary<string, string> Strings = new Dictionary<string, string>();
		static readonly Dictionary<uint, int> Counters = new Dictionary<uint, int>();
		static readonly Dictionary<uint, int> Analogs = new Dictionary<uint, int>();
		static readonly Dictionary<string, string> FtpAccounts = new Dictionary<string, string>();
		static uint CounterMin, CounterMax, AnalogMin, AnalogMax;

		public static void Main(string[] args)
		{
			if (args.Length > 0)
				LoadState(args[0]);
			TcpListener listener = new TcpListener(IPAddress.Loopback, 30005);
			listener.Start();
			Log("Listening on 127.0.0.1:30005");
			while (true)
			{
				TcpClient client = listener.AcceptTcpClient();
				new Thread(() => Serve(client)) { IsBackground = true }.Start();
			}
		}

		static void LoadState(string path)
		{
			foreach (string line in File.ReadAllLines(path))
			{
				string[] f = line.Trim().Split(new[] { ' ', '\t' }, 5, StringSplitOptions.RemoveEmptyEntries);
				if (f.Length == 0 || f[0].StartsWith("#"))
					continue;
				switch (f[0])
				{
					case "value": Values[Key(f[1], f[2])] = int.Parse(f[3]); break;
					case "output": Outputs[Key(f[1], f[2])] = f[3] == "1"; break;
					case "param": Parameters[Key(f[1], f[2], f[3])] = int.Parse(f[4]); break;
					case "string": Strings[Key(f[1], f[2], f[3])] = f.Length > 4 ? f[4] : ""; break;
					case "counter": Counters[uint.Parse(f[1])] = int.Parse(f[2]); break;
					case "analog": Analogs[uint.Parse(f[1])] = int.Parse(f[2]); break;
					default: throw new FormatException("Unknown state line: " + line);
				}
			}
		}

		static string Key(params object[] parts)
		{
			return string.Join(".", parts);
		}

		static T Get<T>(Dictionary<string, T> map, string key)
		{
			T value;
			return map.TryGetValue(key, out value) ? value : default(T);
		}

		static void Log(string line)
		{
			lock (Sync)
			{
				Console.WriteLine(line);
				Console.Out.Flush();
			}
		}

		static void Serve(TcpClient client)
		{
			Log("Connection opened");
			try
			{
				using (client)
				using (BinaryReader r = new BinaryReader(client.GetStream()))
				using (BinaryWriter w = new BinaryWriter(client.GetStream()))
				{
					while (Answer(r.ReadUInt32(), r, w))
						w.Flush();
					w.Flush();
				}
			}
			catch (IOException)
			{
			}
			Log("Connection closed");
		}

		// Reads one command's arguments, answers it, and returns false when the connection ends.
		static bool Answer(uint command, BinaryReader r, BinaryWriter w)
		{
			switch (command)
			{
				case 1:
					Log("CloseConnection");
					w.Write(true);
					return false;
				case 2:
				{
					DateTime now = DateTime.Now;
					Log("GetCtrlSystemTime");
					foreach (int part in new[] { now.Year, now.Month, (int)now.DayOfWeek, now.Day, now.Hour, now.Minute, now.Second, now.Millisecond })
						w.Write(part);
					return true;
				}
				case 20:
				{
					string key = Key(r.ReadUInt32(), r.ReadUInt32(), r.ReadUInt32());
					Log("GetParamValue " + key);
					lock (Sync) w.Write(Get(Parameters, key));
					return true;
				}
				case 21:
				{
					string key = Key(r.ReadUInt32(), r.ReadUInt32(), r.ReadUInt32());
					int value = r.ReadInt32();
					Log("SetParamValue " + key + " = " + value);
					lock (Sync) Parameters[key] = value;
					w.Write(true);
					return true;
				}
				case 22:
				{
					string key = Key(r.ReadUInt32(), r.ReadUInt32());
					Log("GetFunctionVirtualOutput " + key);
					lock (Sync) w.Write(Get(Outputs, key));
					return true;
				}
				case 23:
				{
					string key = Key(r.ReadUInt32(), r.ReadUInt32());
					bool state = r.ReadBoolean();
					Log("SetFunctionInput " + key + " = " + state);
					lock (Sync)
					{
						// A rising edge on input N toggles virtual output N.
						if (state && !Get(Inputs, key))
							Outputs[key] = !Get(Outputs, key);
						Inputs[key] = state;
					}
					w.Write(true);
					return true;
				}
				case 24:
				{
					string key = Key(r.ReadUInt32(), r.ReadUInt32());
					Log("GetFunctionValues " + key);
					lock (Sync) w.Write(Get(Values, key));
					return true;
				}
				case 25:
				case 26:
				{
					uint address = r.ReadUInt32();
					r.ReadUInt32();
					Dictionary<uint, int> map = command == 25 ? Counters : Analogs;
					Log((command == 25 ? "EM24GetCounterValues " : "EM24GetAnalogValues ") + address);
					int value;
					lock (Sync) map.TryGetValue(address, out value);
					w.Write(value);
					return true;
				}
				case 27:
				{
					uint address = r.ReadUInt32();
					Log("EM24ResetCounter " + address);
					lock (Sync) Counters[address] = 0;
					w.Write(0);
					return true;
				}
				case 28:
				{
					string user = r.ReadString();
					string password = r.ReadString();
					Log("FTPCreateUserAccount " + user + " " + password);
					lock (Sync) FtpAccounts[user] = password;
					w.Write(true);
					return true;
				}
				case 29:
				case 30:
				{
					uint min = r.ReadUInt32(), max = r.ReadUInt32();
					Log((command == 29 ? "EM24SetCounterNumber " : "EM24SetAnalogNumber ") + min + " " + max);
					lock (Sync)
					{
						if (command == 29) { CounterMin = min; CounterMax = max; }
						else { AnalogMin = min; AnalogMax = max; }
					}
					w.Write((int)(max - min + 1));
					return true;
				}
				case 50:
				{
					string key = Key(r.ReadUInt32(), r.ReadUInt32(), r.ReadUInt32());
					string value = r.ReadString();
					Log("SetParamString " + key + " = " + value);
					lock (Sync) Strings[key] = value;
					w.Write(true);
					return true;
				}
				case 51:
				{
					string key = Key(r.ReadUInt32(), r.ReadUInt32(), r.ReadUInt32());
					Log("GetParamString " + key);
					lock (Sync) w.Write(Get(Strings, key) ?? "");
					return true;
				}
				default:
					Log("Unknown command " + command + ": connection closed");
					return false;
			}
		}
	}
}
