<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.Temperature = New System.Data.DataSet()
        Me.Light = New System.Data.DataSet()
        Me.Command = New System.Data.DataSet()
        Me.Rollerblind = New System.Data.DataSet()
        Me.Engine_API_Call = New System.Windows.Forms.Timer()
        Me.TemperatureReg = New System.Data.DataSet()
        Me.LightPir = New System.Data.DataSet()
        Me.Allarm = New System.Data.DataSet()
        Me.Humidity = New System.Data.DataSet()
        Me.RoomList = New System.Data.DataSet()
        Me.Sequence = New System.Data.DataSet()
        Me.SystemTime = New System.Data.DataSet()
        Me.Windspeed = New System.Data.DataSet()
        Me.Timers = New System.Data.DataSet()
        Me.CarHeating = New System.Data.DataSet()
        Me.TempRoomList = New System.Data.DataSet()
        CType(Me.Temperature, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Light, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Command, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Rollerblind, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TemperatureReg, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.LightPir, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Allarm, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Humidity, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RoomList, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Sequence, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SystemTime, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Windspeed, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Timers, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.CarHeating, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TempRoomList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Temperature
        '
        Me.Temperature.DataSetName = "content"
        Me.Temperature.Namespace = ""
        Me.Temperature.Prefix = ""
        Me.Temperature.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
        '
        'Light
        '
        Me.Light.DataSetName = "content"
        Me.Light.Namespace = ""
        Me.Light.Prefix = ""
        Me.Light.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
        '
        'Command
        '
        Me.Command.DataSetName = "content"
        Me.Command.Namespace = ""
        Me.Command.Prefix = ""
        Me.Command.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
        '
        'Rollerblind
        '
        Me.Rollerblind.DataSetName = "content"
        Me.Rollerblind.Namespace = ""
        Me.Rollerblind.Prefix = ""
        Me.Rollerblind.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
        '
        'Engine_API_Call
        '
        Me.Engine_API_Call.Interval = 1000
        '
        'TemperatureReg
        '
        Me.TemperatureReg.DataSetName = "content"
        Me.TemperatureReg.Namespace = ""
        Me.TemperatureReg.Prefix = ""
        Me.TemperatureReg.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
        '
        'LightPir
        '
        Me.LightPir.DataSetName = "content"
        Me.LightPir.Namespace = ""
        Me.LightPir.Prefix = ""
        Me.LightPir.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
        '
        'Allarm
        '
        Me.Allarm.DataSetName = "content"
        Me.Allarm.Namespace = ""
        Me.Allarm.Prefix = ""
        Me.Allarm.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
        '
        'Humidity
        '
        Me.Humidity.DataSetName = "content"
        Me.Humidity.Namespace = ""
        Me.Humidity.Prefix = ""
        Me.Humidity.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
        '
        'RoomList
        '
        Me.RoomList.DataSetName = "content"
        Me.RoomList.Namespace = ""
        Me.RoomList.Prefix = ""
        Me.RoomList.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
        '
        'Sequence
        '
        Me.Sequence.DataSetName = "content"
        Me.Sequence.Namespace = ""
        Me.Sequence.Prefix = ""
        Me.Sequence.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
        '
        'SystemTime
        '
        Me.SystemTime.DataSetName = "content"
        Me.SystemTime.Namespace = ""
        Me.SystemTime.Prefix = ""
        Me.SystemTime.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
        '
        'Windspeed
        '
        Me.Windspeed.DataSetName = "content"
        Me.Windspeed.Namespace = ""
        Me.Windspeed.Prefix = ""
        Me.Windspeed.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
        '
        'Timers
        '
        Me.Timers.DataSetName = "content"
        Me.Timers.Namespace = ""
        Me.Timers.Prefix = ""
        Me.Timers.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
        '
        'CarHeating
        '
        Me.CarHeating.DataSetName = "content"
        Me.CarHeating.Namespace = ""
        Me.CarHeating.Prefix = ""
        Me.CarHeating.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
        '
        'TempRoomList
        '
        Me.TempRoomList.DataSetName = "content"
        Me.TempRoomList.Namespace = ""
        Me.TempRoomList.Prefix = ""
        Me.TempRoomList.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(339, 67)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Form1"
        CType(Me.Temperature, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Light, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Command, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Rollerblind, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TemperatureReg, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.LightPir, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Allarm, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Humidity, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RoomList, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Sequence, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SystemTime, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Windspeed, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Timers, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.CarHeating, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TempRoomList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Temperature As System.Data.DataSet
    Friend WithEvents Light As System.Data.DataSet
    Friend WithEvents Command As System.Data.DataSet
    Friend WithEvents Rollerblind As System.Data.DataSet
    Friend WithEvents Engine_API_Call As System.Windows.Forms.Timer
    Friend WithEvents TemperatureReg As System.Data.DataSet
    Friend WithEvents LightPir As System.Data.DataSet
    Friend WithEvents Allarm As System.Data.DataSet
    Friend WithEvents Humidity As System.Data.DataSet
    Friend WithEvents RoomList As System.Data.DataSet
    Friend WithEvents Sequence As System.Data.DataSet
    Friend WithEvents SystemTime As System.Data.DataSet
    Friend WithEvents Windspeed As System.Data.DataSet
    Friend WithEvents Timers As System.Data.DataSet
    Friend WithEvents CarHeating As System.Data.DataSet
    Friend WithEvents TempRoomList As System.Data.DataSet


End Class
