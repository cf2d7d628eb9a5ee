/*
 * Client for a controller reached over TCP, speaking a binary request/reply protocol. Each command
 * writes a UInt32 command code and its arguments through BinaryWriter, then blocks reading a typed
 * reply through BinaryReader. Callers get the shared object from Instance and must call
 * CreateConnection first, because only that method creates the writer and reader. No failure is
 * thrown to the caller: each method catches it, raises ConnectionErrorEvent and returns a default
 * value. The parameter and function-state commands arm a one-shot 3000 ms timer, whose callback
 * closes the reader, writer, stream and client when no reply has arrived.
 */
using System;
using System.Net.Sockets;
using System.IO;
using System.Threading;


namespace SmartHouseControllerApi
{

	//API Class
	public class SmartHouseControllerApiClass
	{
		/// <summary>
		/// Replaced on each CreateConnection and set to null by CloseConnection and by the timeout
		/// callback.
		/// </summary>
		private TcpClient 		m_SmartHouseApiClient;
		private NetworkStream 	m_ApiStream;
		/// <summary>
		/// The writer and reader exist only after a successful connect and are null before that and
		/// after a close or timeout. Command methods use them unchecked, so a
		/// NullReferenceException there is caught and reported as a connection error.
		/// </summary>
		private BinaryWriter 	m_ApiBinWriter;
		private BinaryReader 	m_ApiBinReader;
		/// <summary>
		/// No member of this class changes the endpoint, so every connection goes to this address
		/// and port.
		/// </summary>
		private int m_ApiPortNumber = 30005;
		private string m_ApiAddress = "127.0.0.1";
		/// <summary>
		/// Volatile so that a thread reading Instance sees the fully constructed object published
		/// inside the lock.
		/// </summary>
		private static volatile SmartHouseControllerApiClass m_instance = null;
		private static object m_syncObj = new object();

		/// <summary>
		/// Only the Get/Set parameter and function-state commands arm the timer; the time, close,
		/// EM24 and FTP commands wait for their reply with no limit.
		/// </summary>
		private const int 	TIMEOUTTIME = 3000; //time in ms waiting for a response message after a command has been issued
		/// <summary>
		/// Created disarmed; Change(TIMEOUTTIME, Infinite) makes it fire once, and Change(Infinite,
		/// Infinite) disarms it again.
		/// </summary>
		private Timer 		m_comm_timeout;     //communication time out timer

		//Commands implemented in current version of API
		private enum APIProtocolCommands {
			CloseConnection 		= 1,
			GetCtrlSystemTime 		= 2, 
			UploadConfigFile		= 3,
			DownloadConfigFiles 	= 4,
			GetParamValue 			= 20,
			SetParamValue  			= 21,
			GetFunctionVirtualOutput= 22,
			SetFunctionInput		= 23,
			GetFunctionValues  		= 24,
			EM24GetCounterValues 	= 25,
			EM24GetAnalogValues 	= 26,
			EM24ResetCounter 		= 27,
			FTPCreateUserAccount 	= 28,
			EM24SetCounterNumber 	= 29,
			EM24SetAnalogNumber 	= 30,
			SetParamString			= 50,
			GetParamString			= 51,
		};

		//events
		public event EventHandler ConnectedToControllerEvent;
		/// <summary>
		/// Can be raised on a thread-pool thread when the timeout callback fires, not only on the
		/// caller's thread.
		/// </summary>
		public event EventHandler ConnectionErrorEvent;

		public SmartHouseControllerApiClass ()
		{
			//one communication time out timer, armed by each command that waits for a response
			m_comm_timeout = new Timer(ComunicationTimeout, null, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite);
		}

		public static SmartHouseControllerApiClass Instance
		{
			get
			{
				// The lock makes the null check and the creation a single step, so concurrent
				// first calls create only one instance.
				lock (m_syncObj)
				{
					if (m_instance == null)
					{
						m_instance = new SmartHouseControllerApiClass();
					}
				}
				return m_instance;
			}
		}

		#region general API methods

