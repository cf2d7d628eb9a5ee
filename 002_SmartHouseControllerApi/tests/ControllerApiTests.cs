/*
 * Starts the controller program from stubs/SmartHouseController once per test class through an
 * xUnit class fixture, seeds it with a state file and collects its printed log, then drives
 * SmartHouseControllerApiClass against it. Each test opens its own client connection in the
 * constructor and closes it in Dispose. Checks compare replies with the seeded state or wait for
 * the line the controller prints for a command. Parallel runs are disabled because every test uses
 * loopback port 30005.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using SmartHouseControllerApi;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace SmartHouseControllerApi.Tests
{
	// Runs the controller stand-in (stubs/SmartHouseController) on 127.0.0.1:30005 with a state
	// file of its own, and keeps what it prints.
	public sealed class ControllerStandIn : IDisposable
	{
		private readonly Process m_process;
		private readonly StringBuilder m_log = new StringBuilder();
		private readonly string m_stateFile = Path.GetTempFileName();

		public ControllerStandIn()
		{
			// Seeds operating value 108 for function 4 number 0, and counter 1500 and analog value
			// 230 at EM24 address 3, which the tests below expect.
			File.WriteAllText(m_stateFile, "value 4 0 108\ncounter 3 1500\nanalog 3 230\n");
			string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SmartHouseController.exe");
			m_process = Process.Start(new ProcessStartInfo("mono", "\"" + exe + "\" \"" + m_stateFile + "\"")
			{
				UseShellExecute = false,
				RedirectStandardOutput = true,
			});
			// Output lines arrive on a background thread, so appends and reads of the log share
			// the builder's lock.
			m_process.OutputDataReceived += (s, e) => { lock (m_log) m_log.AppendLine(e.Data); };
			m_process.BeginOutputReadLine();
			// Blocks until the controller has bound its port, so no test connects before it
			// listens.
			WaitForLog("Listening");
		}

		public string Log
		{
			get { lock (m_log) return m_log.ToString(); }
		}

		public void WaitForLog(string text)
		{
			DateTime end = DateTime.Now.AddSeconds(20);
			// Polls every 50 ms for up to 20 s; on timeout the assertion fails and reports the
			// whole log so far.
			while (!Log.Contains(text))
			{
				Assert.True(DateTime.Now < end, "The stand-in did not print: " + text + "\n" + Log);
				Thread.Sleep(50);
			}
		}

		public void Dispose()
		{
			m_process.Kill();
			m_process.WaitForExit();
			File.Delete(m_stateFile);
		}
	}

	public class ControllerJobTests : IClassFixture<ControllerStandIn>, IDisposable
	{
		private readonly ControllerStandIn m_controller;
		/// <summary>
		/// xUnit builds a new instance for every test, so each test gets its own client and
		/// connection while sharing one controller process.
		/// </summary>
		private readonly SmartHouseControllerApiClass m_api = new SmartHouseControllerApiClass();
		private int m_connected, m_errors;

		public ControllerJobTests(ControllerStandIn controller)
		{
			m_controller = controller;
			m_api.ConnectedToControllerEvent += (s, e) => m_connected++;
			m_api.ConnectionErrorEvent += (s, e) => m_errors++;
			m_api.CreateConnection();
		}

		public void Dispose()
		{
			m_api.CloseConnection();
		}

		[Fact]
		public void ConnectingRaisesTheConnectedEventAndClosingIsAcknowledged()
		{
			Assert.Equal(1, m_connected);
			m_api.CloseConnection();
			m_controller.WaitForLog("CloseConnection");
			Assert.Equal(0, m_errors);
		}

		[Fact]
		public void ParameterValuesAndStringsReadBackWhatWasSet()
		{
			Assert.True(m_api.SetFunctionParameterValue_CMD(7, 2, 1, -45));
			Assert.True(m_api.SetFunctionParameterString_CMD(7, 3, 0, "-20,60,1"));
			Assert.Equal(-45, m_api.GetFunctionParameterValue_CMD(7, 2, 1));
			Assert.Equal(0, m_api.GetFunctionParameterValue_CMD(7, 2, 0));
			Assert.Equal("-20,60,1", m_api.GetFunctionParameterString_CMD(7, 3, 0));
			Assert.Equal(0, m_errors);
		}

		[Fact]
		public void AnInputPulseSwitchesTheVirtualOutput()
		{
			Assert.False(m_api.GetFunctionVirtualOutput_CMD(2, 0));
			// The controller toggles a virtual output on a rising input edge: true then false
			// flips output 2.0 from false to true, while output 2.1 stays false.
			Assert.True(m_api.SetFunctionInput_CMD(2, 0, true));
			Assert.True(m_api.SetFunctionInput_CMD(2, 0, false));
			Assert.True(m_api.GetFunctionVirtualOutput_CMD(2, 0));
			Assert.False(m_api.GetFunctionVirtualOutput_CMD(2, 1));
		}

		[Fact]
		public void OperatingValueIsTheControllersReading()
		{
			Assert.Equal(108, m_api.GetFunctionOperatingValue_CMD(4, 0));
		}

		[Fact]
		public void SystemTimeIsTheControllersClock()
		{
			DateTime time = m_api.GetControllerSystemTime_CMD();
			Assert.InRange(time, DateTime.Now.AddMinutes(-1), DateTime.Now.AddMinutes(1));
			Assert.Equal(0, m_errors);
		}

		[Fact]
		public void Em24RangesValuesAndCounterReset()
		{
			// The controller answers max - min + 1, so range 1..4 gives 4 and 3..4 gives 2.
			Assert.Equal(4, m_api.EM24_SetCounterAddressRange_CMD(1, 4));
			Assert.Equal(2, m_api.EM24_SetAnalogAddressRange_CMD(3, 4));
			Assert.Equal(1500, m_api.EM24_GetCounterValue_CMD(3));
			Assert.Equal(230, m_api.EM24_GetAnalogValue_CMD(3));
			Assert.Equal(0, m_api.EM24_ResetCounter(3));
			Assert.Equal(0, m_api.EM24_GetCounterValue_CMD(3));
			Assert.Equal(230, m_api.EM24_GetAnalogValue_CMD(3));
		}

		[Fact]
		public void FtpAccountIsSetUp()
		{
			Assert.True(m_api.FTP_Server_SetupUserAccount("panel", "s3cret"));
			m_controller.WaitForLog("FTPCreateUserAccount panel s3cret");
		}

		[Fact]
		public void Em24RangesAreCollapsedThenClampedTo0To127()
		{
			// The log shows what reached the controller: 200..5 arrives as 127..127 and -3..-9 as
			// 0..0, each a one-address range.
			Assert.Equal(1, m_api.EM24_SetCounterAddressRange_CMD(200, 5));
			m_controller.WaitForLog("EM24SetCounterNumber 127 127");
			Assert.Equal(1, m_api.EM24_SetAnalogAddressRange_CMD(-3, -9));
			m_controller.WaitForLog("EM24SetAnalogNumber 0 0");
		}
	}

	public class ConnectionErrorTests
	{
		[Fact]
		public void ACommandWithNoConnectionRaisesTheErrorEventAndReturnsItsFailureValue()
		{
			SmartHouseControllerApiClass api = new SmartHouseControllerApiClass();
			int errors = 0;
			api.ConnectionErrorEvent += (s, e) => errors++;
			// CreateConnection is never called, so each of the three commands raises the error
			// event once.
			Assert.Equal(-1, api.GetFunctionOperatingValue_CMD(1, 0));
			Assert.False(api.SetFunctionInput_CMD(1, 0, true));
			Assert.Equal(-1, api.EM24_GetCounterValue_CMD(1));
			Assert.Equal(3, errors);
		}

		[Fact]
		public void APeerThatNeverAnswersTimesOutAfterThreeSeconds()
		{
			// A listener that accepts but never replies leaves the client waiting for an answer;
			// stopping it in finally frees port 30005 for later tests.
			TcpListener silent = new TcpListener(IPAddress.Loopback, 30005);
			silent.Start();
			try
			{
				SmartHouseControllerApiClass api = new SmartHouseControllerApiClass();
				int errors = 0;
				api.ConnectionErrorEvent += (s, e) => Interlocked.Increment(ref errors);
				api.CreateConnection();
				TcpClient peer = silent.AcceptTcpClient();
				Stopwatch watch = Stopwatch.StartNew();
				Assert.Equal(-1, api.GetFunctionParameterValue_CMD(1, 0, 0));
				Assert.InRange(watch.ElapsedMilliseconds, 2500, 10000);
				Assert.True(errors >= 1);
				peer.Close();
			}
			finally
			{
				silent.Stop();
			}
		}
	}
}
