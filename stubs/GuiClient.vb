' STAND-IN for the operator GUI client (application 20910), which can't be had here.
Imports System.Xml
Imports System.Xml.Linq
Imports Velvero.DALRADEXInterface
Imports Velvero.DALRADEXTools

''' <summary>
''' Stand-in for the operator GUI client, application 20910, BroadCast "gui". It answers each
''' dialog (1001 input, 1002 select list) as the person at that screen would: with the choice that
''' its Answer setting names (1 the first, 2 the second, 0 cancel) and the text of its Input
''' setting. It logs each text it is shown (1004 and the dialogs) and answers the show and close
''' commands with OK.
''' </summary>
Public Class GuiClient
    Implements IApplication, ISettings

    Private Class SettingPrivate
        Inherits SettingBase
        Protected Friend ApplicationID As Integer = 20910
        Protected Friend BroadCast As String = "gui"
        Protected Friend Answer As Integer = 1
        Protected Friend Input As String = ""
    End Class

    Private ReadOnly Setting As New SettingPrivate
    Private oLog As ILog

    Public Event CommandRedirect(ByVal iTargetApplicationID As Integer, ByVal iSourceApplicationID As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse) Implements IApplication.CommandRedirect
    Public Event CommandConnection(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse) Implements IApplication.CommandConnection
    Public Event CommandConnectionNoResponse(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByVal oCommand As IMTMSCommand) Implements IApplication.CommandConnectionNoResponse

    Public Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse Implements IApplication.Command
        Select Case oCommand.Command
            Case 1001, 1002
                Dim oDialog As XElement = XElement.Parse(GeneralConvert.Bytes2String(oCommand.Data))
                Dim arrChoices As List(Of XElement) = oDialog.Elements("Choice").ToList()
                Dim sSelection As String = "-1"
                If Setting.Answer > 0 AndAlso Setting.Answer <= arrChoices.Count Then sSelection = arrChoices(Setting.Answer - 1).Attribute("Id").Value
                Dim oAnswer As New XElement("DialogResponse", New XAttribute("SelectionId", sSelection))
                If oCommand.Command = 1001 Then oAnswer.Add(New XAttribute("Input", Setting.Input))
                Write("Dialog " & oDialog.Element("Text").Value & " [" & String.Join("|", arrChoices.Select(Function(oChoice) oChoice.Attribute("Id").Value & "=" & oChoice.Value)) & "]: " & sSelection)
                Return New DALRADEXResponse(0, GeneralConvert.String2Bytes(oAnswer.ToString(SaveOptions.DisableFormatting)))
            Case 1004
                Write("Text " & XElement.Parse(GeneralConvert.Bytes2String(oCommand.Data)).Element("Text").Value)
            Case Else
                Write("Command " & CStr(oCommand.Command) & " " & GeneralConvert.Bytes2String(oCommand.Data))
        End Select
        Return DALRADEXResponse.Status_OK
    End Function

    Private Sub Write(ByVal sText As String)
        If oLog IsNot Nothing Then oLog.Write(sText, "GUI")
    End Sub

#Region "Settings"
    Public Function List() As String() Implements ISettings.List
        Return Setting.List()
    End Function

    Public Function Read(ByVal sSetting As String) As Object Implements ISettings.Read
        Return Setting.Read(sSetting)
    End Function

    Public Function Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements ISettings.Write
        If LCase(sSetting) <> "log" Then Return Setting.Write(sSetting, oValue)
        oLog = CType(oValue, ILog)
        Return True
    End Function

    Public Function ReadXML(ByRef oNodeSettings As XmlNode) As Boolean Implements ISettings.ReadXML
        Return SettingBase.ReadXMLTo(oNodeSettings, Me)
    End Function

    Public ReadOnly Property Settings() As ISettings Implements ISettingsProvider.Settings
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Stats() As IStatBag Implements IStatProvider.Stats
#End Region

#Region "IApplication"
    Public Property ApplicationID() As Integer Implements IApplication.ApplicationID
        Get
            Return Setting.ApplicationID
        End Get
        Set(ByVal iValue As Integer)
            Setting.ApplicationID = iValue
        End Set
    End Property

    Public ReadOnly Property Name() As String Implements IApplication.Name
        Get
            Return "GUI stand-in"
        End Get
    End Property

    Public Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionOpen
    End Sub

    Public Sub NotifyConnectionClose(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionClose
    End Sub

    Public Function AddClient(ByRef oNodeSettings As XmlNode) As Boolean Implements IApplication.AddClient
        Return False
    End Function

    Public Function ServerStart() As Boolean Implements IApplication.ServerStart
        Write("Start " & Name)
        Return True
    End Function

    Public Function ServerStop() As Boolean Implements IApplication.ServerStop
        Return True
    End Function
#End Region

End Class
