Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ImportTests

    ''' <summary>Writes an input file beside the program, as the importers open it.</summary>
    Private Shared Function WriteInput(ByVal strName As String, ByVal ParamArray Lines() As String) As String
        Dim strPath As String = Path.Combine(Application.StartupPath, strName)
        File.WriteAllLines(strPath, Lines)
        Return strPath
    End Function

    Private Shared Function Count(ByVal xmlNode As Xml.XmlNode, ByVal strName As String) As String
        Return xmlNode.SelectSingleNode("Results").Attributes(strName).Value
    End Function

    ''' <summary>A SIG line: text 126, key 7, code 8, dose 5, days 5.</summary>
    Private Shared Function SigLine(ByVal nKey As Integer, ByVal strText As String) As String
        Return strText.PadRight(126) & nKey.ToString("0000000") & "TAB".PadRight(8) & "00001" & "00030"
    End Function

    <Fact>
    Public Sub SigImportReadsEveryLine()
        Dim strPath As String = WriteInput("SIG.txt", SigLine(10, "TAKE ONE"), SigLine(20, "TAKE TWO"), SigLine(40, "APPLY"))
        Try
            Dim sig As New clsSIG
            Dim xmlNode As Xml.XmlNode = sig.importRecords()
            Assert.Equal("3", Count(xmlNode, "Added"))
            Assert.Equal("0", Count(xmlNode, "Failed"))
            Assert.Equal("APPLY", sig.SIGs.Tables("SIGs").Select("sigPK = 40")(0)("sigText"))
        Finally
            File.Delete(strPath)
        End Try
    End Sub

End Class
