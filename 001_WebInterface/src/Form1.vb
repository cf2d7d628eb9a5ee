' Connects a web front end to a controller reached through ControllerApiWrapperClass, using files
' as the only channel between them. Form1_Load waits about three seconds and then enables
' Engine_API_Call. The timer's first tick connects and runs SCCFIleInterpreter, which turns
' ToolConfig.scc into one DataSet per function type plus the Global_Variables range dictionaries,
' and writes them as XML under the web server's data folder. Later ticks send commands from
' Temp/command.xml to the controller as inputs or parameters, refresh the tables named in
' Temp/lock.xml, and periodically compare the project timestamp to trigger a full reload. Readings
' and limits cross to the controller as scaled values that paired write and read formulas convert.
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Math

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Number of ticks TimeToConnection must reach before a connect attempt or a refresh pass. At
    ''' 1, the first qualifying tick already acts.
    ''' </summary>
    Const DelayToConnectToAPIs As Integer = 1
    Const DelayToStartUpdate As Integer = 20
    ''' <summary>
    ''' Tick counter shared by both states of Engine_API_Call_Tick. While disconnected it counts
    ''' ticks toward a connect attempt; it is reset to 0 after connecting and then pinned at 25 on
    ''' each refresh pass.
    ''' </summary>
    Dim TimeToConnection As Integer = 0

    Private userdataset As DataSet
    ''' <summary>
    ''' Becomes True once the connect loop in Engine_API_Call_Tick succeeds. CheckForNewSCCFile sets
    ''' it back to False, so the next tick reconnects and reloads the project.
    ''' </summary>
    Private ApplicationConnected As Boolean = False
    Private Lock As StreamWriter
    ''' <summary>
    ''' Gate for CheckForNewCommand and for the lock-file branch of the tick. It stays False until
    ''' SCCFIleInterpreter has run once after the first connect, so commands wait in their file
    ''' until then.
    ''' </summary>
    Private StartCommand As Boolean = False
    ''' <summary>
    ''' Next room id handed out by AddRoomToRoomList. It is not reset when the project is reloaded,
    ''' so room ids keep counting from the last value of the previous load.
    ''' </summary>
    Private RoomListID As Integer = 0
    ''' <summary>
    ''' Reader over the WebServer copy of ToolConfig.scc. SCCFIleInterpreter reopens it for each of
    ''' its three passes, because every search only reads forward.
    ''' </summary>
    Private fs1 As IO.StreamReader
    Private infoSCC As New IO.FileInfo("NandFlash/SmartHouse/ToolConfig.scc")
    Private SCCCreationTime As DateTime
    ''' <summary>
    ''' Holds the whole TimeStamp= line, not just its value, as read at load time.
    ''' CheckForNewSCCFile compares the current line against it, and any difference starts a reload,
    ''' including a line that has gone missing.
    ''' </summary>
    Private ProjectTimeStamp As String = ""
    ''' <summary>
    ''' Set only at the end of a complete SCCFIleInterpreter run and cleared when a reload starts.
    ''' While it is False, the refresh branch of the tick and CheckForNewSCCFile both return without
    ''' doing anything.
    ''' </summary>
    Private DatabaseReady As Boolean = False
    ''' <summary>
    ''' Counts CheckForNewSCCFile calls; the project file is read on every tenth call. Processing a
    ''' lock file resets the count, so steady lock traffic postpones the timestamp check.
    ''' </summary>
    Private CheckProjectTimer As Integer = 0
    ''' <summary>
    ''' A new instance is built on every connect, including the one after a reload. Some handlers
    ''' check it for Nothing; the others are only reached through CheckForNewCommand, which
    ''' StartCommand keeps closed until a connection exists.
    ''' </summary>
    Private MyControllerInterface As ControllerApiWrapperClass
    ''' <summary>
    ''' Half-second count advanced by the System.Threading.Timer callback on a pool thread and read
    ''' by busy-wait loops on the UI thread. Each wait starts from 0 and stops its timer once its
    ''' own limit is passed.
    ''' </summary>
    Private delay As Integer = 0
    ''' <summary>
    ''' Counts every FUid line that reaches the type switch in ElaboraStringaFunzione, unknown types
    ''' included. It is reset to 0 when a reload starts.
    ''' </summary>
    Private functionNumber As Integer = 0
    ''' <summary>
    ''' Result of FindStringInFile: the matched line and its index, counted from where that search
    ''' started rather than from the top of the file. Not found is RowNumber 0 with an empty
    ''' RowString. A match on the first line read also has RowNumber 0, so callers test both fields.
    ''' </summary>
    Public Structure RowInfo
        Dim RowNumber As Integer
        Dim RowString As String
    End Structure
    ''' <summary>
    ''' Filled from one function's block in ToolConfig.scc by GetFuntionDetails_Analink_Temp.
    ''' ONLimit and OFFLimit are stored in tenths and are divided by 10 when the temperature row is
    ''' built.
    ''' </summary>
    Public Structure FunctionDetails_TemperatureSensor 'Used for analink internal temperature sensor
        Dim RangeMax As Integer
        Dim RangeMin As Integer
        Dim Scale As Integer
        Dim ONLimit As Integer
        Dim OFFLimit As Integer
    End Structure
    ''' <summary>
    ''' Filled by GetFuntionDetails_Analink_Wind. Unlike the temperature and humidity limits,
    ''' ONLimit and OFFLimit are copied to the Windspeed row without division.
    ''' </summary>
    Public Structure FunctionDetails_WindSpeedSensor 'Used for analink wind speed indoor-outdoor sensor
        Dim RangeMax As Integer
        Dim RangeMin As Integer
        Dim Scale As Integer
        Dim ONLimit As Integer
        Dim OFFLimit As Integer
    End Structure
    ''' <summary>
    ''' Has no Scale field because GetFuntionDetails_Analink_Hum reads only the two range lines and
    ''' the Limit-1 line.
    ''' </summary>
    Public Structure FunctionDetails_HumSensor  'Used for analink humidity sensor
        Dim RangeMax As Integer
        Dim RangeMin As Integer
        Dim ONLimit As Integer
        Dim OFFLimit As Integer
    End Structure
    ''' <summary>
    ''' Filled by GetFuntionDetails_Analink_Lux. When the block has no Limit-1 line, that reader
    ''' falls back to OFFLimit = RangeMax and ONLimit = RangeMin.
    ''' </summary>
    Public Structure FunctionDetails_LightSensor  'Used for analink LIghtHadoweSensor
        Dim RangeMax As Integer
        Dim RangeMin As Integer
        Dim Scale As Integer
        Dim ONLimit As Integer
        Dim OFFLimit As Integer
    End Structure
    ''' <summary>
    ''' Filled by GetFuntionDetails_Analink_TempRegulator. SensorType comes from the WebType line
    ''' and selects the conversion formulas used later. The set points are in tenths, so 215 is
    ''' shown as 21.5.
    ''' </summary>
    Public Structure FunctionDetails_TemperatureControl  'Used for analink temperature controller
        Dim HeatRangeMax As Integer
        Dim HeatRangeMin As Integer
        Dim CoolRangeMax As Integer
        Dim CoolRangeMin As Integer
        Dim Scale As Integer
        Dim HeatSetPoint As Integer
        Dim CoolSetPoint As Integer
        Dim SensorType As Integer
    End Structure


    ''' <summary>
    ''' Windows CE system call that sets the clock from a SYSTEMTIME whose fields it reads as UTC.
    ''' ByRef passes the structure's address; the caller ignores the Boolean result.
    ''' </summary>
    Private Declare Function SetSystemTime Lib "coredll.dll" ( _
ByRef time As WINCE_SYSTEMTIME) As Boolean

    ''' <summary>
    ''' The eight 16-bit fields must stay in this order, because the native call reads them by
    ''' position.
    ''' </summary>
    Private Structure WINCE_SYSTEMTIME
        Dim Year As Short
        Dim Month As Short
        Dim DayOfWeek As Short
        Dim Day As Short
        Dim Hour As Short
        Dim Minute As Short
        Dim Second As Short
        Dim Milliseconds As Short
    End Structure


    ''' <summary>
    ''' Reads at most one command from Temp/command.xml per call and dispatches on its lower-cased
    ''' type, an .asp name, with obj as the function id or an "!ALL…!" marker and value as the
    ''' payload. Handlers read value and obj from the Command row themselves, so the dataset must
    ''' stay filled until they return.
    ''' </summary>
    Private Sub CheckForNewCommand()
        Dim Command_value As String
        Dim Command_obj As String
        Dim Command_type As String

        ' Until the first connect and project load are done, this only pumps the message loop, so
        ' pending commands wait in their file.
        If Not StartCommand Then
            Application.DoEvents()
            Exit Sub
        End If
        Command.Clear()
        Try
            ' If the file is absent, Command stays empty after the Clear above, and nothing below
            ' dispatches.
            If File.Exists("Temp/command.xml") Then
                ' Waits 500 ms between seeing the file and reading it. If ReadXml throws, the
                ' method returns without deleting the file, so the same command is read again on a
                ' later call.
                Thread.Sleep(500)
                Command.ReadXml("Temp/command.xml")
            End If
        Catch ex As Exception
            Exit Sub
        End Try
        Try
            If Command.Tables.Count > 0 Then
                If Command.Tables("command").Rows.Count > 0 Then
                    ' Only the first row is used; any further rows are lost when the file is
                    ' deleted after dispatch.
                    Command_type = LCase(Command.Tables("command").Rows(0)("type").ToString())
                    Command_obj = CType(Command.Tables("command").Rows(0)("obj"), String)
                    Command_value = CType(Command.Tables("command").Rows(0)("value"), String)
                    ' A type with no matching case falls through, and the file is still deleted,
                    ' so unknown commands are discarded rather than retried.
                    Select Case Command_type
                        Case Is = "carheating.asp"
                            Update_CarHeatingStatus_on_SmartHouse(Command_obj, Command_value)
                        Case Is = "carheatingsetup.asp"
                            Update_CarHeatingStatus_on_SmartHouse(Command_obj, Command_value)
                        ' Light, sequence and roller-blind commands are followed at once by a
                        ' read-back from the controller. The XML the page reloads therefore holds
                        ' the controller's state, not the value the handler stored in the row.
                        Case Is = "light.asp"
                            Update_LightStatus_on_SmartHouse(Command_obj, Command_value)
                            Update_LightDataTable()
                            Light.WriteXml("NandFlash/WebServer/data/light.xml")
                        Case Is = "luxsensorlimit.asp"
                            Update_LightSensorLimit_on_SmartHouse(Command_obj, Command_value)
                        Case Is = "temperature.asp"
                            Update_TemperatureSensorLimit_on_SmartHouse(Command_obj, Command_value)
                        Case Is = "temperaturereg.asp"
                            Update_TemperatureRegulatorSetpoint_on_SmartHouse(Command_obj, Command_value)
                        Case Is = "humidity.asp"
                            Update_HumiditySensorLimit_on_SmartHouse(Command_obj, Command_value)
                        Case Is = "allarm.asp"
                            Update_AllarmArmour_on_SmartHouse(Command_obj, Command_value)
                        Case Is = "allarmsmokewater.asp"
                            Update_AllarmSmokeWaterReset_on_SmartHouse(Command_obj, Command_value)
                        Case Is = "sequence.asp"
                            Update_SequenceStatus_on_SmartHouse(Command_obj)
                            Update_SequenceDataTable()
                            Sequence.WriteXml("NandFlash/WebServer/data/sequence.xml")
                        Case Is = "rollerblinds.asp"
                            Update_Rollerblinds_on_SmartHouse(Command_obj)
                            Update_RollerBlindDataTable()
                            Rollerblind.WriteXml("NandFlash/WebServer/data/rollerblind.xml")
                        Case Is = "windspeed.asp"
                            Update_WindSpeedSensorLimit_on_SmartHouse(Command_obj, Command_value)
                        Case Is = "time.asp"
                            Update_Time_on_SmartHouse(Command_obj, Command_value)
                        Case Is = "timer.asp"
                            Update_Timers_on_SmartHouse(Command_obj, Command_value)
                        Case Is = "timerssetup.asp"
                            Update_TimersSetup_on_SmartHouse(Command_obj, Command_value)
                    End Select
                    ' Clearing happens after dispatch, not before, because the handlers read value
                    ' and obj from Command while they run.
                    Command.Clear()
                    EraseCommand()
                    Application.DoEvents()
                End If

            End If
        Catch ex As Exception
            ' A handler failure, such as too few fields in value or an unknown id, also deletes
            ' the file, so a malformed command runs at most once. Controller calls already made
            ' before the failure are not undone.
            Command.Clear()
            EraseCommand()
        End Try

    End Sub
    ''' <summary>
    ''' File.Delete does not throw for a missing file, so False means the file is still there.
    ''' Callers ignore the result, and a file left behind is simply read again on a later call.
    ''' </summary>
    Private Function EraseCommand() As Boolean
        Try
            File.Delete("Temp/command.xml")
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Holds the load event in a DoEvents loop until the pool-thread timer has raised delay past 5.
    ''' At one step per 500 ms that is about three seconds. It then stops that timer and enables
    ''' Engine_API_Call, which does all further work.
    ''' </summary>
    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Dim t As System.Threading.Timer
        Dim ext As TimerCallback = AddressOf StartUpTimer_ElapsedEvent
        ' First callback after 500 ms, then every 500 ms, on a thread-pool thread rather than the
        ' UI thread.
        t = New System.Threading.Timer(ext, Nothing, 500, 500)
        Dim OperationCompleted As Boolean = False

        ' The wait is a busy loop, so the UI thread is dropped to lowest priority while it spins.
        Thread.CurrentThread.Priority = ThreadPriority.Lowest
        While Not OperationCompleted
            Application.DoEvents()
            If delay > 5 Then
                t.Change(Timeout.Infinite, Timeout.Infinite)
                OperationCompleted = True
            End If
        End While
        Engine_API_Call.Enabled = True
    End Sub
