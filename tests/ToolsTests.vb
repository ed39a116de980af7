Imports System.Diagnostics
Imports System.Xml
Imports Velvero.DALRADEXInterface
Imports Velvero.DALRADEXTools
Imports Xunit

''' <summary>
''' Tests LogWriter with a plain log and with an application as its target, the reading of settings
''' from XML through SettingBase, and how SafeCollection removes items.
''' </summary>
Public Class ToolsTests

    ''' <summary>An ILog that keeps what it is given.</summary>
    Private Class RecordingLog
        Implements ILog
        ''' <summary>
        ''' Each entry joins kind, message, source and connection ID with bars. The kind is Write or
        ''' the event type's name, so a test can compare whole calls as strings.
        ''' </summary>
        Public ReadOnly Lines As New List(Of String)
        ''' <summary>
        ''' The shorter overloads fill in an empty source and ID 0, so every call ends in the
        ''' four-argument form.
        ''' </summary>
        Public Function Write(ByVal sMessage As String) As Boolean Implements ILog.Write
            Return Write(sMessage, "", 0)
        End Function
        Public Function Write(ByVal sMessage As String, ByVal sSource As String) As Boolean Implements ILog.Write
            Return Write(sMessage, sSource, 0)
        End Function
        Public Function Write(ByVal sMessage As String, ByVal sSource As String, ByVal lConnectionID As Long) As Boolean Implements ILog.Write
            Lines.Add("Write|" & sMessage & "|" & sSource & "|" & lConnectionID)
            Return True
        End Function
        Public Function WriteEvent(ByVal eType As EventLogEntryType, ByVal sMessage As String) As Boolean Implements ILog.WriteEvent
            Return WriteEvent(eType, sMessage, "", 0)
        End Function
        Public Function WriteEvent(ByVal eType As EventLogEntryType, ByVal sMessage As String, ByVal sSource As String) As Boolean Implements ILog.WriteEvent
            Return WriteEvent(eType, sMessage, sSource, 0)
        End Function
        Public Function WriteEvent(ByVal eType As EventLogEntryType, ByVal sMessage As String, ByVal sSource As String, ByVal lConnectionID As Long) As Boolean Implements ILog.WriteEvent
            ' EventLogEntryType.ToString gives names such as Warning and Information.
            Lines.Add(eType.ToString() & "|" & sMessage & "|" & sSource & "|" & lConnectionID)
            Return True
        End Function
    End Class

    ''' <summary>A log application: it keeps the commands it gets; its MTMSID is 77.</summary>
    Private Class LogApplication
        Implements IApplication, ISettings
        ''' <summary>
        ''' Keeps each command in the order LogWriter sends it.
        ''' </summary>
        Public ReadOnly Commands As New List(Of IMTMSCommand)
        Public Event CommandRedirect(ByVal iTargetApplicationID As Integer, ByVal iSourceApplicationID As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse) Implements IApplication.CommandRedirect
        Public Event CommandConnection(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse) Implements IApplication.CommandConnection
        Public Event CommandConnectionNoResponse(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByVal oCommand As IMTMSCommand) Implements IApplication.CommandConnectionNoResponse
        Public Property ApplicationID As Integer Implements IApplication.ApplicationID
        Public ReadOnly Property Name As String = "log" Implements IApplication.Name
        Public ReadOnly Property Settings As ISettings Implements ISettingsProvider.Settings
            Get
                Return Me
            End Get
        End Property
        Public ReadOnly Property Stats As IStatBag Implements IStatProvider.Stats
        Public Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse Implements IApplication.Command
            Commands.Add(oCommand)
            ' Every command is accepted with the OK status.
            Return DALRADEXResponse.Status_OK
        End Function
        Public Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionOpen
        End Sub
        Public Sub NotifyConnectionClose(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionClose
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
        Public Function List() As String() Implements ISettings.List
            Return {"MTMSID"}
        End Function
        Public Function Read(ByVal sSetting As String) As Object Implements ISettings.Read
            ' Any name reads as 77, so the MTMSID this target reports is 77, and the WriteLog data
            ' below must carry it.
            Return 77
        End Function
        Public Function Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements ISettings.Write
            Return False
        End Function
        Public Function ReadXML(ByRef oNodeSettings As XmlNode) As Boolean Implements ISettings.ReadXML
            Return False
        End Function
    End Class

    <Fact>
    Public Sub LogWriterWritesToItsLog()
        Dim oTarget As New RecordingLog
        ' The second argument is the source that Write stamps on its lines, as the expected Tests
        ' in the result shows.
        Dim oLog As New LogWriter("Tests.Log", "Tests")
        oLog.TargetLog = oTarget

        oLog.Write("hello", 5)
        oLog.Warning("careful")
        ' Debug is expected to produce no line, since the expected result has none for hidden.
        oLog.Debug("hidden")
        ' Called through ILog, the given source Caller and ID 3 pass through unchanged.
        Assert.True(CType(oLog, ILog).WriteEvent(EventLogEntryType.Information, "noted", "Caller", 3))

        ' Warning without an ID yields 0 and the LogWriter's own source, Tests.
        Assert.Equal({"Write|hello|Tests|5", "Warning|careful|Tests|0", "Information|noted|Caller|3"}, oTarget.Lines)
    End Sub

    <Fact>
    Public Sub LogWriterSendsCommandsToAnApplication()
        Dim oTarget As New LogApplication
        Dim oLog As New LogWriter("Tests.Log", "Tests")
        ' With an application as the target, each log call becomes one command instead of a log
        ' line.
        oLog.TargetLog = oTarget

        oLog.Write("hello", 5)
        oLog.Error("broken")

        Assert.Equal(2, oTarget.Commands.Count)
        Dim oWrite As IMTMSCommand = oTarget.Commands(0)
        Assert.Equal(CInt(DALRADEXCommandFunctionCodes.WriteLog), oWrite.Command)
        ' The data is read field by field, and each read is expected to move iPos past its field.
        ' After the eight-byte connection ID, iPos must equal the length, so nothing is left over.
        Dim oData As New ByteArray(oWrite.Data), iPos As Integer
        Assert.Equal(1S, oData.ValueShort(iPos, True))
        ' 77 is what LogApplication.Read returns for MTMSID.
        Assert.Equal(77, oData.ValueInt(iPos, True))
        Assert.Equal("hello", oData.ValueVarString(iPos, True))
        Assert.Equal("Tests", oData.ValueVarString(iPos, True))
        Assert.Equal(5L, GeneralConvert.Bytes2Long(oData.ValueBytes(iPos, 8, True)))
        Assert.Equal(oData.Len, iPos)

        Dim oEvent As IMTMSCommand = oTarget.Commands(1)
        Assert.Equal(CInt(DALRADEXCommandFunctionCodes.WriteEvent), oEvent.Command)
        ' Starting at 6 skips the two-byte Short and the four-byte Integer that also lead the
        ' WriteLog data, so the read begins at the event type.
        oData = New ByteArray(oEvent.Data) : iPos = 6
        Assert.Equal(CInt(EventLogEntryType.Error), oData.ValueInt(iPos, True))
        Assert.Equal("broken", oData.ValueVarString(iPos, True))
    End Sub

    ''' <summary>
    ''' The test expects List to return these fields' names in declaration order. Port 7, Name a and
    ''' Enabled False are the values before any XML is read.
    ''' </summary>
    Private Class SampleSettings
        Inherits SettingBase
        Protected Friend Port As Integer = 7
        Protected Friend Name As String = "a"
        Protected Friend Enabled As Boolean
    End Class

    ''' <summary>A module that keeps its settings in SampleSettings, as the modules do.</summary>
    Private Class SampleModule
        Implements ISettings
        ''' <summary>
        ''' All four ISettings calls go to this object, so the module's settings are the fields of
        ''' SampleSettings.
        ''' </summary>
        Public ReadOnly Setting As New SampleSettings
        Public Function List() As String() Implements ISettings.List
            Return Setting.List()
        End Function
        Public Function Read(ByVal sSetting As String) As Object Implements ISettings.Read
            Return Setting.Read(sSetting)
        End Function
        Public Function Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements ISettings.Write
            Return Setting.Write(sSetting, oValue)
        End Function
        Public Function ReadXML(ByRef oNodeSettings As XmlNode) As Boolean Implements ISettings.ReadXML
            Return SettingBase.ReadXMLTo(oNodeSettings, Me)
        End Function
    End Class

    <Fact>
    Public Sub SettingsAreReadFromXml()
        Dim oDocument As New XmlDocument
        ' Names come in mixed case in both the setting names and the attribute names. The last two
        ' elements hold a value that is not a Boolean and a name that no field has.
        oDocument.LoadXml("<module><setting setting=""PORT"" value=""6001""/><Setting Setting=""name"" Value=""b""/>" &
                          "<setting setting=""enabled"" value=""maybe""/><setting setting=""unknown"" value=""1""/></module>")
        Dim oModule As New SampleModule

        ' ReadXML still returns True, even though one value is unusable and one name is unknown.
        Assert.True(oModule.ReadXML(oDocument.DocumentElement))

        Assert.Equal({"Port", "Name", "Enabled"}, oModule.List())
        Assert.Equal(6001, oModule.Read("port"))
        Assert.Equal("b", oModule.Read("Name"))
        ' maybe cannot be read as a Boolean, so Enabled keeps its default of False.
        Assert.Equal(False, oModule.Read("Enabled"))
        Assert.Null(oModule.Read("unknown"))
        ' x is not an Integer, so the write fails and Port keeps 6001.
        Assert.False(oModule.Write("Port", "x"))
        Assert.Equal(6001, oModule.Read("Port"))
    End Sub

    ''' <summary>
    ''' Copies the collection's items in enumeration order so they can be compared as a list.
    ''' </summary>
    Private Shared Function Items(ByVal oList As SafeCollection) As List(Of Object)
        Dim arrItems As New List(Of Object)
        For Each oItem As Object In oList
            arrItems.Add(oItem)
        Next
        Return arrItems
    End Function

    <Fact>
    Public Sub SafeCollectionRemovesReferencesByIdentity()
        Dim oList As New SafeCollection
        ' The three builders hold equal text, so only a removal that compares references can tell
        ' them apart.
        Dim oFirst As New Text.StringBuilder("x"), oSecond As New Text.StringBuilder("x"), oThird As New Text.StringBuilder("x")
        oList.Add(oFirst) : oList.Add(oSecond) : oList.Add(oThird)

        Assert.True(oList.Remove(oThird))
        ' Each Remove takes out one item: after the first call oThird is gone, so the second call
        ' returns False.
        Assert.False(oList.Remove(oThird))
        oList.Add(oThird)
        ' With oThird now last, removing oFirst must take the first item, not another builder with
        ' the same text.
        Assert.True(oList.Remove(oFirst))

        Assert.Equal(2, oList.Count)
        Assert.Equal(New Object() {oSecond, oThird}, Items(oList))
    End Sub

    <Fact>
    Public Sub SafeCollectionRemovesBoxedValuesByValue()
        Dim oList As New SafeCollection
        ' The list mixes a string, Nothing, a zero and a duplicated 5. Each Remove argument is
        ' boxed anew, so only a match by value can find these items.
        oList.Add("a") : oList.Add(Nothing) : oList.Add(0) : oList.Add(5) : oList.Add(6) : oList.Add(5)

        ' In VB, Nothing compares equal to 0, yet only the boxed 0 may be removed, leaving Nothing
        ' in place.
        Assert.True(oList.Remove(0))
        ' Only the first 5 is removed; the later one stays at the end.
        Assert.True(oList.Remove(5))
        Assert.False(oList.Remove(7))

        Assert.Equal(New Object() {"a", Nothing, 6, 5}, Items(oList))
    End Sub

End Class