		/// <summary>
		/// Connect blocks until it succeeds or throws. On any exception the new client is closed
		/// and the error event is raised instead of the connected event.
		/// </summary>
		public void CreateConnection()
		{
			//Connect to Smarthome Master
			try
			{
				//a previous client, connected or not, is closed before a new one is made
				if (m_SmartHouseApiClient != null)
				{
					m_SmartHouseApiClient.Close();
				}
				m_SmartHouseApiClient = new TcpClient();
				m_SmartHouseApiClient.Connect(m_ApiAddress, m_ApiPortNumber);

				if (m_SmartHouseApiClient.Client.Connected == true)
				{
					m_ApiStream         = m_SmartHouseApiClient.GetStream();
					m_ApiBinWriter      = new BinaryWriter(m_ApiStream);
					m_ApiBinReader      = new BinaryReader(m_ApiStream);

					RaiseConnectedToControllerEvent ();
				}
			}
			catch
			{
				if (m_SmartHouseApiClient != null)
				{
					m_SmartHouseApiClient.Close();
				}
				RaiseConnectionErrorEvent ();
			}
		}

		public void CloseConnection()
		{
			//Disconnect from SmartHome Master
			try
			{				
				// Throws if called before CreateConnection, after a failed CreateConnection has
				// closed the client or after a timeout has nulled it; the catch then raises an
				// error event and none of the remaining closes run.
				if (m_SmartHouseApiClient.Client.Connected == true)
				{
					// Waits for the controller's boolean reply with no timeout before the local
					// objects are closed.
					CloseConnection_CMD();
				}

				// The objects are closed from reader down to client, and each field is nulled so
				// that later checks see them as gone.
				if (m_ApiBinReader != null)
				{
					m_ApiBinReader.Close();
					m_ApiBinReader = null;
				}

				if (m_ApiBinWriter != null)
				{
					m_ApiBinWriter.Close();
					m_ApiBinWriter = null;
				}

				if (m_ApiStream != null)
				{
					m_ApiStream.Close();
					m_ApiStream = null;
				}

				if (m_SmartHouseApiClient != null)
				{
					m_SmartHouseApiClient.Close();
					m_SmartHouseApiClient = null;
				}
			}
			catch
			{
				RaiseConnectionErrorEvent ();
			}
		}
		#endregion

		#region event raising methods
		private void RaiseConnectedToControllerEvent()
		{
			if (ConnectedToControllerEvent != null)
			{
				ConnectedToControllerEvent(this, EventArgs.Empty);
			}
		}

		private void RaiseConnectionErrorEvent()
		{
			if (ConnectionErrorEvent != null)
			{
				ConnectionErrorEvent(this, EventArgs.Empty);
			}
		}		
		#endregion

		#region command methods
		/// <summary>
		/// Sends code 1 as a four-byte UInt32 and reads one byte as a bool, where any nonzero byte
		/// is true. Returns false on any failure.
		/// </summary>
		public bool CloseConnection_CMD()
		{
			bool returnvalue = false;

			try
			{
				m_ApiBinWriter.Write((UInt32)APIProtocolCommands.CloseConnection);

				returnvalue = m_ApiBinReader.ReadBoolean();
			}
			catch
			{
				returnvalue = false;
				RaiseConnectionErrorEvent ();
			}

			return returnvalue;
		}

		public DateTime GetControllerSystemTime_CMD()
		{
			// This sentinel (0001-01-01 01:01:01.001) is returned on any failure, so callers can
			// compare against it.
			DateTime returndatetime = new DateTime(1,1,1,1,1,1,1);

			int Y = 0,M = 0,D = 0,H = 0,Mn = 0,S = 0,MS = 0;

			try
			{
				m_ApiBinWriter.Write((UInt32)APIProtocolCommands.GetCtrlSystemTime);

				// The reply is eight Int32 values, 32 bytes in all: year, month, weekday, day,
				// hour, minute, second, millisecond.
				Y = m_ApiBinReader.ReadInt32();
				M = m_ApiBinReader.ReadInt32();
				m_ApiBinReader.ReadInt32 (); //weekday is not used here
				D = m_ApiBinReader.ReadInt32();
				H = m_ApiBinReader.ReadInt32();
				Mn = m_ApiBinReader.ReadInt32();
				S = m_ApiBinReader.ReadInt32();
				MS = m_ApiBinReader.ReadInt32();

				// Out-of-range fields, such as month 13, make the DateTime constructor throw; that
				// is caught and reported as a connection error, and the sentinel is returned.
				returndatetime = new DateTime(Y,M,D,H,Mn,S,MS);
			}
			catch
			{
				RaiseConnectionErrorEvent ();
			}

			return returndatetime;
		}



