Imports System.Xml
Imports Velvero.DALRADEXInterface

''' <summary>
''' A test's application for the server to load: it logs the connections it hears of and the
''' commands it gets, and answers a command with status 0 and its Reply setting (hex), else with
''' the command's data.
''' </summary>
Public Class TestModule
    Implements IApplication, ISettings

    ''' <summary>
    ''' Set through Write under the name log. Command and both Notify methods write to it, so it
    ''' must be set before any of them runs.
    ''' </summary>
    Private oLog As ILog
    Private iApplicationID As Integer
    ''' <summary>
    ''' Hex text; an empty value means the command's data is echoed back.
    ''' </summary>
    Private sReply As String = ""

    Public Event CommandRedirect(ByVal iTargetApplicationID As Integer, ByVal iSourceApplicationID As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse) Implements IApplication.CommandRedirect
    Public Event CommandConnection(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse) Implements IApplication.CommandConnection
    Public Event CommandConnectionNoResponse(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByVal oCommand As IMTMSCommand) Implements IApplication.CommandConnectionNoResponse

    Public Property ApplicationID As Integer Implements IApplication.ApplicationID
        Get
            Return iApplicationID
        End Get
        Set(ByVal iValue As Integer)
            iApplicationID = iValue
        End Set
    End Property

    Public ReadOnly Property Name As String Implements IApplication.Name
        Get
            Return "TestModule"
        End Get
    End Property

    ''' <summary>
    ''' Returns the module itself, so the settings the server writes land in Write below.
    ''' </summary>
    Public ReadOnly Property Settings As ISettings Implements ISettingsProvider.Settings
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Stats As IStatBag Implements IStatProvider.Stats

    ''' <summary>
    ''' Logs the command number and its data as dash-separated hex pairs, using an empty array when
    ''' the data is Nothing. The source Test plus the ID and the connection ID go with it, giving
    ''' lines like the ones ServerTests waits for.
    ''' </summary>
    Public Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse Implements IApplication.Command
        oLog.Write("command " & CStr(oCommand.Command) & " " & BitConverter.ToString(If(oCommand.Data, {})), "Test" & CStr(iApplicationID), lConnectionID)
        ' With no Reply, the data comes back unchanged; otherwise Reply is turned from hex into
        ' the answer bytes.
        If sReply = "" Then Return New DALRADEXResponse(0, oCommand.Data)
        Return New DALRADEXResponse(0, Velvero.DALRADEXTools.GeneralConvert.Hex2Bytes(sReply))
    End Function

    ''' <summary>
    ''' ServerTests matches these open and close lines, with their Test prefix and connection name,
    ''' in the server output.
    ''' </summary>
    Public Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionOpen
        oLog.Write("open " & sConnectionName, "Test" & CStr(iApplicationID), lConnectionID)
    End Sub

    Public Sub NotifyConnectionClose(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionClose
        oLog.Write("close " & sConnectionName, "Test" & CStr(iApplicationID), lConnectionID)
    End Sub

    Public Function AddClient(ByRef oNodeSettings As XmlNode) As Boolean Implements IApplication.AddClient
        Return False
    End Function

    Public Function ServerStart() As Boolean Implements IApplication.ServerStart
        Return True
    End Function

    Public Function ServerStop() As Boolean Implements IApplication.ServerStop
        Return True
    End Function

    ''' <summary>
    ''' Names the settings the XML may give. Write also accepts log, which is not listed here.
    ''' </summary>
    Public Function List() As String() Implements ISettings.List
        Return {"ApplicationID", "Reply"}
    End Function

    ''' <summary>
    ''' Returns Nothing for every name, so no setting reads back.
    ''' </summary>
    Public Function Read(ByVal sSetting As String) As Object Implements ISettings.Read
        Return Nothing
    End Function

    Public Function Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements ISettings.Write
        ' LCase makes the names case-blind. An unknown name returns False and changes nothing.
        Select Case LCase(sSetting)
            Case "log" : oLog = CType(oValue, ILog)
            ' CInt converts the XML text, for example 30001, into the ID used in log sources.
            Case "applicationid" : iApplicationID = CInt(oValue)
            Case "reply" : sReply = CStr(oValue)
            Case Else : Return False
        End Select
        Return True
    End Function

    Public Function ReadXML(ByRef oNodeSettings As XmlNode) As Boolean Implements ISettings.ReadXML
        ' Hands the module element and this object to SettingBase.ReadXMLTo, the same call
        ' SampleModule in ToolsTests makes.
        Return Velvero.DALRADEXTools.SettingBase.ReadXMLTo(oNodeSettings, Me)
    End Function

End Class
