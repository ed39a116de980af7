' Polls an input mailbox folder for a request file and forwards its first line to another
' application through the CommandRedirect event. It then writes the attributes of the returned
' EftData element as a text file in the output mailbox folder, named after the request's PosId.
' ServerStart sets the running flag and starts a background thread on FilePolling, and ServerStop
' clears that flag, which the thread checks once per pass. Settings are reached through the
' ISettings members, which handle a few keys themselves and pass the rest to SettingPrivate. The
' polling thread reads its paths and application ids from that same SettingPrivate object.
Imports Velvero.DALRADEXInterface
Imports Velvero.DALRADEXTools

Public Class FileRequestReader
    Implements IApplication, IStatProvider, ISettingsProvider, ISettings

#Region "Events"

    ''' <summary>
    ''' Raised by FilePolling with the ECR application id as target, this instance's id as source
    ''' and connection id 0; the handler supplies the response by reference.
    ''' </summary>
    Public Event CommandRedirect(ByVal iTargetApplicationID As Integer, ByVal iSourceApplicationID As Integer, ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse) Implements IApplication.CommandRedirect
    Public Event CommandConnectionNoResponse(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByVal oCommand As IMTMSCommand) Implements IApplication.CommandConnectionNoResponse
    Public Event CommandConnection(ByVal lConnectionID As Long, ByVal iApplicationID As Integer, ByRef oCommand As IMTMSCommand, ByRef oResponse As IMTMSResponse) Implements IApplication.CommandConnection

#End Region

#Region "Constant"
    Private Const iDefaultApplicationID As Integer = 29400
    Private Const sDefaultShortName As String = "AppFileRequestReader"
#End Region

#Region "Member Variables"

    Private SettingsXML As String
    ''' <summary>
    ''' Pause in milliseconds between polls of the input folder, also taken after a pass that
    ''' handled a file.
    ''' </summary>
    Private iPollDelay As Integer = 200


    Private ReadOnly Log As New LogWriter("AppFileRequestReader.Application", sDefaultShortName)
    Private Setting As New SettingPrivate
    Private ReadOnly oStats As New StatsPrivate()

    ''' <summary>
    ''' Written by ServerStart and ServerStop and read by the polling thread as its loop condition,
    ''' so it is the only way the thread is told to stop.
    ''' </summary>
    Private bApplicationRunning As Boolean = False

    Private oThreadFilePolling As System.Threading.Thread

#End Region

