' Converts one point-of-sale transaction request file into a single-line XML request message. Main
' derives the settings path from the executable, prepares the log, reads the /PosId: argument,
' then loads the input and output folders from the settings file, creating it with defaults when
' absent. The request file POS<PosId>.DAT is looked up in the input folder and passed to
' HandleTransactionRequest, which parses its key=value lines, writes xml_msg.dat to that same
' folder and then deletes the request. The module fields carry state between these steps, so the
' argument and settings reads must succeed before the request is handled.
Imports System
Imports System.Reflection
Imports System.Diagnostics
Imports System.Xml
Imports System.IO
Imports System.Security

Module Main

  ''' <summary>
  ''' Filled in order by Main: the settings path, then the log name, the PosId from the command
  ''' line, and both folders from ReadSettings.
  ''' </summary>
  Private sPosId, sInputFolder, sOutputFolder, sSettingsXML, sLogFile As String

#Region "Boiler code"
  Private Function GetAssemplyVersion() As String
    Try
      GetAssemplyVersion = (FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).FileMajorPart()).ToString + "." + _
        (FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location).FileMinorPart()).ToString
    Catch Exception As Exception
      WriteLog("AppError: GetAssemplyVersion")
      Return ""
    End Try
  End Function ' GetAssemplyVersion

  Private Function CreateLog() As Boolean
    Try
      ' A relative name, so the log lands in the process's current working directory, not
      ' necessarily beside the executable.
      sLogFile = "ErrorLog.txt"

      If Not File.Exists(sLogFile) Then
        Dim logFile As StreamWriter = File.CreateText(sLogFile)
        logFile.Close()
      End If
    Catch Exception As Exception
      WriteLog("AppError: CreateLog")
      Return False
    End Try
  End Function ' CreateLog

  ''' <summary>
  ''' Stamps each line with the local date and time and swallows every I/O error, so logging never
  ''' throws into its callers.
  ''' </summary>
  Private Sub WriteLog(ByVal sMessage As String)
    Try
      ' Until CreateLog sets sLogFile it is Nothing, which VB's = treats as equal to "", so
      ' earlier messages are dropped.
      If (sLogFile = "") Then Exit Sub
      Dim OutputFile As StreamWriter = File.AppendText(sLogFile)
      OutputFile.WriteLine(Now & ": " & sMessage)
      OutputFile.Close()
    Catch Exception As Exception
    End Try
  End Sub