#Region "File operations"
    ''' <summary>
    ''' Callback for both the start-up wait and the reload wait. It only advances delay; the waiting
    ''' loop decides when to stop the timer.
    ''' </summary>
    Private Sub StartUpTimer_ElapsedEvent()
        delay += 1
    End Sub

    ''' <summary>
    ''' Drives the whole program from the form timer. When disconnected, it builds a new wrapper,
    ''' loops until the connection is up, loads the project and enables commands. When connected and
    ''' loaded, it either processes a pending lock file or runs the regular command and
    ''' project-timestamp checks.
    ''' </summary>
    Private Sub Engine_API_Call_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Engine_API_Call.Tick
        ' Counts failures within this tick only; the next tick starts again from 0.
        Dim UnsuccessfulReConnection As Integer = 0

        ' After a dropped connection, the UI thread waits 5 seconds, closes the old connection
        ' with errors ignored, and retries once a second. After more than 10 failed retries,
        ' Application.Exit is requested and the tick returns, so the program ends.
        If MyControllerInterface IsNot Nothing Then
            If ApplicationConnected And MyControllerInterface.GetConnectionStatus() = False Then
                Thread.Sleep(5000)
                Try
                    MyControllerInterface.CloseApiConnection()
                Catch ex As Exception

                End Try

                While MyControllerInterface.GetConnectionStatus() = False
                    Thread.Sleep(1000)
                    MyControllerInterface.CreateApiConnection()
                    MyControllerInterface.GetConnectionStatus()
                    UnsuccessfulReConnection = UnsuccessfulReConnection + 1
                    If UnsuccessfulReConnection > 10 Then
                        Application.Exit()
                        Exit Sub
                    End If
                End While
            End If
        End If
        ' With DelayToConnectToAPIs at 1, the first disconnected tick already connects.
        If ApplicationConnected = False Then
            TimeToConnection += 1
            If TimeToConnection >= DelayToConnectToAPIs Then
                ' A fresh wrapper is built for every connect. After a project change, the previous
                ' one was closed by CheckForNewSCCFile before ApplicationConnected was cleared.
                MyControllerInterface = New ControllerApiWrapperClass

                MyControllerInterface.SubscribeToConnectionEvent()  'Set Some event so we can check events if some error occurs
                MyControllerInterface.SubscribeToErrorEvent()
                ' There is no retry cap on this first connect. The UI thread sleeps and retries
                ' each second until GetConnectionStatus reports a connection, and the tick does
                ' not return before then.
                While MyControllerInterface.GetConnectionStatus() = False
                    Thread.Sleep(1000)
                    MyControllerInterface.CreateApiConnection()
                    MyControllerInterface.GetConnectionStatus()
                End While


                ApplicationConnected = True
                ' Loading must come after connecting and before StartCommand is set, because
                ' commands and refreshes look up rows in the tables it builds.
                SCCFIleInterpreter()
                StartCommand = True
                TimeToConnection = 0
            End If
        Else
            ' While a project load has not finished, every connected tick returns here.
            If Not DatabaseReady Then Exit Sub
            If ApplicationConnected Then
                TimeToConnection += 1
                If TimeToConnection >= DelayToConnectToAPIs Then
                    If TimeToConnection = DelayToStartUpdate Then
                        Engine_API_Call.Interval = 500
                    End If
                    ' Pinning the counter at 25 keeps it at or above DelayToConnectToAPIs, so
                    ' every later tick takes this branch without the counter growing.
                    TimeToConnection = 25
                    Try

                        ' The timer is stopped while this pass runs because the DoEvents calls
                        ' below and in CheckForNewCommand can dispatch another Tick. Every exit
                        ' path re-enables it.
                        Engine_API_Call.Enabled = False
                        ' The first line of Temp/lock.xml names the tables to refresh. It is only
                        ' processed once StartCommand is set.
                        Dim lockfile As New IO.FileInfo("Temp/lock.xml")
                        If lockfile.Exists And Me.StartCommand Then 'Se specificato all'interno del file lock c'è una modifica del file di configurazione aggiornare le tabelle
                            For j As Integer = 0 To 3
                                Thread.Sleep(5)
                                Application.DoEvents()
                            Next
                            ' Commands are handled before the lock file is read and again after it
                            ' is deleted, so a command that arrives during the pass is also sent
                            ' on this tick.
                            CheckForNewCommand()
                            Dim fs As StreamReader = Nothing
                            Dim Letto As Boolean = False
                            Dim i As Integer = 1
                            ' Up to nine open attempts, 20 ms apart, as i runs from 1 to 9. If all
                            ' of them fail, the lock file is kept and the whole pass repeats on a
                            ' later tick.
                            While (Letto = False And i < 10)
                                Try
                                    fs = New StreamReader("Temp/lock.xml")
                                    Letto = True
                                Catch ex As Exception
                                    Letto = False
                                    i = i + 1
                                    Thread.Sleep(20)
                                    If fs IsNot Nothing Then
                                        fs.Close()
                                        fs = Nothing
                                    End If
                                End Try
                            End While
                            If Letto = False Then
                                Engine_API_Call.Enabled = True
                                Exit Sub
                            End If
                            ' A lock pass resets the project-check count. This branch also returns
                            ' before CheckForNewSCCFile, so the timestamp is only checked after
                            ' ten calls made on ticks without a lock.
                            CheckProjectTimer = 0
                            ' Only the first line is read. An empty file yields Nothing, for which
                            ' every InStr below returns 0, so nothing is refreshed and the lock is
                            ' simply deleted.
                            Dim RowData As String = fs.ReadLine()
                            fs.Close()
                            fs = Nothing

                            ' Keywords are matched as substrings, so a word containing another
                            ' keyword triggers both refreshes. For example, "lightpir" in the line
                            ' also matches "light".
                            If InStr(RowData, "carheating") <> 0 Then
                                ' Each block refreshes its table from the controller.
                                ' WriteXMLFileIfNeeded then rewrites the data file only if its
                                ' content changed.
                                Update_CarHeatingDataTable()
                                WriteXMLFileIfNeeded(CarHeating, "carheating.xml")
                            End If
                            If InStr(RowData, "light") <> 0 Then
                                Update_LightDataTable()
                                WriteXMLFileIfNeeded(Light, "light.xml")
                            End If

                            If InStr(RowData, "sequence") <> 0 Then
                                Update_SequenceDataTable()
                                WriteXMLFileIfNeeded(Sequence, "sequence.xml")
                            End If


                            If InStr(RowData, "temperature") <> 0 Then
                                Update_TemperatureDataTable()
                                WriteXMLFileIfNeeded(Temperature, "temperature.xml")
                            End If

                            If InStr(RowData, "tempreg") <> 0 Then
                                Update_TemperatureRegDataTable()
                                WriteXMLFileIfNeeded(TemperatureReg, "temperaturereg.xml")


                            End If

                            If InStr(RowData, "hum") <> 0 Then
                                Update_HumidityDataTable()
                                WriteXMLFileIfNeeded(Humidity, "humidity.xml")


                            End If


                            If InStr(RowData, "luxsens") <> 0 Then
                                Update_LightSensorDataTable()
                                WriteXMLFileIfNeeded(LightPir, "LightPir.xml")

                            End If


                            If InStr(RowData, "rollerblind") <> 0 Then
                                Update_RollerBlindDataTable()
                                WriteXMLFileIfNeeded(Rollerblind, "rollerblind.xml")
                            End If

                            If InStr(RowData, "allarms") <> 0 Then
                                Update_AllarmDataTable()
                                WriteXMLFileIfNeeded(Allarm, "allarm.xml")
                            End If
                            If InStr(RowData, "windspeed") <> 0 Then
                                Update_WindspeedDataTable()
                                WriteXMLFileIfNeeded(Windspeed, "Windspeed.xml")
                            End If
                            If InStr(RowData, "timers") <> 0 Then
                                Update_Timers_DataTable()
                                WriteXMLFileIfNeeded(Timers, "timers.xml")
                            End If
                            ' datetime writes the current UTC clock to time.xml and makes no
                            ' controller call.
                            If InStr(RowData, "datetime") <> 0 Then
                                Update_System_Time()
                            End If

                            ' Deletion is retried up to ten times with no pause. If it still
                            ' fails, the lock stays and the whole pass, refreshes included, runs
                            ' again on the next tick.
                            i = 0
                            Letto = False
                            While (Letto = False And i < 10)
                                Try
                                    lockfile.Delete()
                                    lockfile = Nothing
                                    Letto = True
                                Catch ex As Exception
                                    Letto = False
                                    i = i + 1
                                End Try
                            End While
                            If Letto = False Then
                                lockfile = Nothing
                                Engine_API_Call.Enabled = True
                                Exit Sub
                            End If
                            CheckForNewCommand()
                            Engine_API_Call.Enabled = True
                            Exit Sub
                        End If
                        ' No lock file: the regular path checks for a command and, on every tenth
                        ' call, the project timestamp.
                        lockfile = Nothing
                        CheckForNewCommand()
                        CheckForNewSCCFile()
                    Catch ex As Exception
                    End Try
                    Engine_API_Call.Enabled = True
                End If
            End If

        End If
    End Sub
    ''' <summary>
    ''' Every tenth call, compares the TimeStamp= line of the live project file with the one
    ''' recorded at load. On a change, it blocks the UI thread for about 10.5 s (delay past 20 at
    ''' 500 ms per step), deletes every file in the data folder, closes the connection and clears
    ''' ApplicationConnected. The next tick then reconnects, and SCCFIleInterpreter rebuilds
    ''' everything from the new file.
    ''' </summary>
    Private Sub CheckForNewSCCFile()
        Dim MustCleandatabase As Boolean = False
        Dim tmpRowInfo As RowInfo

        If Not DatabaseReady Then Exit Sub
        CheckProjectTimer = CheckProjectTimer + 1

        If CheckProjectTimer >= 10 Then
            CheckProjectTimer = 0
            ' Reads the SmartHouse original, not the WebServer copy, which SCCFIleInterpreter
            ' deletes after loading. This open is outside the Try, so a missing file throws to the
            ' tick handler, which ignores it. The counter is already 0, so the next check is ten
            ' calls away.
            Dim fs As New StreamReader("NandFlash/SmartHouse/ToolConfig.scc")
            tmpRowInfo = FindStringInFile(fs, "TimeStamp=")
            fs.Close()
            fs = Nothing

            If tmpRowInfo.RowString <> ProjectTimeStamp Then
                Try
                    ' DatabaseReady is cleared first, so a tick dispatched by DoEvents during the
                    ' wait below returns at its DatabaseReady check.
                    DatabaseReady = False
                    Me.functionNumber = 0
                    Dim t As System.Threading.Timer
                    Dim ext As TimerCallback = AddressOf StartUpTimer_ElapsedEvent
                    t = New System.Threading.Timer(ext, Nothing, 500, 500)
                    ' delay is reset after the timer is created but before its first callback at
                    ' 500 ms, so the count starts from 0.
                    delay = 0
                    While MustCleandatabase = False
                        Application.DoEvents()
                        If delay > 20 Then
                            t.Change(Timeout.Infinite, Timeout.Infinite)
                            MustCleandatabase = True
                        End If
                    End While

                    'Cancello i file precedentemente caricati
                    Const FileFolder As String = "NandFlash/WebServer/data/"
                    Dim dirData As New System.IO.DirectoryInfo(FileFolder)
                    Dim FileArray As IO.FileInfo() = dirData.GetFiles()

                    ' A file that cannot be deleted is left in place, and the loop goes on with
                    ' the others.
                    For i As Integer = 0 To FileArray.Length - 1
                        Try
                            File.Delete(FileArray(i).FullName)
                        Catch ex As Exception

                        End Try
                    Next
                    ' With ApplicationConnected False, the next tick takes the connect path, which
                    ' creates a new wrapper and runs SCCFIleInterpreter again.
                    MyControllerInterface.CloseApiConnection()
                    Engine_API_Call.Enabled = True
                    ApplicationConnected = False
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub
    Private Sub UpdateConfiguration()

    End Sub
#End Region
#Region "On input"
    ''' <summary>
    ''' Turns one CarHeating command into controller calls. "ON" and "OFF" drive inputs 0–2
    ''' according to virtual output 1, read as the manual flag. Any other value is a "!"-separated
    ''' setup record written to numeric parameters 0–3 and string parameters 0–4. The table row only
    ''' confirms that the id exists, and the unchanged table is written back to carheating.xml.
    ''' </summary>
    Private Sub Update_CarHeatingStatus_on_SmartHouse(ByVal FunctionID As String, ByVal NewValue As String)
        Dim datarows2() As DataRow
        Dim datarow As DataRow
        Dim Command_value As String
        Dim CalibrationPointArray() As String
        Dim Offtime As Integer
        Dim Ontime As Integer


        Dim Cal1Value As Integer
        Dim Cal2Value As Integer

        Dim ManualInput As Boolean = False
        Dim csst As Boolean = False

        datarows2 = CarHeating.Tables("carheating").Select("fxid = '" + FunctionID + "'")
        If datarows2.Length > 0 Then

            datarow = datarows2(0)

            ' In manual mode, both ON and OFF drive all three inputs to False.
            ManualInput = MyControllerInterface.GetFunctionVirtualOutputState(FunctionID, 1) 'Manual
            csst = MyControllerInterface.GetFunctionVirtualOutputState(FunctionID, 0)
            If Command.Tables("command").Rows(0)("value") = "ON" Then
                'Cambio stato al creatore
                If ManualInput = False Then
                    ' Automatic ON sets inputs 0 and 2 to True and input 1 to False; automatic OFF
                    ' below swaps inputs 0 and 1.
                    MyControllerInterface.SetFunctionInput(FunctionID, 0, True)
                    MyControllerInterface.SetFunctionInput(FunctionID, 1, False)
                    MyControllerInterface.SetFunctionInput(FunctionID, 2, True)
                Else
                    MyControllerInterface.SetFunctionInput(FunctionID, 0, False)
                    MyControllerInterface.SetFunctionInput(FunctionID, 1, False)
                    MyControllerInterface.SetFunctionInput(FunctionID, 2, False)

                End If

            ElseIf Command.Tables("command").Rows(0)("value") = "OFF" Then
                If ManualInput = False Then
                    MyControllerInterface.SetFunctionInput(FunctionID, 0, False)
                    MyControllerInterface.SetFunctionInput(FunctionID, 1, True)
                    MyControllerInterface.SetFunctionInput(FunctionID, 2, True)
                Else
                    MyControllerInterface.SetFunctionInput(FunctionID, 0, False)
                    MyControllerInterface.SetFunctionInput(FunctionID, 1, False)
                    MyControllerInterface.SetFunctionInput(FunctionID, 2, False)
                End If
            Else
                ' The setup record needs at least nine fields: on time, off time, two set points
                ' and five calibration strings. A shorter record throws only after the earlier
                ' parameters have been written, and CheckForNewCommand then deletes the command.
                Command_value = CType(Command.Tables("command").Rows(0)("value"), String)
                CalibrationPointArray = Command_value.Split("!")
                Ontime = Convert.ToInt32(CalibrationPointArray(0))
                Offtime = Convert.ToInt32(CalibrationPointArray(1))
                ' The string is multiplied as a Double, so "2.5" becomes 25 tenths. Field 2 goes
                ' to parameter 0 and field 3 to parameter 1. Update_CarHeatingDataTable divides
                ' parameter 0 by 10 again, so 2.5 comes back as SetTemp1.
                Cal2Value = Convert.ToInt32(CalibrationPointArray(2) * 10) 'OFF 
                Cal1Value = Convert.ToInt32(CalibrationPointArray(3) * 10) 'ON 
                MyControllerInterface.SetFunctionParameterValue(FunctionID, 0, Cal2Value)
                MyControllerInterface.SetFunctionParameterValue(FunctionID, 1, Cal1Value)
                MyControllerInterface.SetFunctionParameterValue(FunctionID, 2, Ontime)
                MyControllerInterface.SetFunctionParameterValue(FunctionID, 3, Offtime)
                ' Each calibration field is a comma list with at least three items. When the third
                ' item is "0", the whole field is sent as an empty string, so "4,7,0" becomes "".
                If CalibrationPointArray(4).Split(",")(2) = "0" Then
                    CalibrationPointArray(4) = ""

                End If
                If CalibrationPointArray(5).Split(",")(2) = "0" Then
                    CalibrationPointArray(5) = ""

                End If
                If CalibrationPointArray(6).Split(",")(2) = "0" Then
                    CalibrationPointArray(6) = ""

                End If
                If CalibrationPointArray(7).Split(",")(2) = "0" Then
                    CalibrationPointArray(7) = ""
                End If
                If CalibrationPointArray(8).Split(",")(2) = "0" Then
                    CalibrationPointArray(8) = ""
                End If
                MyControllerInterface.SetFunctionParameterString(FunctionID, 0, CalibrationPointArray(4))
                MyControllerInterface.SetFunctionParameterString(FunctionID, 1, CalibrationPointArray(5))
                MyControllerInterface.SetFunctionParameterString(FunctionID, 2, CalibrationPointArray(6))
                MyControllerInterface.SetFunctionParameterString(FunctionID, 3, CalibrationPointArray(7))
                MyControllerInterface.SetFunctionParameterString(FunctionID, 4, CalibrationPointArray(8))
            End If
            CarHeating.WriteXml("NandFlash/WebServer/data/carheating.xml")

        End If


    End Sub
    ''' <summary>
    ''' For a single light, pulses input 0 for 130 ms only when the stored status differs from the
    ''' request, then records the request. "!ALL_LIGHT!" and "!ALL!" do the same for every
    ''' non-dimmer row. "!ALL_DIMMER!" only changes the stored status of dimmer rows and makes no
    ''' controller call.
    ''' </summary>
    Private Sub Update_LightStatus_on_SmartHouse(ByVal FunctionID As String, ByVal NewValue As String)
        Dim datarows2() As DataRow
        Dim datarow As DataRow
        Dim PreviousValue As String
        If MyControllerInterface Is Nothing Then
            Exit Sub
        End If
        datarows2 = Light.Tables("light").Select("fxid = '" + FunctionID + "'")
        If datarows2.Length > 0 Then
            datarow = datarows2(0)
            If datarow("status") <> NewValue Then
                MyControllerInterface.SetFunctionInput(FunctionID, 0, True)
                Thread.Sleep(130)
                MyControllerInterface.SetFunctionInput(FunctionID, 0, False)
                datarow("status") = NewValue
                Light.WriteXml("NandFlash/WebServer/data/light.xml")
            End If
        End If
        Dim i As Integer
        If Command.Tables("command").Rows(0)("obj") = "!ALL_LIGHT!" Or Command.Tables("command").Rows(0)("obj") = "!ALL!" Then
            datarows2 = Me.Light.Tables("light").Select("isdimmer = 'no'")
            ' All inputs that need changing are pressed first, then there is one shared 130 ms
            ' wait, then all are released. The release loop rebuilds the same set from the rows'
            ' status, which is why statuses change only in the third loop; changing them earlier
            ' would skip the releases.
            For i = 0 To datarows2.Length - 1
                PreviousValue = LCase(datarows2(i)("Status").ToString())
                If PreviousValue <> LCase(NewValue) Then
                    FunctionID = CType(datarows2(i)("fxid"), String)
                    MyControllerInterface.SetFunctionInput(FunctionID, 0, True)
                End If
            Next
            Thread.Sleep(130)
            For i = 0 To datarows2.Length - 1
                PreviousValue = LCase(datarows2(i)("Status").ToString())
                If PreviousValue <> LCase(NewValue) Then
                    FunctionID = CType(datarows2(i)("fxid"), String)
                    MyControllerInterface.SetFunctionInput(FunctionID, 0, False)
                End If
            Next
            For i = 0 To datarows2.Length - 1
                datarow = datarows2(i)
                datarow("status") = NewValue
            Next
            Light.WriteXml("NandFlash/WebServer/data/light.xml")
        End If

        If Command.Tables("command").Rows(0)("obj") = "!ALL_DIMMER!" Then
            datarows2 = Me.Light.Tables("light").Select("isdimmer = 'yes'")
            For i = 0 To datarows2.Length - 1
                datarow = datarows2(i)
                datarow("status") = NewValue
            Next
            Light.WriteXml("NandFlash/WebServer/data/light.xml")
        End If
    End Sub
    ''' <summary>
    ''' START selects input 0 and STOP selects input 1. vaueOnOf starts at 0, so any other value
    ''' also uses input 0. A single sequence gets a 150 ms pulse and its stored status is set to
    ''' OFF. "!ALL!" presses the input on every sequence row, waits 130 ms once, and then releases
    ''' them all.
    ''' </summary>
    Private Sub Update_SequenceStatus_on_SmartHouse(ByVal FunctionID As String)
        Dim datarows2() As DataRow
        Dim datarow As DataRow
        Dim vaueOnOf As Integer

        If MyControllerInterface Is Nothing Then
            Exit Sub
        End If

        If Command.Tables("command").Rows(0)("obj") <> "!ALL!" Then
            datarows2 = Sequence.Tables("sequence").Select("fxid = '" + FunctionID + "'")
            If datarows2.Length > 0 Then
                datarow = datarows2(0)
                If Command.Tables("command").Rows(0)("value") = "START" Then
                    vaueOnOf = 0

                End If
                If Command.Tables("command").Rows(0)("value") = "STOP" Then
                    vaueOnOf = 1
                End If
                MyControllerInterface.SetFunctionInput(FunctionID, vaueOnOf, True)
                Thread.Sleep(150)
                MyControllerInterface.SetFunctionInput(FunctionID, vaueOnOf, False)
                datarow("status") = "OFF"
                Sequence.WriteXml("NandFlash/WebServer/data/sequence.xml")
            End If
        End If

        If Command.Tables("command").Rows(0)("obj") = "!ALL!" Then
            If Command.Tables("command").Rows(0)("value") = "START" Then
                vaueOnOf = 0
            End If
            If Command.Tables("command").Rows(0)("value") = "STOP" Then
                vaueOnOf = 1
            End If
            Dim i As Integer
            For i = 0 To Sequence.Tables("sequence").Rows.Count - 1
                FunctionID = CType(Sequence.Tables("sequence").Rows(i)("fxid"), String)
                MyControllerInterface.SetFunctionInput(FunctionID, vaueOnOf, True)
            Next

            Thread.Sleep(130)
            For i = 0 To Sequence.Tables("sequence").Rows.Count - 1
                FunctionID = CType(Sequence.Tables("sequence").Rows(i)("fxid"), String)
                MyControllerInterface.SetFunctionInput(FunctionID, vaueOnOf, False)
            Next

        End If


    End Sub
    ''' <summary>
    ''' A single blind expects CMDUP or CMDDOWN, sets input 0 or 1 to True and marks the row ON.
    ''' "!ALL!" expects UP or DOWN instead and applies the same input to every row. Only the True
    ''' level is sent by this method.
    ''' </summary>
    Private Sub Update_Rollerblinds_on_SmartHouse(ByVal FunctionID As String)
        Dim datarows2() As DataRow
        Dim datarow As DataRow
        If MyControllerInterface Is Nothing Then
            Exit Sub
        End If
        datarows2 = Rollerblind.Tables("rollerblind").Select("fxid = '" + FunctionID + "'")

        If datarows2.Length > 0 Then
            datarow = datarows2(0)
            If Command.Tables("command").Rows(0)("value") = "CMDUP" Then
                MyControllerInterface.SetFunctionInput(FunctionID, 0, True)
            End If


            If Command.Tables("command").Rows(0)("value") = "CMDDOWN" Then
                MyControllerInterface.SetFunctionInput(FunctionID, 1, True)
            End If
            datarow("status") = "ON"
            Rollerblind.WriteXml("NandFlash/WebServer/data/rollerblind.xml")

        End If

        If Command.Tables("command").Rows(0)("obj") = "!ALL!" Then
            For i As Integer = 0 To Rollerblind.Tables("rollerblind").Rows.Count - 1

                FunctionID = CType(Rollerblind.Tables("rollerblind").Rows(i)("fxid"), String)
                If Command.Tables("command").Rows(0)("value") = "UP" Then
                    MyControllerInterface.SetFunctionInput(FunctionID, 0, True)
                End If
                If Command.Tables("command").Rows(0)("value") = "DOWN" Then
                    MyControllerInterface.SetFunctionInput(FunctionID, 1, True)
                End If
            Next
        End If


    End Sub
    ''' <summary>
    ''' ZONEON selects input 1 and any other value selects input 0. The chosen input is pulsed for
    ''' 150 ms when the row's armour field differs from the request, and the request is stored in
    ''' the status field.
    ''' </summary>
    Private Sub Update_AllarmArmour_on_SmartHouse(ByVal FunctionID As String, ByVal NewValue As String)
        Dim datarows2() As DataRow
        Dim dvalue As Integer
        If MyControllerInterface Is Nothing Then
            Exit Sub
        End If
        datarows2 = Allarm.Tables("allarm").Select("fxid = '" + FunctionID + "'")
        If datarows2.Length > 0 Then
            Dim datarow As DataRow = datarows2(0)

            If datarow("armour") <> NewValue Then
                If NewValue = "ZONEON" Then
                    dvalue = 1
                Else
                    dvalue = 0
                End If
                MyControllerInterface.SetFunctionInput(FunctionID, dvalue, True)
                Thread.Sleep(150)
                MyControllerInterface.SetFunctionInput(FunctionID, dvalue, False)
                datarow("status") = NewValue
                Allarm.WriteXml("NandFlash/WebServer/data/allarm.xml")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Pulses input 0 for 150 ms without checking the current state, then stores the requested
    ''' value as the row's status.
    ''' </summary>
    Private Sub Update_AllarmSmokeWaterReset_on_SmartHouse(ByVal FunctionID As String, ByVal NewValue As String)
        If MyControllerInterface Is Nothing Then
            Exit Sub
        End If
        Dim datarows2() As DataRow
        datarows2 = Allarm.Tables("allarm").Select("fxid = '" + FunctionID + "'")
        If datarows2.Length > 0 Then
            Dim datarow As DataRow = datarows2(0)

            MyControllerInterface.SetFunctionInput(FunctionID, 0, True)
            Thread.Sleep(150)
            MyControllerInterface.SetFunctionInput(FunctionID, 0, False)
            datarow("status") = NewValue
            Allarm.WriteXml("NandFlash/WebServer/data/allarm.xml")
        End If
    End Sub
    ''' <summary>
    ''' NewValue is "min!max". Each end is clamped against the function's range from FX_Pir_Dic,
    ''' converted with Calcolo_LuxmeterAnalink, and written to parameter 0 for the minimum and
    ''' parameter 1 for the maximum.
    ''' </summary>
    Private Sub Update_LightSensorLimit_on_SmartHouse(ByVal FunctionID As String, ByVal NewValue As String)
        Dim datarows2() As DataRow
        Dim ValoreMassimo_analink As Integer
        Dim ValoreMinimo_analink As Integer
        Dim Scale As Integer
        Dim ValorePirMassimo As String
        Dim ValorePirMinimo As String

        Dim AnalinkValue As Double
        Dim RangeScelti() As String = Split(NewValue, "!")
        ValorePirMinimo = RangeScelti(0)
        ValorePirMassimo = RangeScelti(1)

        datarows2 = LightPir.Tables("lightpir").Select("fxid = '" + FunctionID + "'")
        If datarows2.Length > 0 Then
            Dim ValorePir As List(Of String)
            ' The list is built as (RangeMin, RangeMax, Scale, ONLimit, OFFLimit) in
            ' ElaboraStringaFunzione; RangeMax selects the formula in Calcolo_LuxmeterAnalink. An
            ' id not in the dictionary throws KeyNotFoundException, and CheckForNewCommand drops
            ' the command.
            ValorePir = Global_Variables.FX_Pir_Dic(FunctionID)
            ValoreMassimo_analink = CType(ValorePir(1), Integer)
            ValoreMinimo_analink = CType(ValorePir(0), Integer)
            Scale = CType(ValorePir(2), Integer)

            ' Only crossing values are clamped: a minimum above RangeMax becomes RangeMax, and a
            ' maximum below RangeMin becomes RangeMin. All other values pass through unchanged.
            If CType(ValorePirMinimo, Double) > ValoreMassimo_analink Then
                ValorePirMinimo = CType(ValoreMassimo_analink, String)
            End If
            If CType(ValorePirMassimo, Double) < ValoreMinimo_analink Then
                ValorePirMassimo = CType(ValoreMinimo_analink, String)
            End If

            AnalinkValue = Convert.ToDouble(Calcolo_LuxmeterAnalink(ValoreMassimo_analink, ValoreMinimo_analink, ValorePirMinimo))
            MyControllerInterface.SetFunctionParameterValue(FunctionID, 0, AnalinkValue)
            AnalinkValue = Convert.ToDouble(Calcolo_LuxmeterAnalink(ValoreMassimo_analink, ValoreMinimo_analink, ValorePirMassimo))
            MyControllerInterface.SetFunctionParameterValue(FunctionID, 1, AnalinkValue)

        End If
    End Sub
    ''' <summary>
    ''' Inverse of Calcolo_LuxmeterValue, with the formula selected by RangeMax. Log is the natural
    ''' logarithm from the imported System.Math, so Log(x)/Log(10) is log10(x). On the 5000 range
    ''' with RangeMin 5, a value of 50 gives 255*1/3 = 85. On the 300000 range, 500 gives 255*2/2 =
    ''' 255. The 100000 range ignores MinLimit: 1000 gives 128*4/3 = 170.67, returned as "171". Any
    ''' other RangeMax returns "0".
    ''' </summary>
    Private Function Calcolo_LuxmeterAnalink(ByVal MaxLimit As Integer, ByVal MinLimit As Integer, ByVal Value As Double) As String
        Dim luxlimit As Integer
        Dim CalculatedValue As Double
        luxlimit = MaxLimit

        Select Case luxlimit
            Case 5000
                'valore massimo limite 5000
                CalculatedValue = (255 * Log(Value / MinLimit) / Log(10)) / 3
                Return CalculatedValue.ToString("0")
            Case 300000
                'valore massimo limite 300000
                CalculatedValue = (255 * Log(Value / MinLimit) / Log(10)) / 2
                Return CalculatedValue.ToString("0")
            Case 100000
                'valore massimo limite 100000
                CalculatedValue = (128 * Log(10 * Value) / Log(10)) / 3
                Return CalculatedValue.ToString("0")
        End Select
        Return "0"
    End Function
    ''' <summary>
    ''' Maps "min!max" linearly onto 0–255 over the range in FX_Temperature_Dic and writes
    ''' parameters 0 and 1. With a 0..50 range, 21.3 gives floor(21.3*255/50) = 108.
    ''' Update_TemperatureDataTable reads that back as 108*50/255 = 21.18 and shows 21 after
    ''' half-unit rounding. An empty end returns before either parameter is written.
    ''' </summary>
    Private Sub Update_TemperatureSensorLimit_on_SmartHouse(ByVal FunctionID As String, ByVal NewValue As String)
        Dim ValoreMassimo_analink As Integer
        Dim ValoreMinimo_analink As Integer
        Dim ValoreAnalink As Integer
        Dim ValoreMassimo As String
        Dim ValoreMinimo As String
        Dim RangeScelti() As String = Split(NewValue, "!")
        Dim TemperaturePoint As List(Of String)
        ValoreMinimo = RangeScelti(0)
        ValoreMassimo = RangeScelti(1)
        If ValoreMassimo = "" Or ValoreMinimo = "" Then Exit Sub


        TemperaturePoint = Global_Variables.FX_Temperature_Dic(FunctionID)
        ValoreMassimo_analink = CType(TemperaturePoint(1), Integer)
        ValoreMinimo_analink = CType(TemperaturePoint(0), Integer)

        ValoreAnalink = Math.Floor((Convert.ToDouble(ValoreMinimo) - ValoreMinimo_analink) * 255 / (ValoreMassimo_analink - ValoreMinimo_analink))
        MyControllerInterface.SetFunctionParameterValue(FunctionID, 0, ValoreAnalink)


        ValoreAnalink = Math.Floor((Convert.ToDouble(ValoreMassimo) - ValoreMinimo_analink) * 255 / (ValoreMassimo_analink - ValoreMinimo_analink))
        MyControllerInterface.SetFunctionParameterValue(FunctionID, 1, ValoreAnalink)
    End Sub
    ''' <summary>
    ''' Writes the first value to parameter 0 and the second to parameter 2, the two slots
    ''' Update_TemperatureRegDataTable reads back as the heat and cool set points. There is no row
    ''' check: an unknown id throws on datarows2(0), and CheckForNewCommand deletes the command.
    ''' </summary>
    Private Sub Update_TemperatureRegulatorSetpoint_on_SmartHouse(ByVal FunctionID As String, ByVal NewValue As String)
        Dim datarows2() As DataRow
        Dim SetPointMassimo As String
        Dim SetPointMinimo As String
        Dim RangeScelti() As String = Split(NewValue, "!")
        SetPointMinimo = RangeScelti(0)
        SetPointMassimo = RangeScelti(1)

        datarows2 = TemperatureReg.Tables("Temperaturereg").Select("fxid = '" + FunctionID + "'")
        Dim SensorType As Integer
        Dim AnalinkValue As Integer

        SensorType = CType(datarows2(0)("sensorType"), Integer)
        AnalinkValue = CalcolaValoreAnlinkTempRegSetPoint(SensorType, Convert.ToDouble(SetPointMinimo))
        MyControllerInterface.SetFunctionParameterValue(FunctionID, 0, AnalinkValue)
        AnalinkValue = CalcolaValoreAnlinkTempRegSetPoint(SensorType, Convert.ToDouble(SetPointMassimo))
        MyControllerInterface.SetFunctionParameterValue(FunctionID, 2, AnalinkValue)

    End Sub
    ''' <summary>
    ''' Uses a fixed 0..25 scale, not a range from the project file. A minimum above the maximum
    ''' raises the maximum to match. For example, 12.3 gives floor(12.3*255/25) = 125, which is read
    ''' back as 12.25 and shown as 12.5 after half-step rounding.
    ''' </summary>
    Private Sub Update_WindSpeedSensorLimit_on_SmartHouse(ByVal FunctionID As String, ByVal NewValue As String)
        Dim ValoreMassimo_analink As Integer
        Dim ValoreMinimo_analink As Integer
        Dim ValoreAnalink As Integer
        Dim ValoreMassimo As String
        Dim ValoreMinimo As String
        Dim RangeScelti() As String = Split(NewValue, "!")
        ValoreMinimo = RangeScelti(0)
        ValoreMassimo = RangeScelti(1)
        If Convert.ToDouble(ValoreMinimo) > Convert.ToDouble(ValoreMassimo) Then
            ValoreMassimo = ValoreMinimo
        End If


        ValoreMassimo_analink = 25
        ValoreMinimo_analink = 0

        ValoreAnalink = Math.Floor((Convert.ToDouble(ValoreMinimo) - ValoreMinimo_analink) * 255 / (ValoreMassimo_analink - ValoreMinimo_analink))
        MyControllerInterface.SetFunctionParameterValue(FunctionID, 0, ValoreAnalink)


        ValoreAnalink = Math.Floor((Convert.ToDouble(ValoreMassimo) - ValoreMinimo_analink) * 255 / (ValoreMassimo_analink - ValoreMinimo_analink))
        MyControllerInterface.SetFunctionParameterValue(FunctionID, 1, ValoreAnalink)
    End Sub
    Private Sub Update_HumiditySensorLimit_on_SmartHouse(ByVal FunctionID As String, ByVal NewValue As String)
        Dim datarows2() As DataRow
        Dim ValoreMassimo_analink As Integer
        Dim ValoreMinimo_analink As Integer
        Dim ValoreAnalink As Integer
        Dim ValoreMassimo As String
        Dim ValoreMinimo As String

        Dim RangeScelti() As String = Split(NewValue, "!")
        ValoreMinimo = RangeScelti(0)
        ValoreMassimo = RangeScelti(1)
        ' Both limits are written only when the id is in the humidity table; an unknown id leaves
        ' the controller untouched.
        datarows2 = Humidity.Tables("humidity").Select("fxid = '" + FunctionID + "'")
        If datarows2.Length > 0 Then
            ' Limits are written against 5..95, the scale they are read back on, so 41 gives
            ' floor(36*255/90) = 102.
            ValoreMassimo_analink = 95
            ValoreMinimo_analink = 5
            ValoreAnalink = Math.Floor((Convert.ToDouble(ValoreMinimo) - ValoreMinimo_analink) * 255 / (ValoreMassimo_analink - ValoreMinimo_analink))
            MyControllerInterface.SetFunctionParameterValue(FunctionID, 0, ValoreAnalink)

            ValoreAnalink = Math.Floor((Convert.ToDouble(ValoreMassimo) - ValoreMinimo_analink) * 255 / (ValoreMassimo_analink - ValoreMinimo_analink))
            MyControllerInterface.SetFunctionParameterValue(FunctionID, 1, ValoreAnalink)
        End If

    End Sub
    ''' <summary>
    ''' NewValue is "day!month!year!minutes!hours!seconds", with minutes before hours. The month
    ''' field is one less than the SYSTEMTIME month, so 0 becomes 1. SetSystemTime treats the fields
    ''' as UTC, the same clock that Update_System_Time reports. A non-numeric field throws, and the
    ''' command is deleted.
    ''' </summary>
    Private Sub Update_Time_on_SmartHouse(ByVal FunctionID As String, ByVal NewValue As String)
        Dim RangeScelti() As String = Split(NewValue, "!")

        Dim day As Integer = Convert.ToInt32(RangeScelti(0))
        Dim month As Integer = Convert.ToInt32(RangeScelti(1)) + 1
        Dim year As Integer = Convert.ToInt32(RangeScelti(2))
        Dim minutes As Integer = Convert.ToInt32(RangeScelti(3))
        Dim hours As Integer = Convert.ToInt32(RangeScelti(4))
        Dim seconds As Integer = Convert.ToInt32(RangeScelti(5))
        Dim SysTime As New WINCE_SYSTEMTIME
        SysTime.Year = year
        SysTime.Month = month
        SysTime.DayOfWeek = 0
        SysTime.Day = day
        SysTime.Hour = hours
        SysTime.Minute = minutes
        SysTime.Second = seconds
        SysTime.Milliseconds = 0

        SetSystemTime(SysTime)
    End Sub

    ''' <summary>
    ''' START holds input 0 True and marks waitstate ON; Update_Timers_DataTable releases input 0
    ''' once output 0 turns on. Any other value clears waitstate, drops input 0 and pulses input 1
    ''' for 150 ms.
    ''' </summary>
    Private Sub Update_Timers_on_SmartHouse(ByVal FunctionID As String, ByVal NewValue As String)
        Dim datarows2() As DataRow
        datarows2 = Timers.Tables("timers").Select("fxid = '" + FunctionID + "'")
        If datarows2.Length > 0 Then
            If NewValue = "START" Then
                MyControllerInterface.SetFunctionInput(FunctionID, 0, True)
                If datarows2.Length > 0 Then
                    datarows2(0)("waitstate") = "ON"
                End If
            Else
                If datarows2.Length > 0 Then
                    datarows2(0)("waitstate") = "OFF"
                End If
                MyControllerInterface.SetFunctionInput(FunctionID, 0, False)
                MyControllerInterface.SetFunctionInput(FunctionID, 1, True)
                Thread.Sleep(150)
                MyControllerInterface.SetFunctionInput(FunctionID, 1, False)
            End If

        End If
    End Sub
    ''' <summary>
    ''' Writes the "on!off" delays to parameters 0 and 1, which Update_Timers_DataTable reads back
    ''' as ondelay and offdelay. The strings are converted implicitly on the call.
    ''' </summary>
    Private Sub Update_TimersSetup_on_SmartHouse(ByVal FunctionID As String, ByVal NewValue As String)
        Dim datarows2() As DataRow
        Dim DelayOn As String
        Dim DelayOf As String
        Dim RangeScelti() As String = Split(NewValue, "!")

        DelayOn = RangeScelti(0)
        DelayOf = RangeScelti(1)

        datarows2 = Timers.Tables("timers").Select("fxid = '" + FunctionID + "'")
        If datarows2.Length > 0 Then
            MyControllerInterface.SetFunctionParameterValue(FunctionID, 0, DelayOn)
            MyControllerInterface.SetFunctionParameterValue(FunctionID, 1, DelayOf)
        End If
    End Sub