		/// <summary>
		/// The request is 16 bytes: code 20 followed by three UInt32 values. The return is -1 on
		/// failure, which cannot be told apart from a real value of -1.
		/// </summary>
		public int GetFunctionParameterValue_CMD(UInt32 FunctionId, UInt32 ParameterNr, UInt32 ParameterIndex)
		{
			int returnvalue = -1;

			try
			{
				//start comunication time out timer
				m_comm_timeout.Change(TIMEOUTTIME, System.Threading.Timeout.Infinite);

				m_ApiBinWriter.Write((UInt32)APIProtocolCommands.GetParamValue);
				m_ApiBinWriter.Write(FunctionId);
				m_ApiBinWriter.Write(ParameterNr);
				m_ApiBinWriter.Write(ParameterIndex);

				returnvalue = m_ApiBinReader.ReadInt32();
			}
			catch
			{
				RaiseConnectionErrorEvent ();
			}

			// Runs after the catch as well, so the timer is disarmed on both the success and the
			// failure path.
			m_comm_timeout.Change (System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite); // kill time out timer
			return returnvalue;
		}

		/// <summary>
		/// The request is 20 bytes: code 21, three UInt32 values and the new Int32 value. The
		/// result is the controller's boolean acknowledgement.
		/// </summary>
		public bool SetFunctionParameterValue_CMD(UInt32 FunctionId, UInt32 ParameterNr, UInt32 ParameterIndex, Int32 NewParameterValue)
		{
			bool returnvalue = false;

			try
			{
				//start comunication time out timer
				m_comm_timeout.Change(TIMEOUTTIME, System.Threading.Timeout.Infinite);

				m_ApiBinWriter.Write((UInt32)APIProtocolCommands.SetParamValue);
				m_ApiBinWriter.Write(FunctionId);
				m_ApiBinWriter.Write(ParameterNr);
				m_ApiBinWriter.Write(ParameterIndex);
				m_ApiBinWriter.Write(NewParameterValue);

				returnvalue = m_ApiBinReader.ReadBoolean();
			}
			catch
			{
				RaiseConnectionErrorEvent ();
			}

			m_comm_timeout.Change (System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite); // kill time out timer
			return returnvalue;
		}

		public bool SetFunctionParameterString_CMD(UInt32 FunctionId, UInt32 ParameterNr, UInt32 ParameterIndex, String NewParameterValue)
		{
			bool returnvalue = false;

			try
			{
				//start comunication time out timer
				m_comm_timeout.Change(TIMEOUTTIME, System.Threading.Timeout.Infinite);

				m_ApiBinWriter.Write((UInt32)APIProtocolCommands.SetParamString);
				m_ApiBinWriter.Write(FunctionId);
				m_ApiBinWriter.Write(ParameterNr);
				m_ApiBinWriter.Write(ParameterIndex);
				// BinaryWriter writes a 7-bit encoded length prefix and then the UTF-8 bytes; for
				// "abc" that is the byte 3 followed by three bytes. A null string throws, which is
				// caught and reported as a connection error.
				m_ApiBinWriter.Write(NewParameterValue);

				returnvalue = m_ApiBinReader.ReadBoolean();
			}
			catch
			{
				RaiseConnectionErrorEvent ();
			}

			m_comm_timeout.Change (System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite); // kill time out timer
			return returnvalue;
		}

		public string GetFunctionParameterString_CMD(UInt32 FunctionId, UInt32 ParameterNr, UInt32 ParameterIndex)
		{
			String returnvalue = "";

			try
			{
				//start comunication time out timer
				m_comm_timeout.Change(TIMEOUTTIME, System.Threading.Timeout.Infinite);

				m_ApiBinWriter.Write((UInt32)APIProtocolCommands.GetParamString);
				m_ApiBinWriter.Write(FunctionId);
				m_ApiBinWriter.Write(ParameterNr);
				m_ApiBinWriter.Write(ParameterIndex);

                // Expects the same length-prefixed format from the controller; returns "" on
                // failure.
                returnvalue = m_ApiBinReader.ReadString();
			}
			catch
			{
				RaiseConnectionErrorEvent ();
			}

			m_comm_timeout.Change (System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite); // kill time out timer
			return returnvalue;
		}

