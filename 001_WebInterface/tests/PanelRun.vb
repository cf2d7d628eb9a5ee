Imports System.Diagnostics
Imports System.Text
Imports System.Xml

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program as its users do: a fresh working folder copied from the shipped panel tree,
''' the controller stand-in with its sample state, and WebInterface.exe under the display. Both are
''' stopped and the folder removed on Dispose.
''' </summary>
Public Class PanelRun
    Implements IDisposable

    Public Shared ReadOnly Root As String = FindRoot()
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "panel-" + Guid.NewGuid().ToString("N"))
    Private Shared ReadOnly StateFile As String = Path.Combine(Root, "stubs/SmartHouseController/sample-state.txt")
    Private ReadOnly ControllerOutput As New StringBuilder
    Private ReadOnly ProgramOutput As New StringBuilder
    Private Controller As Process
    Private Program As Process

    ''' <param name="configuration">ToolConfig.scc text, or Nothing for the shipped sample.</param>
    Public Sub New(Optional configuration As String = Nothing)
        Dim shipped As String = Path.Combine(Root, "001_WebInterface/panel")
        For Each source As String In Directory.GetFiles(shipped, "*", SearchOption.AllDirectories)
            Dim target As String = Folder + source.Substring(shipped.Length)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(source, target)
        Next
        If configuration IsNot Nothing Then File.WriteAllText(PathOf("NandFlash/SmartHouse/ToolConfig.scc"), configuration)
        StartController()
        Program = Start("WebInterface.exe", "", ProgramOutput)
    End Sub

    Private Shared Function FindRoot() As String
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(folder, "001_WebInterface/panel"))
            folder = Path.GetDirectoryName(folder.TrimEnd("/"c))
        End While
        Return folder
    End Function

    Private Function Start(exe As String, arguments As String, output As StringBuilder) As Process
        Dim info As New ProcessStartInfo("mono", """" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe) + """ " + arguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        info.WorkingDirectory = Folder
        Dim started As Process = Process.Start(info)
        Dim append As DataReceivedEventHandler = Sub(s, e)
                                                     SyncLock output
                                                         output.AppendLine(e.Data)
                                                     End SyncLock
                                                 End Sub
        AddHandler started.OutputDataReceived, append
        AddHandler started.ErrorDataReceived, append
        started.BeginOutputReadLine()
        started.BeginErrorReadLine()
        Return started
    End Function

    Public Sub StartController()
        Dim listening As Integer = Occurrences("Listening")
        Controller = Start("SmartHouseController.exe", """" + StateFile + """", ControllerOutput)
        WaitFor(Function() Occurrences("Listening") > listening, "the controller stand-in to listen")
    End Sub

    ''' <summary>How many times the controller stand-in has printed this text, across its restarts.</summary>
    Public Function Occurrences(text As String) As Integer
        Return ControllerLog.Split({text}, StringSplitOptions.None).Length - 1
    End Function

    Public Sub StopController()
        Controller.Kill()
        Controller.WaitForExit()
    End Sub

    Public ReadOnly Property ControllerLog As String
        Get
            SyncLock ControllerOutput
                Return ControllerOutput.ToString()
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property ProgramLog As String
        Get
            SyncLock ProgramOutput
                Return ProgramOutput.ToString()
            End SyncLock
        End Get
    End Property

    Public Function PathOf(relative As String) As String
        Return Path.Combine(Folder, relative)
    End Function

    Public Sub WaitFor(condition As Func(Of Boolean), what As String, Optional seconds As Integer = 40)
        Dim limit As Date = Date.Now.AddSeconds(seconds)
        While Not condition()
            If Date.Now > limit Then
                Dim message As String = "Waited in vain for " + what + vbLf + "Program:" + vbLf + ProgramLog + "Controller:" + vbLf + ControllerLog
                Dispose()
                Throw New TimeoutException(message)
            End If
            Thread.Sleep(100)
        End While
    End Sub

    ''' <summary>Waits until the start-up publishing has ended (the parsed copy is deleted last).</summary>
    Public Sub WaitForPublishing(Optional seconds As Integer = 40)
        WaitFor(Function() File.Exists(PathOf("NandFlash/WebServer/data/roomList.xml")) AndAlso
                    Not File.Exists(PathOf("NandFlash/WebServer/ToolConfig.scc")), "the published configuration", seconds)
    End Sub

    ''' <summary>Drops a file in Temp as a web page does and waits until the program has removed it.</summary>
    Private Function Drop(name As String, text As String) As String
        Dim before As Integer = ControllerLog.Length
        File.WriteAllText(PathOf("Temp/" + name + ".part"), text)
        File.Move(PathOf("Temp/" + name + ".part"), PathOf("Temp/" + name))
        WaitFor(Function() Not File.Exists(PathOf("Temp/" + name)), name + " to be taken")
        Thread.Sleep(300)
        Return ControllerLog.Substring(before)
    End Function

    ''' <summary>Drops a command and returns what the controller received for it.</summary>
    Public Function Command(type As String, obj As String, value As String) As String
        Return Drop("command.xml", "<content><command><type>" + type + "</type><obj>" + obj + "</obj><value>" + value + "</value></command></content>")
    End Function

    ''' <summary>Drops a refresh request and returns what the controller was asked.</summary>
    Public Function Refresh(tables As String) As String
        Return Drop("lock.xml", tables + vbLf)
    End Function

    ''' <summary>A column of the row with this fxid, or of every row (fxid Nothing), in a published file.</summary>
    Public Function Field(file As String, fxid As String, column As String) As String
        Return String.Join(",", Fields(file, fxid, column))
    End Function

    ''' <summary>Columns of the row with this fxid in data/&lt;table&gt;.xml, joined by commas.</summary>
    Public Function Row(table As String, fxid As String, ParamArray columns As String()) As String
        Return String.Join(",", From column In columns Select Field("data/" + table + ".xml", fxid, column))
    End Function

    Public Function Fields(file As String, fxid As String, column As String) As List(Of String)
        Dim document As New XmlDocument()
        document.Load(PathOf("NandFlash/WebServer/" + file))
        Dim rows As String = If(fxid Is Nothing, "/*/*", "/*/*[fxid='" + fxid + "']")
        Dim values As New List(Of String)
        For Each node As XmlNode In document.SelectNodes(rows + "/" + column)
            values.Add(node.InnerText)
        Next
        Return values
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each running As Process In {Program, Controller}
            Try
                running?.Kill()
                running?.WaitForExit()
            Catch ex As InvalidOperationException
            End Try
        Next
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
    End Sub
End Class