#End Region

  Sub Main()

    ' Unexpected exceptions are only logged; the End in Finally then terminates the process on
    ' every path.
    Try
      ' Get assembly path and change *.exe to *.xml
      sSettingsXML = System.Reflection.Assembly.GetExecutingAssembly.Location()
      ' Replaces the last three characters with "xml", e.g. Tool.exe becomes Tool.xml, which
      ' relies on a three-letter extension.
      sSettingsXML = sSettingsXML.Substring(0, sSettingsXML.Length - 3) & "xml"

      ' Create log file
      CreateLog()

      If (ReadCommandLineParameters()) Then

        ' Read configuration setting from xml configuration file
        If (ReadSettings()) Then
          Dim sRequestFile As String
          ' ReadSettings ensures the folder ends with a separator, so PosId 1234567 looks for
          ' <input folder>\POS1234567.DAT.
          sRequestFile = sInputFolder & "POS" & sPosId & ".DAT"

          If (File.Exists(sRequestFile)) Then
            HandleTransactionRequest(sRequestFile)
          Else
            WriteLog("Transaction request file " & sRequestFile & " not found")
            MsgBox("Transaction request file " & sRequestFile & " not found")
          End If

        Else
          WriteLog("Could not read the settings. Check that settings file exists.")
          MsgBox("Could not read the settings. Check that settings file exists.")
        End If

      Else
        WriteLog("Give missing PosId parameter. For example: " & Chr(34) & "C:\Velvero\GCFileConverter.exe /PosId:1234567" & Chr(34))
        MsgBox("Give missing PosId parameter. For example:" & Environment.NewLine & Environment.NewLine & "C:\Velvero\GCFileConverter.exe /PosId:1234567")
      End If

    Catch
      WriteLog("AppError: Main")
    Finally
      End
    End Try
  End Sub ' Main

  Private Function ReadCommandLineParameters() As Boolean
    Try

      ' Element 0 is the executable path, hence the loop starts at 1.
      Dim args() As String = Environment.GetCommandLineArgs()
      sPosId = "0"
      For i As Integer = 1 To args.Length - 1

        ' Matches case-insensitively anywhere in the argument; the value is everything after the
        ' first colon, so "/PosId:42" yields "42".
        If (args(i).ToLower.IndexOf("/posid:") > -1) Then
          Dim sValue As String

          sValue = args(i).Substring(args(i).IndexOf(":") + 1)
          ' Only the first numeric value is taken; a non-numeric one is logged and scanning goes
          ' on, and if none qualifies the result is False with sPosId left at "0".
          If (IsNumeric(sValue)) Then
            sPosId = sValue
            Return True
          Else
            WriteLog("PosId " & Chr(34) & sValue & Chr(34) & " is not numeric")
          End If


        End If

      Next
      Return False
    Catch Exception As Exception
      WriteLog("AppError: ReadCommandLineParameters")
      Return False
    End Try
  End Function ' ReadCommandLineParameters

  Private Function ReadSettings() As Boolean
    Try
      Dim xmlSettingsReader As XmlTextReader
      Dim sContent As String

      ' Create new xml settings file if it's not existed
      If Not File.Exists(sSettingsXML) Then
        ' Each type element names its key in the setting attribute and holds the folder in a child
        ' value element.
        sContent = "<?xml version=""1.0"" encoding=""utf-8""?>" & Environment.NewLine & _
          "<Settings>" & Environment.NewLine & _
          vbTab & "<type setting=""InputPath"">" & Environment.NewLine & _
          vbTab & vbTab & "<value>C:\Velvero\DALRADEXServer\ApplicationData_23500\Mailbox\In\</value>" & Environment.NewLine & _
          vbTab & "</type>" & Environment.NewLine & _
          vbTab & "<type setting=""OutputPath"">" & Environment.NewLine & _
          vbTab & vbTab & "<value>C:\Velvero\DALRADEXServer\ApplicationData_23500\Mailbox\Out</value>" & Environment.NewLine & _
          vbTab & "</type>" & Environment.NewLine & _
          "</Settings>" & Environment.NewLine

        Dim settingsFile As StreamWriter = New StreamWriter(sSettingsXML)
        settingsFile.WriteLine(sContent)
        settingsFile.Close()
      End If

      xmlSettingsReader = New XmlTextReader(sSettingsXML)
      xmlSettingsReader.WhitespaceHandling = WhitespaceHandling.None

      ' These two reads skip the XML declaration and land on Settings; the loop's first Read then
      ' moves onto the first type element.
      xmlSettingsReader.Read()
      xmlSettingsReader.Read()

      Dim sKey As String

      While (Not xmlSettingsReader.EOF())
        xmlSettingsReader.Read()

        ' Stops at the first node that is not a start element, normally the closing Settings tag.
        If (Not xmlSettingsReader.IsStartElement()) Then
          Exit While
        End If
        sKey = xmlSettingsReader.GetAttribute("setting")
        ' Steps from type onto value; ReadElementString consumes value and leaves the reader on
        ' the closing type tag, which the next loop Read passes.
        xmlSettingsReader.Read()
        sContent = xmlSettingsReader.ReadElementString("value")

        ' Keys match case-insensitively; unknown keys are logged without failing the load.
        Select Case sKey.ToLower
          Case "inputpath" : sInputFolder = sContent
          Case "outputpath" : sOutputFolder = sContent
          Case Else : WriteLog("Unknown key: " & sKey)
        End Select
      End While

      xmlSettingsReader.Close()

      ' Make sure that both input and output path end with the directory separator ('\' on Windows)
      sInputFolder = sInputFolder.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
      ' Trimming then appending leaves exactly one trailing separator, so "Out" and "Out\" both
      ' become "Out\".
      sOutputFolder = sOutputFolder.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar

      ' Create InputPath and OutputPath if they do not exist
      If Not Directory.Exists(sInputFolder) Then Directory.CreateDirectory(sInputFolder)
      If Not Directory.Exists(sOutputFolder) Then Directory.CreateDirectory(sOutputFolder)

      Return True

    Catch Exception As Exception
      WriteLog("AppError: ReadSettings")
      ReadSettings = False
    End Try

  End Function ' ReadSettings

  Private Sub HandleTransactionRequest(ByVal sRequestFile As String)
    Try

      Dim sKey, sContent As String
      Dim sSenderIdentification, sTimeStamp, sStoreId, sReceiptId As String
      Dim sCompanyId, sAmount, sInfo As String
      Dim nTransactionCode As Integer
      Dim sTemp As String
      Dim nIndex As Integer

      Dim requestReader As StreamReader = New StreamReader(sRequestFile)

      ' Peek returns -1 only at end of stream, so a final line without a newline is still read.
      While requestReader.Peek >= 0
        sTemp = requestReader.ReadLine()

        ' PosId=1234567

        nIndex = sTemp.IndexOf("=")
        ' Lines without "=" or starting with it are skipped; the value is everything after the
        ' first "=", so "Info=a=b" gives "a=b".
        If nIndex > 0 Then
          sKey = sTemp.Substring(0, nIndex).ToLower
          sContent = sTemp.Substring(nIndex + 1)
          Select Case sKey
            Case "senderidentification" : sSenderIdentification = sContent
            Case "timestamp" : sTimeStamp = sContent
            Case "companyid" : sCompanyId = sContent
            Case "storeid" : sStoreId = sContent
            ' The file's PosId is ignored; the command-line value is what goes into the message.
            Case "posid"
            Case "receiptid" : sReceiptId = sContent
            Case "amount" : sAmount = sContent
            ' A non-numeric code makes CInt throw, jumping to the Catch before any message is
            ' written or the request deleted.
            Case "transactioncode" : nTransactionCode = CInt(sContent)
            Case "info" : sInfo = sContent
            Case Else : WriteLog("Unknown key: " & sKey & "=" & sContent)
          End Select
        End If

      End While

      ' The reader must be closed before the delete, or the file is still open. The request is
      ' deleted once the message is written, so a failure keeps it.
      requestReader.Close()

      Dim messageFile As StreamWriter

      ' Create XML message file
      Dim sXmlMessage = "<?xml version=""1.0"" encoding=""utf-8""?><xLiteRq TimeStamp=""" & SecurityElement.Escape(sTimeStamp) & """ PosSequenceNumber=""" & SecurityElement.Escape(sPosId) & """> "
      sXmlMessage = sXmlMessage & "<PosData CompanyId=""" & SecurityElement.Escape(sCompanyId) & """ StoreId=""" & SecurityElement.Escape(sStoreId) & """ PosId=""" & SecurityElement.Escape(sPosId) & """ ReceiptId=""" & SecurityElement.Escape(sReceiptId) & """ Timestamp=""" & SecurityElement.Escape(sTimeStamp)
      sXmlMessage = sXmlMessage & """ Amount=""" & SecurityElement.Escape(sAmount) & """ TransactionCode=""" & nTransactionCode & """ Info=""" & SecurityElement.Escape(sInfo) & """ Track2Data="""" /></xLiteRq>"

      ' A fixed name in the input folder, so each run replaces the previous message.
      messageFile = New StreamWriter(sInputFolder & "xml_msg.dat")
      messageFile.WriteLine(sXmlMessage)
      messageFile.Close()

      ' Delete transaction request file
      File.Delete(sRequestFile)

    Catch
      WriteLog("AppError: HandleTransactionRequest")
    End Try

  End Sub


End Module