#Region "ISettings"

    Private Function ISettings_List() As String() Implements ISettings.List
        Return Setting.List
    End Function

    Private Function ISettings_Read(ByVal sSetting As String) As Object Implements ISettings.Read
        Try
            ' Keys are lower-cased first, so "RUNNING" and "running" match the same case; any key
            ' not listed falls through to SettingPrivate.
            Select Case LCase(sSetting)
                Case "shortname"
                    Return Log.ShortName
                Case "running"
                    Return bApplicationRunning
                Case "applicationid"
                    Return ApplicationID
                Case "stats"
                    Return Stats2String()
                Case Else
                    Return Setting.Read(sSetting)
            End Select
        Catch
            Log.AppError("SettingRead")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns True for the keys handled here, the SettingBase result for other keys, and False
    ''' when a conversion such as CBool or CInt throws.
    ''' </summary>
    Private Function ISettings_Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean Implements ISettings.Write
        Try
            Select Case LCase(sSetting)
                Case "debugmode"
                    ' DebugMode is kept in both objects: the setting drives the " (DebugMode)"
                    ' suffix in Name, and the log copy drives the writer.
                    Setting.DebugMode = CBool(oValue)
                    Log.DebugMode = CBool(oValue)
                Case "log"
                    Log.TargetLog = oValue
                Case "applicationid"
                    ' Goes through the ApplicationID property so that the log short name is
                    ' updated along with the stored id.
                    Me.ApplicationID = CInt(oValue)
                Case Else
                    Return Setting.Write(sSetting, oValue)
            End Select
            Return True
        Catch
            Log.AppError("SettingWrite")
            Return False
        End Try
    End Function

    Private Function ISettings_ReadXML(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements ISettings.ReadXML
        ' Passes this instance rather than the private settings object, so values read from the
        ' XML node can reach the keys handled by ISettings_Write.
        Return SettingBase.ReadXMLTo(oNodeSettings, Me)
    End Function

#End Region

#Region "Interface Properties"

    Public ReadOnly Property Settings() As ISettings Implements ISettingsProvider.Settings
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Stats() As IStatBag Implements IStatProvider.Stats
        Get
            Return oStats
        End Get
    End Property
#End Region

#Region "Private Functions"

    Private Function Stats2String() As String
        Dim sResultString As String
        sResultString = Log.Stats.StatString("Log.")

        Try

        Catch
            Log.AppError("Stats2String")

        End Try

        Return sResultString
    End Function


#End Region

#Region "Interface IApplication"

    Public Property ApplicationID() As Integer Implements IApplication.ApplicationID
        Get
            ApplicationID = Setting.ApplicationID
        End Get
        Set(ByVal iValue As Integer)
            Setting.ApplicationID = iValue
            ' The default id keeps the plain short name, and any other id is appended, so id 29401
            ' logs as "AppFileRequestReader.29401".
            If Setting.ApplicationID = iDefaultApplicationID Then
                Log.ShortName = sDefaultShortName
            Else
                Log.ShortName = "AppFileRequestReader." & Setting.ApplicationID
            End If
        End Set
    End Property

    ''' <summary>
    ''' Shared and computed once per process: it takes the three characters that follow "Version="
    ''' in the assembly's full name.
    ''' </summary>
    Private Shared sLongName As String = "Application File Request Reader v" & Mid(Reflection.Assembly.GetExecutingAssembly.FullName, InStr(Reflection.Assembly.GetExecutingAssembly.FullName, "Version=") + 8, 3)

    Public ReadOnly Property Name() As String Implements IApplication.Name
        Get
            If Setting.DebugMode Then
                Return sLongName & " (DebugMode)"
            Else
                Return sLongName
            End If
        End Get
    End Property

    Public Function Command(ByVal lConnectionID As Long, ByRef oCommand As IMTMSCommand) As IMTMSResponse Implements IApplication.Command
        Try
            ' Apart from counting calls, a command does nothing here; it is answered NotAvailable
            ' while stopped and OK while running.
            If Not bApplicationRunning Then Return DALRADEXResponse.Status_NotAvailable
            oStats.Command += 1
            Return DALRADEXResponse.Status_OK
        Catch
            Log.AppError("Command", lConnectionID)
            Return DALRADEXResponse.Status_FAILED
        End Try

    End Function

    Public Sub NotifyConnectionClose(ByVal sConnectioName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionClose
    End Sub

    Public Function AddClient(ByRef oNodeSettings As System.Xml.XmlNode) As Boolean Implements IApplication.AddClient
    End Function

    Public Sub NotifyConnectionOpen(ByVal sConnectionName As String, ByVal lConnectionID As Long) Implements IApplication.NotifyConnectionOpen

    End Sub

    Public Function ServerStart() As Boolean Implements IApplication.ServerStart
        Try
            bApplicationRunning = True

            Log.Write("Start " & Name)

            ' Only one polling thread runs per instance; one that ended with ServerStop is
            ' replaced.
            If oThreadFilePolling Is Nothing OrElse Not oThreadFilePolling.IsAlive Then
                oThreadFilePolling = New System.Threading.Thread(AddressOf FilePolling)
                oThreadFilePolling.Start()
            End If

            Return True

        Catch
            Log.AppError("ServerStart")
            Return False
        End Try
    End Function


    Public Function ServerStop() As Boolean Implements IApplication.ServerStop
        Try
            ' Only clears the flag; the thread finishes its current pass and sleep before it sees
            ' the flag and logs its exit. If ServerStart runs before that, the old thread is still
            ' alive and simply continues.
            bApplicationRunning = False
            Return True
        Catch
            Log.AppError("ServerStop")
            Return False
        End Try

    End Function

#End Region

#Region "File handling Private class and functions"

    ''' <summary>
    ''' Puts the prefix in front of every line of sValue and ends each line with a newline. For
    ''' example, "A" and "B" on two lines with "CU=" become "CU=A" and "CU=B", each on its own line.
    ''' On an exception sValue is set to Nothing.
    ''' </summary>
    Private Function MultipleLineValue(ByRef sValue As String, ByVal prefix As String)
        Dim sReaderRow As String
        Dim sNewValue As String
        Try

            Dim stringReader As New IO.StringReader(sValue)
            Do
                ' Reads a line from the input StringReader... 
                sReaderRow = stringReader.ReadLine()
                If sReaderRow Is Nothing Then Exit Do
                ' Give new line prefix, save value to the temporary variable
                sNewValue &= prefix & sReaderRow & Environment.NewLine
            Loop
            sValue = sNewValue
        Catch
            Log.AppError("MultipleLineValue")
            sValue = Nothing
        End Try
    End Function


    Private Function IsInOutputFolder(ByVal sFileName As String) As Boolean
        ' Appending a file name and taking its directory gives the full output folder path. A
        ' candidate passes only when its own directory equals that folder, ignoring case; a
        ' subfolder or a ".." step in PosId fails the check.
        Dim sBaseDir As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(Setting.OutputPath & "EFT.DAT"))
        Dim sFileDir As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(sFileName))
        Return String.Equals(sBaseDir, sFileDir, StringComparison.OrdinalIgnoreCase)
    End Function

    ' Use File reader
    Private Sub FilePolling()
        Dim iStartPos, iStringLen, iTestPos As Integer
        ' One command object is reused for every request; only its Data is replaced on each pass.
        Dim oCommand As New DALRADEXCommand(1)
        iStartPos = 0
        Log.Write("Thread FilePolling started")
        Dim oDALRADEXResponse As IMTMSResponse
        Dim sTagName, sPosId As String
        Dim sEFTToken, sTagValue As String
        Dim sLine As String
        ' The input path is fixed when the thread starts, so a later change to InputPath takes
        ' effect only on a new thread; OutputPath is read on each file.
        Dim sInputFileName As String = Setting.InputPath & "xml_msg.dat"
        While bApplicationRunning

            Try
                ' Check incoming messages
                If IO.File.Exists(sInputFileName) Then

                    ' Read the file
                    Dim sr As New IO.StreamReader(sInputFileName)
                    ' Only the first line of the request file is used, and the file is deleted
                    ' right after, so each request is handled once.
                    sLine = sr.ReadLine
                    sr.Close()
                    ' Delete input file
                    IO.File.Delete(sInputFileName)
                    '=====================================================
                    ' Find PosId and reply command content start position
                    '=====================================================
                    iTestPos = sLine.IndexOf("PosId=")
                    If iTestPos > -1 Then
                        ' Adding 7 skips the 6 characters of "PosId=" and the opening quote. For
                        ' `<Req PosId="1234">` the next quote is 4 characters on, giving "1234"
                        ' and later the file "EFT1234.DAT".
                        iStartPos = iTestPos + 7
                        iStringLen = sLine.Substring(iStartPos).IndexOf("""")
                        If iStringLen = -1 Then
                            Log.Write("Error, closing quotation mark missing in value of 'PosId'")
                            sPosId = "00000000"
                        Else
                            sPosId = sLine.Substring(iStartPos, iStringLen)
                        End If
                    Else
                        Log.Write("Error, keyword 'PosId' not found")
                        sPosId = "00000000"
                    End If

                    '=====================================================
                    ' Send data to Anynet Interface using XML input stream 
                    '=====================================================
                    sEFTToken = Nothing

                    oCommand.Data = GeneralConvert.String2Bytes(sLine)
                    Dim sValueToken As String
                    ' The handler fills oDALRADEXResponse by reference, and the loop relies on it
                    ' being set before Status is read.
                    RaiseEvent CommandRedirect(Setting.EcrAppId, Setting.ApplicationID, 0, oCommand, oDALRADEXResponse)
                    If oDALRADEXResponse.Status <> 0 Then
                        Log.Write("FilePolling: failed to read response from ECR")
                    Else


                        '=====================================================
                        ' Read XML response from ECR
                        '=====================================================
                        sValueToken = GeneralConvert.Bytes2String(oDALRADEXResponse.Data)

                        ' Find start position of reply command content
                        iTestPos = sValueToken.IndexOf("<EftData")
                        If iTestPos > -1 Then
                            ' Adding 9 skips "<EftData" and the one separator character after it,
                            ' so iStartPos lands on the first attribute name.
                            iStartPos = iTestPos + 9
                            Do
                                ' Find end position: equal sign
                                iStringLen = sValueToken.Substring(iStartPos).IndexOf("=")
                                If iStringLen = -1 Then Exit Do
                                ' Read XML response tag
                                sTagName = sValueToken.Substring(iStartPos, iStringLen)
                                iStartPos = iStartPos + iStringLen + 2 ' Length of tag itself + "=" + [opening quote]

                                ' Read XML response value (Find end position: closing quote)
                                iStringLen = sValueToken.Substring(iStartPos).IndexOf("""")
                                If iStringLen = -1 Then
                                    Log.Write("Error, closing quotation mark missing in value of '" & sTagName & "'")
                                    Exit Do
                                Else
                                    ' Read XML response value
                                    sTagValue = sValueToken.Substring(iStartPos, iStringLen)
                                    ' The added 2 assumes one character, such as a space, between
                                    ' the closing quote and the next attribute name.
                                    iStartPos = iStartPos + iStringLen + 2 ' Length of value itself + [closing quote and separator]
                                End If

                                ' Handle multi row EFT data reply values: CustomerReceipt and ControlReceipt
                                If sTagName.ToLower = "customerreceipt" Then
                                    Call MultipleLineValue(sTagValue, "CU=")
                                    sEFTToken = sEFTToken & sTagValue
                                ElseIf sTagName.ToLower = "controlreceipt" Then
                                    Call MultipleLineValue(sTagValue, "CO=")
                                    sEFTToken = sEFTToken & sTagValue
                                Else
                                    sEFTToken = sEFTToken & sTagName & " = " & sTagValue & Environment.NewLine
                                End If
                            Loop
                            '=====================================================
                            ' Write data into output file
                            '=====================================================
                            Dim sOutputFileName As String = Setting.OutputPath & "EFT" & sPosId & ".DAT"
                            ' A PosId that would place the file outside the output folder is
                            ' logged and no file is written; an existing file with the same name
                            ' is overwritten.
                            If IsInOutputFolder(sOutputFileName) Then
                                Using sw As New System.IO.StreamWriter(sOutputFileName)
                                    sw.WriteLine(sEFTToken)
                                End Using
                            Else
                                Log.Write("Error, value of 'PosId' does not give a file name in the output folder")
                            End If
                        Else
                            Log.Write("Error! <EftData> not found from the response")
                        End If
                    End If
                    '=====================================================
                End If

                ' Sits inside the Try, so after an exception the next pass starts without this
                ' pause.
                System.Threading.Thread.Sleep(iPollDelay)
            Catch
                Log.AppError("ThreadFilePolling")
            End Try
        End While

        Log.Write("Thread FilePolling exiting")
    End Sub


#End Region

#Region "Private Classes"

    Private Class SettingPrivate
        Inherits SettingBase

        ' Main variable
        Protected Friend MTMSID As Integer

        ' Text based settings
        Protected Friend DebugMode As Boolean = False

        ' Integer based settings
        Protected Friend ApplicationID As Integer = iDefaultApplicationID
        ''' <summary>
        ''' Target application id for CommandRedirect; the ECR application must answer with data
        ''' containing an EftData element.
        ''' </summary>
        Protected Friend EcrAppId As Integer = 23555
        Protected Friend InputPath As String = "C:\Velvero\DALRADEXServer\ApplicationData_23500\Mailbox\In\"
        Protected Friend OutputPath As String = "C:\Velvero\DALRADEXServer\ApplicationData_23500\Mailbox\Out\"


    End Class

    Private Class StatsPrivate
        Inherits StatBagBase

        ''' <summary>
        ''' Incremented by Command for each call received while running.
        ''' </summary>
        Protected Friend Command As Long

    End Class

#End Region


End Class
