' Wraps the controller API object so the web interface can read and write function inputs, virtual
' outputs, parameters and operating values. Every call first checks that the API object is set; if
' it is not, getters return a default (False, -1 or an empty string) and setters do nothing.
' Connection state lives in one flag that only the two event handlers change. The Subscribe
' methods must therefore run before CreateApiConnection, or the flag never turns True and
' CloseApiConnection never closes.
Imports SmartHouseControllerApi.SmartHouseControllerApiClass

<CLSCompliant(False)> _
Public Class ControllerApiWrapperClass

    Dim MyApiObject As SmartHouseControllerApi.SmartHouseControllerApiClass
    ''' <summary>
    ''' Stays False until a connected event arrives, and goes back to False on any error event.
    ''' </summary>
    Dim ConnectionOk As Boolean = False

    Public Sub New()
        ' Each wrapper takes the object from the shared Instance property rather than creating its
        ' own.
        MyApiObject = SmartHouseControllerApi.SmartHouseControllerApiClass.Instance
    End Sub

#Region "Event Handlers"


    Public Sub SubscribeToConnectionEvent()
        AddHandler MyApiObject.ConnectedToControllerEvent, AddressOf HandleConnectionEvent
    End Sub

    Public Sub SubscribeToErrorEvent()
        AddHandler MyApiObject.ConnectionErrorEvent, AddressOf HandleErrorEvent
    End Sub

    Private Sub HandleConnectionEvent()
        ConnectionOk = True
    End Sub

    Private Sub HandleErrorEvent()
        ConnectionOk = False
    End Sub

#End Region

    Public Sub CreateApiConnection()
        If MyApiObject IsNot Nothing Then
            MyApiObject.CreateConnection()
        End If
    End Sub

    Public Sub CloseApiConnection()
        ' Closes only while the flag says connected, so a failed or never-opened connection is
        ' left alone.
        If MyApiObject IsNot Nothing And ConnectionOk Then
            MyApiObject.CloseConnection()
        End If
    End Sub

    Public Function GetConnectionStatus() As Boolean
        Return ConnectionOk
    End Function

    Public Function GetFunctionVirtualOutputState(ByVal FxID As UInteger, ByVal OutputNr As UInteger)
        ' Returned as False when there is no API object.
        Dim Output As Boolean = False

        If MyApiObject IsNot Nothing Then
            Output = MyApiObject.GetFunctionVirtualOutput_CMD(FxID, OutputNr)
        End If

        Return Output

    End Function

    Public Sub SetFunctionInput(ByVal FxId As UInteger, ByVal InputNr As UInteger, ByVal State As Boolean)

        If MyApiObject IsNot Nothing Then
            MyApiObject.SetFunctionInput_CMD(FxId, InputNr, State)
        End If

    End Sub

    Public Function GetFunctionParameterValue(ByVal FxId As UInteger, ByVal ParamNr As UInteger) As Integer

        ' -1 is returned unchanged when there is no API object.
        Dim ParamValue As Integer = -1

        If MyApiObject IsNot Nothing Then
            ' The third argument is always 0 in every parameter get and set call in this class.
            ParamValue = MyApiObject.GetFunctionParameterValue_CMD(FxId, ParamNr, 0)
        End If

        Return ParamValue

    End Function

    Public Sub SetFunctionParameterValue(ByVal FxId As UInteger, ByVal ParamNr As UInteger, ByVal NewParamValue As Integer)

        If MyApiObject IsNot Nothing Then
            MyApiObject.SetFunctionParameterValue_CMD(FxId, ParamNr, 0, NewParamValue)
        End If

    End Sub


    Public Sub SetFunctionParameterString(ByVal FxId As UInteger, ByVal ParamNr As UInteger, ByVal NewParamValue As String)

        If MyApiObject IsNot Nothing Then
            MyApiObject.SetFunctionParameterString_CMD(FxId, ParamNr, 0, NewParamValue)
        End If

    End Sub

    Public Function GetFunctionParameterString(ByVal FxId As UInteger, ByVal ParamNr As UInteger) As String
        Dim ParamValue As String = ""

        If MyApiObject IsNot Nothing Then
            ParamValue = MyApiObject.GetFunctionParameterString_CMD(FxId, ParamNr, 0)
        End If

        Return ParamValue
    End Function

    Public Function GetFunctionValue(ByVal FxId As UInteger, ByVal ValueNr As UInteger)

        ' Also defaults to -1 when there is no API object.
        Dim Value As Integer = -1

        If MyApiObject IsNot Nothing Then
            Value = MyApiObject.GetFunctionOperatingValue_CMD(FxId, ValueNr)
        End If

        Return Value

    End Function

    
End Class
