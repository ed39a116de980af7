' Checks the GCFileConverter console program end to end. It is run under Mono in a fresh temporary
' folder, and the test then inspects the files it leaves behind. The constructor copies the exe
' into that folder and writes GCFileConverter.xml beside it, pointing InputPath and OutputPath at
' In and Out there. xUnit builds a new instance for each test, so no two tests share a folder, a
' request file or an ErrorLog.txt.
Imports System.IO
Imports Xunit

Public Class GCFileConverterTests

    Private ReadOnly sFolder As String = TempFolder()
    Private ReadOnly sExe As String = Path.Combine(sFolder, "GCFileConverter.exe")

    Public Sub New()
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GCFileConverter.exe"), sExe)
        File.WriteAllText(Path.Combine(sFolder, "GCFileConverter.xml"),
            "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf & "<Settings>" & vbLf &
            "<type setting=""InputPath""><value>" & Path.Combine(sFolder, "In") & "</value></type>" & vbLf &
            "<type setting=""OutputPath""><value>" & Path.Combine(sFolder, "Out") & "</value></type>" & vbLf &
            "</Settings>" & vbLf)
    End Sub

    Private Function ErrorLog() As String
        Return File.ReadAllText(Path.Combine(sFolder, "ErrorLog.txt"))
    End Function

    <Fact>
    Public Sub RequestFileBecomesXmlMessage()
        Directory.CreateDirectory(Path.Combine(sFolder, "In"))
        Dim sRequest As String = Path.Combine(sFolder, "In", "POS1234567.DAT")
        File.WriteAllText(sRequest, "TimeStamp=20261215101500" & vbLf & "CompanyId=3" & vbLf & "StoreId=12" & vbLf &
            "PosId=999" & vbLf & "ReceiptId=77" & vbLf & "Amount=1250" & vbLf & "TransactionCode=1" & vbLf & "Info=a<b" & vbLf)

        ' The message's PosId comes from the /PosId switch (1234567), not from the file's
        ' PosId=999. The "<" in Info comes out escaped as "&lt;", and Track2Data is written empty.
        Run.Program(sExe, "/PosId:1234567", sFolder)

        Assert.False(File.Exists(sRequest))
        Dim sMessage As String = File.ReadAllText(Path.Combine(sFolder, "In", "xml_msg.dat"))
        Assert.Contains("<xLiteRq TimeStamp=""20261215101500"" PosSequenceNumber=""1234567"">", sMessage)
        Assert.Contains("<PosData CompanyId=""3"" StoreId=""12"" PosId=""1234567"" ReceiptId=""77"" Timestamp=""20261215101500"" Amount=""1250"" TransactionCode=""1"" Info=""a&lt;b"" Track2Data="""" />", sMessage)
        Assert.True(Directory.Exists(Path.Combine(sFolder, "Out")))
    End Sub

    <Fact>
    Public Sub MissingPosIdIsLogged()
        Run.Program(sExe, "", sFolder)
        Assert.Contains("Give missing PosId parameter", ErrorLog())
    End Sub

    <Fact>
    Public Sub NonNumericPosIdIsLogged()
        ' The lowercase switch name is still read. The rejected value is logged first, and then
        ' the same missing-PosId message follows.
        Run.Program(sExe, "/posid:12a", sFolder)
        Assert.Contains("PosId ""12a"" is not numeric", ErrorLog())
        Assert.Contains("Give missing PosId parameter", ErrorLog())
    End Sub

    <Fact>
    Public Sub MissingRequestFileIsLogged()
        Run.Program(sExe, "/PosId:55", sFolder)
        ' The expected path is built as InputPath plus "POS" plus the id plus ".DAT". This test
        ' never creates the In folder.
        Assert.Contains("Transaction request file " & Path.Combine(sFolder, "In", "POS55.DAT") & " not found", ErrorLog())
    End Sub

End Class
