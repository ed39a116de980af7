Imports System.Reflection
Imports System.Xml
Imports Velvero.DALRADEXInterface

''' <summary>
''' A module's settings: the Protected Friend fields of a subclass, listed, read and written by
''' name (case-insensitively), the value converted to the field's type.
''' </summary>
Public MustInherit Class SettingBase

    Private Function Fields() As FieldInfo()
        Dim arrFields As New List(Of FieldInfo)
        For Each oField As FieldInfo In Me.GetType().GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
            If oField.IsFamilyOrAssembly Then arrFields.Add(oField)
        Next
        Return arrFields.ToArray()
    End Function

    Private Function FindField(ByVal sSetting As String) As FieldInfo
        For Each oField As FieldInfo In Fields()
            If String.Equals(oField.Name, sSetting, StringComparison.OrdinalIgnoreCase) Then Return oField
        Next
        Return Nothing
    End Function

    Public Function List() As String()
        Return Array.ConvertAll(Fields(), Function(oField) oField.Name)
    End Function

    ''' <summary>Nothing for an unknown name.</summary>
    Public Function Read(ByVal sSetting As String) As Object
        Dim oField As FieldInfo = FindField(sSetting)
        If oField Is Nothing Then Return Nothing
        Return oField.GetValue(Me)
    End Function

    ''' <summary>False for an unknown name or a value that does not convert; the field keeps its value.</summary>
    Public Function Write(ByVal sSetting As String, ByRef oValue As Object) As Boolean
        Try
            Dim oField As FieldInfo = FindField(sSetting)
            If oField Is Nothing Then Return False
            oField.SetValue(Me, CTypeDynamic(oValue, oField.FieldType))
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes each &lt;setting setting=".." value=".."/&gt; child of the node to the target, so
    ''' that the target's own keys (such as "log") work too. One bad entry does not stop the rest.
    ''' </summary>
    Public Shared Function ReadXMLTo(ByVal oNodeSettings As XmlNode, ByVal oTarget As ISettings) As Boolean
        Try
            For Each oNode As XmlNode In oNodeSettings.ChildNodes
                If oNode.NodeType = XmlNodeType.Element AndAlso String.Equals(oNode.Name, "setting", StringComparison.OrdinalIgnoreCase) Then
                    Dim sName As String = "", oValue As Object = ""
                    For Each oAttribute As XmlAttribute In oNode.Attributes
                        If String.Equals(oAttribute.Name, "setting", StringComparison.OrdinalIgnoreCase) Then sName = oAttribute.Value
                        If String.Equals(oAttribute.Name, "value", StringComparison.OrdinalIgnoreCase) Then oValue = oAttribute.Value
                    Next
                    If sName <> "" Then oTarget.Write(sName, oValue)
                End If
            Next
            Return True
        Catch
            Return False
        End Try
    End Function

End Class

''' <summary>
''' Counters: the Protected Friend Long fields of a subclass, bumped by their owner.
''' </summary>
Public MustInherit Class StatBagBase
    Implements IStatBag

    ''' <summary>One "prefix + name=value" line per counter.</summary>
    Public Function StatString(ByVal sPrefix As String) As String Implements IStatBag.StatString
        Dim oText As New System.Text.StringBuilder
        For Each oField As FieldInfo In Me.GetType().GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
            If oField.IsFamilyOrAssembly AndAlso oField.FieldType Is GetType(Long) Then
                oText.Append(sPrefix & oField.Name & "=" & CStr(oField.GetValue(Me)) & vbCrLf)
            End If
        Next
        Return oText.ToString()
    End Function

End Class