#End Region
#Region "On output"
    ''' <summary>
    ''' Reads every CarHeating function back from the controller. Outputs 0 and 1 become Status and
    ''' manual, parameters 2 and 3 the times, parameters 0 and 1 divided by 10 the set points, and
    ''' string parameters 0–4 become cal1–cal5. A lost connection ends the loop, so later rows keep
    ''' their previous values.
    ''' </summary>
    Private Sub Update_CarHeatingDataTable()
        Dim FunctionID As String
        Dim VirtualOutputState As String
        Dim ONTime As Integer
        Dim OFFTime As Integer
        Dim overOffSetPointTmp As Double
        Dim overOnSetPointTmp As Double
        Dim ValoreString As String
        For i As Integer = 0 To CarHeating.Tables("carheating").Rows.Count - 1

            FunctionID = CType(CarHeating.Tables("carheating").Rows(i)("fxid"), String)

            If MyControllerInterface.GetConnectionStatus() = False Then
                Exit Sub
            End If

            VirtualOutputState = MyControllerInterface.GetFunctionVirtualOutputState(FunctionID, 0)
            ' States are compared as lower-cased text, so a Boolean False, which becomes "False",
            ' and the string "false" both count as OFF.
            If LCase(VirtualOutputState) = "false" Then
                CarHeating.Tables("carheating").Rows(i)("Status") = "OFF"
            Else
                CarHeating.Tables("carheating").Rows(i)("Status") = "ON"
            End If
            VirtualOutputState = MyControllerInterface.GetFunctionVirtualOutputState(FunctionID, 1)
            If LCase(VirtualOutputState) = "false" Then
                CarHeating.Tables("carheating").Rows(i)("manual") = "OFF"
            Else
                CarHeating.Tables("carheating").Rows(i)("manual") = "ON"
            End If

            ONTime = MyControllerInterface.GetFunctionParameterValue(FunctionID, 2)
            CarHeating.Tables("carheating").Rows(i)("SetTime1") = ONTime

            OFFTime = MyControllerInterface.GetFunctionParameterValue(FunctionID, 3)
            CarHeating.Tables("carheating").Rows(i)("SetTime2") = OFFTime


            overOnSetPointTmp = MyControllerInterface.GetFunctionParameterValue(FunctionID, 0) / 10
            CarHeating.Tables("carheating").Rows(i)("SetTemp1") = overOnSetPointTmp
            overOffSetPointTmp = MyControllerInterface.GetFunctionParameterValue(FunctionID, 1) / 10
            CarHeating.Tables("carheating").Rows(i)("SetTemp2") = overOffSetPointTmp

            ValoreString = MyControllerInterface.GetFunctionParameterString(FunctionID, 0)
            CarHeating.Tables("carheating").Rows(i)("cal1") = ValoreString
            ValoreString = MyControllerInterface.GetFunctionParameterString(FunctionID, 1)
            CarHeating.Tables("carheating").Rows(i)("cal2") = ValoreString
            ValoreString = MyControllerInterface.GetFunctionParameterString(FunctionID, 2)
            CarHeating.Tables("carheating").Rows(i)("cal3") = ValoreString
            ValoreString = MyControllerInterface.GetFunctionParameterString(FunctionID, 3)
            CarHeating.Tables("carheating").Rows(i)("cal4") = ValoreString
            ValoreString = MyControllerInterface.GetFunctionParameterString(FunctionID, 4)
            CarHeating.Tables("carheating").Rows(i)("cal5") = ValoreString
        Next
    End Sub
    Private Sub Update_LightDataTable()
        Dim FunctionID As String
        Dim VirtualOutputState As String
        For i As Integer = 0 To Me.Light.Tables("light").Rows.Count - 1

            FunctionID = CType(Me.Light.Tables("light").Rows(i)("fxid"), String)
            VirtualOutputState = MyControllerInterface.GetFunctionVirtualOutputState(FunctionID, 0)
            If LCase(VirtualOutputState) = "false" Then
                Me.Light.Tables("light").Rows(i)("Status") = "OFF"
            Else
                Me.Light.Tables("light").Rows(i)("Status") = "ON"
            End If

        Next



    End Sub
    Private Sub Update_RollerBlindDataTable()
        Dim FunctionID As String
        Dim VirtualOutputState As String
        For i As Integer = 0 To Me.Rollerblind.Tables("rollerblind").Rows.Count - 1

            FunctionID = CType(Me.Rollerblind.Tables("rollerblind").Rows(i)("fxid"), String)
            VirtualOutputState = MyControllerInterface.GetFunctionVirtualOutputState(FunctionID, 0)
            If LCase(VirtualOutputState) = "false" Then
                Me.Rollerblind.Tables("rollerblind").Rows(i)("Status") = "OFF"
            Else
                Me.Rollerblind.Tables("rollerblind").Rows(i)("Status") = "ON"
            End If

        Next
    End Sub
    ''' <summary>
    ''' Besides the status and delays, this refresh completes a START: when output 0 is on and
    ''' waitstate is ON, it clears waitstate and releases input 0, which Update_Timers_on_SmartHouse
    ''' left held.
    ''' </summary>
    Private Sub Update_Timers_DataTable()
        Dim FunctionID As String
        Dim VirtualOutputState As String
        For i As Integer = 0 To Me.Timers.Tables("timers").Rows.Count - 1
            FunctionID = CType(Me.Timers.Tables("timers").Rows(i)("fxid"), String)
            VirtualOutputState = MyControllerInterface.GetFunctionVirtualOutputState(FunctionID, 0)
            If LCase(VirtualOutputState) = "false" Then
                Me.Timers.Tables("timers").Rows(i)("Status") = "OFF"
            Else
                Me.Timers.Tables("timers").Rows(i)("Status") = "ON"
                If Me.Timers.Tables("timers").Rows(i)("waitstate") = "ON" Then
                    Me.Timers.Tables("timers").Rows(i)("waitstate") = "OFF"
                    MyControllerInterface.SetFunctionInput(FunctionID, 0, False)
                End If
            End If
            VirtualOutputState = MyControllerInterface.GetFunctionParameterValue(FunctionID, 0)
            Me.Timers.Tables("timers").Rows(i)("ondelay") = VirtualOutputState
            VirtualOutputState = MyControllerInterface.GetFunctionParameterValue(FunctionID, 1)
            Me.Timers.Tables("timers").Rows(i)("offdelay") = VirtualOutputState

        Next
    End Sub
    Private Sub Update_SequenceDataTable()
        Dim FunctionID As String
        Dim VirtualOutputState As String
        For i As Integer = 0 To Me.Sequence.Tables("sequence").Rows.Count - 1

            FunctionID = CType(Me.Sequence.Tables("sequence").Rows(i)("fxid"), String)
            VirtualOutputState = MyControllerInterface.GetFunctionVirtualOutputState(FunctionID, 0)
            If LCase(VirtualOutputState) = "false" Then
                Me.Sequence.Tables("sequence").Rows(i)("Status") = "OFF"
            Else
                Me.Sequence.Tables("sequence").Rows(i)("Status") = "ON"
            End If

        Next

    End Sub
    ''' <summary>
    ''' Status comes from output 0 for every alarm row. Outputs 2 and 3 (armour and zonearmour) are
    ''' read only for Fx_Alarm entries, whose FX_Allarm_Dic list holds "X". Smoke and water rows
    ''' keep the fixed zonearmour label they were built with.
    ''' </summary>
    Private Sub Update_AllarmDataTable()
        Dim FunctionID As String
        Dim VirtualOutputState As String
        Dim datarows2() As DataRow
        Dim FunctionData As List(Of String)
        For i As Integer = 0 To Me.Allarm.Tables("allarm").Rows.Count - 1
            FunctionID = CType(Me.Allarm.Tables("allarm").Rows(i)("fxid"), String)
            datarows2 = Allarm.Tables("allarm").Select("fxid = '" + FunctionID + "'")

            If datarows2.Length > 0 Then
                'Update current smoke status
                FunctionData = FX_Allarm_Dic(FunctionID)   ' List(0) is empty if no alarm zone is associated to this function
                VirtualOutputState = MyControllerInterface.GetFunctionVirtualOutputState(FunctionID, 0)
                If LCase(VirtualOutputState) = "false" Then
                    ' Table lookups by name ignore case when the name is unique, so "Allarm"
                    ' reaches the same table as "allarm".
                    Me.Allarm.Tables("Allarm").Rows(i)("Status") = "NO"
                Else
                    Me.Allarm.Tables("Allarm").Rows(i)("Status") = "YES"
                End If


                If FunctionData(0) <> "" Then 'Se è associato ad una zona di allarme faccio vedere anche quella 
                    VirtualOutputState = MyControllerInterface.GetFunctionVirtualOutputState(FunctionID, 2)
                    If LCase(VirtualOutputState) = "false" Then
                        Me.Allarm.Tables("Allarm").Rows(i)("armour") = "NO"
                    Else
                        Me.Allarm.Tables("Allarm").Rows(i)("armour") = "YES"
                    End If
                End If

                If FunctionData(0) <> "" Then 'Se è associata a una zona di allarme mostro anche lo status
                    VirtualOutputState = MyControllerInterface.GetFunctionVirtualOutputState(FunctionID, 3)
                    If LCase(VirtualOutputState) = "false" Then
                        Me.Allarm.Tables("Allarm").Rows(i)("zonearmour") = "NO"
                    Else
                        Me.Allarm.Tables("Allarm").Rows(i)("zonearmour") = "YES"
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' For each temperature function, the live reading becomes a display value: through
    ''' m_TemperatureTable when RangeMax is 60, and linearly otherwise. Parameters 0 and 1 become on
    ''' and off set points rounded to half units, and output 0 becomes the status.
    ''' </summary>
    Private Sub Update_TemperatureDataTable()
        Dim FunctionID As String
        Dim NewValue As String
        Dim overOnSetPointTmp As Double
        Dim overOffSetPointTmp As Double
        Dim ValueTemperaturetmp As Double
        Dim StrangeAnlinkTemperature As Boolean = False
        Dim ValoreMinAnalinkLimit As Integer
        Dim ValoreMaxAnalinkLimit As Integer
        Dim ValoreAnalinkCorrente As Integer
        Dim VirtualStatus As Boolean
        Dim TemperaturePoint As List(Of String)
        For i As Integer = 0 To Me.Temperature.Tables("Temperature").Rows.Count - 1
            StrangeAnlinkTemperature = False
            FunctionID = CType(Me.Temperature.Tables("temperature").Rows(i)("fxid"), String)

            TemperaturePoint = Global_Variables.FX_Temperature_Dic(FunctionID)
            ValoreMaxAnalinkLimit = CType(TemperaturePoint(1), Integer)
            ValoreMinAnalinkLimit = CType(TemperaturePoint(0), Integer)
            ' The raw value loses 1, and one more unless RangeMax is 50. With a 0..50 range, a raw
            ' 103 becomes 102 and shows as 102*50/255 = "20.0".
            ValoreAnalinkCorrente = MyControllerInterface.GetFunctionValue(FunctionID, 0) - 1
            If ValoreAnalinkCorrente > 0 And ValoreMaxAnalinkLimit <> 50 Then
                ValoreAnalinkCorrente = ValoreAnalinkCorrente - 1
            End If
            ' The table path is indexed by the reduced reading. A raw 0 gives index -1, which is
            ' flagged and shown as "-".
            If ValoreMaxAnalinkLimit = 60 Then
                If ValoreAnalinkCorrente > -1 Then
                    ValueTemperaturetmp = Convert.ToDouble(Me.m_TemperatureTable(ValoreAnalinkCorrente))
                Else
                    StrangeAnlinkTemperature = True
                    ValueTemperaturetmp = ValoreMinAnalinkLimit
                End If
            Else
                ValueTemperaturetmp = (ValoreAnalinkCorrente * (ValoreMaxAnalinkLimit - ValoreMinAnalinkLimit) / 255) + ValoreMinAnalinkLimit
            End If


            ' Linear results below RangeMin, such as from a reduced reading of -1, are shown as
            ' "-".
            If ValueTemperaturetmp < ValoreMinAnalinkLimit Then
                Me.Temperature.Tables("Temperature").Rows(i)("value") = "-"
            Else
                If StrangeAnlinkTemperature Then
                    Me.Temperature.Tables("Temperature").Rows(i)("value") = "-"
                Else
                    Me.Temperature.Tables("Temperature").Rows(i)("value") = Strings.Format(System.Math.Round(ValueTemperaturetmp, 1), "0.0")
                End If
            End If

            ' Set points are converted without the offsets applied to the live reading.
            ValoreAnalinkCorrente = MyControllerInterface.GetFunctionParameterValue(FunctionID, 0)
            ValueTemperaturetmp = (ValoreAnalinkCorrente * (ValoreMaxAnalinkLimit - ValoreMinAnalinkLimit) / 255) + ValoreMinAnalinkLimit
            overOnSetPointTmp = GetHalfDegreePrecision(ValueTemperaturetmp)
            Me.Temperature.Tables("Temperature").Rows(i)("onvalue") = overOnSetPointTmp
            ValoreAnalinkCorrente = MyControllerInterface.GetFunctionParameterValue(FunctionID, 1)
            ValueTemperaturetmp = (ValoreAnalinkCorrente * (ValoreMaxAnalinkLimit - ValoreMinAnalinkLimit) / 255) + ValoreMinAnalinkLimit
            overOffSetPointTmp = GetHalfDegreePrecision(ValueTemperaturetmp)
            Me.Temperature.Tables("Temperature").Rows(i)("offvalue") = overOffSetPointTmp
            VirtualStatus = MyControllerInterface.GetFunctionVirtualOutputState(FunctionID, 0)

            ' The Boolean becomes the text "True" or "False" before the lower-case test.
            NewValue = VirtualStatus
            If LCase(NewValue) = "false" Then
                Me.Temperature.Tables("Temperature").Rows(i)("Status") = "OFF"
            Else
                Me.Temperature.Tables("Temperature").Rows(i)("Status") = "ON"
            End If

        Next
    End Sub
    ''' <summary>
    ''' Same read-back as for temperatures, over a fixed 0..25 scale. A raw 104 becomes 102 and
    ''' shows "10.0"; a raw 0 becomes -1 and shows "-".
    ''' </summary>
    Private Sub Update_WindspeedDataTable()
        Dim FunctionID As String
        Dim NewValue As String
        Dim overOnSetPointTmp As Double
        Dim overOffSetPointTmp As Double
        Dim ValueWindspeedtmp As Double
        Dim ValoreMinAnalinkLimit As Integer
        Dim ValoreMaxAnalinkLimit As Integer
        Dim ValoreAnalinkCorrente As Integer
        Dim VirtualStatus As Boolean
        Dim RangeValueMin As Double
        Dim RangeValueMax As Double
        Dim datarows2() As DataRow

        For i As Integer = 0 To Me.Windspeed.Tables("Windspeed").Rows.Count - 1

            FunctionID = CType(Me.Windspeed.Tables("Windspeed").Rows(i)("fxid"), String)
            datarows2 = Windspeed.Tables("Windspeed").Select("fxid = '" + FunctionID + "'")
            ValoreAnalinkCorrente = MyControllerInterface.GetFunctionValue(FunctionID, 0) - 1
            ValoreMaxAnalinkLimit = 25
            ValoreMinAnalinkLimit = 0
            If ValoreAnalinkCorrente > 0 Then
                ValoreAnalinkCorrente = ValoreAnalinkCorrente - 1
            End If
            ValueWindspeedtmp = (ValoreAnalinkCorrente * (ValoreMaxAnalinkLimit - ValoreMinAnalinkLimit) / 255) + ValoreMinAnalinkLimit

            If ValueWindspeedtmp < 0 Then
                Me.Windspeed.Tables("Windspeed").Rows(i)("value") = "-"
            Else
                Me.Windspeed.Tables("Windspeed").Rows(i)("value") = Strings.Format(System.Math.Round(ValueWindspeedtmp, 1), "0.0")
            End If


            ValoreAnalinkCorrente = MyControllerInterface.GetFunctionParameterValue(FunctionID, 0)
            RangeValueMin = (ValoreAnalinkCorrente * (ValoreMaxAnalinkLimit - ValoreMinAnalinkLimit) / 255) + ValoreMinAnalinkLimit
            overOnSetPointTmp = GetHalfDegreePrecision(RangeValueMin)
            Me.Windspeed.Tables("Windspeed").Rows(i)("onvalue") = overOnSetPointTmp
            ValoreAnalinkCorrente = MyControllerInterface.GetFunctionParameterValue(FunctionID, 1)
            RangeValueMax = (ValoreAnalinkCorrente * (ValoreMaxAnalinkLimit - ValoreMinAnalinkLimit) / 255) + ValoreMinAnalinkLimit
            overOffSetPointTmp = GetHalfDegreePrecision(RangeValueMax)
            Me.Windspeed.Tables("Windspeed").Rows(i)("offvalue") = overOffSetPointTmp
            VirtualStatus = MyControllerInterface.GetFunctionVirtualOutputState(FunctionID, 0)

            NewValue = VirtualStatus
            If LCase(NewValue) = "false" Then
                Me.Windspeed.Tables("Windspeed").Rows(i)("Status") = "OFF"
            Else
                Me.Windspeed.Tables("Windspeed").Rows(i)("Status") = "ON"
            End If
        Next


    End Sub
    ''' <summary>
    ''' Converts each row's reading and set points using the sensorType stored at load. The reading
    ''' (raw minus one) goes through CalcolaValoreTempReg. Parameters 0 (heat) and 2 (cool) go
    ''' through CalcolaValoreTempRegSetPoint and are then rounded to half units.
    ''' </summary>
    Private Sub Update_TemperatureRegDataTable()
        Dim FunctionID As String
        Dim NewValue As String
        Dim overOnSetPointTmp As Double
        Dim overOffSetPointTmp As Double
        Dim ValueTemperaturetmp As Double
        Dim StrangeAnlinkTemperature As Boolean = False
        Dim ValoreAnalinkCorrente As Integer
        Dim VirtualStatus As Boolean
        Dim SensorType As Integer
        For i As Integer = 0 To Me.TemperatureReg.Tables("Temperaturereg").Rows.Count - 1
            ' The error flag is passed ByRef and is only ever set by the converter, so it must be
            ' cleared here for each row.
            StrangeAnlinkTemperature = False
            FunctionID = CType(Me.TemperatureReg.Tables("temperaturereg").Rows(i)("fxid"), String)
            SensorType = CType(Me.TemperatureReg.Tables("Temperaturereg").Rows(i)("sensorType"), Integer)

            ValoreAnalinkCorrente = MyControllerInterface.GetFunctionValue(FunctionID, 0) - 1
            ValueTemperaturetmp = CalcolaValoreTempReg(SensorType, ValoreAnalinkCorrente, StrangeAnlinkTemperature)


            If StrangeAnlinkTemperature Then
                Me.TemperatureReg.Tables("Temperaturereg").Rows(i)("value") = "-"
            Else
                Me.TemperatureReg.Tables("Temperaturereg").Rows(i)("value") = ValueTemperaturetmp.ToString("0.0")
            End If

            ValoreAnalinkCorrente = MyControllerInterface.GetFunctionParameterValue(FunctionID, 0)
            ValueTemperaturetmp = CalcolaValoreTempRegSetPoint(SensorType, ValoreAnalinkCorrente)
            overOnSetPointTmp = GetHalfDegreePrecision(ValueTemperaturetmp)
            Me.TemperatureReg.Tables("Temperaturereg").Rows(i)("SetPointHeat") = overOnSetPointTmp
            ValoreAnalinkCorrente = MyControllerInterface.GetFunctionParameterValue(FunctionID, 2)
            ValueTemperaturetmp = CalcolaValoreTempRegSetPoint(SensorType, ValoreAnalinkCorrente)
            overOffSetPointTmp = GetHalfDegreePrecision(ValueTemperaturetmp)
            Me.TemperatureReg.Tables("Temperaturereg").Rows(i)("SetPointCool") = overOffSetPointTmp
            VirtualStatus = MyControllerInterface.GetFunctionVirtualOutputState(FunctionID, 0)

            NewValue = VirtualStatus
            If LCase(NewValue) = "false" Then
                Me.TemperatureReg.Tables("Temperaturereg").Rows(i)("Status") = "OFF"
            Else
                Me.TemperatureReg.Tables("Temperaturereg").Rows(i)("Status") = "ON"
            End If
        Next

    End Sub
    ''' <summary>
    ''' analinkValue arrives already reduced by 1, so a controller reading of 0 is -1 here. Types 0,
    ''' 1, 3 and 4 flag that as a data error; DataError is only ever set, never cleared. In VB "/" is
    ''' floating-point division, so type 1 with 107 gives 20.98. An unknown type returns 0.
    ''' </summary>
    Private Function CalcolaValoreTempReg(ByVal tipo As Integer, ByVal analinkValue As Integer, ByRef DataError As Boolean) As Double
        Select Case tipo
            Case 0   'Indoor temperature
                If analinkValue < 0 Then
                    DataError = True
                End If
                ' This type subtracts another 1, so a raw 103 arrives as 102 and gives 101*50/255
                ' = 19.8.
                Return ((analinkValue - 1) * 50) / 255 + 0
            Case 1  'Inlinetemperature
                If analinkValue < 0 Then
                    DataError = True
                End If
                Return (analinkValue * 50) / 255 + 0
            Case 2  'Outdoor
                ' A reading above 0 is reduced once more and then mapped over 10..35. A reading of
                ' -1 is not flagged and gives 10 - 25/255, about 9.9.
                If analinkValue > 0 Then
                    analinkValue -= 1
                End If
                Return (analinkValue * 25) / 255 + 10
            Case 3  'TempSensorWater
                If analinkValue < 0 Then
                    DataError = True
                End If
                Return (analinkValue * 50) / 255 + 0
            Case 4  'TempSensorLogaritmic external temperature
                If analinkValue > 0 Then
                    analinkValue -= 1
                ElseIf analinkValue < 0 Then
                    DataError = True
                    Return 0
                End If
                ' The index is one below the reading, so raw values 1 and 2 both read entry 0.
                Return Convert.ToDouble(Me.m_TemperatureTable(analinkValue))
        End Select

    End Function
    ''' <summary>
    ''' Types 0, 1 and 3 read tenths, so 215 gives 21.5. Types 2 and 4 invert the write formulas:
    ''' 102 gives 102*25/255+10 = 20, and 85 gives 85*90/255-30 = 0. An unknown type returns 0.
    ''' </summary>
    Private Function CalcolaValoreTempRegSetPoint(ByVal tipo As Integer, ByVal analinkValue As Integer) As Double
        Select Case tipo
            Case 0   'Indoor temperature
                Return analinkValue / 10
            Case 1  'Inlinetemperature
                Return analinkValue / 10
            Case 2  'Outdoor
                Return (analinkValue * 25) / 255 + 10
            Case 3  'TempSensorWater
                Return analinkValue / 10
            Case 4  'TempSensorLogaritmic external temperature
                Return (analinkValue * 90) / 255 - 30
        End Select
    End Function
    ''' <summary>
    ''' Inverse of CalcolaValoreTempRegSetPoint. Types 0, 1 and 3 store tenths, rounded to the
    ''' nearest integer on assignment. Types 2 and 4 floor: 21 on type 2 gives floor(11*255/25) =
    ''' 112, read back as 20.98 and shown as 21. An unknown type returns 0.
    ''' </summary>
    Private Function CalcolaValoreAnlinkTempRegSetPoint(ByVal tipo As Integer, ByVal Temperatura As Double) As Double
        Dim UserAnalinkValue As Integer
        Select Case tipo
            Case 0   'Indoor temperature
                UserAnalinkValue = Temperatura * 10
                Return UserAnalinkValue
            Case 1  'Inlinetemperature
                UserAnalinkValue = Temperatura * 10

                Return UserAnalinkValue
            Case 2  'Outdoor
                UserAnalinkValue = Math.Floor((Temperatura - 10) * 255 / 25)
                Return UserAnalinkValue
            Case 3  'TempSensorWater
                UserAnalinkValue = Temperatura * 10
                Return UserAnalinkValue
            Case 4  'TempSensorLogaritmic external temperature
                UserAnalinkValue = Math.Floor((Temperatura + 30) * 255 / 90)
                Return UserAnalinkValue
        End Select
    End Function

    ''' <summary>
    ''' Reads humidity over a fixed 5..95 scale. The live reading loses 1, and one more when still
    ''' above 0, so a raw 0 shows "-" and a raw 1 shows "5.0". Set points use the same scale and are
    ''' cut, not rounded, to one decimal by TroncaCifra: parameter 103 gives 41.3529 and is shown as
    ''' "41.3".
    ''' </summary>
    Private Sub Update_HumidityDataTable()
        Dim FunctionID As String
        Dim VirtualOutputState As String
        Dim overOnSetPointTmp As String
        Dim overOffSetPointTmp As String
        Dim ValueHumiditytmp As Double
        Dim ValoreMinAnalinkLimit As Integer
        Dim ValoreMaxAnalinkLimit As Integer
        Dim ValoreAnalinkCorrente As Integer
        Dim ValorePrecisione As String
        Dim datarows2() As DataRow

        For i As Integer = 0 To Me.Humidity.Tables("humidity").Rows.Count - 1
            FunctionID = CType(Me.Humidity.Tables("humidity").Rows(i)("fxid"), String)
            datarows2 = Humidity.Tables("humidity").Select("fxid = '" + FunctionID + "'")
            If datarows2.Length > 0 Then

                ValoreAnalinkCorrente = MyControllerInterface.GetFunctionValue(FunctionID, 0)
                ValoreAnalinkCorrente -= 1
                If ValoreAnalinkCorrente > 0 Then
                    ValoreAnalinkCorrente = ValoreAnalinkCorrente - 1
                End If

                ValoreMaxAnalinkLimit = 95
                ValoreMinAnalinkLimit = 5
                ValueHumiditytmp = (ValoreAnalinkCorrente * (ValoreMaxAnalinkLimit - ValoreMinAnalinkLimit) / 255) + ValoreMinAnalinkLimit

                If ValoreAnalinkCorrente = -1 Then
                    Me.Humidity.Tables("humidity").Rows(i)("value") = "-"
                Else
                    Me.Humidity.Tables("humidity").Rows(i)("value") = Strings.Format(System.Math.Round(ValueHumiditytmp, 1), "0.0")
                End If

                ValoreAnalinkCorrente = MyControllerInterface.GetFunctionParameterValue(FunctionID, 0)
                ValueHumiditytmp = (ValoreAnalinkCorrente * (ValoreMaxAnalinkLimit - ValoreMinAnalinkLimit) / 255) + ValoreMinAnalinkLimit
                ValorePrecisione = ValueHumiditytmp.ToString("0.0000")
                overOnSetPointTmp = TroncaCifra(ValorePrecisione)
                Me.Humidity.Tables("humidity").Rows(i)("onvalue") = overOnSetPointTmp
                ValoreAnalinkCorrente = MyControllerInterface.GetFunctionParameterValue(FunctionID, 1)
                ValueHumiditytmp = (ValoreAnalinkCorrente * (ValoreMaxAnalinkLimit - ValoreMinAnalinkLimit) / 255) + ValoreMinAnalinkLimit
                ValorePrecisione = ValueHumiditytmp.ToString("0.0000")
                overOffSetPointTmp = TroncaCifra(ValorePrecisione)
                Me.Humidity.Tables("humidity").Rows(i)("offvalue") = overOffSetPointTmp
                VirtualOutputState = MyControllerInterface.GetFunctionVirtualOutputState(FunctionID, 0)

                If LCase(VirtualOutputState) = "false" Then
                    Me.Humidity.Tables("humidity").Rows(i)("Status") = "OFF"
                Else
                    Me.Humidity.Tables("humidity").Rows(i)("Status") = "ON"
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Reads each light-sensor function back using the five values in FX_Pir_Dic. The live reading
    ''' is reduced like the others and shown as "-" below 0. The reading and both set points go
    ''' through Calcolo_LuxmeterValue.
    ''' </summary>
    Private Sub Update_LightSensorDataTable()
        Dim FunctionID As String
        Dim NewValue As String

        Dim ValoreMinAnalinkLimit As Integer
        Dim ValoreMaxAnalinkLimit As Integer
        Dim ValoreScala As Integer
        Dim ValoreOnAnalinkCalibrationLimit As Integer
        Dim ValoreOffAnalinkCalibrationLimit As Integer

        Dim ValoreAnalinkCorrente As Integer
        Dim VirtualStatus As Boolean
        Dim datarows2() As DataRow
        Dim FunctionData As List(Of String)
        Dim ValueTmpString As String
        For i As Integer = 0 To Me.LightPir.Tables("LightPir").Rows.Count - 1
            FunctionID = CType(Me.LightPir.Tables("LightPir").Rows(i)("fxid"), String)
            datarows2 = LightPir.Tables("lightPIR").Select("fxid = '" + FunctionID + "'")
            If datarows2.Length > 0 Then
                FunctionData = FX_Pir_Dic(FunctionID)
                ValoreAnalinkCorrente = MyControllerInterface.GetFunctionValue(FunctionID, 0)
                ' The list order is the one built in ElaboraStringaFunzione; RangeMax picks the
                ' formula.
                ValoreMaxAnalinkLimit = CType(FunctionData(1), Integer)
                ValoreMinAnalinkLimit = CType(FunctionData(0), Integer)
                ValoreScala = CType(FunctionData(2), Integer)
                ValoreOnAnalinkCalibrationLimit = CType(FunctionData(3), Integer)
                ValoreOffAnalinkCalibrationLimit = CType(FunctionData(4), Integer)

                ValoreAnalinkCorrente -= 1
                If ValoreAnalinkCorrente > 0 Then
                    ValoreAnalinkCorrente -= 1
                End If
                If ValoreAnalinkCorrente < 0 Then
                    Me.LightPir.Tables("LightPir").Rows(i)("value") = "-"
                Else
                    ' Offset 1 applies only on the 100000 range. There it gives back one of the
                    ' two steps taken off the live reading; the set points below get offset 4.
                    ValueTmpString = Calcolo_LuxmeterValue(ValoreMaxAnalinkLimit, ValoreMinAnalinkLimit, ValoreAnalinkCorrente, 1)
                    Me.LightPir.Tables("LightPir").Rows(i)("value") = ValueTmpString
                End If

                ValoreAnalinkCorrente = MyControllerInterface.GetFunctionParameterValue(FunctionID, 0)
                ValueTmpString = Calcolo_LuxmeterValue(ValoreMaxAnalinkLimit, ValoreMinAnalinkLimit, ValoreAnalinkCorrente, 4)
                Me.LightPir.Tables("LightPir").Rows(i)("onvalue") = ValueTmpString
                ValoreAnalinkCorrente = MyControllerInterface.GetFunctionParameterValue(FunctionID, 1)

                ValueTmpString = Calcolo_LuxmeterValue(ValoreMaxAnalinkLimit, ValoreMinAnalinkLimit, ValoreAnalinkCorrente, 4)
                Me.LightPir.Tables("LightPir").Rows(i)("offvalue") = ValueTmpString
                VirtualStatus = MyControllerInterface.GetFunctionVirtualOutputState(FunctionID, 0)

                NewValue = VirtualStatus
                If LCase(NewValue) = "false" Then
                    Me.LightPir.Tables("LightPir").Rows(i)("Status") = "OFF"
                Else
                    Me.LightPir.Tables("LightPir").Rows(i)("Status") = "ON"
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Exponential read-back selected by RangeMax. On the 5000 range with RangeMin 5, 85 gives
    ''' 10^(85*3/255)*5 = 50. On the 300000 range, 255 gives 10^2*5 = 500. On the 100000 range, the
    ''' offset is added to readings up to 252 and MinLimit is ignored: 127 plus offset 1 gives
    ''' 0.1*10^3 = 100. Math.Round rounds halves to even, and any other RangeMax returns "0".
    ''' </summary>
    Private Function Calcolo_LuxmeterValue(ByVal MaxLimit As Integer, ByVal MinLimit As Integer, ByVal analinkValue As Integer, ByVal Offset As Integer) As String
        Dim luxlimit As Integer
        Dim CalculatedValue As Double
        luxlimit = MaxLimit

        Select Case luxlimit
            Case 5000
                ' potenza = acquisito * 3 / 255
                'valore = 10 elevato alla potenza * valoreminimo

                'valore massimo limite 5000
                CalculatedValue = analinkValue * 3 / 255
                CalculatedValue = (10 ^ CalculatedValue * MinLimit)
                CalculatedValue = Math.Round(CalculatedValue, 0)
                Return CalculatedValue.ToString()
            Case 300000
                ' potenza = acquisito * 2 / 255
                'valore = 10 elevato alla potenza * valoreminimo
                'valore massimo limite 300000
                CalculatedValue = analinkValue * 2 / 255
                CalculatedValue = (10 ^ CalculatedValue * MinLimit)
                CalculatedValue = Math.Round(CalculatedValue, 0)
                Return CalculatedValue.ToString()
            Case 100000
                ' potenza = acquisito * 3 / 128
                'valore = 10 elevato alla potenza * 0.1

                'valore massimo limite 100000
                If analinkValue <= 252 Then
                    analinkValue += Offset
                End If
                CalculatedValue = 3 * analinkValue / 128
                CalculatedValue = (10 ^ CalculatedValue * 0.1)
                CalculatedValue = Math.Round(CalculatedValue, 0)
                Return CalculatedValue.ToString()
        End Select
        Return "0"
    End Function
    ''' <summary>
    ''' Keeps the text up to one digit past the first '.', so "41.3529" becomes "41.3". With no '.',
    ''' IndexOf returns -1 and only the first character is kept.
    ''' </summary>
    Private Function TroncaCifra(ByVal valore As String) As String
        Dim CifraPunto As Integer

        CifraPunto = valore.IndexOf(".")
        Return valore.Substring(0, CifraPunto + 2)
    End Function

    'arrotonda al mezzo punto più vicino
    Private Function GetHalfDegreePrecision(ByVal val As Double) As Double
        ' n is the whole part below val; Convert.ToInt16 throws OverflowException outside
        ' -32768..32767. A value exactly half a unit above n is returned unchanged. For example,
        ' 20.98 gives 21, 21.3 gives 21.5 and 20.7 gives 20.5.
        Dim n As Int16
        Dim centImperpari As Double, cents As Double
        n = Convert.ToInt16(Math.Floor(val))

        If Math.Abs(n - val) = 0.5 Then
            ' Ha già le centinaia pari a 50, quindi è già a mezzo grado o a grado
            ' Posso fermarmi qua
            Return val
        End If

        ' Negative values round the same way, from below: -3.3 has n = -4 and a fraction of 0.7,
        ' giving -3.5.
        centImperpari = val - n

        cents = 0
        If (centImperpari <= 0.25) Then
            cents = n
        End If
        If ((centImperpari > 0.25) And (centImperpari <= 0.75)) Then
            cents = n + 0.5
        End If
        If (centImperpari > 0.75) Then
            cents = n + 1
        End If

        Return (cents)
    End Function
    Private Function GetLuxLimit55000(ByVal val As Double) As Double
        Dim n As Int32 = CType(Math.Round(val) \ 100 * 100, Int32)
        Dim RestToTen As Int32 = CType(Math.Round(val - n), Int32)

        If (RestToTen > 0) And (RestToTen <= 50) Then
            RestToTen = 50
            val = CType(n + RestToTen, Int32)
            Return val
        End If
        If (RestToTen > 50) Then
            RestToTen = 0
            n = CType(n + 100, Int32)
            val = CType(n + RestToTen, Int32)
            Return val
        End If
        Return val
    End Function
    ''' <summary>
    ''' Replaces the single SystemTime row with the current UTC clock as zero-padded text (7 becomes
    ''' "07"). It writes time.xml directly, without the change check used for the other tables.
    ''' </summary>
    Private Sub Update_System_Time()
        Dim drNew As DataRow
        SystemTime.Tables(0).Clear()
        drNew = SystemTime.Tables(0).NewRow
        drNew("hours") = DateTime.UtcNow.Hour.ToString("00")
        drNew("minutes") = DateTime.UtcNow.Minute.ToString("00")
        drNew("seconds") = DateTime.UtcNow.Second.ToString("00")
        drNew("day") = DateTime.UtcNow.Day.ToString("00")
        drNew("month") = DateTime.UtcNow.Month.ToString("00")
        drNew("year") = DateTime.UtcNow.Year.ToString("0000")
        SystemTime.Tables(0).Rows.Add(drNew)
        SystemTime.WriteXml("NandFlash/WebServer/data/time.xml")
    End Sub
#End Region

#Region "operations"

    Private Function GetRealStringValue(ByVal value As Double)
        Dim StringResult As String = CType(value, String)
        StringResult = StringResult.Replace(",", ".")
        If InStr(StringResult, ".") = 0 Then
            StringResult = StringResult + ".0"
        End If
        Return Mid(StringResult, 1, InStr(StringResult, ".") + 1)
    End Function
    Private Function GetParameter(ByVal ParametersString As String) As UInt32()
        Dim parameters() As String
        Dim ValoreAnalink(2) As UInt32
        parameters = Split(ParametersString, ",")
        For i As Integer = 0 To 2 Step 1
            ValoreAnalink(i) = Convert.ToInt32(parameters(i))
        Next
        Return ValoreAnalink
    End Function
    ''' <summary>
    ''' Ordinal, case-sensitive substring test, so the keys searched for in the project file must
    ''' match exactly, including case.
    ''' </summary>
    Public Function Contains(ByVal SourceString As String, ByVal value As String) As Boolean
        Return SourceString.IndexOf(value, System.StringComparison.Ordinal) >= 0
    End Function




#End Region
#Region "file manipulation"
    ''' <summary>
    ''' Rebuilds all function tables from a private copy of ToolConfig.scc in three forward passes.
    ''' The first reads header keys (TimeStamp, User, Password and ActiveFunctions, which must
    ''' appear in that order), the second Language and WebStyle, and the third every FUid line. Each
    ''' table is reloaded from its template, emptied, refilled, written to the data folder, and then
    ''' sorted by name and written again.
    ''' </summary>
    Private Sub SCCFIleInterpreter()
        Dim CustomDictionary As Dictionary(Of String, String)
        Dim ActiveFunctions() As String = Nothing
        Dim NewRowData As RowInfo

        CustomDictionary = New Dictionary(Of String, String)
        Dim LanguageID As String
        Dim WebStyleID As String
        Dim username As String
        Dim password As String
        Try
            ' Polls every 5 s, with no limit, until the project file appears. A failure to copy or
            ' open it ends the program.
            While Not File.Exists("NandFlash/SmartHouse/ToolConfig.scc")
                Thread.Sleep(5000)
            End While
            File.Copy("NandFlash/SmartHouse/ToolConfig.scc", "NandFlash/WebServer/ToolConfig.scc", True)
            Thread.Sleep(1000)
            fs1 = New IO.StreamReader("NandFlash/WebServer/ToolConfig.scc")
        Catch ex As Exception
            Application.Exit()
            Exit Sub
        End Try

        NewRowData.RowString = ""
        NewRowData.RowNumber = 0

        ' The dictionaries are emptied together with the tables, so each temperature, light-sensor
        ' and alarm row gets its entry when it is added during parsing.
        Global_Variables.FX_Temperature_Dic.Clear()
        Global_Variables.FX_Pir_Dic.Clear()
        Global_Variables.FX_Allarm_Dic.Clear()


        ' Reading the templates sets up each table's columns; the Clear calls below remove
        ' whatever rows they bring.
        CarHeating.ReadXml("NandFlash/WebServer/templates/carheating_template.xml")
        Temperature.ReadXml("NandFlash/WebServer/templates/temperature_template.xml")
        Humidity.ReadXml("NandFlash/WebServer/templates/humidity_template.xml")
        Light.ReadXml("NandFlash/WebServer/templates/light_template.xml")
        TemperatureReg.ReadXml("NandFlash/WebServer/templates/temperatureReg_template.xml")
        LightPir.ReadXml("NandFlash/WebServer/templates/lightpir_template.xml")
        Sequence.ReadXml("NandFlash/WebServer/templates/sequence_template.xml")
        Rollerblind.ReadXml("NandFlash/WebServer/templates/rollerblind_template.xml")
        RoomList.ReadXml("NandFlash/WebServer/templates/roomlist_template.xml")
        Allarm.ReadXml("NandFlash/WebServer/templates/allarm_template.xml")
        Windspeed.ReadXml("NandFlash/WebServer/templates/windspeed_template.xml")
        Timers.ReadXml("NandFlash/WebServer/templates/timers_template.xml")
        SystemTime.ReadXml("NandFlash/WebServer/templates/time_template.xml")

        CarHeating.Tables("carHeating").Clear()
        Temperature.Tables("temperature").Clear()
        TemperatureReg.Tables("temperatureReg").Clear()
        Humidity.Tables("humidity").Clear()
        Light.Tables("light").Clear()
        LightPir.Tables("lightPir").Clear()
        Sequence.Tables("sequence").Clear()
        Rollerblind.Tables("rollerblind").Clear()
        Allarm.Tables("allarm").Clear()
        Windspeed.Tables("windspeed").Clear()
        Timers.Tables("timers").Clear()
        RoomList.Clear()
        ' Each search continues from where the previous one stopped, so a key placed before the
        ' previous match is not found.
        NewRowData = FindStringInFile(fs1, "TimeStamp=")
        Me.ProjectTimeStamp = NewRowData.RowString

        NewRowData = FindStringInFile(fs1, "User=")

        ' Without a User= line, the reader reaches the end, the login falls back to the values set
        ' below, and ActiveFunctions stays Nothing, so no functions are loaded.
        If NewRowData.RowString = "" Then
            username = "admin"
            password = "admin"
        Else
            Dim parameters() As String = NewRowData.RowString.Split("=")
            username = parameters(1)
            NewRowData = FindStringInFile(fs1, "Password=")


            parameters = NewRowData.RowString.Split("=")
            password = parameters(1)
            NewRowData = FindStringInFile(fs1, "ActiveFunctions=")


            parameters = NewRowData.RowString.Split("=")
            Dim ActiveFunctions1 As String = parameters(1)
            ' Active ids become keys of CustomDictionary; only FUid lines whose id is listed
            ' become table rows.
            ActiveFunctions = ActiveFunctions1.Split(",")
            For i As Integer = 0 To ActiveFunctions.Length - 1
                CustomDictionary.Add(ActiveFunctions(i), "a")
            Next
        End If
        ' An empty list splits into one empty string and is treated like a missing list.
        If ActiveFunctions IsNot Nothing AndAlso ActiveFunctions.Length = 1 AndAlso ActiveFunctions(0) = "" Then ActiveFunctions = Nothing
        CreateSuperUserInfo(username, password)

        fs1.Close()

        'Imposto la lingua in base a quella definita all'interno del file SCC
        'e lo style che ho definito

        If ActiveFunctions Is Nothing Then
            ' Returning here skips language, style and functions and leaves DatabaseReady False,
            ' so later ticks stop at their DatabaseReady check.
            Exit Sub
        End If
        Thread.Sleep(200)
        ' Reopened so that Language= is searched from the top. WebStyle= must come after it in the
        ' file.
        fs1 = New IO.StreamReader("NandFlash/WebServer/ToolConfig.scc")
        NewRowData = FindStringInFile(fs1, "Language=")

        If NewRowData.RowString = "" Then
            LanguageID = "eng"
            SetLanguageFile(LanguageID)
        Else
            Dim parameters() As String = NewRowData.RowString.Split("=")
            LanguageID = parameters(1)
            SetLanguageFile(LanguageID)
        End If


        NewRowData = FindStringInFile(fs1, "WebStyle=")
        If NewRowData.RowString = "" Then
            WebStyleID = "0"
            SetWebStyle(WebStyleID)
        Else
            Dim parameters() As String = NewRowData.RowString.Split("=")
            WebStyleID = parameters(1)
            SetWebStyle(WebStyleID)
        End If
        fs1.Close()

        Thread.Sleep(200)
        ' Third pass from the top. Each FUid line found is parsed, and the loop ends when a search
        ' reaches the end without a match.
        fs1 = New IO.StreamReader("NandFlash/WebServer/ToolConfig.scc")
        While True
            NewRowData = FindStringInFile(fs1, "FUid")
            If NewRowData.RowString = "" And NewRowData.RowNumber = 0 Then
                fs1.Close()
                Exit While
            End If
            ElaboraStringaFunzione(NewRowData.RowString, CustomDictionary)

        End While
        ' Tables are written only when they have rows. On a reload the data folder was emptied, so
        ' a type with no functions gets no file from this step.
        If CarHeating.Tables("CarHeating").Rows.Count > 0 Then
            CarHeating.WriteXml("NandFlash/WebServer/data/carheating.xml")
        End If
        If Temperature.Tables("temperature").Rows.Count > 0 Then
            Temperature.WriteXml("NandFlash/WebServer/data/temperature.xml")
        End If
        If TemperatureReg.Tables("temperaturereg").Rows.Count > 0 Then
            TemperatureReg.WriteXml("NandFlash/WebServer/data/temperaturereg.xml")
        End If
        If Humidity.Tables("Humidity").Rows.Count > 0 Then
            Humidity.WriteXml("NandFlash/WebServer/data/humidity.xml")
        End If
        If Light.Tables("light").Rows.Count > 0 Then
            Light.WriteXml("NandFlash/WebServer/data/light.xml")
        End If
        If Sequence.Tables("sequence").Rows.Count > 0 Then
            Sequence.WriteXml("NandFlash/WebServer/data/sequence.xml")
        End If
        If LightPir.Tables("LightPir").Rows.Count > 0 Then
            LightPir.WriteXml("NandFlash/WebServer/data/LightPir.xml")
        End If
        If Allarm.Tables("Allarm").Rows.Count > 0 Then
            Allarm.WriteXml("NandFlash/WebServer/data/allarm.xml")
        End If
        If Windspeed.Tables("Windspeed").Rows.Count > 0 Then
            Windspeed.WriteXml("NandFlash/WebServer/data/Windspeed.xml")
        End If
        If Timers.Tables("timers").Rows.Count > 0 Then
            Timers.WriteXml("NandFlash/WebServer/data/timers.xml")
        End If

        ' OrdinaTabella sorts by Name and overwrites the same files; the alarm table is not
        ' sorted.
        OrdinaTabella(CarHeating, "carheating", "NandFlash/WebServer/data/carheating.xml")
        OrdinaTabella(TemperatureReg, "temperaturereg", "NandFlash/WebServer/data/temperaturereg.xml")
        OrdinaTabella(Temperature, "temperature", "NandFlash/WebServer/data/temperature.xml")
        OrdinaTabella(Humidity, "humidity", "NandFlash/WebServer/data/humidity.xml")
        OrdinaTabella(Light, "light", "NandFlash/WebServer/data/light.xml")
        OrdinaTabella(LightPir, "lightpir", "NandFlash/WebServer/data/LightPir.xml")
        OrdinaTabella(Sequence, "sequence", "NandFlash/WebServer/data/sequence.xml")
        OrdinaTabella(Rollerblind, "rollerblind", "NandFlash/WebServer/data/rollerblind.xml")
        OrdinaTabella(Windspeed, "Windspeed", "NandFlash/WebServer/data/Windspeed.xml")
        OrdinaTabella(Timers, "timers", "NandFlash/WebServer/data/timers.xml")

        OrdinaTabella(RoomList, "RoomNames", "NandFlash/WebServer/data/roomList.xml")
        Try

            ' The copy must remain until here because the GetFuntionDetails_ readers reopen it for
            ' each function during the third pass.
            fs1.Close()
            Thread.Sleep(200)
            File.Delete("NandFlash/WebServer/ToolConfig.scc")
        Catch ex As Exception

        End Try
        DatabaseReady = True
    End Sub
    ''' <summary>
    ''' Replaces globalstyle.css with a line-by-line copy of the skin named by StyleID, "style0" to
    ''' "style9" in any case. The default "0" and any other id use style0.
    ''' </summary>
    Private Sub SetWebStyle(ByVal StyleID As String)

        Dim finalname As String = "NandFlash/WebServer/script/globalstyle.css"


        Dim startname0 As String = "NandFlash/WebServer/script/skins/style0.css"
        Dim startname1 As String = "NandFlash/WebServer/script/skins/style1.css"
        Dim startname2 As String = "NandFlash/WebServer/script/skins/style2.css"
        Dim startname3 As String = "NandFlash/WebServer/script/skins/style3.css"
        Dim startname4 As String = "NandFlash/WebServer/script/skins/style4.css"
        Dim startname5 As String = "NandFlash/WebServer/script/skins/style5.css"
        Dim startname6 As String = "NandFlash/WebServer/script/skins/style6.css"
        Dim startname7 As String = "NandFlash/WebServer/script/skins/style7.css"
        Dim startname8 As String = "NandFlash/WebServer/script/skins/style8.css"
        Dim startname9 As String = "NandFlash/WebServer/script/skins/style9.css"


        If (File.Exists(finalname)) Then
            File.Delete(finalname)
            Thread.Sleep(1000)
        End If

        Dim fs2 As StreamReader = Nothing
        Dim outstream2 As StreamWriter = Nothing
        Dim stringtowrite As String
        Select Case LCase(StyleID)
            Case "style0"
                fs2 = New IO.StreamReader(startname0)
            Case "style1"
                fs2 = New IO.StreamReader(startname1)
            Case "style2"
                fs2 = New IO.StreamReader(startname2)
            Case "style3"
                fs2 = New IO.StreamReader(startname3)
            Case "style4"
                fs2 = New IO.StreamReader(startname4)
            Case "style5"
                fs2 = New IO.StreamReader(startname5)
            Case "style6"
                fs2 = New IO.StreamReader(startname6)
            Case "style7"
                fs2 = New IO.StreamReader(startname7)
            Case "style8"
                fs2 = New IO.StreamReader(startname8)
            Case "style9"
                fs2 = New IO.StreamReader(startname9)
            Case Else
                fs2 = New IO.StreamReader(startname0)
        End Select

        outstream2 = New StreamWriter(finalname)

        While Not fs2.EndOfStream
            stringtowrite = fs2.ReadLine()
            outstream2.WriteLine(stringtowrite)
        End While
        outstream2.Flush()
        outstream2.Close()
        fs2.Close()

    End Sub
    ''' <summary>
    ''' Copies the chosen language file over lang.xml. Ids are matched in lower case, "ol" selects
    ''' lang_nl.xml, and a missing or unknown id falls back to lang_eng.xml.
    ''' </summary>
    Private Sub SetLanguageFile(ByVal languageID As String)
        Dim filename As String = "NandFlash/WebServer/config/lang.xml"
        Dim startname_eng As String = "NandFlash/WebServer/config/lang_eng.xml"
        Dim startname_dan As String
        Dim startname_sv As String
        Dim startname_no As String
        Dim startname_ell As String
        Dim startname_fi As String
        Dim startname_fra As String
        Dim startname_it As String

        Dim startname_nl As String
        Dim startname_es As String

        startname_dan = "NandFlash/WebServer/config/lang_dan.xml"

        startname_sv = "NandFlash/WebServer/config/lang_sv.xml"
        startname_no = "NandFlash/WebServer/config/lang_no.xml"
        startname_ell = "NandFlash/WebServer/config/lang_ell.xml"
        startname_fi = "NandFlash/WebServer/config/lang_fi.xml"
        startname_fra = "NandFlash/WebServer/config/lang_fra.xml"
        startname_it = "NandFlash/WebServer/config/lang_it.xml"
        startname_nl = "NandFlash/WebServer/config/lang_nl.xml"
        startname_es = "NandFlash/WebServer/config/lang_es.xml"


        If (File.Exists(filename)) Then
            File.Delete(filename)
        End If
        Select Case LCase(languageID)
            Case "ol"
                File.Copy(startname_nl, filename, True)
            Case "it"
                File.Copy(startname_it, filename, True)
            Case "eng"
                File.Copy(startname_eng, filename, True)
            Case "dan"
                File.Copy(startname_dan, filename, True)
            Case "fra"
                File.Copy(startname_fra, filename, True)
            Case "es"
                File.Copy(startname_es, filename, True)
            Case "sv"
                File.Copy(startname_sv, filename, True)
            Case "no"

                File.Copy(startname_no, filename, True)
            Case "ell"
                File.Copy(startname_ell, filename, True)
            Case "fi"
                File.Copy(startname_fi, filename, True)
            Case Else
                File.Copy(startname_eng, filename, True)
        End Select
    End Sub
    ''' <summary>
    ''' Rewrites mainuser.xml with a single user entry built as text. Both values are escaped, so
    ''' any characters they contain still give valid XML content.
    ''' </summary>
    Private Sub CreateSuperUserInfo(ByVal username As String, ByVal userpassword As String)
        'Creo il file che contiene le password
        If (File.Exists("NandFlash/WebServer/config/mainuser.xml")) Then
            File.Delete("NandFlash/WebServer/config/mainuser.xml")
        End If
        Dim fs1 As New StreamWriter("NandFlash/WebServer/config/mainuser.xml")
        fs1.WriteLine("<?xml version=" + Chr(34) + "1.0" + Chr(34) + " standalone=" + Chr(34) + "yes" + Chr(34) + "?>")
        fs1.WriteLine("<list>")
        fs1.WriteLine("<user>")
        fs1.WriteLine("<username>" + EscapeXmlText(username) + "</username>")
        fs1.WriteLine("<password>" + EscapeXmlText(userpassword) + "</password>")
        fs1.WriteLine("</user>")
        fs1.WriteLine("</list>")
        fs1.Flush()
        fs1.Close()
    End Sub
    Private Function EscapeXmlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        ' The ampersand is replaced first; replacing it later would turn the entities added by the
        ' other replacements into "&amp;lt;" and the like. For example, a<b&c becomes
        ' a&lt;b&amp;c.
        Return value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace(Chr(34), "&quot;").Replace("'", "&apos;")
    End Function
    ''' <summary>
    ''' Reads forward from the reader's current position and stops just after the first line
    ''' containing stringa. Consecutive calls on one reader therefore walk the file in order and
    ''' never look back.
    ''' </summary>
    Private Function FindStringInFile(ByVal fs As StreamReader, ByVal stringa As String) As RowInfo
        Dim _rowinfo As RowInfo
        Dim RowData As String
        Dim CurrentRow As Integer = 0
        _rowinfo.RowNumber = 0
        _rowinfo.RowString = ""

        While Not fs.EndOfStream
            RowData = fs.ReadLine
            If Contains(RowData, stringa) Then
                _rowinfo.RowNumber = CurrentRow
                _rowinfo.RowString = RowData
                Return _rowinfo
            End If
            CurrentRow += 1
        End While
        Return _rowinfo

    End Function
    ''' <summary>
    ''' Reads on to the line that is exactly "FxId=" and this id, so id 1 does not stop at "FxId=12".
    ''' </summary>
    Private Function FindFxIdLine(ByVal fs As StreamReader, ByVal FunctionID As Integer) As RowInfo
        Dim FxIdLine As String = "FxId=" + CType(FunctionID, String)
        Dim _rowinfo As RowInfo
        Do
            _rowinfo = FindStringInFile(fs, FxIdLine)
        Loop Until _rowinfo.RowString.Trim() = FxIdLine Or fs.EndOfStream
        Return _rowinfo
    End Function
    ''' <summary>
    ''' Parses one FUid line, whose fields are backslash-separated key=value pairs. For a listed id,
    ''' it adds a row to the table of the function's type, with the room id from AddRoomToRoomList.
    ''' Analog types first read their limits from the function's block and are skipped if that
    ''' fails. Temperature, light-sensor and alarm types also get their Global_Variables dictionary
    ''' entry here.
    ''' </summary>
    Private Sub ElaboraStringaFunzione(ByVal StringaFunzione As String, ByVal AvailablesFunctionList As Dictionary(Of String, String))
        Dim parameters() As String
        Dim CurrentRowdata As DataRow
        Dim FunctionID As Integer

        Dim FunctionType As String
        Dim FunctionName As String
        Dim RoomName As String


        Dim FunctionDetails As FunctionDetails_TemperatureControl
        Dim AnalinkLimit_Temp As FunctionDetails_TemperatureSensor
        Dim AnalinkLimit_Lux As FunctionDetails_LightSensor
        Dim AnalinkLimit_Wind As FunctionDetails_WindSpeedSensor
        Dim AnalinkLimit_Hum As FunctionDetails_HumSensor
        Dim RoomListIndex As Integer
        Dim RangeDatatempList As List(Of String)
        Dim RangeDataluxList As List(Of String)
        Dim FunctionInitialStatusDatalist As List(Of String)
        If AvailablesFunctionList Is Nothing Then
            Exit Sub
        End If
        parameters = StringaFunzione.Split(Chr(92))
        ' The value after '=' in field 0 becomes the Integer id; field 1 holds the type and field
        ' 2 the name.
        FunctionID = (parameters(0).Split("="))(1)
        If Not AvailablesFunctionList.ContainsKey(FunctionID) Then
            Exit Sub
        End If
        FunctionType = (parameters(1).Split("="))(1)
        FunctionName = CheckStrangeName(GetClearFunctionName((parameters(2).Split("="))(1)))


        RoomName = ""
        ' The room name is the last location field present. With Building, Floor and Room it is
        ' field 5; with Building and one of Floor or Room it is field 4; with Building alone it is
        ' field 3; without Building it stays empty. So a line ending
        ' "\Building=A\Floor=B\Room=Kitchen" gives "Kitchen".
        If InStr(StringaFunzione, "Building=") > 0 And InStr(StringaFunzione, "Floor=") > 0 And InStr(StringaFunzione, "Room=") > 0 Then

            RoomName = (parameters(5).Split("="))(1)

        ElseIf InStr(StringaFunzione, "Building=") > 0 And InStr(StringaFunzione, "Floor=") > 0 Then
            RoomName = (parameters(4).Split("="))(1)
        ElseIf InStr(StringaFunzione, "Building=") > 0 And InStr(StringaFunzione, "Room=") > 0 Then
            RoomName = (parameters(4).Split("="))(1)
        ElseIf InStr(StringaFunzione, "Building=") > 0 Then
            RoomName = (parameters(3).Split("="))(1)
        End If
        RoomName = CheckStrangeName(RoomName)

        functionNumber += 1
        Select Case FunctionType
            Case "Fx_CarHeating"
                CurrentRowdata = Me.CarHeating.Tables("carheating").NewRow()
                CurrentRowdata("Name") = FunctionName
                CurrentRowdata("Room") = RoomName
                CurrentRowdata("fxid") = FunctionID
                CurrentRowdata("Status") = "OFF"
                CurrentRowdata("manual") = "OFF"
                CurrentRowdata("setTime1") = ""
                CurrentRowdata("setTime2") = ""
                CurrentRowdata("setTemp1") = ""
                CurrentRowdata("setTemp2") = ""

                CurrentRowdata("cal1") = ""
                CurrentRowdata("cal2") = ""
                CurrentRowdata("cal3") = ""
                CurrentRowdata("cal4") = ""
                CurrentRowdata("cal5") = ""
                RoomListIndex = AddRoomToRoomList(RoomName)

                CurrentRowdata("permid") = RoomListIndex
                Me.CarHeating.Tables("carheating").Rows.Add(CurrentRowdata)
            Case "Fx_TempReg" 'Temperature regulator

                If Not GetFuntionDetails_Analink_TempRegulator(FunctionID, FunctionDetails) Then
                    Exit Sub
                End If
                CurrentRowdata = Me.TemperatureReg.Tables("temperaturereg").NewRow()
                CurrentRowdata("Name") = FunctionName
                CurrentRowdata("Room") = RoomName
                CurrentRowdata("fxid") = FunctionID
                ' Set points in the project file are tenths, so 215 becomes 21.5.
                CurrentRowdata("SetPointHeat") = FunctionDetails.HeatSetPoint / 10
                CurrentRowdata("SetPointCool") = FunctionDetails.CoolSetPoint / 10
                CurrentRowdata("value") = "..."
                CurrentRowdata("status") = "OFF"
                CurrentRowdata("SetPointHeatMinRange") = FunctionDetails.HeatRangeMin
                CurrentRowdata("SetPointHeatMaxRange") = FunctionDetails.HeatRangeMax
                CurrentRowdata("SetPointCoolMinRange") = FunctionDetails.CoolRangeMin
                CurrentRowdata("SetPointCoolMaxRange") = FunctionDetails.CoolRangeMax
                CurrentRowdata("sensorType") = FunctionDetails.SensorType
                RoomListIndex = AddRoomToRoomList(RoomName)

                CurrentRowdata("permid") = RoomListIndex
                Me.TemperatureReg.Tables("temperaturereg").Rows.Add(CurrentRowdata)
            Case "Fx_AnaLink"
                If Not GetFuntionDetails_Analink_Temp(FunctionID, AnalinkLimit_Temp) Then
                    Exit Sub
                End If
                RangeDatatempList = New List(Of String)
                ' Only RangeMin and RangeMax go into FX_Temperature_Dic, as items 0 and 1.
                ' Update_TemperatureDataTable and the temperature-limit handler read them there.
                RangeDatatempList.Add(AnalinkLimit_Temp.RangeMin)
                RangeDatatempList.Add(AnalinkLimit_Temp.RangeMax)

                Global_Variables.FX_Temperature_Dic.Add(FunctionID, RangeDatatempList)
                CurrentRowdata = Me.Temperature.Tables("temperature").NewRow()
                CurrentRowdata("Name") = FunctionName
                CurrentRowdata("Room") = RoomName
                CurrentRowdata("fxid") = FunctionID
                CurrentRowdata("onvalue") = AnalinkLimit_Temp.ONLimit / 10
                CurrentRowdata("offvalue") = AnalinkLimit_Temp.OFFLimit / 10
                CurrentRowdata("value") = "..."
                CurrentRowdata("status") = "OFF"
                CurrentRowdata("onvalueMinRange") = AnalinkLimit_Temp.RangeMin
                CurrentRowdata("onvalueMaxRange") = AnalinkLimit_Temp.RangeMax
                CurrentRowdata("offvalueMinRange") = AnalinkLimit_Temp.RangeMin
                CurrentRowdata("offvalueMaxRange") = AnalinkLimit_Temp.RangeMax

                ' Any RangeMin other than 0 or 10 marks the sensor as outdoor, so a range starting
                ' at -30 is outdoor.
                If AnalinkLimit_Temp.RangeMin <> 10 And AnalinkLimit_Temp.RangeMin <> 0 Then
                    CurrentRowdata("type") = "outdoor"
                Else
                    CurrentRowdata("type") = "indoor"
                End If
                RoomListIndex = AddRoomToRoomList(RoomName)
                CurrentRowdata("permid") = RoomListIndex
                Me.Temperature.Tables("temperature").Rows.Add(CurrentRowdata)

            Case "Fx_AnaLink_Humid"
                If GetFuntionDetails_Analink_Hum(FunctionID, AnalinkLimit_Hum) = False Then
                    Exit Sub
                End If
                CurrentRowdata = Me.Humidity.Tables("humidity").NewRow()
                CurrentRowdata("Name") = FunctionName
                CurrentRowdata("Room") = RoomName
                CurrentRowdata("fxid") = FunctionID
                ' Humidity limits are tenths, like the temperature limits.
                CurrentRowdata("onvalue") = AnalinkLimit_Hum.ONLimit / 10
                CurrentRowdata("offvalue") = AnalinkLimit_Hum.OFFLimit / 10
                CurrentRowdata("value") = "..."
                CurrentRowdata("status") = "OFF"
                CurrentRowdata("onvalueMinRange") = AnalinkLimit_Hum.RangeMin
                CurrentRowdata("onvalueMaxRange") = AnalinkLimit_Hum.RangeMax
                CurrentRowdata("offvalueMinRange") = AnalinkLimit_Hum.RangeMin
                CurrentRowdata("offvalueMaxRange") = AnalinkLimit_Hum.RangeMax
                RoomListIndex = AddRoomToRoomList(RoomName)
                CurrentRowdata("permid") = RoomListIndex
                Me.Humidity.Tables("humidity").Rows.Add(CurrentRowdata)
            Case "Fx_Light", "Fx_Dimmer"


                CurrentRowdata = Me.Light.Tables("light").NewRow()
                CurrentRowdata("Name") = FunctionName
                CurrentRowdata("Room") = RoomName
                CurrentRowdata("fxid") = FunctionID
                CurrentRowdata("Status") = "OFF"
                If FunctionType = "Fx_Dimmer" Then
                    CurrentRowdata("IsDimmer") = "yes"
                Else
                    CurrentRowdata("IsDimmer") = "no"
                End If
                RoomListIndex = AddRoomToRoomList(RoomName)
                CurrentRowdata("permid") = RoomListIndex
                Me.Light.Tables("light").Rows.Add(CurrentRowdata)

            Case "Fx_Rollerblind"

                CurrentRowdata = Me.Rollerblind.Tables("rollerblind").NewRow()
                CurrentRowdata("Room") = RoomName
                CurrentRowdata("Name") = FunctionName
                CurrentRowdata("fxid") = FunctionID
                CurrentRowdata("Status") = "OFF"
                RoomListIndex = AddRoomToRoomList(RoomName)
                CurrentRowdata("permid") = RoomListIndex
                Me.Rollerblind.Tables("rollerblind").Rows.Add(CurrentRowdata)
                ' This table is also written after every added row; its final write happens in
                ' OrdinaTabella.
                Me.Rollerblind.WriteXml("NandFlash/WebServer/data/rollerblind.xml")
            Case "Fx_Sequence"
                CurrentRowdata = Me.Sequence.Tables("sequence").NewRow()
                CurrentRowdata("Name") = FunctionName
                CurrentRowdata("Room") = RoomName
                CurrentRowdata("fxid") = FunctionID
                CurrentRowdata("Status") = "OFF"
                RoomListIndex = AddRoomToRoomList(RoomName)
                CurrentRowdata("permid") = RoomListIndex
                Me.Sequence.Tables("Sequence").Rows.Add(CurrentRowdata)
            Case "Fx_Timer"

                CurrentRowdata = Me.Timers.Tables("timers").NewRow()
                CurrentRowdata("Name") = FunctionName
                CurrentRowdata("Room") = RoomName
                CurrentRowdata("fxid") = FunctionID
                CurrentRowdata("Status") = "OFF"
                CurrentRowdata("waitstate") = "OFF"
                CurrentRowdata("ondelay") = "0"
                CurrentRowdata("offdelay") = "0"
                RoomListIndex = AddRoomToRoomList(RoomName)
                CurrentRowdata("permid") = RoomListIndex
                Me.Timers.Tables("timers").Rows.Add(CurrentRowdata)
            Case "Fx_AnaLink_Wind"
                If GetFuntionDetails_Analink_Wind(FunctionID, AnalinkLimit_Wind) = False Then
                    Exit Sub
                End If
                CurrentRowdata = Me.Windspeed.Tables("Windspeed").NewRow()
                CurrentRowdata("Name") = FunctionName
                CurrentRowdata("Room") = RoomName
                CurrentRowdata("fxid") = FunctionID
                ' Wind limits are stored as read, without division.
                CurrentRowdata("onvalue") = AnalinkLimit_Wind.ONLimit
                CurrentRowdata("offvalue") = AnalinkLimit_Wind.OFFLimit
                CurrentRowdata("value") = "..."
                CurrentRowdata("status") = "OFF"
                CurrentRowdata("onvalueMinRange") = AnalinkLimit_Wind.RangeMin
                CurrentRowdata("onvalueMaxRange") = AnalinkLimit_Wind.RangeMax
                CurrentRowdata("offvalueMinRange") = AnalinkLimit_Wind.RangeMin
                CurrentRowdata("offvalueMaxRange") = AnalinkLimit_Wind.RangeMax
                RoomListIndex = AddRoomToRoomList(RoomName)
                CurrentRowdata("permid") = RoomListIndex
                Me.Windspeed.Tables("Windspeed").Rows.Add(CurrentRowdata)

            Case "Fx_AnaLink_Lux"
                If GetFuntionDetails_Analink_Lux(FunctionID, AnalinkLimit_Lux) = False Then
                    Exit Sub
                End If
                RangeDataluxList = New List(Of String)
                RangeDataluxList.Add(AnalinkLimit_Lux.RangeMin)
                RangeDataluxList.Add(AnalinkLimit_Lux.RangeMax)
                RangeDataluxList.Add(AnalinkLimit_Lux.Scale)
                RangeDataluxList.Add(AnalinkLimit_Lux.ONLimit)
                RangeDataluxList.Add(AnalinkLimit_Lux.OFFLimit)
                Global_Variables.FX_Pir_Dic.Add(FunctionID, RangeDataluxList)
                CurrentRowdata = Me.LightPir.Tables("lightpir").NewRow()
                CurrentRowdata("Name") = FunctionName
                CurrentRowdata("Room") = RoomName
                CurrentRowdata("fxid") = FunctionID
                CurrentRowdata("onvalue") = AnalinkLimit_Lux.ONLimit
                CurrentRowdata("offvalue") = AnalinkLimit_Lux.OFFLimit
                CurrentRowdata("value") = "..."
                CurrentRowdata("status") = "OFF"
                CurrentRowdata("onvalueMinRange") = AnalinkLimit_Lux.RangeMin
                CurrentRowdata("onvalueMaxRange") = AnalinkLimit_Lux.RangeMax
                CurrentRowdata("offvalueMinRange") = AnalinkLimit_Lux.RangeMin
                CurrentRowdata("offvalueMaxRange") = AnalinkLimit_Lux.RangeMax
                RoomListIndex = AddRoomToRoomList(RoomName)
                CurrentRowdata("permid") = RoomListIndex
                Me.LightPir.Tables("lightpir").Rows.Add(CurrentRowdata)
            Case "Fx_Smoke"
                FunctionInitialStatusDatalist = New List(Of String)
                ' Smoke and water entries hold "" and alarm entries hold "X".
                ' Update_AllarmDataTable uses this to decide whether to read the zone outputs.
                FunctionInitialStatusDatalist.Add("")
                Global_Variables.FX_Allarm_Dic.Add(FunctionID, FunctionInitialStatusDatalist)
                CurrentRowdata = Me.Allarm.Tables("allarm").NewRow()
                CurrentRowdata("room") = RoomName
                CurrentRowdata("name") = FunctionName
                CurrentRowdata("fxid") = FunctionID
                CurrentRowdata("status") = "NO"
                CurrentRowdata("status_zone") = "NO"
                CurrentRowdata("armour") = "NO"
                CurrentRowdata("zonearmour") = "smoke"
                RoomListIndex = AddRoomToRoomList(RoomName)
                CurrentRowdata("permid") = RoomListIndex
                Me.Allarm.Tables("allarm").Rows.Add(CurrentRowdata)

            Case "Fx_Water"
                FunctionInitialStatusDatalist = New List(Of String)
                FunctionInitialStatusDatalist.Add("")
                Global_Variables.FX_Allarm_Dic.Add(FunctionID, FunctionInitialStatusDatalist)
                CurrentRowdata = Me.Allarm.Tables("allarm").NewRow()
                CurrentRowdata("room") = RoomName
                CurrentRowdata("name") = FunctionName
                CurrentRowdata("fxid") = FunctionID
                CurrentRowdata("status") = "NO"
                CurrentRowdata("status_zone") = "NO"
                CurrentRowdata("armour") = "NO"
                CurrentRowdata("zonearmour") = "water"
                RoomListIndex = AddRoomToRoomList(RoomName)
                CurrentRowdata("permid") = RoomListIndex
                Me.Allarm.Tables("allarm").Rows.Add(CurrentRowdata)
            Case "Fx_Alarm"
                FunctionInitialStatusDatalist = New List(Of String)
                FunctionInitialStatusDatalist.Add("X")
                Global_Variables.FX_Allarm_Dic.Add(FunctionID, FunctionInitialStatusDatalist)
                CurrentRowdata = Me.Allarm.Tables("allarm").NewRow()
                CurrentRowdata("room") = RoomName
                CurrentRowdata("name") = FunctionName
                CurrentRowdata("fxid") = FunctionID
                CurrentRowdata("status") = "NO"
                CurrentRowdata("status_zone") = "NO"
                CurrentRowdata("armour") = "NO"
                CurrentRowdata("zonearmour") = "NO"
                RoomListIndex = AddRoomToRoomList(RoomName)
                CurrentRowdata("permid") = RoomListIndex
                Me.Allarm.Tables("allarm").Rows.Add(CurrentRowdata)


        End Select

    End Sub


    Private Function CheckStrangeName(ByVal str As String)


        For i As Integer = 192 To 252
            ' Characters 192–252 of the current ANSI code page become numeric references "&#N;",
            ' and commas become spaces. WriteXml later escapes the '&', so the data files carry
            ' "&amp;#N;".
            str = Replace(str, Chr(i), "&#" + i.ToString + ";")
            ' The comma replacement repeats on every pass of the loop, but after the first pass
            ' there is nothing left for it to change.
            str = Replace(str, ",", " ")

        Next

        Return str
    End Function
    ''' <summary>
    ''' Drops the first four characters when the name starts with "(fx" in any case, then trims, so
    ''' "(FX) Hall" becomes "Hall". Other names pass unchanged.
    ''' </summary>
    Private Function GetClearFunctionName(ByVal str As String)

        If str.ToLower().IndexOf("(fx") = 0 Then
            str = str.Remove(0, 4)
            str = str.Trim()
        End If
        Return str
    End Function
    ''' <summary>
    ''' Sorts a table by Name by selecting from a copy and refilling the original, then writes the
    ''' whole DataSet. Working on a copy keeps the selected rows intact while the original is
    ''' cleared. Rows with an empty or null Name are dropped. If no row has a name, the table and
    ''' its file are left as they are.
    ''' </summary>
    Private Sub OrdinaTabella(ByVal DatasetControl As DataSet, ByVal DatasetTable As String, ByVal finalFile As String)
        Dim outdataList1() As DataRow
        Dim newDataRow As DataRow
        Dim tmpDatatable As DataTable
        tmpDatatable = DatasetControl.Tables(DatasetTable).Copy()
        outdataList1 = tmpDatatable.Select("Name<>''", "Name ASC")

        If outdataList1.Length > 0 Then
            DatasetControl.Tables(DatasetTable).Clear()
            For i As Integer = 0 To outdataList1.Length - 1
                newDataRow = DatasetControl.Tables(DatasetTable).NewRow()
                ' Columns are copied by position, which lines up because the copy has the same
                ' schema as the original.
                For j As Integer = 0 To outdataList1(i).ItemArray.Length - 1
                    newDataRow(j) = outdataList1(i).Item(j)
                Next
                DatasetControl.Tables(DatasetTable).Rows.Add(newDataRow)
            Next
            DatasetControl.WriteXml(finalFile)
        End If

    End Sub
    ''' <summary>
    ''' Reads one function's block from the project copy: after its FxId line, the next RangeMax,
    ''' RangeMin, Scale and Limit-1 lines, in that order, since each search continues from the
    ''' previous match. A key missing from the block is taken from a later function's block. Limit-1
    ''' holds "off,on". Any parse failure, such as a search reaching the end with an empty line,
    ''' returns False, and the function is skipped.
    ''' </summary>
    Private Function GetFuntionDetails_Analink_Temp(ByVal FunctionID As Integer, ByRef ResultDetails As FunctionDetails_TemperatureSensor) As Boolean
        Dim tmpRowInfo As RowInfo
        Dim parametersrow() As String
        Dim parameters() As String
        Dim fs As IO.StreamReader
        Dim ReturnResult As Boolean = True
        ' Unlike the other readers, this open is outside the Try, so a missing file throws to the
        ' caller instead of returning False.
        fs = New IO.StreamReader("NandFlash/WebServer/ToolConfig.scc")
        Try
            tmpRowInfo = FindFxIdLine(fs, FunctionID)
            tmpRowInfo = FindStringInFile(fs, "RangeMax")
            parametersrow = tmpRowInfo.RowString.Split("=")
            ResultDetails.RangeMax = CInt((parametersrow(1)).Trim)
            tmpRowInfo = FindStringInFile(fs, "RangeMin")
            parametersrow = tmpRowInfo.RowString.Split("=")
            ResultDetails.RangeMin = CInt((parametersrow(1)).Trim)
            tmpRowInfo = FindStringInFile(fs, "Scale")
            parametersrow = tmpRowInfo.RowString.Split("=")
            ResultDetails.Scale = CInt((parametersrow(1)).Trim)
            tmpRowInfo = FindStringInFile(fs, "Limit-1")
            parametersrow = tmpRowInfo.RowString.Split("=")
            parameters = (parametersrow(1)).Split(",")
            ResultDetails.OFFLimit = CInt((parameters(0))) 'Converto il valore letto del limite
            ResultDetails.ONLimit = CInt((parameters(1))) 'Converto il valore letto del limite

            fs.Close()
        Catch ex As Exception
            If fs IsNot Nothing Then fs.Close()
            ReturnResult = False
        End Try
        Return ReturnResult
    End Function
    ''' <summary>
    ''' Same forward reading, with the keys WebType, Heat_TR, Heat_SP, Cool_TR and Cool_SP. Heat_TR
    ''' is read as "min,max", while Cool_TR is read as "max,min".
    ''' </summary>
    Private Function GetFuntionDetails_Analink_TempRegulator(ByVal FunctionID As Integer, ByRef ResultDetails As FunctionDetails_TemperatureControl) As Boolean
        Dim tmpRowInfo As RowInfo
        Dim parametersrow() As String
        Dim parameters() As String
        Dim fs As IO.StreamReader = Nothing
        Dim ReturnResult As Boolean = True

        Try
            fs = New IO.StreamReader("NandFlash/WebServer/ToolConfig.scc")
            tmpRowInfo = FindFxIdLine(fs, FunctionID)
            tmpRowInfo = FindStringInFile(fs, "WebType")
            parametersrow = tmpRowInfo.RowString.Split("=")
            ResultDetails.SensorType = CInt((parametersrow(1)).Trim)
            tmpRowInfo = FindStringInFile(fs, "Heat_TR")
            parametersrow = tmpRowInfo.RowString.Split("=")
            parameters = (parametersrow(1)).Split(",")
            ResultDetails.HeatRangeMin = CInt((parameters(0)).Trim)
            ResultDetails.HeatRangeMax = CInt((parameters(1)).Trim)
            tmpRowInfo = FindStringInFile(fs, "Heat_SP")
            parametersrow = tmpRowInfo.RowString.Split("=")
            ResultDetails.HeatSetPoint = CInt((parametersrow(1)).Trim)
            tmpRowInfo = FindStringInFile(fs, "Cool_TR")
            parametersrow = tmpRowInfo.RowString.Split("=")
            parameters = (parametersrow(1)).Split(",")
            ResultDetails.CoolRangeMax = CInt((parameters(0)).Trim)
            ResultDetails.CoolRangeMin = CInt((parameters(1)).Trim)
            tmpRowInfo = FindStringInFile(fs, "Cool_SP")
            parametersrow = tmpRowInfo.RowString.Split("=")
            ResultDetails.CoolSetPoint = CInt((parametersrow(1)).Trim)
            fs.Close()
        Catch ex As Exception
            If fs IsNot Nothing Then fs.Close()
            ReturnResult = False
        End Try
        Return ReturnResult
    End Function

    ''' <summary>
    ''' Same as the temperature reader, except that when no Limit-1 line follows at all, OFFLimit
    ''' defaults to RangeMax and ONLimit to RangeMin.
    ''' </summary>
    Private Function GetFuntionDetails_Analink_Lux(ByVal FunctionID As Integer, ByRef ResultDetails As FunctionDetails_LightSensor) As Boolean
        Dim tmpRowInfo As RowInfo
        Dim parametersrow() As String
        Dim parameters() As String
        Dim fs As IO.StreamReader = Nothing
        Dim ReturnResult As Boolean = True

        Try
            fs = New IO.StreamReader("NandFlash/WebServer/ToolConfig.scc")

            tmpRowInfo = FindFxIdLine(fs, FunctionID)
            tmpRowInfo = FindStringInFile(fs, "RangeMax")
            parametersrow = tmpRowInfo.RowString.Split("=")
            ResultDetails.RangeMax = CInt((parametersrow(1)).Trim)
            tmpRowInfo = FindStringInFile(fs, "RangeMin")
            parametersrow = tmpRowInfo.RowString.Split("=")
            ResultDetails.RangeMin = CInt((parametersrow(1)).Trim)
            tmpRowInfo = FindStringInFile(fs, "Scale")
            parametersrow = tmpRowInfo.RowString.Split("=")
            ResultDetails.Scale = CInt((parametersrow(1)).Trim)
            tmpRowInfo = FindStringInFile(fs, "Limit-1")
            If (tmpRowInfo.RowNumber = 0 And tmpRowInfo.RowString = "") Then 'The function don't have any custom configuration. So I use the standard value
                ResultDetails.OFFLimit = ResultDetails.RangeMax
                ResultDetails.ONLimit = ResultDetails.RangeMin
            Else
                parametersrow = tmpRowInfo.RowString.Split("=")
                parameters = (parametersrow(1)).Split(",")
                ResultDetails.OFFLimit = CInt((parameters(0))) 'Converto il valore letto del limite
                ResultDetails.ONLimit = CInt((parameters(1))) 'Converto il valore letto del limite
            End If
            fs.Close()
        Catch ex As Exception
            If fs IsNot Nothing Then fs.Close()
            ReturnResult = False
        End Try
        Return ReturnResult
    End Function
    ''' <summary>
    ''' Same keys and the same order as the temperature reader.
    ''' </summary>
    Private Function GetFuntionDetails_Analink_Wind(ByVal FunctionID As Integer, ByRef ResultDetails As FunctionDetails_WindSpeedSensor) As Boolean
        Dim tmpRowInfo As RowInfo
        Dim parametersrow() As String
        Dim parameters() As String
        Dim fs As IO.StreamReader = Nothing
        Dim ReturnResult As Boolean = True
        Try
            fs = New IO.StreamReader("NandFlash/WebServer/ToolConfig.scc")
            tmpRowInfo = FindFxIdLine(fs, FunctionID)
            tmpRowInfo = FindStringInFile(fs, "RangeMax")
            parametersrow = tmpRowInfo.RowString.Split("=")
            ResultDetails.RangeMax = CInt((parametersrow(1)).Trim)
            tmpRowInfo = FindStringInFile(fs, "RangeMin")
            parametersrow = tmpRowInfo.RowString.Split("=")
            ResultDetails.RangeMin = CInt((parametersrow(1)).Trim)
            tmpRowInfo = FindStringInFile(fs, "Scale")
            parametersrow = tmpRowInfo.RowString.Split("=")
            ResultDetails.Scale = CInt((parametersrow(1)).Trim)
            tmpRowInfo = FindStringInFile(fs, "Limit-1")
            parametersrow = tmpRowInfo.RowString.Split("=")
            parameters = (parametersrow(1)).Split(",")
            ResultDetails.OFFLimit = CInt((parameters(0))) 'Converto il valore letto del limite
            ResultDetails.ONLimit = CInt((parameters(1))) 'Converto il valore letto del limite

            fs.Close()
        Catch ex As Exception
            If fs IsNot Nothing Then fs.Close()
            ReturnResult = False
        End Try
        Return ReturnResult
    End Function
    ''' <summary>
    ''' Reads only RangeMax, RangeMin and Limit-1, in that order.
    ''' </summary>
    Private Function GetFuntionDetails_Analink_Hum(ByVal FunctionID As Integer, ByRef ResultDetails As FunctionDetails_HumSensor) As Boolean
        Dim tmpRowInfo As RowInfo
        Dim parametersrow() As String
        Dim parameters() As String
        Dim fs As IO.StreamReader = Nothing
        Dim ReturnResult As Boolean = True
        Try
            fs = New IO.StreamReader("NandFlash/WebServer/ToolConfig.scc")
            tmpRowInfo = FindFxIdLine(fs, FunctionID)
            tmpRowInfo = FindStringInFile(fs, "RangeMax")
            parametersrow = tmpRowInfo.RowString.Split("=")
            ResultDetails.RangeMax = CInt((parametersrow(1)).Trim)
            tmpRowInfo = FindStringInFile(fs, "RangeMin")
            parametersrow = tmpRowInfo.RowString.Split("=")
            ResultDetails.RangeMin = CInt((parametersrow(1)).Trim)
            tmpRowInfo = FindStringInFile(fs, "Limit-1")
            parametersrow = tmpRowInfo.RowString.Split("=")
            parameters = (parametersrow(1)).Split(",")
            ResultDetails.OFFLimit = CInt((parameters(0))) 'Converto il valore letto del limite
            ResultDetails.ONLimit = CInt((parameters(1))) 'Converto il valore letto del limite

            fs.Close()
        Catch ex As Exception
            If fs IsNot Nothing Then fs.Close()
            ReturnResult = False
        End Try
        Return ReturnResult
    End Function
    ''' <summary>
    ''' Returns the id of an existing room with this name, or adds the room with the next
    ''' RoomListID; the first room gets 0. Apostrophes are doubled only for the Select filter, so
    ''' "Kid's room" is searched as "Kid''s room", while the name is stored unchanged.
    ''' </summary>
    Private Function AddRoomToRoomList(ByVal RoomName As String)

        Dim rowsdata() As DataRow
        Dim newrow As DataRow
        Dim RoomListIDtmp As Integer
        Dim newRoomName As String


        newRoomName = RoomName.Replace("'", "''")

        rowsdata = RoomList.Tables("RoomNames").Select("Name='" + newRoomName + "'", "Name ASC")
        If rowsdata.Length = 0 Then
            newrow = RoomList.Tables("RoomNames").NewRow()
            newrow("Name") = RoomName
            newrow("fxid") = RoomListID
            RoomList.Tables("RoomNames").Rows.Add(newrow)
            RoomListIDtmp = RoomListID
            RoomListID += 1
        Else
            RoomListIDtmp = rowsdata(0)("fxid")
        End If


        Return RoomListIDtmp

    End Function

    ''' <summary>
    ''' Writes the DataSet to the data folder only when its XML differs, by hash code, from the file
    ''' already there. It serializes to Temp first, reads both texts and compares them. A missing
    ''' data file is written directly.
    ''' </summary>
    Private Sub WriteXMLFileIfNeeded(ByVal datasetSRC As DataSet, ByVal filename As String)
        Dim SavedData As String
        Dim NewData As String
        If File.Exists("NandFlash/WebServer/data/" + filename) Then
            Dim fs2 As New StreamReader("NandFlash/WebServer/data/" + filename)
            SavedData = fs2.ReadToEnd()
            fs2.Close()
            fs2 = Nothing


            datasetSRC.WriteXml("Temp/" + filename)
            Dim fs3 As New StreamReader("Temp/" + filename)

            NewData = fs3.ReadToEnd
            fs3.Close()
            fs3 = Nothing

            If SavedData.GetHashCode <> NewData.GetHashCode Then
                datasetSRC.WriteXml("NandFlash/WebServer/data/" + filename)
            End If
            File.Delete("Temp/" + filename)

        Else
            datasetSRC.WriteXml("NandFlash/WebServer/data/" + filename)
        End If
    End Sub

#End Region

#Region "Temperature Table"
    Private m_TemperatureTable() As String = { _
        "-30.0", "-30.0", "-29.6", "-29.5", "-28.9", "-28.5", "-28.2", "-27.5", "-27.1", "-26.8", "-26.4", "-26.1", "-25.7", "-25.4", "-25.0", "-24.7", _
        "-24.3", "-23.9", "-23.6", "-23.2", "-22.9", "-22.5", "-22.2", "-21.8", "-21.5", "-21.1", "-20.8", "-20.4", "-20.1", "-19.7", "-19.4", "-19.0", _
        "-18.7", "-18.3", "-17.9", "-17.6", "-17.2", "-16.9", "-16.5", "-16.2", "-15.8", "-15.5", "-15.1", "-14.8", "-14.4", "-14.1", "-13.7", "-13.4", _
        "-13.0", "-12.7", "-12.3", "-11.9", "-11.6", "-11.2", "-10.9", "-10.5", "-10.2", "-9.8", "-9.5", "-9.1", "-8.8", "-8.4", "-8.1", "-7.7", "-7.4", _
        "-7.0", "-6.7", "-6.3", "-5.9", "-5.6", "-5.2", "-4.9", "-4.5", "-4.2", "-3.8", "-3.5", "-3.1", "-2.8", "-2.4", "-2.1", "-1.7", "-1.4", "-1.0", _
        "-0.7", "-0.3", "0.0", "0.3", "0.7", "1.0", "1.4", "1.7", "2.1", "2.4", "2.8", "3.1", "3.5", "3.8", "4.2", "4.5", "4.9", "5.2", "5.6", "6.0", "6.3", _
        "6.7", "7.0", "7.4", "7.7", "8.1", "8.4", "8.8", "9.1", "9.5", "9.8", "10.2", "10.5", "10.9", "11.3", "11.6", "12.0", "12.3", "12.7", "13.0", "13.4", _
        "13.7", "14.1", "14.4", "14.8", "15.1", "15.5", "15.8", "16.2", "16.5", "16.9", "17.3", "17.6", "18.0", "18.3", "18.7", "19.0", "19.4", "19.7", "20.1", _
        "20.4", "20.8", "21.1", "21.5", "21.8", "22.2", "22.5", "22.9", "23.3", "23.6", "24.0", "24.3", "24.7", "24.7", "25.4", "25.7", "26.1", "26.4", "26.8", _
        "27.1", "27.5", "27.8", "28.2", "28.2", "28.5", "29.3", "29.6", "30.0", "30.3", "30.3", "30.7", "31.0", "31.4", "32.1", "32.4", "32.8", "33.1", "33.5", _
        "33.8", "33.1", "34.2", "34.5", "35.3", "35.6", "36.0", "36.3", "36.7", "37.4", "37.4", "37.7", "38.1", "38.4", "38.8", "38.8", "39.1", "39.8", "40.2", _
        "40.6", "40.9", "40.9", "41.3", "42.0", "42.3", "42.7", "43.0", "43.4", "43.7", "44.1", "44.4", "44.4", "45.1", "45.5", "45.8", "46.2", "46.6", "46.9", _
        "47.3", "47.6", "48.0", "48.3", "48.3", "48.7", "49.4", "49.7", "50.1", "50.4", "50.8", "51.1", "51.5", "51.8", "52.2", "52.6", "52.9", "53.3", "53.6", _
        "53.6", "54.3", "54.7", "55.0", "55.4", "55.7", "56.1", "56.4", "56.8", "57.1", "57.5", "57.8", "58.2", "58.6", "58.9", "59.3", "59.6", "60.0"}


#End Region
End Class
