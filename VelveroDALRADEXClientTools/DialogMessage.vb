Imports System.Xml.Linq

''' <summary>
''' The dialogs that applications send to the operator GUI (commands 1001 input, 1002 select list,
''' 1004 text), and the GUI's answers. A dialog is
''' &lt;Dialog Type="Text|SelectList|Input" MTMSID=".." [Timeout=".."] [InputLength=".."]&gt;
''' &lt;Text&gt;..&lt;/Text&gt;&lt;Choice Id=".."&gt;..&lt;/Choice&gt;..&lt;/Dialog&gt;; an answer is
''' &lt;DialogResponse SelectionId=".." [Input=".."]/&gt;, SelectionId -1 for cancel.
''' </summary>
Public NotInheritable Class DialogMessage

    Private Sub New()
    End Sub

    Private Shared Function Dialog(ByVal sType As String, ByVal sText As String, ByVal iMTMSID As Integer, ByVal sTimeout As String, ByVal ParamArray arrChoices() As Object) As String
        Dim oDialog As New XElement("Dialog", New XAttribute("Type", sType), New XAttribute("MTMSID", iMTMSID))
        If sTimeout IsNot Nothing Then oDialog.Add(New XAttribute("Timeout", sTimeout))
        oDialog.Add(New XElement("Text", sText))
        For i As Integer = 0 To arrChoices.Length - 2 Step 2
            oDialog.Add(New XElement("Choice", New XAttribute("Id", arrChoices(i)), arrChoices(i + 1)))
        Next
        Return oDialog.ToString(SaveOptions.DisableFormatting)
    End Function

#Region "Text (1004)"
    Public Shared Function DialogText(ByVal sText As String, ByVal iMTMSID As Integer) As String
        Return Dialog("Text", sText, iMTMSID, Nothing)
    End Function

    ''' <summary>A text that stays until the operator closes it.</summary>
    Public Shared Function DialogTextAndNoTimeout(ByVal sText As String, ByVal iMTMSID As Integer) As String
        Return Dialog("Text", sText, iMTMSID, "0")
    End Function

    Public Shared Function DialogTextAndTimeout(ByVal sText As String, ByVal sTimeout As String, ByVal iMTMSID As Integer) As String
        Return Dialog("Text", sText, iMTMSID, sTimeout)
    End Function
#End Region

#Region "Select list (1002) and input (1001)"
    Public Shared Function DialogSelectList_YesNo(ByVal sText As String, ByVal iMTMSID As Integer, ByVal iYes As Integer, ByVal sYes As String, ByVal iNo As Integer, ByVal sNo As String) As String
        Return Dialog("SelectList", sText, iMTMSID, Nothing, iYes, sYes, iNo, sNo)
    End Function

    Public Shared Function DialogSelectList_YesNoTimeout(ByVal sText As String, ByVal sTimeout As String, ByVal iMTMSID As Integer, ByVal iYes As Integer, ByVal sYes As String, ByVal iNo As Integer, ByVal sNo As String) As String
        Return Dialog("SelectList", sText, iMTMSID, sTimeout, iYes, sYes, iNo, sNo)
    End Function

    ''' <summary>The first iChoices of the four choices.</summary>
    Public Shared Function DialogSelectList_MultipleChoises(ByVal sText As String, ByVal iMTMSID As Integer, ByVal i1 As Integer, ByVal s1 As String, ByVal i2 As Integer, ByVal s2 As String, ByVal i3 As Integer, ByVal s3 As String, ByVal i4 As Integer, ByVal s4 As String, ByVal iChoices As Integer) As String
        Dim arrChoices() As Object = {i1, s1, i2, s2, i3, s3, i4, s4}
        ReDim Preserve arrChoices(2 * Math.Min(iChoices, 4) - 1)
        Return Dialog("SelectList", sText, iMTMSID, Nothing, arrChoices)
    End Function

    ''' <summary>
    ''' One choice per row of arrChoices (0: its id, 1: its text), then a cancel choice (id -1)
    ''' with the text of the first row's column 2.
    ''' </summary>
    Public Shared Function DialogSelectList_MultipleChoisesArray(ByVal sText As String, ByVal iMTMSID As Integer, ByVal arrChoices(,) As String, ByVal iChoices As Integer) As String
        Dim arrList As New List(Of Object)
        For i As Integer = 0 To iChoices - 1
            arrList.Add(arrChoices(i, 0))
            arrList.Add(arrChoices(i, 1))
        Next
        arrList.Add(-1)
        arrList.Add(arrChoices(0, 2))
        Return Dialog("SelectList", sText, iMTMSID, Nothing, arrList.ToArray())
    End Function

    ''' <summary>An input of at most iInputLength characters, with two buttons.</summary>
    Public Shared Function DialogInput_YesNo(ByVal sText As String, ByVal iInputLength As Integer, ByVal iMTMSID As Integer, ByVal iYes As Integer, ByVal sYes As String, ByVal iNo As Integer, ByVal sNo As String) As String
        Dim oDialog As XElement = XElement.Parse(Dialog("Input", sText, iMTMSID, Nothing, iYes, sYes, iNo, sNo))
        oDialog.Add(New XAttribute("InputLength", iInputLength))
        Return oDialog.ToString(SaveOptions.DisableFormatting)
    End Function
#End Region

#Region "Answers"
    Private Shared Function Answer(ByVal arrData() As Byte, ByVal sAttribute As String) As String
        Try
            Return If(XElement.Parse(DALRADEXTools.GeneralConvert.Bytes2String(arrData)).Attribute(sAttribute)?.Value, "")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>The chosen id as it was given: "" when there is none, "-1" for cancel.</summary>
    Public Shared Function ReadSelectionIdString(ByVal arrData() As Byte) As String
        Return Answer(arrData, "SelectionId")
    End Function

    ''' <summary>The chosen id; 0 when there is no valid one.</summary>
    Public Shared Function ReadSelectionId(ByVal arrData() As Byte) As Integer
        Dim iID As Integer
        If Integer.TryParse(ReadSelectionIdString(arrData), iID) Then Return iID
        Return 0
    End Function

    ''' <summary>The chosen button (0 when there is no valid one); sInput gets the text typed.</summary>
    Public Shared Function ReadInput(ByVal arrData() As Byte, ByRef sInput As String) As Integer
        sInput = Answer(arrData, "Input")
        Return ReadSelectionId(arrData)
    End Function
#End Region

End Class
