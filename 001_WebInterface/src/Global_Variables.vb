''' <summary>
''' Module-wide constants give relative paths inside the NandFlash web server tree, and three shared
''' dictionaries map a string key to a list of strings; every dictionary starts empty, and nothing
''' in this module fills it.
''' </summary>
Module Global_Variables
    Public Const SHARED_DATA_FOLDER As String = "NandFlash\WebServer\shareddata\"
    Public Const DATA_FOLDER As String = "NandFlash\WebServer\data\"
    ''' <summary>
    ''' Same value as DATA_FOLDER, so both constants name one folder.
    ''' </summary>
    Public Const DATA_FOLDER_STARTUP As String = "NandFlash\WebServer\data\"
    Public Const TEMPLATE_FOLDER As String = "NandFlash\WebServer\templates\"
    Public Const CONFIG_FOLDER As String = "NandFlash\WebServer\config\"
    Public Const WEBINTERFACE_PATH As String = "NandFlash\WebServer\WebInterface.exe"
    Public Const SCCFILE_LOCATION As String = "NandFlash\SmartHouse\ToolConfig.scc"
    ''' <summary>
    ''' Same file name as SCCFILE_LOCATION, but under the WebServer folder instead of SmartHouse.
    ''' </summary>
    Public Const SCCFILE_LOCATION_TEMP As String = "NandFlash\WebServer\ToolConfig.scc"

    Public Const STYLE_FOLDER As String = "NandFlash\WebServer\script\"
    Public Const SKINS_FOLDER As String = "NandFlash\WebServer\script\skins\"

    'Dic contenenti la lista dei device di un determinato tipo
    'Alla base vi è il Display name associato alla tipologia del device
    Public FX_Temperature_Dic As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))
    ''' <summary>
    ''' Like the temperature dictionary, created empty when the module loads.
    ''' </summary>
    Public FX_Pir_Dic As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))
    Public FX_Allarm_Dic As Dictionary(Of String, List(Of String)) = New Dictionary(Of String, List(Of String))

End Module