		//This method will force the connection between the controller and client to close if triggered by time out timer
		private void ComunicationTimeout(Object state)
		{
			m_comm_timeout.Change (System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite); // kill time out timer
			try
			{
				if (m_ApiBinReader != null)
				{
					m_ApiBinReader.Close();
					m_ApiBinReader = null;
				}

				if (m_ApiBinWriter != null)
				{
					m_ApiBinWriter.Close();
					m_ApiBinWriter = null;
				}

				if (m_ApiStream != null)
				{
					m_ApiStream.Close();
					m_ApiStream = null;
				}

				if (m_SmartHouseApiClient != null)
				{
					m_SmartHouseApiClient.Close();
					m_SmartHouseApiClient = null;
				}

				RaiseConnectionErrorEvent ();
			}
			catch
			{
				
			}

		}

		#endregion

		#region function state methods

		/// <summary>
		/// The request is 12 bytes: code 22, the function id and the virtual output number. The
		/// reply is one byte read as a bool.
		/// </summary>
		public bool GetFunctionVirtualOutput_CMD(UInt32 FunctionId, UInt32 VirtualOutputNr)
		{
			bool returnvalue = false;

			try
			{
				//start comunication time out timer
				m_comm_timeout.Change(TIMEOUTTIME, System.Threading.Timeout.Infinite);

				m_ApiBinWriter.Write((UInt32)APIProtocolCommands.GetFunctionVirtualOutput);
				m_ApiBinWriter.Write(FunctionId);
				m_ApiBinWriter.Write(VirtualOutputNr);

				returnvalue = m_ApiBinReader.ReadBoolean();
			}
			catch
			{
				RaiseConnectionErrorEvent ();
			}

			m_comm_timeout.Change (System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite); // kill time out timer
			return returnvalue;
		}

		public bool SetFunctionInput_CMD(UInt32 FunctionId, UInt32 FunctionInputNr, bool NewInputState)
		{
			bool returnvalue = false;

			try
			{
				//start comunication time out timer
				m_comm_timeout.Change(TIMEOUTTIME, System.Threading.Timeout.Infinite);

				m_ApiBinWriter.Write((UInt32)APIProtocolCommands.SetFunctionInput);
				m_ApiBinWriter.Write(FunctionId);
				m_ApiBinWriter.Write(FunctionInputNr);
				// BinaryWriter writes the bool as a single byte, 1 or 0.
				m_ApiBinWriter.Write(NewInputState);

				returnvalue = m_ApiBinReader.ReadBoolean();
			}
			catch
			{
				RaiseConnectionErrorEvent ();
			}

			m_comm_timeout.Change (System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite); // kill time out timer
			return returnvalue;
		}

		/// <summary>
		/// Uses the same framing as GetFunctionVirtualOutput_CMD with code 24, but reads an Int32
		/// reply. The return is -1 on failure.
		/// </summary>
		public int GetFunctionOperatingValue_CMD(UInt32 FunctionId, UInt32 FunctionValueNr)
		{
			int returnvalue = -1;

			try
			{
				//start comunication time out timer
				m_comm_timeout.Change(TIMEOUTTIME, System.Threading.Timeout.Infinite);

				m_ApiBinWriter.Write((UInt32)APIProtocolCommands.GetFunctionValues);
				m_ApiBinWriter.Write(FunctionId);
				m_ApiBinWriter.Write(FunctionValueNr);

				returnvalue = m_ApiBinReader.ReadInt32();
			}
			catch
			{
				RaiseConnectionErrorEvent ();
			}

			m_comm_timeout.Change (System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite); // kill time out timer
			return returnvalue;
		}

		#endregion

		#region EM24 Control

