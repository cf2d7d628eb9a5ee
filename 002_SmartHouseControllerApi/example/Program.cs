/*
 * Connects through the shared SmartHouseControllerApiClass instance, prints the controller clock,
 * sets the EM24 counter and analog address ranges from the two address arguments, reads and resets
 * the counter at the first address, and creates an FTP account from the last two arguments.
 */
using System;
using SmartHouseControllerApi;

namespace SmartHouseControllerApi.Example
{
	// Reads the EM24 meters through the controller and sets up an FTP account.
	// Usage: SmartHouseControllerApi.Example <first address> <last address> <ftp user> <ftp password>
	public static class Program
	{
		public static int Main(string[] args)
		{
			if (args.Length != 4)
			{
				Console.WriteLine("Usage: SmartHouseControllerApi.Example <first address> <last address> <ftp user> <ftp password>");
				return 2;
			}
			// int.Parse throws on a non-numeric address, so bad input ends the run with an
			// exception rather than exit code 2.
			int first = int.Parse(args[0]), last = int.Parse(args[1]);
			SmartHouseControllerApiClass api = SmartHouseControllerApiClass.Instance;
			bool failed = false;
			api.ConnectionErrorEvent += (s, e) => failed = true;
			api.CreateConnection();
			// Only an error raised during CreateConnection stops the run here; one raised by a
			// later command just sets the flag and turns the final exit code into 1.
			if (failed)
			{
				Console.WriteLine("No controller at 127.0.0.1:30005");
				return 1;
			}
			Console.WriteLine("Controller time: " + api.GetControllerSystemTime_CMD());
			Console.WriteLine("Counters in range: " + api.EM24_SetCounterAddressRange_CMD(first, last));
			Console.WriteLine("Analog values in range: " + api.EM24_SetAnalogAddressRange_CMD(first, last));
			Console.WriteLine("Counter " + first + ": " + api.EM24_GetCounterValue_CMD(first));
			Console.WriteLine("Analog value " + first + ": " + api.EM24_GetAnalogValue_CMD(first));
			Console.WriteLine("Counter " + first + " after reset: " + api.EM24_ResetCounter(first));
			Console.WriteLine("FTP account " + args[2] + " set up: " + api.FTP_Server_SetupUserAccount(args[2], args[3]));
			api.CloseConnection();
			return failed ? 1 : 0;
		}
	}
}
