Imports System.Text
Imports System.Xml

''' <summary>The commands of the cash register's XML messages, and their direction.</summary>
Public MustInherit Class XmlMessage

    Public Enum eDirection
        Request
        Response
    End Enum

    Public Enum eCommand
        Unknown
        EFT_SHOW_GUI
        GET_POS_STATUS
        EFT_ACK_EFT_TRX
    End Enum

End Class

Public Interface IXmlMessage
    ReadOnly Property Cmd() As XmlMessage.eCommand
    ReadOnly Property DebugMessage() As String
    Function MessagePut(ByVal sMessage As String) As Boolean
    Function MessagePut(ByVal eDirection As XmlMessage.eDirection, ByVal eCommand As XmlMessage.eCommand) As Boolean
    Function MessageGet(ByRef sMessage As String) As Boolean
    Function GetAttributeValue(ByVal sElement As String, ByVal sAttribute As String) As String
    Function SetAttributeValue(ByVal sElement As String, ByVal sAttribute As String, ByVal sValue As String) As Boolean
    Function AddResponseStatus(ByVal sStatus As String, ByVal sText As String) As Boolean
End Interface

''' <summary>
''' A cash register's XML message: a request &lt;xLiteRq [Cmd=".."]&gt;&lt;PosData .../&gt;&lt;/xLiteRq&gt;
''' (EFT_SHOW_GUI where it names no Cmd) or a response &lt;xLiteRs Cmd="EFT_ACK_EFT_TRX"&gt;&lt;EftData
''' .../&gt;&lt;/xLiteRs&gt;. MessageGet writes the values as they are given, one space between
''' attributes: a caller escapes what XML reserves (the w3cXML setting).
''' </summary>
Public Class XmlLite
    Inherits XmlMessage
    Implements IXmlMessage

    Private oDocument As New XmlDocument
    Private eCmd As eCommand = eCommand.Unknown

    Public ReadOnly Property Cmd() As eCommand Implements IXmlMessage.Cmd
        Get
            Return eCmd
        End Get
    End Property

    Public ReadOnly Property DebugMessage() As String Implements IXmlMessage.DebugMessage
        Get
            Dim sMessage As String = Nothing
            MessageGet(sMessage)
            Return eCmd.ToString() & ": " & sMessage
        End Get
    End Property

    ''' <summary>Reads a message; False when it is not XML.</summary>
    Public Function MessagePut(ByVal sMessage As String) As Boolean Implements IXmlMessage.MessagePut
        Try
            Dim oNew As New XmlDocument
            oNew.XmlResolver = Nothing
            oNew.LoadXml(sMessage)
            oDocument = oNew
            Dim oRoot As XmlElement = oDocument.DocumentElement
            eCmd = eCommand.Unknown
            If oRoot.Name = "xLiteRs" Then
                eCmd = eCommand.EFT_ACK_EFT_TRX
            ElseIf oRoot.Name = "xLiteRq" AndAlso Not oRoot.HasAttribute("Cmd") Then
                eCmd = eCommand.EFT_SHOW_GUI
            ElseIf oRoot.Name = "xLiteRq" Then
                [Enum].TryParse(oRoot.GetAttribute("Cmd"), eCmd)
            End If
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>Starts an empty message; a response acknowledges the command with EFT_ACK_EFT_TRX.</summary>
    Public Function MessagePut(ByVal eDirection As eDirection, ByVal eCommand As eCommand) As Boolean Implements IXmlMessage.MessagePut
        oDocument = New XmlDocument
        If eDirection = XmlMessage.eDirection.Response Then
            eCmd = XmlMessage.eCommand.EFT_ACK_EFT_TRX
            oDocument.AppendChild(oDocument.CreateElement("xLiteRs"))
        Else
            eCmd = eCommand
            oDocument.AppendChild(oDocument.CreateElement("xLiteRq"))
        End If
        oDocument.DocumentElement.SetAttribute("Cmd", eCmd.ToString())
        Return True
    End Function

    Public Function MessageGet(ByRef sMessage As String) As Boolean Implements IXmlMessage.MessageGet
        Dim oText As New StringBuilder("<?xml version=""1.0"" encoding=""utf-8""?>")
        If oDocument.DocumentElement IsNot Nothing Then AppendElement(oText, oDocument.DocumentElement)
        sMessage = oText.ToString()
        Return True
    End Function

    Private Shared Sub AppendElement(ByVal oText As StringBuilder, ByVal oElement As XmlElement)
        oText.Append("<" & oElement.Name)
        For Each oAttribute As XmlAttribute In oElement.Attributes
            oText.Append(" " & oAttribute.Name & "=""" & oAttribute.Value & """")
        Next
        If Not oElement.HasChildNodes Then
            oText.Append(" />")
            Return
        End If
        oText.Append(">")
        For Each oChild As XmlNode In oElement.ChildNodes
            If TypeOf oChild Is XmlElement Then AppendElement(oText, CType(oChild, XmlElement))
        Next
        oText.Append("</" & oElement.Name & ">")
    End Sub

    ''' <summary>The element is the root or the first element of that name; Nothing when there is none.</summary>
    Private Function FindElement(ByVal sElement As String, ByVal bCreate As Boolean) As XmlElement
        Dim oRoot As XmlElement = oDocument.DocumentElement
        If oRoot Is Nothing Then Return Nothing
        If oRoot.Name = sElement Then Return oRoot
        Dim oElement As XmlElement = CType(oRoot.GetElementsByTagName(sElement).Item(0), XmlElement)
        If oElement Is Nothing AndAlso bCreate Then oElement = CType(oRoot.AppendChild(oDocument.CreateElement(sElement)), XmlElement)
        Return oElement
    End Function

    ''' <summary>"" when the element or the attribute is missing.</summary>
    Public Function GetAttributeValue(ByVal sElement As String, ByVal sAttribute As String) As String Implements IXmlMessage.GetAttributeValue
        Dim oElement As XmlElement = FindElement(sElement, False)
        If oElement Is Nothing Then Return ""
        Return oElement.GetAttribute(sAttribute)
    End Function

    ''' <summary>Sets the attribute, making the element where it is missing.</summary>
    Public Function SetAttributeValue(ByVal sElement As String, ByVal sAttribute As String, ByVal sValue As String) As Boolean Implements IXmlMessage.SetAttributeValue
        Dim oElement As XmlElement = FindElement(sElement, True)
        If oElement Is Nothing Then Return False
        oElement.SetAttribute(sAttribute, sValue)
        Return True
    End Function

    ''' <summary>The status code and its text, as the EftData attributes ResponseStatus and ResponseText.</summary>
    Public Function AddResponseStatus(ByVal sStatus As String, ByVal sText As String) As Boolean Implements IXmlMessage.AddResponseStatus
        Return SetAttributeValue("EftData", "ResponseStatus", sStatus) AndAlso SetAttributeValue("EftData", "ResponseText", sText)
    End Function

End Class