		/// <summary>
		/// The clamps run in this order so the result always satisfies 0 &lt;= Min &lt;= Max &lt;=
		/// 127. For example, Min=200, Max=50 gives Max=200, then both become 127; Min=-5, Max=-10
		/// gives Max=-5, then both become 0.
		/// </summary>
		public int EM24_SetCounterAddressRange_CMD(int MinAddress, int MaxAddress)
		{
			int returnvalue = -1;

			try
			{
				if (MaxAddress < MinAddress)
				{
					MaxAddress = MinAddress;
				}

				if (MinAddress > 127)
				{
					MinAddress = 127;
				}

				if (MaxAddress > 127)
				{
					MaxAddress = 127;
				}

				if (MinAddress < 0)
				{
					MinAddress = 0;
				}

				if (MaxAddress < 0)
				{
					MaxAddress = 0;
				}

				m_ApiBinWriter.Write((UInt32)APIProtocolCommands.EM24SetCounterNumber);
				m_ApiBinWriter.Write((UInt32)MinAddress);
				m_ApiBinWriter.Write((UInt32)MaxAddress);

				returnvalue = m_ApiBinReader.ReadInt32();
			}
			catch
			{
				RaiseConnectionErrorEvent ();
			}

			return returnvalue;
		}

		/// <summary>
		/// Uses the same clamping as the counter variant but sends code 30; the reply is an Int32,
		/// and the return is -1 on failure.
		/// </summary>
		public int EM24_SetAnalogAddressRange_CMD(int MinAddress, int MaxAddress)
		{
			int returnvalue = -1;

			try
			{
				if (MaxAddress < MinAddress)
				{
					MaxAddress = MinAddress;
				}

				if (MinAddress > 127)
				{
					MinAddress = 127;
				}

				if (MaxAddress > 127)
				{
					MaxAddress = 127;
				}

				if (MinAddress < 0)
				{
					MinAddress = 0;
				}

				if (MaxAddress < 0)
				{
					MaxAddress = 0;
				}

				m_ApiBinWriter.Write((UInt32)APIProtocolCommands.EM24SetAnalogNumber);
				m_ApiBinWriter.Write((UInt32)MinAddress);
				m_ApiBinWriter.Write((UInt32)MaxAddress);

				returnvalue = m_ApiBinReader.ReadInt32();
			}
			catch
			{
				RaiseConnectionErrorEvent ();
			}

			return returnvalue;
		}

		public int EM24_GetCounterValue_CMD(int CounterAddress)
		{
			int returnvalue = -1;

			try
			{
				m_ApiBinWriter.Write((UInt32)APIProtocolCommands.EM24GetCounterValues);
				// In the default unchecked context a negative address wraps on the cast, so -1 is
				// sent as 4294967295. A zero UInt32 follows as a third word of the request.
				m_ApiBinWriter.Write((UInt32)CounterAddress);
				m_ApiBinWriter.Write((UInt32)0);

				returnvalue = m_ApiBinReader.ReadInt32();
			}
			catch
			{
				RaiseConnectionErrorEvent ();
			}

			return returnvalue;
		}

		public int EM24_GetAnalogValue_CMD(int VariableAddress)
		{
			int returnvalue = -1;

			try
			{
				m_ApiBinWriter.Write((UInt32)APIProtocolCommands.EM24GetAnalogValues);
				m_ApiBinWriter.Write((UInt32)VariableAddress);
				m_ApiBinWriter.Write((UInt32)0);

				returnvalue = m_ApiBinReader.ReadInt32();
			}
			catch
			{
				RaiseConnectionErrorEvent ();
			}

			return returnvalue;
		}

		public int EM24_ResetCounter(int CounterAddress)
		{
			int returnvalue = -1;

			try
			{
				// Unlike the two EM24 get commands, the request is only the code and the address,
				// with no trailing zero word.
				m_ApiBinWriter.Write((UInt32)APIProtocolCommands.EM24ResetCounter);
				m_ApiBinWriter.Write((UInt32)CounterAddress);

				returnvalue = m_ApiBinReader.ReadInt32();
			}
			catch
			{
				RaiseConnectionErrorEvent ();
			}

			return returnvalue;
		}

		#endregion

		#region FTP Server control
		/// <summary>
		/// Sends code 28 and then the two strings, each with a length prefix. The reply is one
		/// boolean byte, and no timer limits the wait.
		/// </summary>
		public bool FTP_Server_SetupUserAccount(string UserName, string UserPassword)
		{
			bool returnvalue = false;

			try
			{
				m_ApiBinWriter.Write((UInt32)APIProtocolCommands.FTPCreateUserAccount);
				m_ApiBinWriter.Write(UserName);
				m_ApiBinWriter.Write(UserPassword);

				returnvalue = m_ApiBinReader.ReadBoolean();
			}
			catch
			{
				RaiseConnectionErrorEvent ();
			}

			return returnvalue;
		}
		#endregion
	}
}
